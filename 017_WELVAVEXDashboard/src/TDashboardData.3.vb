' Reads sales goal rows from the DSB_Meta table for one company and narrows them to the branches
' the calling user may see. Both functions follow the same path: open a local transaction, ask
' TSegUsuario for the branches associated with the role and user, query DSB_Meta on the inherited
' _Transaccion connection, then filter the rows in memory by that branch list. One returns the
' latest generation date and the other returns the full goal rows for a sales period. Errors are
' logged through Metodos.Save_Msg and kept in _MsgError instead of being thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Partial Public Class TDashboardData
    Inherits TManagerTable

#Region "METAS"

    ''' <summary>
    ''' Obtiene la fecha de generacion de la ultima meta generada para la empresa dada
    ''' </summary>
    ''' <param name="pEmp_Id">Empresa para cual se desea saber</param>
    ''' <param name="pRol_Id">Rol de usauario que consulta</param>
    ''' <param name="pUsuario_Id">Usuario que consulta</param>
    Public Function Consulta_Fecha_Metas(pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Date
        Dim userSuc As New List(Of Integer)
        Dim listaRegMetas As List(Of TRegMetasDashboard)
        ' Sentinel value returned when no row matches or an error occurs, so callers must read it
        ' as "no goals" and not as a real generation date.
        Dim MaxFechaGeneacion As Date = "1900-01-01"
        Dim transaccion As TTransaction = Nothing

        Try
            'Obtener Sucursales de los cuales tiene acceso el usuario dado el Rol
            transaccion = New TTransaction(GalvoVel.Basedatos.ToString, "")
            ' This local connection serves only the branch lookup and is closed in the Finally
            ' block.
            Dim usuarios As New TSegUsuario(transaccion.Conexion)

            If (usuarios.Obtener_Localizacion(pRol_Id, pUsuario_Id)) Then
                ' A null suc_id becomes 0, so it would match goal rows whose Suc_Id is 0. If
                ' Obtener_Localizacion returns False, the list stays empty and no goal row passes
                ' the later filter.
                userSuc = (From a In usuarios.Data.Tables("Asociadas").Rows
                          Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
            End If


            ' The goal query runs on the inherited _Transaccion connection, not the local one, so
            ' its lifetime is handled outside this method and Finally does not close it.
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Meta_Fecha_Generacion"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.From(New TFrom("DSB_Meta", "A", True))

            ' Only the company filter is applied in SQL. Branch filtering happens afterwards in
            ' memory because the allowed branches come from the separate lookup above.
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If query.Open Then
                listaRegMetas = (From A In query.Data.Rows
                           Select New TRegMetasDashboard With {
                               .Emp_Id = A("Emp_id"),
                               .Suc_Id = A("Suc_Id"),
                               .FechaGeneracion = A("Meta_Fecha_Generacion")
                               }).ToList


                ' Example: with allowed branches 3 and 5, a row for branch 3 with an earlier date
                ' and a row for branch 7 with a later date yield the branch 3 date, since branch 7
                ' is removed before Max.
                If listaRegMetas.Count >= 1 Then
                    ' When no row belongs to the user's branches, 1900-01-01 is kept.
                    MaxFechaGeneacion = (From L In listaRegMetas
                                         Where userSuc.Contains(L.Suc_Id) And L.Emp_Id = pEmp_Id
                                         Select L.FechaGeneracion).DefaultIfEmpty(MaxFechaGeneacion).Max

                End If

            End If

            Return MaxFechaGeneacion
        Catch ex As Exception
            ' Any exception in the lookup or the query ends here, and the caller receives the
            ' sentinel date.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return MaxFechaGeneacion
        Finally
            ' A null check is needed because the TTransaction constructor itself may have thrown.
            If transaccion IsNot Nothing Then transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Obtiene las metas generadas que cuplen los criterios de busqueda
    ''' </summary>
    ''' <param name="listaRetorno">listaretorno que se desea llenar</param>
    ''' <param name="pPeriodo">Periodo de venta de la meta</param>
    ''' <param name="pEmp_Id">Empresa que genera la meta</param>
    ''' <param name="pRol_Id">Rol que hace la consulta</param>
    ''' <param name="pUsuario_Id">Usuario que hace la consulta</param>
    Public Function Lista_Metas_XML(ByRef listaRetorno As List(Of TRegMetasDashboard), pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
        Dim userSuc As New List(Of Integer)
        Dim transaccion As TTransaction = Nothing

        Try
            Dim listaRegMetas As List(Of TRegMetasDashboard)

            'Obtener Sucursales de los cuales tiene acceso el usuario dado el Rol
            transaccion = New TTransaction(GalvoVel.Basedatos.ToString, "")
            Dim usuarios As New TSegUsuario(transaccion.Conexion)

            ' This is the same branch lookup as in Consulta_Fecha_Metas. An empty branch list
            ' makes the function return True with an empty list.
            If (usuarios.Obtener_Localizacion(pRol_Id, pUsuario_Id)) Then
                userSuc = (From a In usuarios.Data.Tables("Asociadas").Rows
                          Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
            End If


            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Venta_Periodo"))
            query.Selected(New TField("A", "Suc_Nombre"))
            query.Selected(New TField("A", "Suc_Direccion"))
            query.Selected(New TField("A", "Tipo_Sucursal_Id"))
            query.Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            query.Selected(New TField("A", "Zona_Id"))
            query.Selected(New TField("A", "Zona_Nombre"))
            query.Selected(New TField("A", "Nivel1_Nombre"))
            query.Selected(New TField("A", "Nivel2_Nombre"))
            query.Selected(New TField("A", "Nivel3_Nombre"))
            query.Selected(New TField("A", "Venta_Exento"))
            query.Selected(New TField("A", "Venta_Descuento"))
            query.Selected(New TField("A", "Venta_Gravado"))
            query.Selected(New TField("A", "Venta_Impuesto"))
            query.Selected(New TField("A", "Meta_Dias_Habiles"))
            query.Selected(New TField("A", "Meta_Dias_Transacurridos"))
            query.Selected(New TField("A", "Meta_Monto"))
            query.Selected(New TField("A", "Meta_Fecha_Generacion"))
            query.From(New TFrom("DSB_Meta", "A", True))


            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' The period is compared as the string passed in, so pPeriodo must match the stored
            ' Venta_Periodo text exactly.
            query.Where(New TField("A", "Venta_Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))
            If query.Open Then

                listaRegMetas = (From A In query.Data.Rows
                           Select New TRegMetasDashboard With {
                               .Emp_Id = A("Emp_id"),
                               .Suc_Id = A("Suc_Id"),
                               .Periodo = A("Venta_Periodo"),
                               .Suc_Nombre = A("Suc_Nombre"),
                               .Suc_Direccion = A("Suc_Direccion"),
                               .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                               .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                               .Zona_Id = A("Zona_Id"),
                               .Zona_Nombre = A("Zona_Nombre"),
                               .Nivel1_Nombre = A("Nivel1_Nombre"),
                               .Nivel2_Nombre = A("Nivel2_Nombre"),
                               .Nivel3_Nombre = A("Nivel3_Nombre"),
                               .Exento = A("Venta_Exento"),
                               .Descuento = A("Venta_Descuento"),
                               .Gravado = A("Venta_Gravado"),
                               .Impuesto = A("Venta_Impuesto"),
                               .Meta_Dias_Habiles = A("Meta_Dias_Habiles"),
                               .Meta_Dias_Transacurridos = A("Meta_Dias_Transacurridos"),
                               .Meta_Monto = A("Meta_Monto"),
                               .FechaGeneracion = A("Meta_Fecha_Generacion")
                               }).ToList

                ' Example: with allowed branches 3 and 5 and fetched rows for branches 3, 5 and 7,
                ' only the rows for 3 and 5 remain.
                listaRegMetas = (From L In listaRegMetas
                           Where userSuc.Contains(L.Suc_Id) And L.Emp_Id = pEmp_Id
                           Select L).ToList


                ' listaRetorno is replaced only on this path. When Open fails or an exception
                ' occurs, the caller's list is left as it was.
                listaRetorno = listaRegMetas
                Return True
            End If

            ' False here means the query could not be opened. This is distinct from True with zero
            ' rows, which means no visible goals.
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' The message is kept in _MsgError so the caller can read why False was returned.
            _MsgError = ex.Message
            Return False
        Finally
            If transaccion IsNot Nothing Then transaccion.Conexion.Close()
        End Try

    End Function
#End Region

End Class
