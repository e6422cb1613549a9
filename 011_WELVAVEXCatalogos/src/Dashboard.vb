' Builds read-only lists for a dashboard from the Nivel1, Nivel2 and Nivel3 tables and from
' Parametro_Seguridad. Each class is built on a connection and runs one listing method that
' assembles a TQuery, opens it and maps the DataRows into typed records. The three level listings
' keep only levels that at least one sucursal row points to, matched on the full key chain. All
' four listing methods return Nothing when the query does not open or throws, and an empty list
' when it opens with no rows, so callers must check for both.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TNivel1Dash
    Inherits TManagerTable
    Dim _Cols As New TRegNivel1Dash
    ''' <summary>
    ''' The connection goes to the base class; the listing method later reads it back through
    ''' _Transaccion.Conexion, so the query runs on whatever transaction the base holds.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function
    ''' <summary>
    ''' Returns one record per level-one row of the company that is used by at least one sucursal.
    ''' It never returns both Nothing and an error-free state: Nothing means failure, and _MsgError
    ''' is set only on an exception.
    ''' </summary>
    Public Function Nivel1_ListaDashboard() As List(Of TRegNivel1Dash)
        Try
            Dim lista As List(Of TRegNivel1Dash) = New List(Of TRegNivel1Dash)
            ' The main query and the correlated subquery share the same connection, so the
            ' subquery can refer to alias A of the outer query.
            Dim query As New TQuery(_Transaccion.Conexion)
            Dim exists As New TExists(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_id", "EmpId"))
            query.Selected(New TField("A", "Nivel1_id", "NivelId"))
            query.Selected(New TField("A", "Nivel1_Nombre", "Nombre"))
            query.From(New TFrom("Nivel1", "A", True))
            ' Rows with Nivel1_id 0 are excluded in SQL, before the existence test runs.
            query.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Diferente, New TValue(0))


            ' With NotExits set to False, the subquery acts as a positive existence condition
            ' rather than an exclusion.
            exists.NotExits = False
            exists.From(New TFrom("sucursal", "B", True))
            exists.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            exists.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
            ' The existence condition is added with AND to the id filter above, so a row must pass
            ' both.
            query.AndExits(exists)
            If query.Open Then
                ' When the query opens with zero rows, the list created above is returned empty,
                ' not Nothing.
                If query.RowCount > 0 Then
                    ' The Where converts the NivelId value to Boolean, so a zero id reads as False
                    ' and is dropped again here. Columns are read by their aliases (EmpId,
                    ' NivelId, Nombre), not by their table names.
                    lista = (From A In query.Data.Rows Where A("NivelId") Select New TRegNivel1Dash With {.Emp_id = A("EmpId"), .Nivel1_id = A("NivelId"), .Nombre = A("Nombre")}).ToList
                End If
            Else
                ' A failed Open gives Nothing, which callers can tell apart from an empty but
                ' successful result.
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            ' The exception is logged through Save_Msg and its text is kept in _MsgError for the
            ' caller to read after getting Nothing.
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
End Class
Public Class TNivel2Dash
    Inherits TManagerTable
    Dim _Cols As New TRegNivel2Dash
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Same contract as the level-one listing, one level deeper. Each record carries its parent
    ''' Nivel1_id as well, because a Nivel2 id is only meaningful together with it.
    ''' </summary>
    Public Function Nivel2_ListaDashboard() As List(Of TRegNivel2Dash)
        Try
            Dim lista As List(Of TRegNivel2Dash) = New List(Of TRegNivel2Dash)
            Dim query As New TQuery(_Transaccion.Conexion)
            Dim exists As New TExists(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_id", "EmpId"))
            query.Selected(New TField("A", "Nivel1_id", "Nivel1Id"))
            query.Selected(New TField("A", "Nivel2_id", "Nivel2Id"))
            query.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            query.From(New TFrom("Nivel2", "A", True))
            query.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Diferente, New TValue(0))


            exists.NotExits = False
            exists.From(New TFrom("sucursal", "B", True))
            exists.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            exists.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
            ' All three keys must match. For example, the row Emp 1, Nivel1 3, Nivel2 5 is kept
            ' only if a sucursal row has exactly 1, 3, 5; a sucursal with 1, 4, 5 does not count.
            exists.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_id"))
            query.AndExits(exists)
            If query.Open Then
                If query.RowCount > 0 Then
                    ' Rows whose Nivel2Id converts to False are skipped, and the four aliased
                    ' columns fill the record.
                    lista = (From A In query.Data.Rows Where A("Nivel2Id") Select New TRegNivel2Dash With {.Emp_id = A("EmpId"), .Nivel1_id = A("Nivel1Id"), .Nivel2_id = A("Nivel2Id"), .Nombre = A("Nombre")}).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function
