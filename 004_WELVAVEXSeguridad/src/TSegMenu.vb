' Maintains a module's menu tree in Seg_Menu and the grants that link menus and menu options to
' roles and users. Insert, Modify, Remove and ListKey work on the shared _Cols record, keyed by
' Modulo_Id and Menu_Id. The List_* queries replace the inherited _Data with one result table for
' the caller to read. The grant editors expand a role into its descendants through the recursive
' Roles helper, delete the grants missing from the incoming DataTable and insert the rest inside
' one _Transaccion transaction. GenerarItemsMenu seeds menus and options from tables already
' placed in _Data, then grants them to role 1 and to users with that role.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.TTipoJoin
Imports WELVAVEX.AccesoDatos.TStandarQuery
Imports WELVAVEX.AccesoDatos.TExpresion
Imports WELVAVEX.Parametros.TParam
Imports WELVAVEX.MENSAJES.Metodos

Namespace WELVAVEX.Seguridad
''' <summary>
''' Table manager for Seg_Menu built on TManagerTable. Every statement is built on the connection of
''' the inherited _Transaccion, so statements issued between BeginTransaction and Commit belong to
''' that transaction. Failures are reported by a False result rather than by throwing. The text
''' usually goes to _MsgError and is logged through Save_Msg.
''' </summary>
Public Class TSegMenu
    Inherits TManagerTable

