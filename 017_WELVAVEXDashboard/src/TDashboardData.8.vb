' Reads the inventory and purchase dashboard tables and keeps only rows whose branch (Suc_Id) is
' among the branches associated with the given role and user. Each method first asks
' TSegUsuario.Obtener_Localizacion for those branches over its own separate connection. It then
' queries the dashboard table through the class's _Transaccion connection, filtered only by
' company, and maps the rows to record objects. Branch filtering happens afterward in memory.
' Errors are logged through Save_Msg and kept in _MsgError instead of being rethrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TDashboardData
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the latest inventory generation date among the user's associated branches, or the
    ''' 1900-01-01 sentinel when no row qualifies, the query does not open, or an exception occurs.
    ''' </summary>
    Public Function Consulta_Fecha_Inventario(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Date
        Dim listaAsociaciones As New List(Of Integer) 'OBTENEMOS AQUELLOS ORGS QUE SE ASOCIAN
        Dim listaInventarios As List(Of TRegInventarioDashboard)
        ' The string literal is converted to a Date and acts as the fallback result for every path
        ' that finds no qualifying row.
        Dim maxFechaGeneracion As Date = "1900-01-01"
        Try
            ' The association lookup runs on a connection built from GalvoVel.Seguridad, not on
            ' _Transaccion.
            Dim autorizacion As New WELVAVEX.Seguridad.TSegUsuario(New TTransaction(GalvoVel.Seguridad.ToString, "").Conexion)
            If autorizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                ' A null suc_id becomes 0, so such an association would match dashboard rows with
                ' Suc_Id 0. If Obtener_Localizacion returns False the list stays empty, every row
                ' is filtered out, and the sentinel date is returned.
                listaAsociaciones = (From a In autorizacion.Data.Tables("Asociadas").Rows Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
            End If

            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Inventario_Fecha_Generacion"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))

            query.From(New TFrom("DSB_Inventario", "A", True))
            ' Only the company is filtered in SQL, so all of its branches are loaded and trimmed
            ' afterward.
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If query.Open() Then
                listaInventarios = (From A In query.Data.Rows Select New TRegInventarioDashboard() With {.Emp_Id = A("Emp_id"), .Suc_Id = A("Suc_Id"), .FechaGeneracion = A("Inventario_Fecha_Generacion")}).ToList

                ' DefaultIfEmpty keeps Max from throwing when rows exist but none belong to an
                ' associated branch. For example, rows for branch 3 (March 5) and branch 5 (March
                ' 9) with associations {3} give March 5.
                If listaInventarios.Count >= 1 Then
                    'SE OBTIENE LA ÚLTIMA FECHA DE GENERACIÓN
                    maxFechaGeneracion = (From L In listaInventarios.Where(Function(L) listaAsociaciones.Contains(L.Suc_Id)) Select L.FechaGeneracion).DefaultIfEmpty(maxFechaGeneracion).Max
                End If
            End If


            Return maxFechaGeneracion
        Catch ex As Exception

            ' The exception is swallowed, so callers cannot tell a failure from an empty result
            ' except by checking _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return maxFechaGeneracion
        End Try
    End Function

    ''' <summary>
    ''' Fills listaRetorno with the purchase rows for one period that belong to the user's
    ''' associated branches. listaRetorno is assigned only on success. Return Nothing in a Boolean
    ''' function yields False, so failure leaves the caller's list untouched and returns False.
    ''' </summary>
    Public Function Lista_Compras(ByRef listaRetorno As List(Of TRegCompraDashboard), ByVal pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
        Dim listaCompras As List(Of TRegCompraDashboard)
        Dim listaAsociaciones As New List(Of Integer) 'OBTENEMOS AQUELLOS ORGS QUE SE ASOCIAN
        Try
            Dim autorizacion As New WELVAVEX.Seguridad.TSegUsuario(New TTransaction(GalvoVel.Seguridad.ToString, "").Conexion)
            If autorizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaAsociaciones = (From a In autorizacion.Data.Tables("Asociadas").Rows Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
            End If

            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Compra_Periodo"))
            query.Selected(New TField("A", "Compra_Fecha"))
            query.Selected(New TField("A", "Suc_Nombre"))

            query.Selected(New TField("A", "Suc_Direccion"))
            query.Selected(New TField("A", "Tipo_Sucursal_Id"))
            query.Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            query.Selected(New TField("A", "Zona_Id"))
            query.Selected(New TField("A", "Zona_Nombre"))

            query.Selected(New TField("A", "Nivel1_Nombre"))
            query.Selected(New TField("A", "Nivel2_Nombre"))
            query.Selected(New TField("A", "Nivel3_Nombre"))
            query.Selected(New TField("A", "Compra_Monto"))
            query.Selected(New TField("A", "Compra_Cantidad"))
            query.Selected(New TField("A", "Compra_Fecha_Generacion"))

            query.From(New TFrom("DSB_Compra", "A", True))
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' Both conditions apply together, restricting rows to one company and one exact period
            ' string.
            query.Where(New TField("A", "Compra_Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))

            If query.Open() Then
                ' Each column value is assigned straight to the record property, so a DBNull in a
                ' column depends on how that property accepts the value.
                listaCompras = (From A In query.Data.Rows Select New TRegCompraDashboard() With {.Emp_Id = A("Emp_id"),
                  .Suc_Id = A("Suc_Id"),
                  .Periodo = A("Compra_Periodo"),
                  .Fecha = A("Compra_Fecha"),
                  .Suc_Nombre = A("Suc_Nombre"),
                  .Suc_Direccion = A("Suc_Direccion"),
                  .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                  .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                  .Zona_Id = A("Zona_Id"),
                  .Zona_Nombre = A("Zona_Nombre"),
                  .Nivel1_Nombre = A("Nivel1_Nombre"),
                  .Nivel2_Nombre = A("Nivel2_Nombre"),
                  .Nivel3_Nombre = A("Nivel3_Nombre"),
                  .Monto = A("Compra_Monto"),
                  .Cantidad = A("Compra_Cantidad"),
                  .FechaGeneracion = A("Compra_Fecha_Generacion")}).ToList

                ' With rows for branches 2, 4 and 4 and associations {4}, two records remain. With
                ' no associations, the result is an empty list and the method still returns True.
                listaCompras = (From L In listaCompras.Where(Function(L) listaAsociaciones.Contains(L.Suc_Id))
                                Select L).ToList
                listaRetorno = listaCompras
                Return True
            Else

                ' Reached when the query fails to open, and yields False.
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like Consulta_Fecha_Inventario but on DSB_Compra, taking the latest generation date
    ''' across all periods rather than one period.
    ''' </summary>
    Public Function Consulta_Fecha_Compra(ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Date
        Dim listaAsociaciones As New List(Of Integer) 'OBTENEMOS AQUELLOS ORGS QUE SE ASOCIAN
        Dim listaCompras As List(Of TRegCompraDashboard)
        Dim maxFechaGeneracion As Date = "1900-01-01"
        Try
            Dim autorizacion As New WELVAVEX.Seguridad.TSegUsuario(New TTransaction(GalvoVel.Seguridad.ToString, "").Conexion)
            If autorizacion.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaAsociaciones = (From a In autorizacion.Data.Tables("Asociadas").Rows Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList
            End If

            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Compra_Fecha_Generacion"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))

            query.From(New TFrom("DSB_Compra", "A", True))
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If query.Open() Then
                listaCompras = (From A In query.Data.Rows Select New TRegCompraDashboard() With {.Emp_Id = A("Emp_id"), .Suc_Id = A("Suc_Id"), .FechaGeneracion = A("Compra_Fecha_Generacion")}).ToList

                ' If no row matches an associated branch, DefaultIfEmpty supplies the 1900-01-01
                ' sentinel as the maximum.
                If listaCompras.Count >= 1 Then
                    'Se Obtene la Última Fecha de Generación
                    maxFechaGeneracion = (From L In listaCompras.Where(Function(L) listaAsociaciones.Contains(L.Suc_Id)) Select L.FechaGeneracion).DefaultIfEmpty(maxFechaGeneracion).Max
                End If
            End If
            Return maxFechaGeneracion
        Catch ex As Exception
            ' The sentinel is returned after logging, the same value returned when nothing
            ' matches.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return maxFechaGeneracion
        End Try
    End Function

End Class
