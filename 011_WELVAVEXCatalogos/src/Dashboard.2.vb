' Reads the tables Seg_Empresa_x_Rol, Seg_Horario, Seg_Horario_Detalle, Seg_Horario_x_Usuario and
' Seg_Menu through the shared TQuery builder, with one class per table that turns result rows into
' a list of matching record objects. Each class passes its connection to the TManagerTable base in
' its constructor. Its listing method then builds a fresh TQuery on the base's
' _Transaccion.Conexion. The role and user listings left-join a menu table and keep only rows tied
' to module 38, the menu listing filters Seg_Menu on that module directly, and the two schedule
' listings read every row. Every listing method returns Nothing when the query fails to open or
' throws, an empty list when no rows come back, and otherwise one record per row.
#Region " IMPORTS "
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#End Region

#Region " CLASES "

''' <summary>
''' Lists Seg_Empresa_x_Rol links whose role has a module-38 entry in seg_menu_X_rol; its other
''' TManagerTable overrides have empty bodies and are not used by the listing.
''' </summary>
Public Class TSegEmpresaXRolDash
    Inherits TManagerTable
    Private _Cols As TRegSegEmpresaXRolDash

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegEmpresaXRolDash
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function


    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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
    ''' Needs no prior call: the query is built and opened here on the inherited transaction's
    ''' connection. If Open fails the result is Nothing, if it succeeds with 0 rows it is the empty
    ''' list created below, and any exception is logged and also yields Nothing, so callers must
    ''' check for Nothing before counting.
    ''' </summary>
    Public Function SegEmpresaXRol_ListaDashboard() As List(Of TRegSegEmpresaXRolDash)
        Try
            Dim lista As New List(Of TRegSegEmpresaXRolDash)
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The role match and the module filter are attached to the join, and the module
            ' filter is repeated on the outer query so rows without a matching B row are
            ' excluded. Only A columns are selected, so one A row matched by several B rows would
            ' repeat; Distinct below collapses those repeats.
            Dim ejoin As New TJoin(TTipoJoin.Left, "seg_menu_X_rol", "B", True)
            ejoin.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
            ejoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            _Query.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            _Query.Distinct = True
            ' The third argument is the column alias, and the projection below reads rows by these
            ' aliases (RolId, EmpId, Fecha), so renaming one here means renaming it in the lambda
            ' too.
            _Query.Selected(New TField("A", "Rol_Id", "RolId"))
            _Query.Selected(New TField("A", "Emp_Id", "EmpId"))
            _Query.Selected(New TField("A", "ExR_Fec_Actualizacion", "Fecha"))
            ' The base table is added first with alias A so the join that follows can refer to A's
            ' columns in its conditions.
            _Query.From(New TFrom("Seg_Empresa_x_Rol", "A", True))
            _Query.From(ejoin)
            ' Open's Boolean result, not an exception, marks a failed query here, which is why
            ' that case sets Nothing instead of returning the empty list.
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' Rows are late-bound Objects, so A("RolId") is converted to Boolean for the
                    ' filter: a RolId of 0 converts to False and the row is skipped, while any
                    ' nonzero id passes, e.g. ids 0, 3, 7 yield two records.
                    lista = _Query.Data.Rows.Cast(Of Object)().Where(Function(A) A("RolId")).
                        Select(Function(A)
                                   Dim RegSegEmpresaXRol = New TRegSegEmpresaXRolDash
                                   RegSegEmpresaXRol.Rol_Id = A("RolId")
                                   RegSegEmpresaXRol.Emp_Id = A("EmpId")
                                   RegSegEmpresaXRol.Fec_Actualizacion = A("Fecha")
                                   Return RegSegEmpresaXRol
                               End Function).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            ' The error is both sent to the shared message log and kept in _MsgError, so a caller
            ' that gets Nothing can read the reason from the instance.
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message()
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Lists every row of Seg_Horario with its id, name and start and end dates, applying no filter and
''' no join.
''' </summary>
Public Class TSegHorarioDash
    Inherits TManagerTable

    Private _Cols As TRegSegHorarioDash

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegHorarioDash
    End Sub

    ''' <summary>
    ''' Same contract as the other listings: Nothing on failed open or exception, an empty list on
    ''' zero rows, otherwise one TRegSegHorarioDash per row in the order the query returns them.
    ''' </summary>
    Public Function SegHorario_ListaDashboard() As List(Of TRegSegHorarioDash)
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lista As New List(Of TRegSegHorarioDash)
            _Query.Selected(New TField("A", "Horario_Id", "Id"))
            _Query.Selected(New TField("A", "Horario_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Horario_Fecha_Inicio", "Inicio"))
            _Query.Selected(New TField("A", "Horario_Fecha_Final", "Final"))
            ' No Where is added, so every schedule row is returned; a filter would go on _Query
            ' before Open.
            _Query.From(New TFrom("Seg_Horario", "A", True))


            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' Each field is assigned straight from the late-bound row, so a database null
                    ' in a column reaches the record property as DBNull and depends on that
                    ' property's type to convert or throw, which lands in the Catch.
                    lista = _Query.Data.Rows.Cast(Of Object)().
                        Select(Function(A)
                                   Dim Regseg_Usuario = New TRegSegHorarioDash
                                   Regseg_Usuario.Horario_Id = A("Id")
                                   Regseg_Usuario.Nombre = A("Nombre")
                                   Regseg_Usuario.Fecha_Inicio = A("Inicio")
                                   Regseg_Usuario.Fecha_Final = A("Final")
                                   Return Regseg_Usuario
                               End Function).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message()
            Return Nothing
        End Try
    End Function

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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

''' <summary>
''' Lists every row of Seg_Horario_Detalle, giving for each schedule id a day with its entry and
''' exit times.
''' </summary>
Public Class TSegHorarioDetalleDash
    Inherits TManagerTable

    Private _Cols As TRegSegHorarioDetalleDash

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegHorarioDetalleDash
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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
    ''' Several detail rows can share one Horario_Id, one per day, so callers join these to the
    ''' SegHorario_ListaDashboard results by Horario_Id themselves.
    ''' </summary>
    Public Function SegHorarioDetalle_ListaDashboard() As List(Of TRegSegHorarioDetalleDash)
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lista As New List(Of TRegSegHorarioDetalleDash)
            _Query.Selected(New TField("A", "Horario_Id", "Id"))
            _Query.Selected(New TField("A", "Horario_Dia", "Dia"))
            _Query.Selected(New TField("A", "Horario_Hora_Entrada", "Entrada"))
            _Query.Selected(New TField("A", "Horario_Hora_Salida", "Salida"))
            _Query.From(New TFrom("Seg_Horario_Detalle", "A", True))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' One record is built per row with no grouping, e.g. a schedule with five day
                    ' rows yields five records carrying the same Horario_Id.
                    lista = _Query.Data.Rows.Cast(Of Object)().
                        Select(Function(A)
                                   Dim Regseg_Usuario = New TRegSegHorarioDetalleDash
                                   Regseg_Usuario.Horario_Id = A("Id")
                                   Regseg_Usuario.Dia = A("Dia")
                                   Regseg_Usuario.Hora_Entrada = A("Entrada")
                                   Regseg_Usuario.Hora_Salida = A("Salida")
                                   Return Regseg_Usuario
                               End Function).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message()
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Lists Seg_Horario_x_Usuario pairs of user and schedule, kept only for users that have a
''' module-38 entry in seg_menu_X_usuario.
''' </summary>
Public Class TSegHorarioXUsuarioDash
    Inherits TManagerTable

    Private _Cols As TRegSegHorarioXUsuarioDash

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegHorarioXUsuarioDash
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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
    ''' Returns Nothing on failed open or exception and an empty list on zero rows; otherwise one
    ''' TRegSegHorarioXUsuarioDash per distinct user and schedule pair.
    ''' </summary>
    Public Function SegHorarioXUsuario_ListaDashboard() As List(Of TRegSegHorarioXUsuarioDash)
        Try
            Dim lista As New List(Of TRegSegHorarioXUsuarioDash)
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The user match and the module filter sit on the left join, and the module filter
            ' is repeated on the outer query so links without a matching B row are excluded.
            ' Distinct over UsuarioId and HorarioId merges the rows repeated by several
            ' matching B rows.
            Dim ejoin As New TJoin(TTipoJoin.Left, "seg_menu_X_usuario", "B", True)
            ' The join column is matched as usuario_id while the select below uses Usuario_Id, so
            ' both spellings must resolve to the same column for the join to hold.
            ejoin.Where(New TField("A", "usuario_id"), OperadoresFiltros.Igual, New TField("B", "usuario_id"))
            ejoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            _Query.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            _Query.Distinct = True
            _Query.Selected(New TField("A", "Usuario_Id", "UsuarioId"))
            _Query.Selected(New TField("A", "Horario_Id", "HorarioId"))
            _Query.From(New TFrom("Seg_Horario_x_Usuario", "A", True))
            _Query.From(ejoin)
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' As in the role listing, the late-bound UsuarioId is converted to Boolean, so
                    ' a row whose UsuarioId is 0 is dropped before projection and every nonzero id
                    ' is kept.
                    lista = _Query.Data.Rows.Cast(Of Object)().Where(Function(A) A("UsuarioId")).
                        Select(Function(A)
                                   Dim RegSegHorarioXUsuario = New TRegSegHorarioXUsuarioDash
                                   RegSegHorarioXUsuario.Usuario_Id = A("UsuarioId")
                                   RegSegHorarioXUsuario.Horario_Id = A("HorarioId")
                                   Return RegSegHorarioXUsuario
                               End Function).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message()
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Lists the Seg_Menu entries of module 38 with their hierarchy, position, names, links, image and
''' ordering fields.
''' </summary>
Public Class TSegMenuDash
    Inherits TManagerTable
    Private _Cols As TRegSegMenuDash

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSegMenuDash
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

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
    ''' Unlike the role and user listings, this reads one table and filters it directly, so no join
    ''' or Distinct is involved and each matching menu row becomes exactly one record.
    ''' </summary>
    Public Function SegMenu_ListaDashboard() As List(Of TRegSegMenuDash)
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lista As New List(Of TRegSegMenuDash)
            _Query.Selected(New TField("A", "Modulo_Id", "ModuloId"))
            _Query.Selected(New TField("A", "Menu_Id", "Id"))
            _Query.Selected(New TField("A", "Menu_Padre", "Padre"))
            _Query.Selected(New TField("A", "Menu_Posicion", "Posicion"))
            _Query.Selected(New TField("A", "Menu_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Menu_Nombre_Corto", "NombreCorto"))
            _Query.Selected(New TField("A", "Menu_Url", "Url"))
            _Query.Selected(New TField("A", "Menu_Url_Busqueda", "UrlBusqueda"))
            _Query.Selected(New TField("A", "Menu_Imagen", "Imagen"))
            _Query.Selected(New TField("A", "Menu_Orden", "Orden"))
            ' The module filter sits on A itself, so rows of any other Modulo_Id are never
            ' returned and Modulo_Id in every record is 38.
            _Query.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
            _Query.From(New TFrom("Seg_Menu", "A", True))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    ' Padre, Posicion and Orden are copied as stored and the list is not sorted or
                    ' nested here, so building the menu tree from Padre and ordering by Orden is
                    ' left to the caller.
                    lista = _Query.Data.Rows.Cast(Of Object)().
                        Select(Function(A)
                                   Dim Regseg_Menu = New TRegSegMenuDash
                                   Regseg_Menu.Modulo_Id = A("ModuloId")
                                   Regseg_Menu.Menu_Id = A("Id")
                                   Regseg_Menu.Padre = A("Padre")
                                   Regseg_Menu.Posicion = A("Posicion")
                                   Regseg_Menu.Nombre = A("Nombre")
                                   Regseg_Menu.Nombre_Corto = A("NombreCorto")
                                   Regseg_Menu.Url = A("Url")
                                   Regseg_Menu.Url_Busqueda = A("UrlBusqueda")
                                   Regseg_Menu.Imagen = A("Imagen")
                                   Regseg_Menu.Orden = A("Orden")

                                   Return Regseg_Menu
                               End Function).ToList
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message()
            Return Nothing
        End Try
    End Function

End Class

#End Region
