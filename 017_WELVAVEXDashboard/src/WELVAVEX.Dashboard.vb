' Reads the daily-sales and e-commerce dashboard tables and narrows each result to the branches a
' given role and user may see. Each method first gets the permitted branch ids from TSegUsuario on
' a new TTransaction connection. It then runs a TQuery filtered by company on the inherited
' _Transaccion connection and filters the loaded rows in memory by branch. Two methods return the
' latest generation timestamp of the visible rows, and Lista_Ecommerce returns the rows for one
' period. Exceptions are logged and copied into _MsgError rather than rethrown.
Imports WELVAVEX.AccesoDatos
Imports System.Data.Sql
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Partial Public Class TDashboardData
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the latest VentaDiaria_Fecha_Generacion among DSB_VentaDiaria rows of company
    ''' pEmp_Id whose Suc_Id is in the user's permitted branch list. If there are no such rows, it
    ''' returns 1900-01-01.
    ''' </summary>
    Public Function Consulta_Fecha_VentaDiaria(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer,
                                   ByVal pUsuario_Id As Integer) As Date
        Dim listaLocalizaciones As List(Of Integer)
        listaLocalizaciones = New List(Of Integer)
        Dim factoring As List(Of TRegVentaDiariaDashboard)
        ' 1900-01-01 is the value returned when nothing matches, when the query fails to open, and
        ' after an exception.
        Dim fecha As Date = CDate("1900-01-01")

        Try
            ' This connection only serves the security lookup. The dashboard query below runs on
            ' the inherited _Transaccion connection instead.
            Dim Transaccion As New TTransaction(GalvoVel.Galvovel.ToString, "")
            Dim Seguridad As New TSegUsuario(Transaccion.Conexion)

            ' If the lookup fails, listaLocalizaciones stays empty, so every row is filtered out
            ' and the default date is returned. A null suc_id becomes branch 0.
            If Seguridad.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaLocalizaciones = (From A In Seguridad.Data.Tables("Asociadas").Rows
                                      Select CType(IIf(IsDBNull(A("suc_id")), 0, A("suc_id")), Integer)).ToList()
            End If

            ' Only company is filtered in SQL. The branch restriction is applied afterwards in
            ' memory against listaLocalizaciones.
            Dim TSql As New TQuery(_Transaccion.Conexion)
            TSql.Selected(New TField("A", "VentaDiaria_Fecha_Generacion"))
            TSql.Selected(New TField("A", "Emp_Id"))
            TSql.Selected(New TField("A", "Suc_Id"))
            TSql.From(New TFrom("DSB_VentaDiaria", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If TSql.Open Then
                factoring = (From A In TSql.Data.Rows
                            Select New TRegVentaDiariaDashboard With {.Emp_Id = A.Item("Emp_id"), .Suc_Id = A.Item("Suc_Id"),
                                                            .FechaGeneracion = A.Item("VentaDiaria_Fecha_Generacion")}).ToList()

                ' Example: with permitted branches {3, 7} and rows for branches 3, 5 and 7, only
                ' the branch 3 and branch 7 timestamps compete, and the later of the two is
                ' returned.
                If factoring.Count >= 1 Then
                    ' When no row belongs to a permitted branch, the default date is kept.
                    fecha = (From L In factoring
                             Where (L.Emp_Id = pEmp_Id) And
                             listaLocalizaciones.Contains(L.Suc_Id)
                             Select L.FechaGeneracion).DefaultIfEmpty(fecha).Max()
                End If

            End If
            Return fecha
        Catch ex As Exception
            ' A caller gets the same default date after a failure as after finding no match, so
            ' _MsgError is the way to tell the two cases apart.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return fecha
        End Try

    End Function
    ''' <summary>
    ''' Fills listaRetorno with the DSB_Ecommerce rows of company pEmp_Id and period pPeriodo that
    ''' belong to the user's permitted branches, and returns True. listaRetorno is replaced only on
    ''' success, so it is left untouched when the method returns False.
    ''' </summary>
    Public Function Lista_Ecommerce(ByRef listaRetorno As List(Of TRegEcommerceDashboard), ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer,
                                   ByVal pUsuario_Id As Integer) As Boolean
        Dim listaLocalizaciones As List(Of Integer)
        listaLocalizaciones = New List(Of Integer)
        Try
            Dim Transaccion As New TTransaction(GalvoVel.Galvovel.ToString, "")
            Dim Seguridad As New TSegUsuario(Transaccion.Conexion)

            ' When no branches are resolved, the query still succeeds but yields an empty list,
            ' and the method returns True.
            If Seguridad.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaLocalizaciones = (From A In Seguridad.Data.Tables("Asociadas").Rows
                                      Select CType(IIf(IsDBNull(A("suc_id")), 0, A("suc_id")), Integer)).ToList()
            End If
            Dim factoring As List(Of TRegEcommerceDashboard)
            Dim TSql As New TQuery(_Transaccion.Conexion)
            TSql.Selected(New TField("A", "Emp_Id"))
            TSql.Selected(New TField("A", "Suc_Id"))
            TSql.Selected(New TField("A", "Ecommerce_Periodo"))
            TSql.Selected(New TField("A", "Ecommerce_Fecha"))
            TSql.Selected(New TField("A", "Suc_Nombre"))
            TSql.Selected(New TField("A", "Suc_Direccion"))
            TSql.Selected(New TField("A", "Tipo_Sucursal_Id"))
            TSql.Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            TSql.Selected(New TField("A", "Zona_Id"))
            TSql.Selected(New TField("A", "Zona_Nombre"))
            TSql.Selected(New TField("A", "Nivel1_Nombre"))
            TSql.Selected(New TField("A", "Nivel2_Nombre"))
            TSql.Selected(New TField("A", "Nivel3_Nombre"))
            TSql.Selected(New TField("A", "Ecommerce_Monto"))
            TSql.Selected(New TField("A", "Ecommerce_Cantidad"))
            TSql.Selected(New TField("A", "Ecommerce_Fecha_Generacion"))
            TSql.From(New TFrom("DSB_Ecommerce", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' pPeriodo is compared for equality as a string, so its format must match
            ' Ecommerce_Periodo exactly.
            TSql.Where(New TField("A", "Ecommerce_Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))

            If TSql.Open Then

                factoring = (From A In TSql.Data.Rows
                           Select New TRegEcommerceDashboard With {.Emp_Id = A.Item("Emp_id"), .Suc_Id = A.Item("Suc_Id"),
                                                           .Periodo = A.Item("Ecommerce_Periodo"), .Fecha = A.Item("Ecommerce_Fecha"),
                                                           .Suc_Nombre = A.Item("Suc_Nombre"), .Suc_Direccion = A.Item("Suc_Direccion"),
                                                           .Tipo_Sucursal_Id = A.Item("Tipo_Sucursal_Id"), .Tipo_Sucursal_Nombre = A.Item("Tipo_Sucursal_Nombre"),
                                                           .Zona_Id = A.Item("Zona_Id"), .Zona_Nombre = A.Item("Zona_Nombre"),
                                                           .Nivel1_Nombre = A.Item("Nivel1_Nombre"), .Nivel2_Nombre = A.Item("Nivel2_Nombre"), .Nivel3_Nombre = A.Item("Nivel3_Nombre"),
                                                           .Monto = A.Item("Ecommerce_Monto"), .Cantidad = A.Item("Ecommerce_Cantidad"), .FechaGeneracion = A.Item("Ecommerce_Fecha_Generacion")}).ToList()
                ' This repeats the company and period filters already applied in SQL and adds the
                ' branch filter. Rows of branches outside listaLocalizaciones are dropped.
                factoring = (From L In factoring
                                    Where (L.Emp_Id = pEmp_Id) AndAlso (L.Periodo = pPeriodo) AndAlso listaLocalizaciones.Contains(L.Suc_Id)
                                    Select L).ToList()

                ' The caller receives a new list, not the one it passed in.
                listaRetorno = factoring
                Return True
            Else
                ' False here means the query did not open. It does not mean zero rows were found.
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same procedure as Consulta_Fecha_VentaDiaria, applied to DSB_Ecommerce and
    ''' Ecommerce_Fecha_Generacion, with no filter on period.
    ''' </summary>
    Public Function Consulta_Fecha_Ecommerce(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer,
                                   ByVal pUsuario_Id As Integer) As Date
        Dim listaLocalizaciones As List(Of Integer)
        listaLocalizaciones = New List(Of Integer)
        Dim factoring As List(Of TRegeCommerceDashboard)
        ' This value is the fallback for DefaultIfEmpty below and the result on any early exit.
        Dim fecha As Date = CDate("1900-01-01")

        Try
            Dim Transaccion As New TTransaction(GalvoVel.Galvovel.ToString, "")
            Dim Seguridad As New TSegUsuario(Transaccion.Conexion)

            ' A null suc_id is mapped to 0, so rows stored with Suc_Id 0 are visible only if some
            ' permitted entry is null or 0.
            If Seguridad.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaLocalizaciones = (From A In Seguridad.Data.Tables("Asociadas").Rows
                                      Select CType(IIf(IsDBNull(A("suc_id")), 0, A("suc_id")), Integer)).ToList()
            End If

            Dim TSql As New TQuery(_Transaccion.Conexion)
            TSql.Selected(New TField("A", "Ecommerce_Fecha_Generacion"))
            TSql.Selected(New TField("A", "Emp_Id"))
            TSql.Selected(New TField("A", "Suc_Id"))
            TSql.From(New TFrom("DSB_Ecommerce", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If TSql.Open Then
                ' Only the three columns needed for the maximum are loaded, so the other
                ' properties of each record keep their defaults.
                factoring = (From A In TSql.Data.Rows
                            Select New TRegeCommerceDashboard With {.Emp_Id = A.Item("Emp_id"), .Suc_Id = A.Item("Suc_Id"),
                                                            .FechaGeneracion = A.Item("Ecommerce_Fecha_Generacion")}).ToList()

                ' Max runs over the filtered timestamps. With one visible row, its timestamp is
                ' returned as is.
                If factoring.Count >= 1 Then
                    ' An empty filtered set keeps the 1900-01-01 default.
                    fecha = (From L In factoring
                             Where (L.Emp_Id = pEmp_Id) And
                             listaLocalizaciones.Contains(L.Suc_Id)
                             Select L.FechaGeneracion).DefaultIfEmpty(fecha).Max()
                End If

            End If
            Return fecha
        Catch ex As Exception
            ' The exception message is logged through Save_Msg and kept in _MsgError, and the
            ' default date is returned instead of throwing.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return fecha
        End Try

    End Function

End Class
