' Reads precomputed dashboard tables (DSB_Diario for sales, DSB_Inventario for inventory) for one
' company and returns only the rows of branches linked to the given role and user. Each method
' first opens a local transaction on the Seguridad connection and asks
' TSegUsuario.Obtener_Localizacion for the associated branch ids. It then builds a TQuery on the
' instance's _Transaccion connection, opens it, maps each DataRow into a dashboard record, and
' drops records whose Suc_Id is not among those ids. Errors go to MENSAJES.Metodos.Save_Msg and
' _MsgError, and the caller gets False or the 1900-01-01 date.
Imports WELVAVEX.AccesoDatos

Partial Public Class TDashboardData
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Lista Ventas"

    ''' <summary>
    ''' Fills listaRetorno with the sales rows for pEmp_Id and the exact pPeriodo string, limited to
    ''' authorized branches. It returns True whenever the query opens, even if the filtered list is
    ''' empty. On False, or on an exception, listaRetorno keeps whatever the caller passed in,
    ''' because it is assigned only after Open succeeds.
    ''' </summary>
    Public Function Lista_Diario_XML(ByRef listaRetorno As List(Of WELVAVEX.AccesoTablas.TRegDiarioDashboard),
                                        ByVal pPeriodo As String,
                                        ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try

            'Obtener sucurales autorizadas
            Dim Localizacion As WELVAVEX.Seguridad.TSegUsuario
            Dim Transaccion As WELVAVEX.AccesoDatos.TTransaction
            ' This transaction only serves the branch-permission lookup. The sales query below
            ' uses _Transaccion, so the two reads go through different connections.
            Transaccion = New WELVAVEX.AccesoDatos.TTransaction(WELVAVEX.AccesoDatos.GalvoVel.Seguridad.ToString(), "")

            Localizacion = New WELVAVEX.Seguridad.TSegUsuario(Transaccion.Conexion)
            Dim suc_permisos As List(Of Integer) = New List(Of Integer)
            ' If the lookup fails, suc_permisos stays empty. The filter after the query then
            ' removes every row, so the method returns True with an empty list rather than False.
            If Localizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                ' A null suc_id becomes 0, so association rows {5, DBNull, 8} give the list [5, 0,
                ' 8].
                suc_permisos = (From row In Localizacion.Data.Tables("Asociadas").Rows
                                Select CType(IIf(IsDBNull(row("suc_id")), 0, row("suc_id")), Integer)).ToList()
            End If

            ' _Transaccion is the instance's own transaction, not the local Transaccion created
            ' above. It must already hold an open connection to the database that contains
            ' DSB_Diario.
            Dim Consulta As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Venta_Periodo"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Direccion"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Sucursal_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Sucursal_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel3_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Venta_Exento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Venta_Descuento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Venta_Gravado"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Venta_Impuesto"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Diario_Fecha_Generacion"))

            Consulta.From(New WELVAVEX.AccesoDatos.TFrom("DSB_Diario", "A", True))

            ' The rows are narrowed by company and by period. pPeriodo is compared as a plain
            ' string value, so its format has to match what is stored in Venta_Periodo.
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Venta_Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pPeriodo))


            Dim Ok As Boolean
            Ok = Consulta.Open()

            If Ok Then
                ' Each column value is assigned as an Object and converted to the record's
                ' property types when assigned. The key "Emp_id" still finds the Emp_Id column
                ' because DataRow lookup by name falls back to a case-insensitive match.
                listaRetorno = (From row In Consulta.Data.Rows
                                Select New WELVAVEX.AccesoTablas.TRegDiarioDashboard With _
                                    {.Emp_Id = row("Emp_id"),
                                     .Suc_Id = row("Suc_Id"),
                                     .Periodo = row("Venta_Periodo"),
                                     .Suc_Nombre = row("Suc_Nombre"),
                                     .Suc_Direccion = row("Suc_Direccion"),
                                     .Tipo_Sucursal_Id = row("Tipo_Sucursal_Id"),
                                     .Tipo_Sucursal_Nombre = row("Tipo_Sucursal_Nombre"),
                                     .Zona_Id = row("Zona_Id"),
                                     .Zona_Nombre = row("Zona_Nombre"),
                                     .Nivel1_Nombre = row("Nivel1_Nombre"),
                                     .Nivel2_Nombre = row("Nivel2_Nombre"),
                                     .Nivel3_Nombre = row("Nivel3_Nombre"),
                                     .Exento = row("Venta_Exento"),
                                     .Descuento = row("Venta_Descuento"),
                                     .Gravado = row("Venta_Gravado"),
                                     .Impuesto = row("Venta_Impuesto"),
                                     .FechaGeneracion = row("Diario_Fecha_Generacion")}).ToList()

                'Filtrar Sucursales autorizadas
                listaRetorno = (From L In listaRetorno
                                Where suc_permisos.Contains(L.Suc_Id)
                                Select L).ToList()
                ' The branch filter runs in memory after all of the company's rows for the period
                ' are read. For example, rows with Suc_Id 3, 4 and 5 and suc_permisos [3, 5] leave
                ' two records.
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The error text is both logged and kept in _MsgError, so callers that receive False
            ' can read the reason from the instance.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the newest Diario_Fecha_Generacion among the company's rows that belong to
    ''' authorized branches. No period filter is applied, so it covers all periods in DSB_Diario.
    ''' </summary>
    Public Function Consulta_Fecha_Diario(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Date
        ' The string literal is converted implicitly to a Date. This value is the fallback result
        ' when the query fails, no rows exist, no row is authorized, or an exception occurs.
        Dim Fecha As Date = "1900-01-01"
        Try
            Dim Transaccion As WELVAVEX.AccesoDatos.TTransaction
            ' This permission lookup works the same way as in Lista_Diario_XML. A failed lookup
            ' leaves suc_permisos empty, so the fallback date is returned.
            Transaccion = New WELVAVEX.AccesoDatos.TTransaction(WELVAVEX.AccesoDatos.GalvoVel.Seguridad.ToString(), "")
            Dim Localizacion As WELVAVEX.Seguridad.TSegUsuario
            Localizacion = New WELVAVEX.Seguridad.TSegUsuario(Transaccion.Conexion)
            Dim suc_permisos As List(Of Integer) = New List(Of Integer)
            If Localizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                suc_permisos = (From row In Localizacion.Data.Tables("Asociadas").Rows
                                Select CType(IIf(IsDBNull(row("suc_id")), 0, row("suc_id")), Integer)).ToList()
            End If

            ' Only the three columns needed for the filter and the maximum are selected, on the
            ' instance's _Transaccion connection.
            Dim Consulta As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim LISTA As List(Of WELVAVEX.AccesoTablas.TRegDiarioDashboard)

            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Diario_Fecha_Generacion"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))

            Consulta.From(New WELVAVEX.AccesoDatos.TFrom("DSB_Diario", "A", True))
            ' Filtering by company alone means that generation dates from every period compete for
            ' the maximum.
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))


            Dim Ok As Boolean
            Ok = Consulta.Open()

            If Ok Then
                ' Example: rows (Suc_Id 3, day 10) and (Suc_Id 4, day 12) with suc_permisos [3]
                ' give day 10. With suc_permisos [7], nothing matches, and DefaultIfEmpty supplies
                ' the fallback so that Max does not run over an empty sequence.
                LISTA = (From row In Consulta.Data.Rows
                         Select New WELVAVEX.AccesoTablas.TRegDiarioDashboard With _
                             {
                              .Emp_Id = row("Emp_id"),
                              .Suc_Id = row("Suc_Id"),
                              .FechaGeneracion = row("Diario_Fecha_Generacion")}).ToList()
                ' If rows exist but none belongs to an authorized branch, the 1900-01-01 value is
                ' kept.
                If Not LISTA.Count < 1 Then
                    'Filtrar Sucursales autorizadas
                    Fecha = (From L In LISTA
                             Where suc_permisos.Contains(L.Suc_Id)
                             Select L.FechaGeneracion).DefaultIfEmpty(Fecha).Max
                End If
            End If

            ' A failed Open falls through to this line with the fallback date. No error text is
            ' recorded in _MsgError in that case.
            Return Fecha
        Catch ex As Exception
            ' This is the same logging as in the list methods, but the caller still gets a Date.
            ' The fallback value is the only sign that something failed.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Fecha
        End Try
    End Function