#Region "[Constructors]"
    ''' <summary>
    ''' The connection goes to the base class. The _Transaccion, _Data, _Eof and _MsgError members
    ''' and Clear, used throughout, are not declared in this class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
#Region "[Properties]"
    ''' <summary>
    ''' Current record. Insert, Modify, Remove, GetNext_Identity and the Existe* checks read their
    ''' keys and values from it. ListKey, ListKey_x_Opcion and Record_Load fill it, List resets it,
    ''' and GenerarItemsMenu overwrites it row by row. Because it is one shared instance, the values
    ''' set before one call may differ after another.
    ''' </summary>
    Private _Cols As New TRegSegMenu 'Esta variable debe crearse cada vez que se quiera usar
    ''' <summary>
    ''' Replacing the record through the setter changes the instance that every later call reads and
    ''' that Record_Load writes into.
    ''' </summary>
    Public Property Col() As TRegSegMenu
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegMenu)
            _Cols = value
        End Set
    End Property
#End Region

#Region "[Insert]"
    ''' <summary>
    ''' Writes _Cols as a new Seg_Menu row. Menu_Id is inserted exactly as held in _Cols, and this
    ''' method does not call GetNext_Identity, so the caller must fill the key first. Any rejection
    ''' by the database comes back as a False Execute, and its message is copied to _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Shares the connection of _Transaccion, so this insert joins a transaction if the
            ' caller opened one, as GenerarItemsMenu's callers might.
            Dim QInsert As New TInsert(_Transaccion.Conexion)
            'Columnas a insertar
            With QInsert
                'Tabla a actualizar
                .Table = "Seg_Menu"
                .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                .Into("Menu_Id", New TValue(_Cols.Menu_Id))
                .Into("Menu_Padre", New TValue(_Cols.Padre))
                .Into("Menu_Posicion", New TValue(_Cols.Posicion))
                .Into("Menu_Nombre", New TValue(_Cols.Nombre))
                .Into("Menu_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                .Into("Menu_Url", New TValue(_Cols.Url))
                .Into("Menu_Url_Busqueda", New TValue(_Cols.Url_Busqueda))
                .Into("Menu_Imagen", New TValue(_Cols.Imagen))
                .Into("Menu_Orden", New TValue(_Cols.Orden))
                ' The update timestamp always comes from the clock of the running process (Now),
                ' never from _Cols.
                .Into("Menu_Fec_Actualizacion", New TValue(Now))
                'Ejecuta el Insert
                If .Execute Then
                    Insert = True
                Else
                    ' On this path the message is both logged and kept in _MsgError. On the
                    ' exception path below it is only kept.
                    Save_Msg(Me, QInsert.MSG_Error, "Insert")
                    _MsgError = QInsert.MSG_Error
                    Insert = False
                End If
            End With
        Catch ex As Exception
            ' An exception here sets _MsgError without calling Save_Msg, unlike Modify and Remove.
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "[Modify]"
    ''' <summary>
    ''' Updates every non-key column of the row that matches _Cols.Modulo_Id and _Cols.Menu_Id and
    ''' refreshes its timestamp. The two key columns appear only in the WHERE, so this method cannot
    ''' move a menu to another module or id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim QUpdate As New TUpdate(_Transaccion.Conexion)
            With QUpdate
                .Table = "Seg_Menu"
                .SetValue("Menu_Padre", New TValue(_Cols.Padre))
                .SetValue("Menu_Posicion", New TValue(_Cols.Posicion))
                .SetValue("Menu_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Menu_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                .SetValue("Menu_Url", New TValue(_Cols.Url))
                .SetValue("Menu_Url_Busqueda", New TValue(_Cols.Url_Busqueda))
                .SetValue("Menu_Imagen", New TValue(_Cols.Imagen))
                .SetValue("Menu_Orden", New TValue(_Cols.Orden))
                .SetValue("Menu_Fec_Actualizacion", New TValue(Now))
                ' Both key conditions are needed. With only one of them, the update would rewrite
                ' every menu that shares the other key value.
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            End With
            If QUpdate.Execute() Then
                Return True
            Else
                Save_Msg(Me, QUpdate.MSG_Error, "Modify")
                _MsgError = QUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "[Remove]"
    ''' <summary>
    ''' Deletes only the Seg_Menu row for the key in _Cols. Grant rows in Seg_Menu_x_Rol,
    ''' Seg_Menu_x_Usuario and the option tables are not touched here; Delete_Menu_x_Rol handles
    ''' grants separately.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Seg_Menu"
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            End With
            If QDelete.Execute() Then
                Return True
            Else
                Save_Msg(Me, QDelete.MSG_Error, "Remove")
                _MsgError = QDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "[ListKey]"
    ''' <summary>
    ''' Loads one menu into _Cols together with the Opcion_Url and Opcion_Validar of its option 1 in
    ''' Seg_Menu_Opciones. Because the join is inner, a menu that has no Opcion_Id 1 is reported as
    ''' "No hay datos" even when its Seg_Menu row exists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' Alias B is the option table. Opcion_Id is fixed to the literal 1 in the join
            ' condition, so other options of the menu never join.
            Dim QJoin As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones", "B")
            QJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            QJoin.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
            QJoin.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(1))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Modulo_Id"))
                .Selected(New TField("A", "Menu_Id"))
                .Selected(New TField("A", "Menu_Padre"))
                .Selected(New TField("A", "Menu_Posicion"))
                .Selected(New TField("A", "Menu_Nombre"))
                .Selected(New TField("A", "Menu_Nombre_Corto"))
                .Selected(New TField("A", "Menu_Url"))
                .Selected(New TField("A", "Menu_Url_Busqueda"))
                .Selected(New TField("A", "Menu_Imagen"))
                .Selected(New TField("A", "Menu_Orden"))

                ' 1=1 ----------------
                .Selected(New TField("B", "Opcion_Url"))
                .Selected(New TField("B", "Opcion_Validar"))

                ' Seg_Menu takes alias A because the join conditions built above compare B's keys
                ' against A's columns.
                .From(New TFrom("Seg_Menu", "A", True))
                .From(QJoin)
                ' The filter values come from _Cols, so Modulo_Id and Menu_Id must be set before
                ' the call.
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))

                ' Clear empties _Data before the new table is added. This makes the result table
                ' 0, the table Record_Load reads. If several rows match, only row 0 reaches _Cols.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' An empty result counts as failure here, unlike List. _Eof and the
                        ' message tell the caller why, and _Cols is reinitialised, so no stale
                        ' values remain.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' A failed Open leaves _Eof and _Cols as they were before the call.
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "[List]"
    ''' <summary>
    ''' Fills _Data with the Seg_Menu rows matching the key held in _Cols, without the option join
    ''' and without loading any row into _Cols. The filter values are read from _Cols. An empty
    ''' result still returns True, with _Eof set.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Modulo_Id"))
                .Selected(New TField("A", "Menu_Id"))
                .Selected(New TField("A", "Menu_Padre"))
                .Selected(New TField("A", "Menu_Posicion"))
                .Selected(New TField("A", "Menu_Nombre"))
                .Selected(New TField("A", "Menu_Nombre_Corto"))
                .Selected(New TField("A", "Menu_Url"))
                .Selected(New TField("A", "Menu_Url_Busqueda"))
                .Selected(New TField("A", "Menu_Imagen"))
                .Selected(New TField("A", "Menu_Orden"))

                .From(New TFrom("Seg_Menu", "A", True))
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))

                If .Open Then
                    ' _Eof follows the row count: 0 rows gives True and 1 row gives False. The
                    ' caller separates "nothing found" from failure by this flag, not by the
                    ' return value.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Initialize runs after the query has already used the keys. No row is copied
                    ' into _Cols, so callers read the result from _Data.
                    _Cols.Initialize()

                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the menus of module pModulo_Id held by role pRol_Id. The columns are renamed Id,
    ''' Padre, Nombre, Imagen and Url, and an EsFavorito flag is added. Seg_Menu_Favoritos is
    ''' left-joined on Modulo_Id and Menu_Id only.
    ''' </summary>
    Public Function List_ConFavoritos(ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            ' ISNULL turns a missing left-join match into 0, and the added WHEN maps 0 to 0. The
            ' value 1 given to the constructor is what a matched menu gets. For example, menu 7
            ' with a favourites row yields EsFavorito 1, and menu 8 with none yields 0.
            Dim QCase As New TCase(New TIsNull(New TField("C", "Menu_Id"), New TValue(0)),
                                   New TValue(1), "EsFavorito")
            QCase.AddWhen(New TValue(0), New TValue(0))

            Dim QJoinRolXMenuFavoritos As New TJoin(TTipoJoin.Left, "Seg_Menu_Favoritos", "C")
            QJoinRolXMenuFavoritos.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
            QJoinRolXMenuFavoritos.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                ' Id is taken from B rather than A. The WHERE below makes B.Menu_Id equal
                ' A.Menu_Id, so both give the same value.
                .Selected(New TField("B", "Menu_Id", "Id"))
                .Selected(New TField("A", "Menu_Padre", "Padre"))
                .Selected(New TField("A", "Menu_Nombre", "Nombre"))
                .Selected(New TField("A", "Menu_Imagen", "Imagen"))
                .Selected(New TField("A", "Menu_Url", "Url"))
                .Selected(QCase)

                .From(New TFrom("Seg_Menu", "A", True))
                .From(New TFrom("Seg_Menu_x_Rol", "B", True))
                .From(QJoinRolXMenuFavoritos)

                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                ' A is filtered by module and B by role. These two equalities turn the
                ' comma-listed Seg_Menu and Seg_Menu_x_Rol sources into an inner join on module
                ' and menu, so menus the role lacks are not listed.
                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                ' Ordering by parent and then Menu_Orden places siblings next to each other in
                ' their display order.
                .OrdenBy("A", "Menu_Padre")
                .OrdenBy("A", "Menu_Orden")

                If .Open Then
                    Clear()
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    ' A failed Open is logged, but _MsgError is left unchanged. Only the exception
                    ' path sets it.
                    Save_Msg(Me, .MSG_Error, "List_ConFavoritos")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the menus of a module with a TienePermiso flag that shows whether role pRol_Id holds
    ''' each one. With pRol_Padre 0, every menu of the module is listed. With a parent role, the
    ''' list is narrowed to the menus the parent holds in Seg_Menu_x_Rol.
    ''' </summary>
    Public Function List_ConPermisos_x_Rol(ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim pTablaPermiso As String = ""
            Dim pTablaMenu As String = ""

            ' The aliases shift because Seg_Menu_x_Rol is used twice when there is a parent. With
            ' pRol_Padre 0, the permission alias B is joined against menu alias A. With pRol_Padre
            ' 4, B becomes role 4's grant rows (listed in FROM) and C holds the child's
            ' left-joined grants, matched through B.
            If pRol_Padre = 0 Then
                pTablaPermiso = "B"
                pTablaMenu = "A"
            Else
                pTablaPermiso = "C"
                pTablaMenu = "B"
            End If

            Dim QCase As New TCase(New TIsNull(New TField(pTablaPermiso, "Rol_Id"), New TValue(0)),
                                   New TValue(1), "TienePermiso")
            QCase.AddWhen(New TValue(0), New TValue(0))

            ' Rol_Id = pRol_Id sits in the join condition, not in the WHERE. Menus the role lacks
            ' therefore still appear, with a null permission row and a flag of 0, instead of being
            ' dropped.
            Dim QJoinRolXMenu As New TJoin(TTipoJoin.Left, "Seg_Menu_x_Rol", pTablaPermiso)
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Modulo_Id"), OperadoresFiltros.Igual, New TField(pTablaMenu, "Modulo_Id"))
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Menu_Id"), OperadoresFiltros.Igual, New TField(pTablaMenu, "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Menu_Id", "Id"))
                .Selected(New TField("A", "Menu_Padre", "Padre"))
                .Selected(New TField("A", "Menu_Nombre_Corto", "Nombre"))
                .Selected(New TField("A", "Menu_Imagen", "Imagen"))
                .Selected(QCase)

                .From(New TFrom("Seg_Menu", "A", True))
                ' Added only for a positive parent id, together with the three WHERE conditions
                ' below that tie B to A and to the parent role.
                If pRol_Padre > 0 Then .From(New TFrom("Seg_Menu_x_Rol", "B", True))

                .From(QJoinRolXMenu)

                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                If pRol_Padre > 0 Then
                    .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                    .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                    .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Padre))
                End If

                ' Same ordering as the other tree lists: grouped by parent, then by Menu_Orden.
                .OrdenBy("A", "Menu_Padre")
                .OrdenBy("A", "Menu_Orden")
                If .Open Then
                    Clear()
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List_ConPermisos_x_Rol")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same query shape and alias switching as List_ConPermisos_x_Rol. Here the flag comes from
    ''' Seg_Menu_Opciones_x_Rol, joined on role, module and menu only. A menu for which the role
    ''' holds several option grants therefore appears once per grant, each row flagged 1. The parent
    ''' filter still uses the menu-level grants in Seg_Menu_x_Rol.
    ''' </summary>
    Public Function List_ConPermisos_x_Rol_Opciones(ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim pTablaPermiso As String = ""
            Dim pTablaMenu As String = ""

            If pRol_Padre = 0 Then
                pTablaPermiso = "B"
                pTablaMenu = "A"
            Else
                pTablaPermiso = "C"
                pTablaMenu = "B"
            End If

            Dim QCase As New TCase(New TIsNull(New TField("" + pTablaPermiso, "Rol_Id"), New TValue(0)),
                                   New TValue(1), "TienePermiso")
            QCase.AddWhen(New TValue(0), New TValue(0))

            ' Opcion_Id is not part of the join, so every option row of the role for the menu
            ' matches.
            Dim QJoinRolXMenu As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Rol", pTablaPermiso)
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Modulo_Id"), OperadoresFiltros.Igual, New TField(pTablaMenu, "Modulo_Id"))
            QJoinRolXMenu.Where(New TField(pTablaPermiso, "Menu_Id"), OperadoresFiltros.Igual, New TField(pTablaMenu, "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Menu_Id", "Id"))
                .Selected(New TField("A", "Menu_Padre", "Padre"))
                .Selected(New TField("A", "Menu_Nombre_Corto", "Nombre"))
                .Selected(New TField("A", "Menu_Imagen", "Imagen"))
                .Selected(QCase)

                .From(New TFrom("Seg_Menu", "A", True))
                If pRol_Padre > 0 Then .From(New TFrom("Seg_Menu_x_Rol", "B", True))
                .From(QJoinRolXMenu)

                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))

                If pRol_Padre > 0 Then
                    .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                    .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                    .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Padre))
                End If

                .OrdenBy("A", "Menu_Padre")
                .OrdenBy("A", "Menu_Orden")
                If .Open Then
                    Clear()
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List_ConPermisos_x_Rol")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the menus granted to role pRol_Id in the module. TienePermiso marks those that user
    ''' pUsuario_Id also holds in Seg_Menu_x_Usuario. B is listed in FROM and filtered to pRol_Id,
    ''' so menus the role lacks are not listed at all.
    ''' </summary>
    Public Function List_ConPermisos_x_Usuario(ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim QCase As New TCase(New TIsNull(New TField("C", "Usuario_Id"), New TValue(0)),
                                   New TValue(1), "TienePermiso")
            QCase.AddWhen(New TValue(0), New TValue(0))

            ' The user filter sits in the join, so menus without a user grant survive with flag 0.
            ' Matching C.Rol_Id to B.Rol_Id means a grant the user holds under another role does
            ' not set the flag.
            Dim QJoinRolXUsuarioXMenu As New TJoin(TTipoJoin.Left, "Seg_Menu_x_Usuario", "C")
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Menu_Id", "Id"))
                .Selected(New TField("A", "Menu_Padre", "Padre"))
                .Selected(New TField("A", "Menu_Nombre_Corto", "Nombre"))
                .Selected(New TField("A", "Menu_Imagen", "Imagen"))
                .Selected(QCase)

                .From(New TFrom("Seg_Menu", "A", True))
                .From(New TFrom("Seg_Menu_x_Rol", "B", True))
                .From(QJoinRolXUsuarioXMenu)

                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                .OrdenBy("A", "Menu_Padre")
                .OrdenBy("A", "Menu_Orden")
                If .Open Then
                    Clear()
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List_ConPermisos_x_Usuario")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every menu of the module granted to any role. TienePermiso is 1 where pUsuario_Id
    ''' belongs, through Seg_Usuario_x_Rol, to a role that holds the menu. No role column is
    ''' selected, so DISTINCT merges rows that differ only by granting role. For example, menu 5
    ''' granted to roles 2 and 3, neither held by the user, yields a single row flagged 0.
    ''' </summary>
    Public Function List_ConPermisos_x_Usuario_Sin_Rol(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim QCase As New TCase(New TIsNull(New TField("C", "Usuario_Id"), New TValue(0)),
                                   New TValue(1), "TienePermiso")
            QCase.AddWhen(New TValue(0), New TValue(0))

            ' The user-role link is matched to B's role, so the flag depends on role membership,
            ' not on per-user menu grants.
            Dim QJoinRolXUsuarioXMenu As New TJoin(TTipoJoin.Left, "Seg_Usuario_x_Rol", "C")
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Distinct = True
                .Selected(New TField("A", "Menu_Id", "Id"))
                .Selected(New TField("A", "Menu_Padre", "Padre"))
                .Selected(New TField("A", "Menu_Nombre_Corto", "Nombre"))
                .Selected(New TField("A", "Menu_Imagen", "Imagen"))
                ' Menu_Orden is selected here, unlike in the sibling methods. With DISTINCT, ORDER
                ' BY columns generally must appear in the select list.
                .Selected(New TField("A", "Menu_Orden", "Menu_Orden"))
                .Selected(QCase)

                .From(New TFrom("Seg_Menu", "A", True))
                .From(New TFrom("Seg_Menu_x_Rol", "B", True))
                .From(QJoinRolXUsuarioXMenu)

                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))

                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                .OrdenBy("A", "Menu_Padre")
                .OrdenBy("A", "Menu_Orden")
                If .Open Then
                    Clear()
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List_ConPermisos_x_Usuario")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the users whose roles hold a menu of the module and returns user id, user name and
    ''' role name. Unlike the List_* methods, it adds its table to the inherited Data without
    ''' calling Clear first. It returns False both on an empty result and on a query failure, and
    ''' sets _MsgError only for the failure.
    ''' </summary>
    Public Function Seg_Lista_Menu_Usuarios(ByVal pModulo_Id As Integer, ByVal pMenu_Id As String) As Boolean
        Dim pTable As DataTable
        pTable = New DataTable

        Try
            ' The chain is user, user-role link, role, role grant, menu, all with inner joins. A
            ' user therefore appears once per role that holds the menu, and a grant whose menu is
            ' missing from Seg_Menu drops out.
            Dim QJoinUsuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario_x_Rol", "B")
            QJoinUsuario.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

            Dim QJoinRol As New TJoin(TTipoJoin.Inner, "Seg_Rol", "C")
            QJoinRol.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("C", "Rol_Id"))

            Dim QJoinPermiso As New TJoin(TTipoJoin.Inner, "Seg_Menu_x_Rol", "D")
            QJoinPermiso.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("D", "Rol_Id"))

            Dim QJoinMenu As New TJoin(TTipoJoin.Inner, "Seg_Menu", "E")
            QJoinMenu.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("E", "Modulo_Id"))
            QJoinMenu.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("E", "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Usuario_id"))
                .Selected(New TField("A", "Usuario_Nombre"))
                .Selected(New TField("C", "Rol_Nombre"))

                .From(New TFrom("Seg_Usuario", "A", True))
                .From(QJoinUsuario)
                .From(QJoinRol)
                .From(QJoinPermiso)
                .From(QJoinMenu)
                .Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                ' pMenu_Id arrives as a string and is wrapped in TConjunto instead of TValue,
                ' unlike the integer module filter above.
                .Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TConjunto(pMenu_Id))

                If .Open Then
                    If .Data.Rows.Count > 0 Then
                        MyBase.Data.Tables.Add(.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Seg_Lista_Menu_Usuarios")
                    _MsgError = .MSG_Error
                    Return False

                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the menu grants of a role and of all its descendant roles with the set in pDatos.
    ''' The first row of pDatos supplies Rol_Id and Modulo_Id. Each listed role loses its role-level
    ''' and user-level grants for menus absent from pDatos. The pDatos rows are then inserted under
    ''' the Rol_Id each row carries. After the commit, the inheritance stored procedure runs.
    ''' </summary>
    Public Function Insert_Menu_x_Rol(ByVal pDatos As System.Data.DataTable) As Boolean
        Try
            Dim pResultados As Boolean
            Dim pHijos As String
            ' Reading Rows.Item(0) means an empty pDatos throws, and the Catch turns that into
            ' False.
            Dim pRowDatos As DataRow = pDatos.Rows.Item(0)
            ' pHijos starts as the role itself, and Roles appends the descendants through its
            ' ByRef argument. For example, role 5 with children 7 and 9, where 7 has child 12,
            ' becomes "5,7,12,9".
            pHijos = pRowDatos("Rol_Id").ToString
            pResultados = Roles(pHijos, CInt(pRowDatos("Rol_Id")))

            ' The transaction starts only after the role tree has been read, so the Roles lookups
            ' run outside it.
            _Transaccion.BeginTransaction()

            Dim resultArray() As String = pHijos.Split(","c)
            Dim pRol As String

            ' Every role in the list is compared against the same pDatos, by Menu_Id alone. A
            ' descendant therefore keeps only the menus that are in the new set.
            For Each pRol In resultArray
                If Not Borrar_Menu_x_Rol(CInt(pRowDatos("Modulo_Id")), CInt(pRol), pDatos) Then
                    ' Throwing sends control to the Catch, which rolls back the deletes already
                    ' done for earlier roles. MSG_Error carries the failing helper's message into
                    ' the exception.
                    Throw New Exception(MSG_Error)
                End If
            Next

            'Insertar los nuevos permisos
            If Not Insertar_Menu_x_Rol(pDatos) Then
                Throw New Exception(MSG_Error)
            End If

            _Transaccion.Commit()

            'Hereda todos los permisos al rol (Si es que tiene hijos)
            If Verificar_Herencia_Menu_x_Rol(CInt(pRowDatos("Rol_Id"))) = False Then
                ' The grants are already committed at this point, so an inheritance failure
                ' returns False but leaves the new grants in place.
                _MsgError = "Problemas al heredar los permisos"
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces one user's menu grants in one module with the rows of pDatos.
    ''' Limpiar_Menu_x_Usuario deletes the existing grants, then Insertar_Menu_x_Usuario adds each
    ''' row. Both steps share one transaction, so a failed insert also restores the deleted grants.
    ''' </summary>
    Public Function Insert_Menu_x_Usuario(ByVal pDatos As System.Data.DataTable) As Boolean
        Try
            'Para hacer insert se necesita la transacción comenzada
            _Transaccion.BeginTransaction()

            ' Primero limpia la tabla para liberar los permisos
            ' Segundo entra con el arreglo y los va agregando... 
            Dim pRowDatos As DataRow = pDatos.Rows.Item(0)

            ' Deleting first makes the result an exact replacement. Without it, grants missing
            ' from pDatos would stay in place.
            If Not Limpiar_Menu_x_Usuario(pDatos) Then
                Throw New Exception(MSG_Error)
            End If

            If Not Insertar_Menu_x_Usuario(pDatos) Then
                Throw New Exception(MSG_Error)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the result directly instead of storing it in _Data. It finds the module's menus
    ''' whose Menu_Nombre matches pMenu_Nombre under the Parecido operator, with the user's per-user
    ''' grants left-joined. When the query fails, finds nothing or throws, the result is the new
    ''' empty DataTable. Only the exception path also sets _MsgError.
    ''' </summary>
    Public Function List_ConPermisos_x_Nombre(ByVal pModulo_Id As Integer, pMenu_Nombre As String, pUsuario_Id As Integer) As DataTable

        Dim pTable As DataTable
        pTable = New DataTable
        Try
            ' User, module and menu are all join conditions, so menus without a grant for
            ' pUsuario_Id keep a row with null C columns until the WHERE below filters on C.
            Dim QJoinRolXUsuarioXMenu As New TJoin(TTipoJoin.Left, "Seg_Menu_x_Usuario", "C")
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            QJoinRolXUsuarioXMenu.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Modulo_Id"))
                .Selected(New TField("A", "Menu_Id"))
                .Selected(New TField("A", "Menu_Nombre"))
                .Selected(New TField("A", "Menu_Url"))

                .From(New TFrom("Seg_Menu", "A", True))
                .From(QJoinRolXUsuarioXMenu)
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                .Where(New TField("A", "Menu_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pMenu_Nombre))
                .Where(New TField("C", "Usuario_Id"), 10)
                .OrdenBy("A", "Menu_Orden")

                If .Open Then
                    If .Data.Rows.Count > 0 Then
                        pTable = .Data
                    End If
                End If

            End With
            Return pTable
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pTable
        End Try
    End Function
    ''' <summary>
    ''' Seeds Seg_Menu and Seg_Menu_Opciones from the tables named "Menu" and "Opciones" that must
    ''' already be in _Data. Only rows whose keys do not yet exist are inserted. The module's menus
    ''' and options are then granted to role 1 and its users. No transaction is opened here, so rows
    ''' inserted before a failure stay.
    ''' </summary>
    Public Function GenerarItemsMenu() As Boolean
        Try
            Dim pRow As DataRow = Nothing
            ' Each row is copied into the shared _Cols because Insert and ExisteMenu read from it.
            ' After the loop, _Cols holds the last row. Its Modulo_Id is the one that AsociarMenu,
            ' ExisteMenuOpcion and AsociarMenuOpcion use.
            For Each pRow In _Data.Tables("Menu").Rows
                _Cols.Modulo_Id = pRow("Modulo_Id")
                _Cols.Menu_Id = pRow("Menu_Id")
                _Cols.Padre = pRow("Menu_Padre")
                _Cols.Posicion = pRow("Menu_Posicion")
                _Cols.Nombre = pRow("Menu_Nombre")
                _Cols.Nombre_Corto = pRow("Menu_Nombre_Corto")
                _Cols.Url = pRow("Menu_Url")
                _Cols.Url_Busqueda = pRow("Menu_Url_Busqueda")
                _Cols.Imagen = pRow("Menu_Imagen")
                _Cols.Orden = pRow("Menu_Orden")

                ' Existing menus are skipped, not updated, so a rerun with changed names or URLs
                ' keeps the stored values.
                If Not ExisteMenu() Then
                    If Not Insert() Then
                        _MsgError = "Problemas al insertar el menu"
                        Return False
                    End If
                End If
            Next
            'Asocia el nuevo menú a los roles y usuarios del SA
            AsociarMenu()

            Dim DMenuOpciones As TSegMenuOpciones = Nothing
            For Each pRow In _Data.Tables("Opciones").Rows
                ' A new TSegMenuOpciones on the same connection is created per row, so each option
                ' insert starts from a newly constructed Col record.
                DMenuOpciones = New TSegMenuOpciones(_Transaccion.Conexion)
                With DMenuOpciones.Col
                    .Modulo_Id = pRow("Modulo_Id")
                    .Menu_Id = pRow("Menu_Id")
                    .Opcion_Id = pRow("Opcion_Id")
                    .Nombre = pRow("Opcion_Nombre")
                    .Url = pRow("Opcion_Url")
                    .Imagen = pRow("Opcion_Imagen")
                    .Validar = pRow("Opcion_Validar")
                End With

                ' The existence check combines _Cols.Modulo_Id, taken from the last menu row, with
                ' this row's menu and option ids. The row's own Modulo_Id is not used.
                If Not ExisteMenuOpcion(pRow("Menu_Id"), pRow("Opcion_Id")) Then
                    ' An insert failure stops the loop. Options already inserted stay, and
                    ' AsociarMenuOpcion is not reached.
                    If Not DMenuOpciones.Insert Then
                        _MsgError = "Problemas al insertar la opción"
                        Return False
                    End If
                End If
            Next
            'Asocia la nueva opción del menú a los roles y usuarios del SA
            AsociarMenuOpcion()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Opcion_Validar for each listed option inside one transaction. A Was_Checked value
    ''' that CBool reads as True becomes 0, and one read as False becomes 1, so "True" gives 0 and
    ''' "False" gives 1. The update targets Seg_Menu_Opciones rows keyed by module, menu and option,
    ''' with no user column involved.
    ''' </summary>
    Public Function Set_Nuevo_Permiso_x_Usuario(ByVal pDatos As System.Data.DataTable) As Boolean
        Try
            _Transaccion.BeginTransaction()
            For Each drPermiso As DataRow In pDatos.Rows
                Dim nValor As Integer = 0
                ' ToString turns DBNull into an empty string, which CBool cannot convert. A
                ' missing Was_Checked therefore throws, and the Catch rolls back every update made
                ' so far.
                If Not CBool(drPermiso("Was_Checked").ToString) Then
                    nValor = 1
                End If

                Dim pUqPermiso As New TUpdate(_Transaccion.Conexion)
                With pUqPermiso
                    .Table = "Seg_Menu_Opciones"
                    .SetValue("Opcion_Validar", New TValue(nValor))
                    .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(drPermiso("Modulo_Id")))
                    .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(drPermiso("Menu_Id")))
                    .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(drPermiso("Opcion_Id")))

                    If Not .Execute Then
                        ' A failed update rolls back and returns False without setting _MsgError.
                        _Transaccion.RollBack()
                        Return False
                    End If
                End With
            Next
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every menu grant in the module for the role and all its descendants, user-level
    ''' grants first and role-level grants second. All of it is one unit: any failure throws, and
    ''' the Catch rolls back, logs and returns False.
    ''' </summary>
    Public Function Delete_Menu_x_Rol(pRol_Id As Integer, pModulo_Id As Integer) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim pHijos As String
            ' pHijos starts as the role's own id, so that role is processed along with the
            ' descendants Roles appends.
            pHijos = pRol_Id.ToString
            Dim pResultados As Boolean
            pResultados = Roles(pHijos, pRol_Id)
            _Transaccion.BeginTransaction()
            Dim resultArray() As String = pHijos.Split(","c)
            ' pRol is inferred as a String from resultArray and converted with CInt for each
            ' helper call.
            For Each pRol In resultArray
                If Borrar_Menu_x_Usuario_Admin(pModulo_Id, CInt(pRol)) = False Then
                    Throw New Exception(MSG_Error)
                End If
                If Borrar_Menu_x_Rol_Admin(pModulo_Id, CInt(pRol)) = False Then
                    Throw New Exception(MSG_Error)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Delete_Menu_x_Rol")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as ListKey, except the joined option is pOpcion_Id instead of 1. The menu key still
    ''' comes from _Cols, so Modulo_Id and Menu_Id must be set before the call.
    ''' </summary>
    Public Function ListKey_x_Opcion(pOpcion_Id As Integer) As Boolean
        Try
            Dim QJoin As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones", "B")
            QJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            QJoin.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
            QJoin.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))

            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Modulo_Id"))
                .Selected(New TField("A", "Menu_Id"))
                .Selected(New TField("A", "Menu_Padre"))
                .Selected(New TField("A", "Menu_Posicion"))
                .Selected(New TField("A", "Menu_Nombre"))
                .Selected(New TField("A", "Menu_Nombre_Corto"))
                .Selected(New TField("A", "Menu_Url"))
                .Selected(New TField("A", "Menu_Url_Busqueda"))
                .Selected(New TField("A", "Menu_Imagen"))
                .Selected(New TField("A", "Menu_Orden"))

                ' 1=1 ----------------
                .Selected(New TField("B", "Opcion_Url"))
                .Selected(New TField("B", "Opcion_Validar"))

                .From(New TFrom("Seg_Menu", "A", True))
                .From(QJoin)
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey_x_Opcion")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "[Funciones Privadas]"
    ''' <summary>
    ''' Copies row 0 of table 0 in _Data into _Cols, replacing DBNull with 0 or an empty string. It
    ''' also reads Opcion_Url and Opcion_Validar, which only ListKey and ListKey_x_Opcion select in
    ''' this class. Reading a column the table lacks makes DataRow.Item throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = IIf(Not IsDBNull(.Item("Modulo_Id")), .Item("Modulo_Id"), 0)
            _Cols.Menu_Id = IIf(Not IsDBNull(.Item("Menu_Id")), .Item("Menu_Id"), 0)
            _Cols.Padre = IIf(Not IsDBNull(.Item("Menu_Padre")), .Item("Menu_Padre"), 0)
            _Cols.Posicion = IIf(Not IsDBNull(.Item("Menu_Posicion")), .Item("Menu_Posicion"), 0)
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Menu_Nombre")), .Item("Menu_Nombre"), "")
            _Cols.Nombre_Corto = IIf(Not IsDBNull(.Item("Menu_Nombre_Corto")), .Item("Menu_Nombre_Corto"), "")
            _Cols.Url = IIf(Not IsDBNull(.Item("Menu_Url")), .Item("Menu_Url"), "")
            _Cols.Url_Busqueda = IIf(Not IsDBNull(.Item("Menu_Url_Busqueda")), .Item("Menu_Url_Busqueda"), "")
            _Cols.Imagen = IIf(Not IsDBNull(.Item("Menu_Imagen")), .Item("Menu_Imagen"), "")
            _Cols.Orden = IIf(Not IsDBNull(.Item("Menu_Orden")), .Item("Menu_Orden"), "")

            ' 1-1 ------------
            _Cols.Url_Detalle = IIf(Not IsDBNull(.Item("Opcion_Url")), .Item("Opcion_Url"), "")
            _Cols.Validar_Detalle = IIf(Not IsDBNull(.Item("Opcion_Validar")), .Item("Opcion_Validar"), 0)
        End With
    End Sub

    ''' <summary>
    ''' Computes the next Menu_Id within the module held in _Cols as MAX(Menu_Id) + 1. For example,
    ''' existing ids 3, 9 and 14 give 15. An empty module, where MAX is NULL, gives 1, and a failed
    ''' query also gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim QMax As New TQuery(_Transaccion.Conexion)
        With QMax
            .Selected(New TMax(New TField("A", "Menu_Id"), "Maximo"))
            .From(New TFrom("Seg_Menu", "A", True))
            .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function

    ''' <summary>
    ''' For each menu of the module in _Cols that has no grant for role 1, inserts that grant. It
    ''' then adds a matching Seg_Menu_x_Usuario row for each user whose Seg_Usuario.Rol_Id is 1,
    ''' unless one exists. Users are added only when the role grant is new in this call. Errors are
    ''' logged through Save_Msg and not returned.
    ''' </summary>
    Private Sub AsociarMenu()
        Dim QMenu As TQuery
        Dim RowMenu As DataRow
        Dim Insert As TInsert

        Try
            QMenu = New TQuery(_Transaccion.Conexion)
            QMenu.Selected(New TField("Menu_Id"))
            QMenu.From(New TFrom("Seg_Menu", True))
            QMenu.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            If QMenu.Open Then
                If QMenu.RowCount > 0 Then
                    ' One TInsert is reused for both tables. Clear is called before each reuse so
                    ' the columns of one statement do not carry into the next.
                    Insert = New TInsert(_Transaccion.Conexion)
                    For Each RowMenu In QMenu.Data.Rows
                        If Not ExisteMenuXRol(RowMenu("Menu_Id"), 1) Then
                            Insert.Clear()
                            With Insert
                                .Table = "Seg_Menu_x_Rol"
                                .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                                .Into("Menu_Id", New TValue(RowMenu("Menu_Id")))
                                .Into("Rol_Id", New TValue(1))
                                .Into("MxR_Fec_Actualizacion", New TValue(Now))
                                If .Execute Then
                                    ' The list of users with Rol_Id 1 is queried again for each
                                    ' newly granted menu. The query does not depend on the menu,
                                    ' so each run gives the same list.
                                    Dim QClientesSA As New TQuery(_Transaccion.Conexion)
                                    QClientesSA.Selected(New TField("Usuario_Id"))
                                    QClientesSA.From(New TFrom("Seg_Usuario", True))
                                    QClientesSA.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(1))
                                    If QClientesSA.Open Then
                                        If QClientesSA.RowCount > 0 Then
                                            For Each RowCliSA As DataRow In QClientesSA.Data.Rows
                                                ' The user rows are stored with Rol_Id 1, matching
                                                ' the role grant just inserted.
                                                If Not ExisteMenuXUsuario(RowMenu("Menu_Id"), 1, RowCliSA("Usuario_Id")) Then
                                                    Insert.Clear()
                                                    With Insert
                                                        .Table = "Seg_Menu_x_Usuario"
                                                        .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                                                        .Into("Menu_Id", New TValue(RowMenu("Menu_Id")))
                                                        .Into("Rol_Id", New TValue(1))
                                                        .Into("Usuario_Id", New TValue(RowCliSA("Usuario_Id")))
                                                        .Into("MxU_Fec_Actualizacion", New TValue(Now))
                                                        If Not .Execute Then
                                                            Save_Msg(Me, Insert.MSG_Error, "AsociarMenu")
                                                        End If
                                                    End With
                                                End If
                                            Next
                                        End If
                                    Else
                                        Save_Msg(Me, QClientesSA.MSG_Error, "AsociarMenu")
                                    End If
                                Else
                                    Save_Msg(Me, Insert.MSG_Error, "AsociarMenu")
                                End If
                            End With
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as AsociarMenu, for options. Each option of the module is granted to role 1 in
    ''' Seg_Menu_Opciones_x_Rol. When that grant is new, the option is also granted in
    ''' Seg_Menu_Opciones_x_Usuario to every user whose Seg_Usuario.Rol_Id is 1, skipping existing
    ''' rows. The user-level option rows carry no Rol_Id column.
    ''' </summary>
    Private Sub AsociarMenuOpcion()
        Dim QMenu As TQuery
        Dim RowMenu As DataRow
        Dim Insert As TInsert

        Try
            QMenu = New TQuery(_Transaccion.Conexion)
            QMenu.Selected(New TField("Menu_Id"))
            QMenu.Selected(New TField("Opcion_Id"))
            QMenu.From(New TFrom("Seg_Menu_Opciones", True))
            QMenu.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            If QMenu.Open Then
                If QMenu.RowCount > 0 Then
                    Insert = New TInsert(_Transaccion.Conexion)
                    For Each RowMenu In QMenu.Data.Rows
                        ' Existence is checked per menu and option pair, so options of one menu
                        ' are granted independently of each other.
                        If Not ExisteMenuOpcionXRol(RowMenu("Menu_Id"), RowMenu("Opcion_Id"), 1) Then
                            Insert.Clear()
                            With Insert
                                .Table = "Seg_Menu_Opciones_x_Rol"
                                .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                                .Into("Menu_Id", New TValue(RowMenu("Menu_Id")))
                                .Into("Opcion_Id", New TValue(RowMenu("Opcion_Id")))
                                .Into("Rol_Id", New TValue(1))
                                .Into("MOxR_Fec_Actualizacion", New TValue(Now))
                                If .Execute Then
                                    Dim QClientesSA As New TQuery(_Transaccion.Conexion)
                                    QClientesSA.Selected(New TField("Usuario_Id"))
                                    QClientesSA.From(New TFrom("Seg_Usuario", True))
                                    QClientesSA.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(1))
                                    If QClientesSA.Open Then
                                        If QClientesSA.RowCount > 0 Then
                                            For Each RowCliSA As DataRow In QClientesSA.Data.Rows
                                                If Not ExisteMenuOpcionXUsuario(RowMenu("Menu_Id"), RowMenu("Opcion_Id"), RowCliSA("Usuario_Id")) Then
                                                    Insert.Clear()
                                                    With Insert
                                                        .Table = "Seg_Menu_Opciones_x_Usuario"
                                                        .Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                                                        .Into("Menu_Id", New TValue(RowMenu("Menu_Id")))
                                                        .Into("Opcion_Id", New TValue(RowMenu("Opcion_Id")))
                                                        .Into("Usuario_Id", New TValue(RowCliSA("Usuario_Id")))
                                                        .Into("Opcion_Fec_Actualizacion", New TValue(Now))
                                                        If Not .Execute Then
                                                            Save_Msg(Me, Insert.MSG_Error, "AsociarMenuOpcion")
                                                        End If
                                                    End With
                                                End If
                                            Next
                                        End If
                                    Else
                                        Save_Msg(Me, QClientesSA.MSG_Error, "AsociarMenuOpcion")
                                    End If
                                Else
                                    Save_Msg(Me, Insert.MSG_Error, "AsociarMenu")
                                End If
                            End With
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when Seg_Menu already holds the key in _Cols. A failed query or an exception is
    ''' logged and returns False, the same as "not found", so GenerarItemsMenu then attempts the
    ''' insert.
    ''' </summary>
    Private Function ExisteMenu() As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Menu_Id"))
                .From(New TFrom("Seg_Menu", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))

                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenu")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Option existence uses the module in _Cols plus the given menu and option. Failures are
    ''' handled the same way as in ExisteMenu.
    ''' </summary>
    Private Function ExisteMenuOpcion(ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Menu_Id"))
                .From(New TFrom("Seg_Menu_Opciones", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenuOpcion")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a role grant within the module held in _Cols. ExisteMenuXRol_Modulo does the same
    ''' check with the module passed in.
    ''' </summary>
    Private Function ExisteMenuXRol(ByVal pMenu_Id As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Menu_Id"))
                .From(New TFrom("Seg_Menu_x_Rol", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenuXRol")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a module, menu, role and user grant in Seg_Menu_x_Usuario. AsociarMenu calls it with
    ''' role 1.
    ''' </summary>
    Private Function ExisteMenuXUsuario(ByVal pMenu_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Menu_Id"))
                .From(New TFrom("Seg_Menu_x_Usuario", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenuXUsuario")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks an option grant for a role within the module in _Cols. AsociarMenuOpcion calls it
    ''' with role 1.
    ''' </summary>
    Private Function ExisteMenuOpcionXRol(ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Opcion_Id"))
                .From(New TFrom("Seg_Menu_Opciones_x_Rol", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenuOpcionXRol")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks an option grant for a user within the module in _Cols. Seg_Menu_Opciones_x_Usuario
    ''' has no role column, so no role is compared.
    ''' </summary>
    Private Function ExisteMenuOpcionXUsuario(ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim QMenu As New TQuery(_Transaccion.Conexion)
            With QMenu
                .Selected(New TField("Opcion_Id"))
                .From(New TFrom("Seg_Menu_Opciones_x_Usuario", True))
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Save_Msg(Me, .MSG_Error, "ExisteMenuOpcionXUsuario")
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all of a user's menu grants in one module, under every role. Module and user are
    ''' taken from the first row of pDatos only.
    ''' </summary>
    Private Function Limpiar_Menu_x_Usuario(pDatos As DataTable) As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Seg_Menu_x_Usuario"
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pDatos.Rows(0)("Modulo_Id")))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pDatos.Rows(0)("Usuario_Id")))
                If .Execute Then
                    Return True
                Else
                    _MsgError = QDelete.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts each pDatos row as it is, with no existence check. This depends on
    ''' Limpiar_Menu_x_Usuario having emptied the user's grants earlier in the same transaction. The
    ''' first failure stops the loop with _MsgError set.
    ''' </summary>
    Private Function Insertar_Menu_x_Usuario(pDatos As DataTable) As Boolean
        'Recibe DT y los agrega a un menú.
        Try
            Dim rowMenu As DataRow
            Dim tIns As TInsert

            tIns = New TInsert(_Transaccion.Conexion)

            For Each rowMenu In pDatos.Rows
                With tIns
                    .Table = "Seg_Menu_x_Usuario"
                    .Into("Modulo_Id", New TValue(rowMenu("Modulo_Id")))
                    .Into("Menu_Id", New TValue(rowMenu("Menu_Id")))
                    .Into("Rol_Id", New TValue(rowMenu("Rol_Id")))
                    .Into("Usuario_Id", New TValue(rowMenu("Usuario_Id")))
                    .Into("MxU_Fec_Actualizacion", New TValue(Now))
                    If Not .Execute() Then
                        _MsgError = .MSG_Error
                        Return False
                    End If
                    ' Clear runs after each successful Execute and resets the reused TInsert
                    ' before the next row's columns are added.
                    .Clear()
                End With
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Busca si hay que agregar nuevos permisos a un menu
    'Entra con un datatable y un ID de modulo
    'Toma la informacion desde el datatable y la comprueba con la BD
    'El pBandera solo debe verse activado SI y SOLO SI toda la columna
    'de ese menú API (Primer Datatable, segundo foreach) va en 0
    Private Function Borrar_Menu_x_Usuario(ByVal pModuloId As Integer, ByVal pRol_Id As Integer, ByVal pDatos As DataTable) As Boolean
        ' Deletes every per-user grant of the role in the module whose Menu_Id does not appear in
        ' pDatos. For example, stored grants for menus 3, 4 and 8, with pDatos listing 3 and 8,
        ' delete only the menu 4 rows, one per user holding them.
        Dim pBandera As Boolean = True
        Dim pRowOri As DataRow = Nothing
        Dim pRowDat As DataRow = Nothing

        Try
            Dim QSelect As New TQuery(_Transaccion.Conexion)
            With QSelect
                .Selected(New TField("A", "Menu_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .From(New TFrom("Seg_Menu_x_Usuario", "A", True))
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                .Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        For Each pRowOri In .Data.Rows
                            For Each pRowDat In pDatos.Rows
                                ' pBandera turns False on the first match and is set back to True
                                ' in the Else below. Each stored row therefore starts its scan
                                ' with True.
                                If pRowOri("Menu_Id") = pRowDat("Menu_Id") Then
                                    pBandera = False
                                    Exit For
                                End If
                            Next

                            If pBandera Then
                                Dim QDelete As New TDelete(_Transaccion.Conexion)
                                With QDelete
                                    .Table = "Seg_Menu_x_Usuario"
                                    .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                                    .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                                    .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pRowOri("Menu_Id")))
                                    .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pRowOri("Usuario_Id")))
                                    ' A failed delete returns False without setting _MsgError. The
                                    ' caller throws with whatever message is already there.
                                    If Not .Execute Then
                                        Return False
                                    End If
                                End With
                            Else
                                'No borrar, ya que está dentro
                                pBandera = True
                            End If
                        Next
                        Return True
                    Else
                        Return True
                    End If
                Else
                    ' A failed SELECT returns False without a message.
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    'Busca si hay que agregar nuevos permisos a un menu
    'Entra con un datatable y un ID de modulo
    'Toma la informacion desde el datatable y la comprueba con la BD
    'El pBandera solo debe verse activado SI y SOLO SI toda la columna
    'de ese menú API (Primer Datatable, segundo foreach) va en 0
    Private Function Borrar_Menu_x_Rol(ByVal pModuloId As Integer, ByVal pRol_Id As Integer, ByVal pDatos As DataTable) As Boolean
        ' Runs the per-user cleanup first, then applies the same "absent from pDatos" rule to the
        ' role's rows in Seg_Menu_x_Rol. User grants for a menu are therefore removed before the
        ' role grant for it. If the user cleanup fails, the If body is skipped and the function
        ' returns its default value, False.
        Try
            If Borrar_Menu_x_Usuario(pModuloId, pRol_Id, pDatos) Then
                Dim pBandera As Boolean = True
                Dim pRowOri As DataRow = Nothing
                Dim pRowDat As DataRow = Nothing
                Dim QSelect As New TQuery(_Transaccion.Conexion)
                With QSelect
                    .Selected(New TField("A", "Menu_Id"))
                    .From(New TFrom("Seg_Menu_x_Rol", "A", True))
                    .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                    .Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

                    If .Open Then
                        If .RowCount > 0 Then
                            For Each pRowOri In .Data.Rows
                                For Each pRowDat In pDatos.Rows
                                    If pRowOri("Menu_Id") = pRowDat("Menu_Id") Then
                                        pBandera = False
                                        Exit For
                                    End If
                                Next

                                If pBandera Then
                                    Dim QDelete As New TDelete(_Transaccion.Conexion)
                                    With QDelete
                                        .Table = "Seg_Menu_x_Rol"
                                        .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                                        .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                                        .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pRowOri("Menu_Id")))
                                        If Not .Execute Then
                                            Save_Msg(Me, QDelete.MSG_Error, "Borrar_Menu_x_Rol")
                                            Return False
                                        End If
                                    End With
                                Else
                                    'No borrar, ya que está dentro
                                    pBandera = True
                                End If
                            Next
                            Return True
                        Else
                            Return True
                        End If
                    Else
                        Save_Msg(Me, .MSG_Error, "Borrar_Menu_x_Rol")
                        Return False
                    End If
                End With
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'Busca a todos los roles a los que se les debe insertar el nuevo menú.
    Private Function Roles(ByRef pRolStr As String, pRol_Padre As Integer) As Boolean
        ' Walks Seg_Rol by Rol_Padre, depth first, and appends each descendant id to pRolStr after
        ' a comma. pRolStr is ByRef and is the real output of the walk. A role with no children,
        ' or a failed query, leaves the string unchanged.
        Dim pRow As DataRow = Nothing
        Dim pBandera As Boolean

        Dim QRoles As New TQuery(_Transaccion.Conexion)
        With QRoles
            .Selected(New TField("A", "Rol_Id"))
            .From(New TFrom("Seg_Rol", "A", True))
            .Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Igual, New TValue(pRol_Padre))
            If .Open Then
                If .RowCount > 0 Then
                    For Each pRow In .Data.Rows
                        ' Each child is appended before its own children are visited. The order is
                        ' parent, child, that child's descendants, then the next child.
                        pRolStr = pRolStr & "," & pRow("Rol_Id").ToString
                        pBandera = Roles(pRolStr, CInt(pRow("Rol_Id")))
                    Next
                End If
            End If
        End With
    End Function
    'Inserta en pDt todos los nuevos permisos
    Private Function Insertar_Menu_x_Rol(pDt As DataTable) As Boolean
        ' Inserts each row of pDt as a role grant with the current time. Rows already granted are
        ' skipped; the caller has already removed grants that are not in pDt.
        Dim pRow As DataRow = Nothing
        Try
            'Inserta a seg_menu_x_rol
            Dim QInsert As New TInsert(_Transaccion.Conexion)

            For Each pRow In pDt.Rows
                If ExisteMenuXRol_Modulo(CInt(pRow("Modulo_Id")), CInt(pRow("Menu_Id")), CInt(pRow("Rol_Id"))) Then Continue For
                With QInsert
                    .Table = "Seg_Menu_x_Rol"
                    .Into("Modulo_Id", New TValue(pRow("Modulo_Id")))
                    .Into("Menu_Id", New TValue(pRow("Menu_Id")))
                    .Into("Rol_Id", New TValue(pRow("Rol_Id")))
                    .Into("MxR_Fec_Actualizacion", New TValue(Now))
                    If Not .Execute() Then
                        Save_Msg(Me, .MSG_Error, "Insertar_Menu_x_Rol")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                    .Clear()
                End With
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the module as an argument, unlike ExisteMenuXRol, and has no Try. AndAlso skips
    ''' RowCount when Open fails, so a failed query counts as "not granted" and the insert is
    ''' attempted.
    ''' </summary>
    Private Function ExisteMenuXRol_Modulo(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pRol_Id As Integer) As Boolean
        Dim QMenu As New TQuery(_Transaccion.Conexion)
        With QMenu
            .Selected(New TField("Menu_Id"))
            .From(New TFrom("Seg_Menu_x_Rol", True))
            .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
            .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
            .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            Return .Open AndAlso .RowCount > 0
        End With
    End Function

    'Verifica que se hereden todos los permisos a sus hijos
    Private Function Verificar_Herencia_Menu_x_Rol(pRol_Id As Integer) As Boolean
        ' Calls the stored procedure Seg_Heredar_Permisos_Rol with the role id as its one input
        ' parameter. What the procedure copies to child roles is defined in the database, not in
        ' this class.
        Try
            Dim pStore As New TStoreProcedure(_Transaccion.Conexion)
            With pStore
                .SpName = "Seg_Heredar_Permisos_Rol"
                .Param(New TValue(pRol_Id), TTipoParamSP.Input)
                If Not .Execute Then
                    Save_Msg(Me, .MSG_Error, "Verificar_Herencia_Menu_x_Rol")
                    _MsgError = .MSG_Error
                    Return False
                Else
                    Return True
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every role grant of the role in the module, with no per-menu comparison. The Execute
    ''' failure is turned into an exception so that the single Catch sets _MsgError for both failure
    ''' paths.
    ''' </summary>
    Private Function Borrar_Menu_x_Rol_Admin(ByVal pModuloId As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Seg_Menu_x_Rol"
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
                Return True
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every per-user grant stored under the role in the module, for all users.
    ''' Delete_Menu_x_Rol calls it before the role-level delete.
    ''' </summary>
    Private Function Borrar_Menu_x_Usuario_Admin(ByVal pModuloId As Integer, ByVal pRol_Id As Integer) As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Seg_Menu_x_Usuario"
                .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                .Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
                Return True
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