End Class
Public Class TNivel3Dash
    Inherits TManagerTable
    Dim _Cols As New TRegNivel3Dash
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Lists third-level rows that a sucursal uses, carrying the full company, Nivel1 and Nivel2
    ''' chain that identifies each one.
    ''' </summary>
    Public Function Nivel3_ListaDashboard() As List(Of TRegNivel3Dash)
        Try
            Dim lista As List(Of TRegNivel3Dash) = New List(Of TRegNivel3Dash)
            Dim query As New TQuery(_Transaccion.Conexion)
            Dim exists As New TExists(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_id", "EmpId"))
            query.Selected(New TField("A", "Nivel1_id", "Nivel1Id"))
            query.Selected(New TField("A", "Nivel2_id", "Nivel2Id"))
            query.Selected(New TField("A", "Nivel3_id", "Nivel3Id"))
            query.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))
            query.From(New TFrom("Nivel3", "A", True))
            query.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Diferente, New TValue(0))


            exists.NotExits = False
            exists.From(New TFrom("sucursal", "B", True))
            exists.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            exists.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
            exists.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_id"))
            ' The match needs the full four-part key. A sucursal with the same Nivel3_id under
            ' another Nivel2 does not make the row appear.
            exists.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("A", "Nivel3_id"))
            query.AndExits(exists)
            If query.Open Then
                If query.RowCount > 0 Then
                    ' The Nivel3Id value acts as the Boolean filter, the same way the id columns
                    ' do in the other level listings.
                    lista = (From A In query.Data.Rows Where A("Nivel3Id") Select New TRegNivel3Dash With {.Emp_id = A("EmpId"), .Nivel1_id = A("Nivel1Id"), .Nivel2_id = A("Nivel2Id"), .Nivel3_id = A("Nivel3Id"), .Nombre = A("Nombre")}).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class
Public Class TParametrosSeguridadDash
    Inherits TManagerTable
    Dim _Cols As New TRegParamSeguridadDash
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function
    ''' <summary>
    ''' Reads the security parameters without any filter. One record is produced per row in
    ''' Parametro_Seguridad; the failure contract matches the level listings.
    ''' </summary>
    Public Function ParametrosSeguridad_ListaDashboard() As List(Of TRegParamSeguridadDash)
        Try


            Dim query As New TQuery(_Transaccion.Conexion)
            Dim rows As New List(Of TRegParamSeguridadDash)
            query.Selected(New TField("A", "Longitud", "Longitud"))
            query.Selected(New TField("A", "Historia", "Historia"))
            query.Selected(New TField("A", "Vigencia", "Vigencia"))
            query.Selected(New TField("A", "Bitacora_Exitos", "BitacoraExitos"))
            query.Selected(New TField("A", "Bitacora_Fallidos", "BitacoraFallidos"))
            query.Selected(New TField("A", "Max_Dia_Cambio_Pw", "MaxDiaCambioPw"))
            query.Selected(New TField("A", "Bloquear_Cuenta_Intentos_Fallidos", "BloquearCuentaIntentosFallidos"))
            query.Selected(New TField("A", "Cantidad_Intentos_Fallidos", "CantidadIntentosFallidos"))
            query.Selected(New TField("A", "Tiempo_Bloqueo", "TiempoBloqueo"))
            query.Selected(New TField("A", "Heredar_Permisos_Usuarios_Rol", "HeredarPermisosUsuariosRol"))
            ' There is no Where clause and no existence subquery, so every row of the table is
            ' returned.
            query.From(New TFrom("Parametro_Seguridad", "A", True))
            If query.Open Then
                If query.RowCount > 0 Then
                    ' Most aliases map to properties of the same name, except BitacoraExitos and
                    ' BitacoraFallidos, which fill Exitos and Fallidos. Values are assigned from
                    ' the DataRow without explicit conversion.
                    rows = (From A In query.Data.Rows Select New TRegParamSeguridadDash With {.Longitud = A("Longitud"), .Historia = A("Historia"), .Vigencia = A("Vigencia"), .Exitos = A("BitacoraExitos"), .Fallidos = A("BitacoraFallidos"), .Max_Dia_Cambio_Pw = A("MaxDiaCambioPw"), .Bloquear_Cuenta_Intentos_Fallidos = A("BloquearCuentaIntentosFallidos"), .Cantidad_Intentos_Fallidos = A("CantidadIntentosFallidos"), .Tiempo_Bloqueo = A("TiempoBloqueo"), .Heredar_Permisos_Usuarios_Rol = A("HeredarPermisosUsuariosRol")}).ToList
                End If
            Else
                ' As in the other listings, a query that fails to open yields Nothing rather than
                ' an empty list.
                rows = Nothing
            End If
            Return rows
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


End Class