#End Region

#Region "Lista Inventario"

    ''' <summary>
    ''' Follows the same steps as Lista_Diario_XML but reads DSB_Inventario, filters on
    ''' Inventario_Periodo, and also returns the inventory date, amount and quantity. The outcomes
    ''' are the same: True with a possibly empty list when the query opens, and listaRetorno
    ''' unchanged on False or on an exception.
    ''' </summary>
    Public Function Lista_Inventarios(ByRef listaRetorno As List(Of WELVAVEX.AccesoTablas.TRegInventarioDashboard),
                                        ByVal pPeriodo As String,
                                        ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try

            'Obtener sucurales autorizadas
            Dim Localizacion As WELVAVEX.Seguridad.TSegUsuario
            Dim Transaccion As WELVAVEX.AccesoDatos.TTransaction
            ' The permission lookup again runs on the Seguridad connection, separate from the
            ' inventory query.
            Transaccion = New WELVAVEX.AccesoDatos.TTransaction(WELVAVEX.AccesoDatos.GalvoVel.Seguridad.ToString(), "")

            Localizacion = New WELVAVEX.Seguridad.TSegUsuario(Transaccion.Conexion)
            Dim suc_permisos As List(Of Integer) = New List(Of Integer)
            ' When the lookup fails, the empty suc_permisos makes the later filter discard every
            ' inventory row.
            If Localizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                suc_permisos = (From row In Localizacion.Data.Tables("Asociadas").Rows
                                Select CType(IIf(IsDBNull(row("suc_id")), 0, row("suc_id")), Integer)).ToList()
            End If

            ' The inventory query also runs on the instance's _Transaccion connection, not on the
            ' local security transaction.
            Dim Consulta As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Periodo"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Fecha"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Direccion"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Sucursal_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Sucursal_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel3_Nombre"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Monto"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Cantidad"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Fecha_Generacion"))

            Consulta.From(New WELVAVEX.AccesoDatos.TFrom("DSB_Inventario", "A", True))

            Consulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            ' pPeriodo must match the stored Inventario_Periodo text exactly. A different format
            ' returns no rows, and the method still returns True.
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Inventario_Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pPeriodo))

            Dim Ok As Boolean
            Ok = Consulta.Open()

            If Ok Then
                ' Inventario_Fecha and Inventario_Fecha_Generacion are copied into separate
                ' properties, Fecha and FechaGeneracion.
                listaRetorno = (From row In Consulta.Data.Rows
                                Select New WELVAVEX.AccesoTablas.TRegInventarioDashboard With _
                                    {.Emp_Id = row("Emp_id"),
                                     .Suc_Id = row("Suc_Id"),
                                     .Periodo = row("Inventario_Periodo"),
                                     .Fecha = row("Inventario_Fecha"),
                                     .Suc_Nombre = row("Suc_Nombre"),
                                     .Suc_Direccion = row("Suc_Direccion"),
                                     .Tipo_Sucursal_Id = row("Tipo_Sucursal_Id"),
                                     .Tipo_Sucursal_Nombre = row("Tipo_Sucursal_Nombre"),
                                     .Zona_Id = row("Zona_Id"),
                                     .Zona_Nombre = row("Zona_Nombre"),
                                     .Nivel1_Nombre = row("Nivel1_Nombre"),
                                     .Nivel2_Nombre = row("Nivel2_Nombre"),
                                     .Nivel3_Nombre = row("Nivel3_Nombre"),
                                     .Monto = row("Inventario_Monto"),
                                     .Cantidad = row("Inventario_Cantidad"),
                                     .FechaGeneracion = row("Inventario_Fecha_Generacion")}).ToList()

                'Filtrar Sucursales autorizadas
                listaRetorno = (From L In listaRetorno
                                Where suc_permisos.Contains(L.Suc_Id)
                                Select L).ToList()
                ' The list has already been reduced to authorized branches at this point, so an
                ' empty list can mean either that there is no data or that the user has no
                ' associated branch.
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' As in the other methods, the exception message is kept in _MsgError for callers that
            ' see False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
End Class
