' Maps the Seg_Menu_Opciones table of menu options and the role and user permission tables tied to
' it, building every statement with the TQuery, TInsert, TUpdate, TDelete and TStoreProcedure
' builders on the connection held in _Transaccion. Single-record methods read and write the _Cols
' record. The listing methods replace or append DataTables in the inherited _Data set, where
' Record_Load copies the first row back into _Cols. The permission-saving methods open a
' transaction, expand a role into its descendant roles, prune or delete old rows, insert the new
' ones, commit, and only then run a stored procedure for inheritance. Failures come back as False
' or Nothing, with the text left in _MsgError and usually also passed to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
    ''' <summary>
    ''' Table manager for Seg_Menu_Opciones. The private _Cols record is the working row: callers
    ''' fill its key and values before Insert, Modify, Remove or ListKey. The lookup methods
    ''' overwrite it through Record_Load, and Initialize resets it when a lookup finds nothing.
    ''' </summary>
    Public Class TSegMenuOpciones
        Inherits TManagerTable
        'Definimos la coleccion de columnas de la Tabla Seg_Menu_Opciones 
        Private _Cols As New TRegSegMenuOpciones
        ''' <summary>
        ''' The connection goes to the base class. Every builder below is created on
        ''' _Transaccion.Conexion, so statements issued between BeginTransaction and Commit share
        ''' that transaction.
        ''' </summary>
        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        ''' <summary>
        ''' Exposes the working record object itself. Assigning a new record replaces _Cols, so
        ''' later Insert, Modify and lookups read and write the caller's instance.
        ''' </summary>
        Public Property Col() As TRegSegMenuOpciones
            Set(params As TRegSegMenuOpciones)
                _Cols = params
            End Set
            Get
                Return _Cols
            End Get
        End Property

        ''' <summary>
        ''' Adds one option from _Cols. Opcion_Id is not computed here, so the caller sets it
        ''' beforehand. The update date column receives the current time rather than a value from
        ''' _Cols. A False result from Execute and an exception both come back as False, with the
        ''' error in _MsgError.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim MiInsert As New TInsert(_Transaccion.Conexion)

                MiInsert.Table = "Seg_Menu_Opciones"

                MiInsert.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                MiInsert.Into("Menu_Id", New TValue(_Cols.Menu_Id))
                MiInsert.Into("Opcion_Id", New TValue(_Cols.Opcion_Id))
                MiInsert.Into("Opcion_Nombre", New TValue(_Cols.Nombre))
                MiInsert.Into("Opcion_Url", New TValue(_Cols.Url))
                MiInsert.Into("Opcion_Imagen", New TValue(_Cols.Imagen))
                MiInsert.Into("Opcion_Validar", New TValue(_Cols.Validar))
                MiInsert.Into("Opcion_Fec_Actualizacion", New TValue(Now))
                'ejecutamos la insercion

                If MiInsert.Execute() Then
                    Return True
                Else
                    ' The builder's own error text is logged under the method name and also kept
                    ' in _MsgError, so callers can show why the insert was refused.
                    Save_Msg(Me, MiInsert.MSG_Error, "Insert")
                    _MsgError = MiInsert.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates only Opcion_Validar and the timestamp of the option matched by the three-part
        ''' key Modulo_Id, Menu_Id, Opcion_Id. Name, URL and image in _Cols are ignored, so changing
        ''' those needs a different statement. ActualizarOpcionesValidar calls this once per row.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                Dim Update As New TUpdate(_Transaccion.Conexion)
                Update.Table = "Seg_Menu_Opciones"
                Update.SetValue("Opcion_Validar", New TValue(_Cols.Validar))
                Update.SetValue("Opcion_Fec_Actualizacion", New TValue(Now))
                ' All three key columns belong in the filter; dropping one would widen the update
                ' to every option of the menu or module that matches the rest.
                Update.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Update.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Update.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
                If Update.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Update.MSG_Error, "Modify")
                    _MsgError = Update.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the single option identified by the same three-part key used by Modify and
        ''' ListKey. The permission tables that reference the option are not touched by this method.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim Delete As New TDelete(_Transaccion.Conexion)
                Delete.Table = "Seg_Menu_Opciones"
                Delete.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Delete.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Delete.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
                If Delete.Execute Then
                    Return True
                Else
                    Save_Msg(Me, Delete.MSG_Error, "Remove")
                    _MsgError = Delete.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Looks up one option by its full key taken from _Cols. On a hit it replaces _Data's
        ''' tables with the result and loads the first row into _Cols. On no rows it sets _Eof,
        ''' writes the message No hay datos, resets _Cols and returns False. A False result can
        ''' therefore mean either not found or a failed query, told apart by _MsgError.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim Comando As New TQuery(_Transaccion.Conexion)
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))
                ' The table is aliased A so that the selected fields and filters, all qualified
                ' with A, resolve against it.
                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Comando.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    If Comando.RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added so the result becomes
                        ' Tables(0), which Record_Load reads; adding first would leave the
                        ' previous result at index 0.
                        Me.Clear() 'Limpiamos la informacion previa

                        _Data.Tables.Add(Comando.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKey")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Lists the options of one module and menu that the user in Param.Id holds in
        ''' Seg_Menu_Opciones_x_Usuario. Both tables are listed in the From and tied by the three
        ''' key equalities on B and A, so an option appears only when a user row matches all three.
        ''' Unlike ListKey, an empty result still returns True, with _Eof set and _MsgError emptied,
        ''' and _Cols is reset instead of loaded.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Dim Comando As New TQuery(_Transaccion.Conexion)
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.From(New TFrom("Seg_Menu_Opciones_x_Usuario", "B", True))

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Modulo))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(Param.Menu))
                ' Param.Modulo and Param.Menu restrict A while Param.Id restricts B; the next
                ' three filters tie B's row to the same option as A's.
                Comando.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                Comando.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Comando.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                Comando.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Igual, New TField("A", "Opcion_Id"))
                'Ejecuta el script de Busqueda
                If Comando.Open() Then

                    ' A RowCount of 0 makes _Eof True, so callers test Eof rather than the return
                    ' value to detect an empty list.
                    _Eof = (Comando.RowCount <= 0)

                    Me.Clear() 'Limpiamos la informacion previa
                    _Data.Tables.Add(Comando.Data)
                    _MsgError = ""
                    ' _Cols is reset rather than loaded, so after List it no longer holds any
                    ' option looked up earlier.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Runs the same user-filtered query as List but returns the rows as new
        ''' TRegSegMenuOpciones records instead of storing them in _Data. An empty result gives an
        ''' empty list, while a failed query or any exception gives Nothing, so callers check for
        ''' Nothing before iterating.
        ''' </summary>
        Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSegMenuOpciones)
            Try

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Dim lst As New List(Of TRegSegMenuOpciones)
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.From(New TFrom("Seg_Menu_Opciones_x_Usuario", "B", True))

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Modulo))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(Param.Menu))
                Comando.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                Comando.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Comando.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                Comando.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Igual, New TField("A", "Opcion_Id"))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    ' Rows are cast to Object and indexed late bound, so each column value reaches
                    ' its record property through runtime conversion; a value that cannot convert
                    ' raises an exception that the Catch turns into Nothing.
                    lst = (From DataRow In Comando.Data.Rows.Cast(Of Object)()
                           Select New TRegSegMenuOpciones With _
                               {
                                    .Modulo_Id = DataRow("Modulo_Id"),
                                    .Menu_Id = DataRow("Menu_Id"),
                                    .Opcion_Id = DataRow("Opcion_Id"),
                                    .Nombre = DataRow("Opcion_Nombre"),
                                    .Url = DataRow("Opcion_Url"),
                                    .Imagen = DataRow("Opcion_Imagen"),
                                    .Validar = DataRow("Opcion_Validar")
                                }).ToList()
                Else
                    ' Turning the builder failure into an exception sends it through the same
                    ' Catch, which logs it and returns Nothing.
                    Throw New Exception(Comando.MSG_Error)
                End If

                Return lst
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns every option of Param.Modulo and Param.Menu as records, with no user filter, so
        ''' Param.Id plays no part here. Results follow Lista: an empty list when nothing matches
        ''' and Nothing on error.
        ''' </summary>
        Public Function Lista_OpcionesValidar(ByVal Param As ParamFilter) As List(Of TRegSegMenuOpciones)
            Try

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Dim lst As New List(Of TRegSegMenuOpciones)
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Modulo))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(Param.Menu))


                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    lst = (From DataRow In Comando.Data.Rows.Cast(Of Object)()
                           Select New TRegSegMenuOpciones With _
                               {
                                    .Modulo_Id = DataRow("Modulo_Id"),
                                    .Menu_Id = DataRow("Menu_Id"),
                                    .Opcion_Id = DataRow("Opcion_Id"),
                                    .Nombre = DataRow("Opcion_Nombre"),
                                    .Url = DataRow("Opcion_Url"),
                                    .Imagen = DataRow("Opcion_Imagen"),
                                    .Validar = DataRow("Opcion_Validar")
                                }).ToList()
                Else
                    Throw New Exception(Comando.MSG_Error)
                End If

                Return lst
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds the permission grid for a role in one module. Candidate options are those held by
        ''' the role's parent: R finds pRol_Id, D must carry R.Rol_Padre and match B's option, and B
        ''' must belong to a menu A of the module. The left-joined C looks up the same option for
        ''' pRol_Id itself, so each candidate appears whether or not the role holds it, with
        ''' TienePermiso telling which.
        ''' </summary>
        Public Function List_ConPermisos_x_Rol(ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As Boolean
            Try
                ' When the left join finds no row for pRol_Id, C.Rol_Id is null, IsNull turns it
                ' into 0 and the When branch maps 0 to 0, so TienePermiso reads 0 for options the
                ' role lacks.
                Dim Case1 As New TCase(New TIsNull(New TField("C", "Rol_Id"), New TValue(0)), New TValue(1), "TienePermiso")
                Case1.AddWhen(New TValue(0), New TValue(0))
                Dim wJoin As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Rol", "C", True)
                ' The role filter sits in the join condition, not in the main Where, so a missing
                ' match nulls C's columns instead of removing the row; in the main Where it would
                ' drop every option the role lacks.
                wJoin.Where(New TField("C", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                wJoin.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
                wJoin.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
                wJoin.Where(New TField("C", "Opcion_Id"), OperadoresFiltros.Igual, New TField("B", "Opcion_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Menu_Padre"))
                Comando.Selected(New TField("B", "Opcion_Id"))
                Comando.Selected(New TField("B", "Opcion_Nombre"))
                Comando.Selected(New TField("B", "Opcion_Imagen"))
                Comando.Selected(Case1)

                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.From(New TFrom("Seg_Rol", "R", True))
                Comando.From(New TFrom("Seg_Menu_Opciones_x_Rol", "D", True))
                Comando.From(New TFrom("Seg_Menu_Opciones", "B", True))
                Comando.From(wJoin)

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                Comando.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Comando.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                Comando.Where(New TField("R", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                ' Tying D.Rol_Id to R.Rol_Padre limits the grid to options the parent role already
                ' has. For example, for role 8 whose Rol_Padre is 3, only options granted to role
                ' 3 are listed, each marked by whether role 8 holds it too.
                Comando.Where(New TField("D", "Rol_Id"), OperadoresFiltros.Igual, New TField("R", "Rol_Padre"))
                Comando.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
                Comando.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
                Comando.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TField("B", "Opcion_Id"))
                ' Sorting by Menu_Padre and then Menu_Orden keeps the options of sibling menus
                ' together and in their configured order.
                Comando.OrdenBy("A", "Menu_Padre")
                Comando.OrdenBy("A", "Menu_Orden")

                If Comando.Open() Then
                    ' On success the previous tables are cleared so the grid becomes Tables(0); a
                    ' failed query leaves the earlier data in place.
                    Clear()
                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List_ConPermisos_x_Rol")
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Three-parameter overload of the role listing. It reads Menu_Id, Opcion_Id, Opcion_Nombre
        ''' and Opcion_Validar from Seg_Menu_Opciones with conditions on Modulo_Id and Menu_Id and,
        ''' on success, replaces _Data's tables with the result.
        ''' </summary>
        Public Function List_ConPermisos_x_Rol(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pUsuarioID As Integer) As Boolean
            Try
                Dim wJoin As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones_x_Usuario", "B", True)
                wJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                wJoin.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Igual, New TField("A", "Opcion_Id"))
                wJoin.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Validar"))
                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TField(pModulo_Id))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TField(pMenu_Id))

                If Comando.Open() Then
                    Clear()
                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List_ConPermisos_x_Rol")
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Reads stored permission flags for a role from Seg_Menu_Opciones_Permiso_x_Rol, where
        ''' TienePermiso is a plain column. Output columns are renamed to ModuloID, MenuID,
        ''' OpcionID, IsChecked, RolID, PadreID and Nombre, so consumers use these aliases rather
        ''' than the table's column names. The left join on Seg_Menu keeps permission rows whose
        ''' menu is missing, with PadreID and Nombre null.
        ''' </summary>
        Public Function List_Permisos_Rol_Con_OpcionID(pModuloID As Integer, pRolID As Integer) As Boolean
            Try
                Dim Join As New TJoin(TTipoJoin.Left, "Seg_Menu", "B", True)
                Join.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Join.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Modulo_Id", "ModuloID"))
                Comando.Selected(New TField("A", "Menu_Id", "MenuID"))
                Comando.Selected(New TField("A", "Opcion_Id", "OpcionID"))
                Comando.Selected(New TField("A", "TienePermiso", "IsChecked")) 'Campo agregado para reemplazar la funcion CASE de la consulta
                Comando.Selected(New TField("A", "Rol_Id", "RolID"))
                Comando.Selected(New TField("B", "Menu_Padre", "PadreID"))
                Comando.Selected(New TField("B", "Menu_Nombre_Corto", "Nombre"))

                Comando.From(New TFrom("Seg_Menu_Opciones_Permiso_x_Rol", "A", True))
                Comando.From(Join)

                ' Only module and role filter the rows, so every menu and option stored for that
                ' role in the module is returned, checked or not.
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloID))
                Comando.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRolID))

                If Comando.Open() Then
                    Clear()
                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List_Permisos_Rol_Con_OpcionID")
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Finds the users who hold a given option. Each user A is joined to its role links B and
        ''' role names C, then through B.Usuario_Id to that user's option rows D and the option
        ''' definition E. A user with several roles can appear once per role, each time with a
        ''' different Rol_Nombre. The result is appended to MyBase.Data without clearing, so earlier
        ''' tables stay.
        ''' </summary>
        Public Function Seg_Lista_Menu_Opciones_Usuarios(ByVal pModulo_Id As Integer, ByVal pMenu_Id As String, ByVal pOpcion_Id As String) As Boolean
            Dim MiTabla As New DataTable
            Try
                ''Join con la tabla seg_usuario_x_rol
                Dim wJoin As New TJoin(TTipoJoin.Inner, "Seg_Usuario_x_Rol", "B", True)
                wJoin.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

                ''Join con la tabla seg_Rol
                Dim wJoin2 As New TJoin(TTipoJoin.Inner, "Seg_Rol", "C", True)
                wJoin2.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("C", "Rol_Id"))

                ''Join con la tabla seg_Menu_Opciones_x_Usuario
                Dim wJoin3 As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones_x_Usuario", "D", True)
                wJoin3.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))

                ''Join con la tabla seg_Menu_Opciones
                Dim wJoin4 As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones", "E", True)
                ' E is matched on all three key columns, so a permission row whose option no
                ' longer exists in Seg_Menu_Opciones drops out of the list.
                wJoin4.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("E", "Modulo_Id"))
                wJoin4.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("E", "Menu_Id"))
                wJoin4.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TField("E", "Opcion_Id"))

                Dim MiComando As New TQuery(_Transaccion.Conexion)
                MiComando.Selected(New TField("A", "Usuario_id"))
                MiComando.Selected(New TField("A", "Usuario_Nombre"))
                MiComando.Selected(New TField("C", "Rol_Nombre"))

                MiComando.From(New TFrom("Seg_Usuario", "A", True))
                MiComando.From(wJoin)
                MiComando.From(wJoin2)
                MiComando.From(wJoin3)
                MiComando.From(wJoin4)

                ' The filters apply to D, the user's permission row; after the three-column join
                ' to E both carry the same key.
                MiComando.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                MiComando.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                MiComando.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))


                If MiComando.Open() Then
                    MyBase.Data.Tables.Add(MiComando.Data)
                    Return True
                Else
                    Return True
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try
        End Function
        ''' <summary>
        ''' Permission grid for one user across all of the user's roles. E lists the roles of
        ''' pUsuario_Id in Seg_Usuario_x_Rol, and B takes the options those roles hold in each menu
        ''' A of the module. C supplies the option name and image. The left-joined D holds the
        ''' user's own option rows, so TienePermiso is 0 where the user lacks a role-granted option,
        ''' by the same IsNull and When logic as the role grid.
        ''' </summary>
        Public Function List_ConPermisos_x_Usuario_Sin_Rol(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
            Try
                Dim Case1 As New TCase(New TIsNull(New TField("D", "Usuario_Id"), New TValue(0)), New TValue(1), "TienePermiso")
                Case1.AddWhen(New TValue(0), New TValue(0))
                Dim wJoin As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Usuario", "D", True)
                wJoin.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                wJoin.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("C", "Modulo_Id"))
                wJoin.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("C", "Menu_Id"))
                wJoin.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TField("C", "Opcion_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Menu_Padre"))
                Comando.Selected(New TField("C", "Opcion_Id"))
                Comando.Selected(New TField("C", "Opcion_Nombre"))
                Comando.Selected(New TField("C", "Opcion_Imagen"))
                Comando.Selected(Case1)

                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.From(New TFrom("Seg_Menu_Opciones_x_Rol", "B", True))
                Comando.From(New TFrom("Seg_Usuario_x_Rol", "E", True))
                Comando.From(New TFrom("Seg_Menu_Opciones", "C", True))
                Comando.From(wJoin)

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                Comando.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Comando.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                Comando.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
                Comando.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
                Comando.Where(New TField("C", "Opcion_Id"), OperadoresFiltros.Igual, New TField("B", "Opcion_Id"))
                ' The user filter on E plus the B.Rol_Id equality restrict candidates to options
                ' granted through a role the user belongs to; an option outside all such roles is
                ' not listed even if the user holds it directly.
                Comando.Where(New TField("E", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                Comando.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("E", "Rol_Id"))
                Comando.OrdenBy("A", "Menu_Padre")
                Comando.OrdenBy("A", "Menu_Orden")

                If Comando.Open() Then
                    Me.Clear()

                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List_ConPermisos_x_Usuario")
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Same grid as the previous method, but candidates come from the single role pRol_Id given
        ''' by the caller instead of the user's role memberships. Seg_Usuario_x_Rol is not read, so
        ''' the user needs no rows there.
        ''' </summary>
        Public Function List_ConPermisos_x_Usuario(ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
            Try
                Dim Case1 As New TCase(New TIsNull(New TField("D", "Usuario_Id"), New TValue(0)), New TValue(1), "TienePermiso")
                Case1.AddWhen(New TValue(0), New TValue(0))
                Dim wJoin As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Usuario", "D", True)
                ' Putting the user filter inside the left join keeps every candidate option; only
                ' the TienePermiso value changes with the user's own rows.
                wJoin.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
                wJoin.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("C", "Modulo_Id"))
                wJoin.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("C", "Menu_Id"))
                wJoin.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TField("C", "Opcion_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Menu_Padre"))
                Comando.Selected(New TField("C", "Opcion_Id"))
                Comando.Selected(New TField("C", "Opcion_Nombre"))
                Comando.Selected(New TField("C", "Opcion_Imagen"))
                Comando.Selected(Case1)

                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.From(New TFrom("Seg_Menu_Opciones_x_Rol", "B", True))
                Comando.From(New TFrom("Seg_Menu_Opciones", "C", True))
                Comando.From(wJoin)

                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                Comando.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                Comando.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
                Comando.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                Comando.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
                Comando.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
                Comando.Where(New TField("C", "Opcion_Id"), OperadoresFiltros.Igual, New TField("B", "Opcion_Id"))

                Comando.OrdenBy("A", "Menu_Padre")
                Comando.OrdenBy("A", "Menu_Orden")

                If Comando.Open() Then
                    Me.Clear()

                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "List_ConPermisos_x_Usuario")
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Saves a role's option permissions from pDatos, whose rows carry Modulo_Id, Menu_Id,
        ''' Opcion_Id and Rol_Id. Module and role are read from the first row, so the table needs at
        ''' least one row for one role and module. Inside a transaction it prunes absent permissions
        ''' for the role and each descendant, then inserts pDatos. Commit comes before the
        ''' inheritance procedure, so if that procedure fails the method returns False while the
        ''' saved rows stay committed.
        ''' </summary>
        Public Function Insert_Menu_Opciones_x_Rol(ByVal pDatos As DataTable) As Boolean
            Try
                Dim dr As DataRow = pDatos.Rows(0)
                ' pRol_HijoStr starts as the root role id and is passed ByRef to Roles, which
                ' appends each descendant to it.
                Dim pRol_HijoStr As String = dr("Rol_Id").ToString
                'Carga los roles que heredan los permisos
                Dim pBlnRoles As Boolean = Roles(pRol_HijoStr, dr("Rol_Id"))
                Dim Rol_Actual As String
                ' The descendant lookup runs before BeginTransaction, so only the deletes and
                ' inserts below are inside the transaction.
                _Transaccion.BeginTransaction()
                ' Splitting on commas gives the root first and then the descendants in the
                ' depth-first order Roles built, for example 3,5,9,7.
                Dim Vector() As String = pRol_HijoStr.Split(CChar(","))
                For Each Rol_Actual In Vector
                    ' Each role id string is converted to Integer when passed. For each role this
                    ' first removes user permissions of users whose Seg_Usuario.Rol_Id is that
                    ' role, then the role's own rows, in both cases only for menu and option pairs
                    ' not present in pDatos.
                    If Borrar_Menu_Opciones_x_Rol(dr("Modulo_Id"), Rol_Actual, pDatos) = False Then
                        ' Throwing sends control to the Catch, which calls RollBack so the prunes
                        ' already done in this transaction are undone.
                        Throw New Exception(MyBase.MSG_Error)
                    End If
                Next
                'almacena Menu_Opciones_x_Rol
                If Insertar_Menu_Opciones_x_Rol(pDatos) = False Then
                    ' Insertar_Menu_Opciones_x_Rol writes each pDatos row under the Rol_Id in that
                    ' row, so when all rows carry the root role the descendants receive only the
                    ' pruning, not new rows.
                    Throw New Exception(MyBase.MSG_Error)
                End If
                _Transaccion.Commit()
                'hereda permisos
                If Verificar_Herencia_Menu_Opciones_x_Rol(dr("Rol_Id")) = False Then
                    ' This message replaces the procedure's text in _MsgError, but
                    ' Verificar_Herencia_Menu_Opciones_x_Rol has already logged the original error
                    ' through Save_Msg.
                    _MsgError = "Problemas al heredar los permisos"
                    Return False

                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False

            End Try
        End Function
        ''' <summary>
        ''' Replaces a role's option permissions for one module wholesale rather than pruning. In
        ''' one transaction, all existing Seg_Menu_Opciones_x_Rol rows for the module and role are
        ''' deleted and pDatos is inserted. pDatosEliminar only supplies Modulo_Id and Rol_Id when
        ''' pDatos is empty, so removing every permission still knows its target. The inheritance
        ''' procedure runs after Commit and only when pHeredarPermisos is True.
        ''' </summary>
        Public Function Insert_Menu_Opciones_x_Rol_Heredado(ByVal pDatos As DataTable, ByVal pDatosEliminar As DataTable, _
                                                             ByVal plstUsers As List(Of TRegSegUsuarioXRol),
                                                             pHeredarPermisos As Boolean) As Boolean
            Try
                'Saca los datos del arreglo o de la lista de eliminados
                Dim dr As DataRow
                ' With both tables empty, Rows(0) throws and the Catch returns False with the
                ' indexing error as the message.
                If pDatos.Rows.Count > 0 Then
                    dr = pDatos.Rows(0)
                Else
                    dr = pDatosEliminar.Rows(0)
                End If

                Dim ModuloId As Integer = dr("Modulo_Id")
                Dim Rol_Id As Integer = dr("Rol_Id")

                'Inicia la transacion
                _Transaccion.BeginTransaction()

                'Borra los permisos ya otorgados
                If Borrar_Menu_Opciones_x_Rol(ModuloId, Rol_Id) = False Then
                    ' The two-argument overload is used here, so neither descendant roles nor
                    ' users of the role are pruned by this method.
                    Throw New Exception(MyBase.MSG_Error)
                End If

                'almacena Menu_Opciones_x_Rol
                If Insertar_Menu_Opciones_x_Rol(pDatos) = False Then
                    Throw New Exception(MyBase.MSG_Error)
                End If

                'Cierra la transcacion
                _Transaccion.Commit()

                'hereda permisos
                If pHeredarPermisos Then
                    ' When pHeredarPermisos is False the method ends after Commit and
                    ' P_Hereda_Seg_Menu_Opciones is not run.
                    If Verificar_Herencia_Menu_Opciones_x_Rol_Heredado(ModuloId, Rol_Id) = False Then
                        _MsgError = "Problemas al heredar los permisos"
                        Return False
                    End If
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Updates the menu-level permissions of a role tree in Seg_Menu_x_Rol and
        ''' Seg_Menu_x_Usuario from pDatos, whose rows carry Modulo_Id, Menu_Id and Rol_Id of the
        ''' root role. For each role in the tree it captures that role's user menu rows, deletes
        ''' them, rewrites the role's menu rows and writes user menu rows back.
        ''' Ejecutar_Jerarquia_Rol_Opciones_Menu then rebuilds each role's option rows from its
        ''' menus. The transaction commits, and the inheritance procedure runs on the root role.
        ''' </summary>
        Public Function Actualizar_Menu_Opciones_x_Rol(ByVal pDatos As DataTable) As Boolean
            Try
                Dim dr As DataRow = pDatos.Rows(0)
                ' The module id is converted from the first row once and used by the module-scoped
                ' deletes below.
                Dim pModuloID As Integer = CInt(pDatos.Rows(0)("Modulo_Id").ToString)
                Dim pRol_HijoStr As String = dr("Rol_Id").ToString
                'carga los roles que heredan los permisos
                Dim pBlnRoles As Boolean = Roles(pRol_HijoStr, dr("Rol_Id"))
                ' dt collects the current role's user menu rows captured before deletion; while it
                ' stays empty the user rewrite for that role is skipped.
                Dim dt As New DataTable
                Dim strRolID As String

                _Transaccion.BeginTransaction()
                Dim Vector() As String = pRol_HijoStr.Split(CChar(","))
                'verifica que los hijos no tengan permisos personalizados, si los tienen, se hereda los roles permisos en los usuarios
                For Each strRolID In Vector
                    'recorre usuarios por cada rol del vector para actualizar los permisos
                    Dim SqlU As New TQuery(_Transaccion.Conexion)
                    ' Seg_Menu_x_Usuario rows are read with a filter on the current Rol_Id plus
                    ' one WhereOR on Menu_Id per pDatos row. The read happens before the delete
                    ' below removes the role's user rows, which is why it must come first.
                    SqlU.From(New TFrom("Seg_Menu_x_Usuario", "A", True))
                    SqlU.Selected(New TField("A", "Modulo_Id"))
                    SqlU.Selected(New TField("A", "Menu_Id"))
                    SqlU.Selected(New TField("A", "Rol_Id"))
                    SqlU.Selected(New TField("A", "Usuario_Id"))
                    SqlU.Selected(New TField("A", "MxU_Fec_Actualizacion"))
                    ' The role id string goes through CInt, so every entry produced by Roles must
                    ' be numeric.
                    SqlU.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(CInt(strRolID)))
                    'recorre las opciones del Menu
                    For Each drMenu As DataRow In pDatos.Rows
                        SqlU.WhereOR(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(CInt(drMenu("Menu_Id"))))
                    Next
                    If SqlU.Open Then
                        If SqlU.Data.Rows.Count > 0 Then
                            ' dt is replaced only when rows exist, so otherwise it keeps the empty
                            ' table assigned at the end of the previous iteration.
                            dt = SqlU.Data
                        End If
                        'Elimina los permisos que va a tener el Rol
                        Dim DltSeg_Menu_x_Usuario As New TDelete(_Transaccion.Conexion)
                        DltSeg_Menu_x_Usuario.Table = "Seg_Menu_x_Usuario"
                        ' This delete filters on Rol_Id alone, with no module or menu condition.
                        DltSeg_Menu_x_Usuario.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(strRolID))
                        If Not DltSeg_Menu_x_Usuario.Execute() Then
                            DltSeg_Menu_x_Usuario.Clear()
                            Throw New Exception("Se produjo un error Eliminando la informacion de la tabla Seg_Menu_x_Usuario.")
                        End If

                        'Para insertar Seg_Menu_x_Rol --si no hereda
                        'Insertar si no se hereda o tiene permisos personalizados
                        If pDatos.Rows(0)("Rol_Id") = strRolID Then
                            ' For the root role, its Seg_Menu_x_Rol rows in the module are deleted
                            ' and replaced by one row per pDatos row, each stamped with Now. The
                            ' equality above compares the first row's Rol_Id with the id string
                            ' through late binding.
                            Dim DltSeg_Menu_x_Rol As New TDelete(_Transaccion.Conexion)
                            DltSeg_Menu_x_Rol.Table = "Seg_Menu_x_Rol"
                            DltSeg_Menu_x_Rol.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloID))
                            DltSeg_Menu_x_Rol.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(CInt(strRolID)))
                            If Not DltSeg_Menu_x_Rol.Execute() Then
                                DltSeg_Menu_x_Rol.Clear()
                                Throw New Exception("Se produjo un error Eliminando la informacion de la tabla Seg_Menu_x_Rol.")
                            End If
                            DltSeg_Menu_x_Rol.Clear()
                            Dim isSeg_Menu_x_Rol As New TInsert(_Transaccion.Conexion)
                            'almacena
                            For Each dr In pDatos.Rows
                                ' The same TInsert is reused: Clear after each Execute drops the
                                ' previous row's values so the next row's Into calls start fresh.
                                isSeg_Menu_x_Rol.Table = "Seg_Menu_x_Rol"
                                isSeg_Menu_x_Rol.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                                isSeg_Menu_x_Rol.Into("Menu_Id", New TValue(dr("Menu_Id")))
                                isSeg_Menu_x_Rol.Into("Rol_Id", New TValue(dr("Rol_Id")))
                                isSeg_Menu_x_Rol.Into("MxR_Fec_Actualizacion", New TValue(Now))
                                If Not isSeg_Menu_x_Rol.Execute() Then
                                    isSeg_Menu_x_Rol.Clear()
                                    Throw New Exception("Se produjo un error almacenando la informacion de la tabla Seg_Menu_x_Rol.")
                                End If
                                isSeg_Menu_x_Rol.Clear()
                            Next
                        Else
                            'Para insertar en la Seg_Menu_x_Rol update --Si hereda
                            Dim dt1 As New DataTable
                            ' For a descendant role, its Seg_Menu_x_Rol rows are read with the
                            ' same Rol_Id and Menu_Id WhereOR filters as the user query. If any
                            ' are found, the role's rows in the module are deleted and the rows
                            ' read are written back with a new timestamp.
                            Dim SqlRolesHijos As New TQuery(_Transaccion.Conexion)
                            SqlRolesHijos.From(New TFrom("Seg_Menu_x_Rol", "A", True))
                            SqlRolesHijos.Selected(New TField("A", "Modulo_Id"))
                            SqlRolesHijos.Selected(New TField("A", "Menu_Id"))
                            SqlRolesHijos.Selected(New TField("A", "Rol_Id"))
                            SqlRolesHijos.Selected(New TField("A", "MxR_Fec_Actualizacion"))
                            SqlRolesHijos.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(CInt(strRolID)))
                            For Each drMenuHijo As DataRow In pDatos.Rows
                                SqlRolesHijos.WhereOR(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(CInt(drMenuHijo("Menu_Id"))))
                            Next
                            If SqlRolesHijos.Open Then
                                If SqlRolesHijos.Data.Rows.Count > 0 Then
                                    Dim DltSeg_Menu_x_Rol As New TDelete(_Transaccion.Conexion)
                                    DltSeg_Menu_x_Rol.Table = "Seg_Menu_x_Rol"
                                    DltSeg_Menu_x_Rol.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloID))
                                    DltSeg_Menu_x_Rol.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(CInt(strRolID)))
                                    If Not DltSeg_Menu_x_Rol.Execute() Then
                                        DltSeg_Menu_x_Rol.Clear()
                                        Throw New Exception("Se produjo un error Eliminando la informacion de la tabla Seg_Menu_x_Rol.")
                                    End If
                                    DltSeg_Menu_x_Rol.Clear()

                                    ' dt1 holds the snapshot taken before the delete, which is the
                                    ' only source for the rows written back.
                                    dt1 = SqlRolesHijos.Data
                                    Dim isSeg_Menu_x_Rol = New TInsert(_Transaccion.Conexion)
                                    'almacena
                                    For Each dr In dt1.Rows
                                        isSeg_Menu_x_Rol.Table = "Seg_Menu_x_Rol"
                                        isSeg_Menu_x_Rol.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                                        isSeg_Menu_x_Rol.Into("Menu_Id", New TValue(dr("Menu_Id")))
                                        isSeg_Menu_x_Rol.Into("Rol_Id", New TValue(dr("Rol_Id")))
                                        isSeg_Menu_x_Rol.Into("MxR_Fec_Actualizacion", New TValue(Now))
                                        If Not isSeg_Menu_x_Rol.Execute() Then
                                            isSeg_Menu_x_Rol.Clear()
                                            Throw New Exception("Se produjo un error almacenando la informacion de la tabla Seg_Menu_x_Rol.")
                                        End If
                                        isSeg_Menu_x_Rol.Clear()
                                    Next
                                End If
                            Else
                                Return False
                            End If
                        End If
                    Else
                        Return False
                    End If

                    'almacena permisos a sub usuarios
                    If dt.Rows.Count > 0 Then
                        ' One TInsert serves every user row written for this role and is cleared
                        ' between rows.
                        Dim sxu As New TInsert(_Transaccion.Conexion)
                        'Si el usuario hereda o no
                        If pDatos.Rows(0)("Rol_Id") = strRolID Then 'si no es un rol hijo
                            ' For the root role, user rows are rebuilt rather than restored: each
                            ' user whose Seg_Usuario.Rol_Id is the role receives one row per
                            ' pDatos row, so 3 users and 4 menu rows give 12 inserts, each stamped
                            ' with Now. This branch runs only when dt was not empty.
                            Dim pOpUser As New TQuery(_Transaccion.Conexion)
                            pOpUser.Selected(New TField("A", "Usuario_Id"))
                            pOpUser.From(New TFrom("Seg_Usuario", "A", True))
                            pOpUser.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(strRolID))

                            If pOpUser.Open Then
                                Dim dtSubUser As DataTable = pOpUser.Data
                                If dtSubUser.Rows.Count > 0 Then
                                    For Each drSubUser As DataRow In dtSubUser.Rows
                                        For Each dr In pDatos.Rows
                                            sxu.Table = "Seg_Menu_x_Usuario"
                                            sxu.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                                            sxu.Into("Menu_Id", New TValue(dr("Menu_Id")))
                                            sxu.Into("Rol_Id", New TValue(dr("Rol_Id")))
                                            'Cambio de usuario por el Ide que se recorrio
                                            sxu.Into("Usuario_Id", New TValue(drSubUser("Usuario_Id")))
                                            sxu.Into("MxU_Fec_Actualizacion", New TValue(Now))
                                            If Not sxu.Execute Then
                                                sxu.Clear()
                                                Throw New Exception("Se produjo un error almacenando la informacion de la tabla Seg_Menu_x_Usuario.")
                                            End If
                                            sxu.Clear()
                                        Next
                                    Next
                                End If
                            End If
                        Else
                            ' For a descendant role, the captured rows in dt are written back with
                            ' their original Rol_Id, Usuario_Id and MxU_Fec_Actualizacion.
                            For Each dr In dt.Rows
                                sxu.Table = "Seg_Menu_x_Usuario"
                                sxu.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                                sxu.Into("Menu_Id", New TValue(dr("Menu_Id")))
                                sxu.Into("Rol_Id", New TValue(dr("Rol_Id")))
                                sxu.Into("Usuario_Id", New TValue(dr("Usuario_Id")))
                                sxu.Into("MxU_Fec_Actualizacion", New TValue(dr("MxU_Fec_Actualizacion")))
                                If Not sxu.Execute Then
                                    sxu.Clear()
                                    Throw New Exception("Se produjo un error almacenando la informacion de la tabla Seg_Menu_x_Usuario.")
                                End If
                                sxu.Clear()
                            Next
                        End If

                    End If
                    ' Resetting dt keeps one role's captured user rows from being written again
                    ' for the next role.
                    dt = New DataTable
                Next

                'Se llega hasta las ultimas ramas de los roles 
                'actualiza los menus de los roles
                Dim Vector1() As String = pRol_HijoStr.Split(CChar(","))
                ' The role list is split again so each role's option rows can be rebuilt from the
                ' menu rows just written, the root's included.
                Dim RolHijo As String
                For Each RolHijo In Vector1
                    ' Ejecutar_Jerarquia_Rol_Opciones_Menu catches its own errors, so a failure
                    ' there is recorded in _MsgError and Save_Msg without stopping this loop.
                    Ejecutar_Jerarquia_Rol_Opciones_Menu(RolHijo, pModuloID)
                Next
                _Transaccion.Commit()
                'hereda permisos
                If Verificar_Herencia_Menu_Opciones_x_Rol(pDatos.Rows(0)("Rol_Id")) = False Then
                    _MsgError = "Problemas al heredar los permisos"
                    Return False

                End If
                Return True

            Catch ex As Exception
                _MsgError = ex.Message
                Save_Msg(Me, "Actualizar_Menu_Opciones_x_Rol", ex.Message)
                _Transaccion.RollBack()
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Replaces a user's option permissions from pDatos, whose rows carry Modulo_Id, Menu_Id,
        ''' Opcion_Id and Usuario_Id, inside one transaction. With pModulo_Id nonzero, a log entry
        ''' and a delete by the given module and user come first. In both branches the rows for the
        ''' module and user of the first pDatos row are then deleted and each pDatos row is sent to
        ''' an insert. Any helper failure throws, and the Catch rolls the transaction back.
        ''' </summary>
        Public Function Insert_Opciones_Menu_x_Usuario(ByVal pDatos As DataTable, Optional ByVal pModulo_Id As Integer = 0, Optional ByVal pUsuario_Id As Integer = 0) As Boolean
            Try
                ' BeginTransaction comes first so the log insert and the deletes below are undone
                ' together if a later step fails.
                _Transaccion.BeginTransaction()
                'guarda a la bitacora la informacion que se borrara de la tabla Seg_Menu_Opciones_x_Usuario
                If pModulo_Id <> 0 Then
                    'guarda a la bitacora la informacion que se borrara de la tabla Seg_Menu_Opciones_x_Usuario
                    If GuardarBitacoraBorrarXParametro(pModulo_Id) = False Then
                        Throw New Exception(MyBase.MSG_Error)
                    End If
                    'borra cualquier permiso existente del Modulo y el usuario
                    If Limpiar_Menu_Opciones_x_Usuario_X_Parametro(pModulo_Id, pUsuario_Id) = False Then
                        ' pUsuario_Id defaults to 0, so a caller passing a module also passes the
                        ' user for this delete to reach that user's rows.
                        Throw New Exception(MyBase.MSG_Error)
                    End If
                Else
                    'guarda a la bitacora la informacion que se borrara de la tabla Seg_Menu_Opciones_x_Usuario
                    If GuardarBitacoraBorrar(pDatos) = False Then
                        ' GuardarBitacoraBorrar writes a log row only for one Modulo_Id value and
                        ' otherwise returns True without writing.
                        Throw New Exception(MyBase.MSG_Error)
                    End If
                    'borra cualquier permiso existente del Modulo y el usuario
                    If Limpiar_Menu_Opciones_x_Usuario(pDatos) = False Then
                        Throw New Exception(MyBase.MSG_Error)
                    End If

                    'almacena Menu_Opciones_x_Usuario
                    If Insertar_Menu_Opciones_x_Usuario(pDatos) = False Then
                        Throw New Exception(MyBase.MSG_Error)
                    End If
                End If

                'borra cualquier permiso existente del Modulo y el usuario
                If Limpiar_Menu_Opciones_x_Usuario(pDatos) = False Then
                    ' These steps take module and user from the first pDatos row, so pDatos must
                    ' not be empty and should describe a single user and module.
                    Throw New Exception(MyBase.MSG_Error)
                End If

                'almacena Menu_Opciones_x_Usuario
                If Insertar_Menu_Opciones_x_Usuario(pDatos) = False Then
                    Throw New Exception(MyBase.MSG_Error)
                End If

                _Transaccion.Commit()
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Finds an option by module, menu name and option name. The first query turns
        ''' _Cols.Menu_Nombre into a Menu_Id stored in _Cols. The second loads the option whose
        ''' Opcion_Nombre equals _Cols.Nombre within that menu, with the same result handling as
        ''' ListKey. If no menu matches, Rows(0) throws and the Catch returns False; when several
        ''' match, the first row returned is used.
        ''' </summary>
        Public Function ListKeyOpcionNombre_MenuNombre() As Boolean
            Try
                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Nombre))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    _Cols.Menu_Id = CInt(Comando.Data.Rows(0)("Menu_Id"))
                    ' Clear resets the same TQuery so the option query starts without the menu
                    ' query's field, table and filters.
                    Comando.Clear()
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKeyNombre")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Comando.Where(New TField("A", "Opcion_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    If Comando.RowCount > 0 Then
                        _Eof = False
                        Me.Clear() 'Limpiamos la informacion previa

                        _Data.Tables.Add(Comando.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKeyOpcionNombre")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Resolves Menu_Id from _Cols.Menu_Nombre the same way as the previous method, then loads
        ''' the option by its full numeric key, so _Cols.Opcion_Id, not the option name, selects the
        ''' row.
        ''' </summary>
        Public Function ListKeyNombre() As Boolean
            Try
                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Nombre))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    _Cols.Menu_Id = CInt(Comando.Data.Rows(0)("Menu_Id"))
                    Comando.Clear()
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKeyNombre")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Comando.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    If Comando.RowCount > 0 Then
                        _Eof = False
                        Me.Clear() 'Limpiamos la informacion previa

                        _Data.Tables.Add(Comando.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKeyNombre")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Loads one option by module, numeric Menu_Id and Opcion_Nombre taken from _Cols, without
        ''' the menu name lookup; empty handling and Record_Load follow ListKey.
        ''' </summary>
        Public Function ListKeyOpcionNombre() As Boolean
            Try
                Dim Comando As New TQuery(_Transaccion.Conexion)
                'Arma el comando Select
                Comando.Selected(New TField("A", "Modulo_Id"))
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Opcion_Id"))
                Comando.Selected(New TField("A", "Opcion_Nombre"))
                Comando.Selected(New TField("A", "Opcion_Url"))
                Comando.Selected(New TField("A", "Opcion_Imagen"))
                Comando.Selected(New TField("A", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu_Opciones", "A", True))
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
                Comando.Where(New TField("A", "Opcion_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

                'Ejecuta el script de Busqueda
                If Comando.Open() Then
                    If Comando.RowCount > 0 Then
                        _Eof = False
                        Me.Clear() 'Limpiamos la informacion previa

                        _Data.Tables.Add(Comando.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListKeyOpcionNombre")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Lists every menu of _Cols.Modulo_Id with its options, including the Validar flag; the
        ''' left join keeps menus that have no options, with null option columns. Menu_Nombre_Corto
        ''' is returned under the name Menu_Nombre. The table is appended to _Data without Clear, so
        ''' it is Tables(0) only if _Data held no tables before.
        ''' </summary>
        Public Function ListaOpcionesValidar() As Boolean
            Try
                Dim wJoin As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones", "B", True)
                wJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                wJoin.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Menu_Padre"))
                Comando.Selected(New TField("A", "Menu_Nombre_Corto", "Menu_Nombre"))
                Comando.Selected(New TField("A", "Menu_Imagen"))
                Comando.Selected(New TField("B", "Opcion_Id"))
                Comando.Selected(New TField("B", "Opcion_Nombre"))
                Comando.Selected(New TField("B", "Opcion_Imagen"))
                Comando.Selected(New TField("B", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.From(wJoin)
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                Comando.OrdenBy("A", "Menu_Padre")
                Comando.OrdenBy("A", "Menu_Orden")

                If Comando.Open() Then
                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListaOpcionesValidar")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Same listing as ListaOpcionesValidar, but only rows whose Opcion_Id is greater than 0
        ''' are kept.
        ''' </summary>
        Public Function ListaOpcionesValidarAcesso() As Boolean
            Try
                Dim wJoin As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones", "B", True)
                wJoin.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                wJoin.Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))

                Dim Comando As New TQuery(_Transaccion.Conexion)
                Comando.Selected(New TField("A", "Menu_Id"))
                Comando.Selected(New TField("A", "Menu_Padre"))
                Comando.Selected(New TField("A", "Menu_Nombre_Corto", "Menu_Nombre"))
                Comando.Selected(New TField("A", "Menu_Imagen"))
                Comando.Selected(New TField("B", "Opcion_Id"))
                Comando.Selected(New TField("B", "Opcion_Nombre"))
                Comando.Selected(New TField("B", "Opcion_Imagen"))
                Comando.Selected(New TField("B", "Opcion_Validar"))

                Comando.From(New TFrom("Seg_Menu", "A", True))
                Comando.From(wJoin)
                ' The Opcion_Id condition below sits in the main Where. Rows where the left join
                ' found no option have a null Opcion_Id and fail the comparison, so menus without
                ' options are not listed.
                Comando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
                'Muestra todo, para Acceso no puede haber opcion 0
                Comando.Where(New TField("B", "Opcion_Id"), OperadoresFiltros.Mayor, New TValue(0))

                Comando.OrdenBy("A", "Menu_Padre")
                Comando.OrdenBy("A", "Menu_Orden")

                If Comando.Open() Then
                    _Data.Tables.Add(Comando.Data)
                    Return True
                Else
                    Save_Msg(Me, Comando.MSG_Error, "ListaOpcionesValidar")
                    _MsgError = Comando.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Writes back the Opcion_Validar flag of each row in _Data.Tables(0), one Modify per row,
        ''' so that table must carry Modulo_Id, Menu_Id, Opcion_Id and Opcion_Validar columns. There
        ''' is no transaction here: rows before a failing one stay updated, and the loop stops at
        ''' the first failure. _Cols is overwritten on each pass and ends holding the last row's key
        ''' and flag.
        ''' </summary>
        Public Function ActualizarOpcionesValidar() As Boolean
            Try
                Dim Val As Boolean
                Dim dr As DataRow = Nothing
                ' Only Tables(0) is read; any tables appended after it are ignored.
                For Each dr In _Data.Tables(0).Rows
                    Val = CBool(dr("Opcion_Validar"))
                    _Cols.Validar = Val
                    _Cols.Modulo_Id = CInt(dr("Modulo_Id"))
                    _Cols.Menu_Id = CInt(dr("Menu_Id"))
                    _Cols.Opcion_Id = CInt(dr("Opcion_Id"))
                    ' Modify reads the key and flag from _Cols, which is why each row is copied
                    ' there first.
                    If Not Modify() Then
                        Return False
                    End If
                Next
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the first row of _Data.Tables(0) into _Cols after resetting it, so it runs only
        ''' after a lookup has put at least one row there; the ListKey methods call it only when
        ''' RowCount is above 0.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            Dim dr As DataRow = _Data.Tables(0).Rows(0)

            _Cols.Modulo_Id = CInt(dr.Item("Modulo_Id"))
            _Cols.Menu_Id = CInt(dr.Item("Menu_Id"))
            _Cols.Opcion_Id = CInt(dr.Item("Opcion_Id"))
            _Cols.Nombre = CStr(dr.Item("Opcion_Nombre"))
            _Cols.Url = CStr(dr.Item("Opcion_Url"))
            _Cols.Imagen = CStr(dr.Item("Opcion_Imagen"))
            _Cols.Validar = CBool(dr.Item("Opcion_Validar"))
            dr = Nothing
        End Sub
        ''' <summary>
        ''' Gives the next Opcion_Id within the current Modulo_Id and Menu_Id as MAX + 1. With
        ''' options 1, 2 and 5 it returns 6, so gaps are not reused. An empty menu gives a null MAX
        ''' and returns 1, and a failed query raises its error.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim MiComando As New TQuery(_Transaccion.Conexion)
            MiComando.Selected(New TMax(New TField("A", "Opcion_Id"), "Maximo"))
            MiComando.From(New TFrom("Seg_Menu_Opciones", "A", True))
            MiComando.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            MiComando.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))

            If MiComando.Open() Then
                If IsDBNull(MiComando.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return MiComando.Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(MiComando.MSG_Error)
            End If
        End Function
#Region "PROCEDIMIENTOS PRIVADOS"
        ''' <summary>
        ''' Deletes all option permissions of the module and user found in the first pDatos row; an
        ''' empty table throws at Rows(0) and the Catch returns False.
        ''' </summary>
        Private Function Limpiar_Menu_Opciones_x_Usuario(ByVal pDatos As DataTable) As Boolean
            Try
                Dim DeleteC As New TDelete(_Transaccion.Conexion)
                DeleteC.Table = "Seg_Menu_Opciones_x_Usuario"
                DeleteC.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pDatos.Rows(0)("Modulo_Id")))
                DeleteC.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pDatos.Rows(0)("Usuario_Id")))

                If DeleteC.Execute() Then
                    Return True
                Else

                    _MsgError = DeleteC.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Same delete as the table form, with module and user passed directly, so a caller can
        ''' clear a user's permissions without supplying any rows.
        ''' </summary>
        Private Function Limpiar_Menu_Opciones_x_Usuario_X_Parametro(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
            Try
                Dim DeleteC As New TDelete(_Transaccion.Conexion)
                DeleteC.Table = "Seg_Menu_Opciones_x_Usuario"
                DeleteC.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
                DeleteC.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

                If DeleteC.Execute() Then
                    Return True
                Else
                    _MsgError = DeleteC.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Inserts one Seg_Menu_Opciones_x_Usuario row per pDatos row, each with the current time,
        ''' reusing a single TInsert that is cleared after each row.
        ''' </summary>
        Private Function Insertar_Menu_Opciones_x_Usuario(ByVal pDatos As DataTable) As Boolean
            Try
                Dim dr As DataRow
                Dim MiInsert As New TInsert(_Transaccion.Conexion)
                For Each dr In pDatos.Rows
                    MiInsert.Table = "Seg_Menu_Opciones_x_Usuario"
                    MiInsert.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                    MiInsert.Into("Menu_Id", New TValue(dr("Menu_Id")))
                    MiInsert.Into("Opcion_Id", New TValue(dr("Opcion_Id")))
                    MiInsert.Into("Usuario_Id", New TValue(dr("Usuario_Id")))
                    MiInsert.Into("Opcion_Fec_Actualizacion", New TValue(Now))
                    MiInsert.Execute()  'Ejecuta la insercion
                    MiInsert.Clear()
                Next
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Prunes a role's option permissions in one module to those listed in pDatos. It first
        ''' prunes the matching user rows through Borrar_Menu_Opciones_x_Usuario and returns False
        ''' if that fails. Then it reads the role's current Seg_Menu_Opciones_x_Rol rows and deletes
        ''' each whose Menu_Id and Opcion_Id pair is absent from pDatos. Rows present in both are
        ''' left alone, and an empty current list returns True.
        ''' </summary>
        Private Function Borrar_Menu_Opciones_x_Rol(ByVal pModuloId As Integer, ByVal pRol_Id As Integer, ByVal pDatos As DataTable) As Boolean
            Try
                Dim blnBorrar As Boolean = True
                Dim drBorrado As DataRow = Nothing
                Dim drInsertado As DataRow = Nothing
                If Borrar_Menu_Opciones_x_Usuario(pModuloId, pRol_Id, pDatos) Then
                    ''borra permisos de la tabla de Seg_Menu_Opciones_x_Rol, si el permiso ya no esta en el arreglo actualizado
                    Dim sqlPermisoAnterior As New TQuery(_Transaccion.Conexion)
                    sqlPermisoAnterior.Selected(New TField("A", "Menu_Id"))
                    sqlPermisoAnterior.Selected(New TField("A", "Opcion_Id"))
                    sqlPermisoAnterior.From(New TFrom("Seg_Menu_Opciones_x_Rol", "A", True))
                    sqlPermisoAnterior.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                    sqlPermisoAnterior.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                    If sqlPermisoAnterior.Open Then
                        If sqlPermisoAnterior.RowCount > 0 Then
                            For Each drBorrado In sqlPermisoAnterior.Data.Rows
                                For Each drInsertado In pDatos.Rows
                                    ' The match uses menu and option only; pDatos's Rol_Id and
                                    ' Modulo_Id are not compared. For example, with existing pairs
                                    ' (4,1) and (4,2) and pDatos holding (4,1) and (4,3), only
                                    ' (4,2) is deleted.
                                    If drBorrado("Menu_Id") = drInsertado("Menu_Id") And _
                                        drBorrado("Opcion_Id") = drInsertado("Opcion_Id") Then
                                        blnBorrar = False
                                        Exit For
                                    End If
                                Next
                                If blnBorrar Then
                                    Dim DeleteC As New TDelete(_Transaccion.Conexion)
                                    DeleteC.Table = "Seg_Menu_Opciones_x_Rol"
                                    DeleteC.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                                    DeleteC.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                                    DeleteC.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(drBorrado("Menu_Id")))
                                    DeleteC.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(drBorrado("Opcion_Id")))

                                    If Not DeleteC.Execute() Then
                                        _MsgError = DeleteC.MSG_Error
                                        Return False
                                    End If
                                Else
                                    ' The flag is reset after a kept row so the next existing row
                                    ' starts as a deletion candidate again.
                                    blnBorrar = True
                                End If
                            Next
                            Return True
                        Else
                            'No existen datos
                            Return True
                        End If
                    Else
                        _MsgError = sqlPermisoAnterior.MSG_Error
                        Return False
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        'Para perfiles
        Private Function Borrar_Menu_Opciones_x_Usuario(ByVal pModuloId As Integer, ByVal pRol_Id As Integer, ByVal pDatos As DataTable) As Boolean
            ' Prunes user option permissions for the users whose Seg_Usuario.Rol_Id is pRol_Id:
            ' each of their rows in the module whose menu and option pair is absent from pDatos is
            ' deleted for that user. Users are found through the Rol_Id column on Seg_Usuario, not
            ' through Seg_Usuario_x_Rol.
            Try
                Dim blnBorrar As Boolean = True
                Dim drBorrado As DataRow = Nothing
                Dim drInsertado As DataRow = Nothing
                ''borra permisos de la tabla de Seg_Menu_Opciones_x_Usuario, si el permiso ya no esta en el arreglo actualizado
                Dim sqlPermisoAnterior As New TQuery(_Transaccion.Conexion)
                sqlPermisoAnterior.Selected(New TField("A", "Menu_Id"))
                sqlPermisoAnterior.Selected(New TField("A", "Opcion_Id"))
                sqlPermisoAnterior.Selected(New TField("A", "Usuario_Id"))
                sqlPermisoAnterior.From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A", True))
                sqlPermisoAnterior.From(New TFrom("Seg_Usuario", "B", True))
                sqlPermisoAnterior.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                sqlPermisoAnterior.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                sqlPermisoAnterior.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))


                If sqlPermisoAnterior.Open Then
                    If sqlPermisoAnterior.RowCount > 0 Then
                        For Each drBorrado In sqlPermisoAnterior.Data.Rows
                            For Each drInsertado In pDatos.Rows
                                ' pDatos rows are matched on menu and option alone, so a pair
                                ' listed once keeps that pair for every user of the role.
                                If (drBorrado("Menu_Id") = drInsertado("Menu_Id") And drBorrado("Opcion_Id") = drInsertado("Opcion_Id")) Then
                                    blnBorrar = False
                                    Exit For
                                End If
                            Next
                            If blnBorrar Then
                                Dim DeleteC As New TDelete(_Transaccion.Conexion)
                                DeleteC.Table = "Seg_Menu_Opciones_x_Usuario"
                                DeleteC.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                                DeleteC.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(drBorrado("Usuario_Id")))
                                DeleteC.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(drBorrado("Menu_Id")))
                                DeleteC.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(drBorrado("Opcion_Id")))

                                If Not DeleteC.Execute() Then
                                    Return False
                                End If
                            Else
                                blnBorrar = True
                            End If
                        Next
                        Return True
                    Else
                        'No existen datos
                        Return True
                    End If

                Else
                    Return False
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        'Para roles
        Private Function Borrar_Menu_Opciones_x_Rol(ByVal pModuloId As Integer, ByVal pRol_Id As Integer) As Boolean
            ' Deletes all Seg_Menu_Opciones_x_Rol rows for the module and role; blnBorrar is set
            ' to True just before the test, so the delete always runs.
            Try
                Dim blnBorrar As Boolean = True
                Dim drBorrado As DataRow = Nothing
                Dim drInsertado As DataRow = Nothing
                If blnBorrar Then
                    'borra las opciones personalizadas de la tabla Seg_Menu_Opciones_x_Rol del rol.
                    Dim DeleteC As New TDelete(_Transaccion.Conexion)
                    DeleteC.Table = "Seg_Menu_Opciones_x_Rol"
                    DeleteC.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                    DeleteC.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                    If Not DeleteC.Execute() Then
                        _MsgError = DeleteC.MSG_Error
                        Return False
                    End If
                Else
                    blnBorrar = True
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Appends each descendant of pRol_Padre to pRolStr, passed ByRef, by querying Seg_Rol for
        ''' direct children and recursing on each child before moving to the next. For example,
        ''' starting from 3, where role 3 has children 5 and 7 and role 5 has child 9, the string
        ''' grows to 3,5 then 3,5,9 and ends as 3,5,9,7. Sibling order follows the order the query
        ''' returns rows, and a failed query adds nothing for that branch.
        ''' </summary>
        Private Function Roles(ByRef pRolStr As String, ByVal pRol_Padre As Integer) As Boolean
            Dim myDr As DataRow = Nothing
            Dim blnWrite As Boolean
            Dim sqlRolesHijos As New TQuery(_Transaccion.Conexion)
            sqlRolesHijos.Selected(New TField("A", "Rol_Id"))
            sqlRolesHijos.From(New TFrom("Seg_Rol", "A", True))
            sqlRolesHijos.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Igual, New TValue(pRol_Padre))

            If sqlRolesHijos.Open Then
                If sqlRolesHijos.RowCount > 0 Then
                    For Each myDr In sqlRolesHijos.Data.Rows
                        ' Each id is appended before the recursive call, so a parent always
                        ' precedes its own descendants in the string.
                        pRolStr = pRolStr & "," & myDr("Rol_Id").ToString
                        blnWrite = Roles(pRolStr, myDr("Rol_Id"))
                    Next
                End If

            End If
        End Function
        ''' <summary>
        ''' Runs the stored procedure Seg_Heredar_Permisos_Rol with the role id as its single input.
        ''' A failed run is logged and returns False, which the callers report as an inheritance
        ''' problem after their Commit.
        ''' </summary>
        Private Function Verificar_Herencia_Menu_Opciones_x_Rol(ByVal pRol_Id As Integer) As Boolean
            Try

                Dim spRep As New TStoreProcedure(_Transaccion.Conexion)

                spRep.SpName = "Seg_Heredar_Permisos_Rol"
                spRep.Param(New TValue(pRol_Id), TTipoParamSP.Input)
                If Not spRep.Execute Then
                    Save_Msg(Me, spRep.MSG_Error, "Verificar_Herencia_Menu_x_Rol")
                    _MsgError = spRep.MSG_Error
                    Return False
                End If
                Return True
                'No se puede heredar el archivo Seg_Menu_Opciones_x_Usuario, 
                'por que el archivo Seg_Menu_Opciones_x_Rol no tiene el id de usuario , 
                'realmente el permiso se hereda al tener herencia a sus hijos en la tabla Seg_Usuarios_x_Rol.
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        Private Function Verificar_Herencia_Menu_Opciones_x_Rol_Heredado(ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As Boolean
            Try

                Dim spRep As New TStoreProcedure(_Transaccion.Conexion)

                spRep.SpName = "P_Hereda_Seg_Menu_Opciones"
                ' The six inputs are positional, so their order must match the procedure: 0, the
                ' role id, the module id, 0, 0 and the text heredar.
                spRep.Param(New TValue(0), TTipoParamSP.Input)
                spRep.Param(New TValue(pRol_Id), TTipoParamSP.Input)
                spRep.Param(New TValue(pModulo_Id), TTipoParamSP.Input)
                spRep.Param(New TValue(0), TTipoParamSP.Input)
                spRep.Param(New TValue(0), TTipoParamSP.Input)
                spRep.Param(New TValue("heredar"), TTipoParamSP.Input)

                If Not spRep.Execute Then
                    Throw New Exception(spRep.MSG_Error)

                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "P_Actualiza_Seg_Menu_Opciones_x_Usuario")
                _MsgError = ex.Message
                Return False
            End Try
        End Function
#End Region
#Region "AD-HOC APLICACIONES"
        ''' <summary>
        ''' Writes one Bit_Tabla_Borrar entry naming Seg_Menu_Opciones_x_Usuario, with the integer
        ''' received stored in Consecutivo and the current time as the deletion date;
        ''' Insert_Opciones_Menu_x_Usuario passes the module id.
        ''' </summary>
        Private Function GuardarBitacoraBorrarXParametro(ByVal pDatos As Integer) As Boolean
            Try
                'Guarda a la bitacora el borrado de información de la tabla Seg_Menu_Opciones_x_Usuario
                Dim MiInsert As New TInsert(_Transaccion.Conexion)
                MiInsert.Table = "Bit_Tabla_Borrar"
                MiInsert.Into("Tabla_Nombre", New TValue("Seg_Menu_Opciones_x_Usuario"))
                MiInsert.Into("Consecutivo", New TValue(pDatos))
                MiInsert.Into("Tabla_Fec_Borra", New TValue(Now))
                If Not MiInsert.Execute() Then
                    Save_Msg(Me, MiInsert.MSG_Error, "GuardarBitacoraBorrar")
                    _MsgError = MiInsert.MSG_Error
                    Return False
                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Inserts one Seg_Menu_Opciones_x_Rol row per row of pDt with the current time. Success is
        ''' judged by RowAfected rather than by Execute's result: zero affected rows stops the loop
        ''' and returns False with the builder's error. Earlier inserts stay in the caller's
        ''' transaction, which the callers roll back by throwing.
        ''' </summary>
        Private Function Insertar_Menu_Opciones_x_Rol(ByVal pDt As DataTable) As Boolean
            Try
                Dim dr As DataRow
                'almacena los datos
                Dim ISeg_Opcion_x_Rol As New TInsert(_Transaccion.Conexion)
                For Each dr In pDt.Rows
                    ISeg_Opcion_x_Rol.Table = "Seg_Menu_Opciones_x_Rol"
                    ISeg_Opcion_x_Rol.Into("Modulo_Id", New TValue(dr("Modulo_Id")))
                    ISeg_Opcion_x_Rol.Into("Menu_Id", New TValue(dr("Menu_Id")))
                    ISeg_Opcion_x_Rol.Into("Opcion_Id", New TValue(dr("Opcion_Id")))
                    ' Rol_Id comes from each row, so a table holding rows for several roles
                    ' inserts each under its own role.
                    ISeg_Opcion_x_Rol.Into("Rol_Id", New TValue(dr("Rol_Id")))
                    ISeg_Opcion_x_Rol.Into("MOxR_Fec_Actualizacion", New TValue(Now))
                    ISeg_Opcion_x_Rol.Execute()

                    If ISeg_Opcion_x_Rol.RowAfected = 0 Then
                        _MsgError = ISeg_Opcion_x_Rol.MSG_Error
                        Return False
                    Else
                        ISeg_Opcion_x_Rol.Clear()
                    End If
                Next
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Writes a log entry only when the first row's Modulo_Id equals 2, storing that row's
        ''' Usuario_Id as Consecutivo. Any other module returns True without writing, and an empty
        ''' table throws at Rows(0) and returns False.
        ''' </summary>
        Private Function GuardarBitacoraBorrar(ByVal pDatos As DataTable) As Boolean
            Try
                'Guarda a la bitacora el borrado de información de la tabla Seg_Menu_Opciones_x_Usuario
                'Si el cambio es de opciones a users
                If pDatos.Rows(0)("Modulo_Id") = 2 Then
                    Dim MiInsert As New TInsert(_Transaccion.Conexion)
                    MiInsert.Table = "Bit_Tabla_Borrar"
                    MiInsert.Into("Tabla_Nombre", New TValue("Seg_Menu_Opciones_x_Usuario"))
                    MiInsert.Into("Consecutivo", New TValue(pDatos.Rows(0)("Usuario_Id")))
                    MiInsert.Into("Tabla_Fec_Borra", New TValue(Now))
                    If Not MiInsert.Execute() Then
                        Save_Msg(Me, MiInsert.MSG_Error, "GuardarBitacoraBorrar")
                        _MsgError = MiInsert.MSG_Error
                        Return False

                    End If
                End If
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds a role's option permissions in one module from its menu permissions. All its
        ''' Seg_Menu_Opciones_x_Rol rows for the module are deleted, then each option defined in
        ''' Seg_Menu_Opciones for each menu the role holds in Seg_Menu_x_Rol is inserted. For
        ''' example, a role holding menus 10 and 12, where menu 10 has options 1 and 2 and menu 12
        ''' has option 1, ends with three rows. Errors are caught here and surface only through
        ''' Save_Msg and _MsgError.
        ''' </summary>
        Private Sub Ejecutar_Jerarquia_Rol_Opciones_Menu(ByVal pRolID As Integer, ByVal pModuloID As Integer)
            Try
                'Primero Borrar contenido en la base 
                'Elimina el contenido anterior 
                Dim DltSeg_Menu_Opciones_x_Rol As New TDelete(_Transaccion.Conexion)
                'Elimina antes de insertar
                DltSeg_Menu_Opciones_x_Rol.Table = "Seg_Menu_Opciones_x_Rol"
                ' The delete runs before the menus are read, so a role with no Seg_Menu_x_Rol rows
                ' in the module ends with no option rows in that module.
                DltSeg_Menu_Opciones_x_Rol.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloID))
                DltSeg_Menu_Opciones_x_Rol.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRolID))
                If Not DltSeg_Menu_Opciones_x_Rol.Execute() Then
                    Throw New Exception("Se produjo un error eliminando la informacion de la tabla Seg_Menu_Opciones_x_Rol.")
                End If

                'Segundo almacenar contenido de la tabla
                Dim SqlSelSeg_Menu_x_Rol As New TQuery(_Transaccion.Conexion)
                SqlSelSeg_Menu_x_Rol.Selected(New TField("A", "Modulo_Id"))
                SqlSelSeg_Menu_x_Rol.Selected(New TField("A", "Menu_Id"))
                SqlSelSeg_Menu_x_Rol.Selected(New TField("A", "Rol_Id"))
                SqlSelSeg_Menu_x_Rol.Selected(New TField("A", "MxR_Fec_Actualizacion"))
                SqlSelSeg_Menu_x_Rol.From(New TFrom("Seg_Menu_x_Rol", "A", True))
                SqlSelSeg_Menu_x_Rol.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRolID))
                SqlSelSeg_Menu_x_Rol.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloID))
                Dim ConsecutivosMenu As DataTable
                If SqlSelSeg_Menu_x_Rol.Open Then
                    If SqlSelSeg_Menu_x_Rol.Data.Rows.Count > 0 Then
                        ConsecutivosMenu = New DataTable
                        ConsecutivosMenu = SqlSelSeg_Menu_x_Rol.Data
                        For Each dr As DataRow In ConsecutivosMenu.Rows
                            'Recorre el consecutivo de menu para buscar el contenido en la tabla Seg_Menu_Opciones
                            Dim SqlSelSeg_Menu_Opciones As New TQuery(_Transaccion.Conexion)
                            SqlSelSeg_Menu_Opciones.Selected(New TField("A", "Modulo_Id"))
                            SqlSelSeg_Menu_Opciones.Selected(New TField("A", "Menu_Id"))
                            SqlSelSeg_Menu_Opciones.Selected(New TField("A", "Opcion_Id"))
                            SqlSelSeg_Menu_Opciones.From(New TFrom("Seg_Menu_Opciones", "A", True))
                            ' Options are looked up by the menu and module of each Seg_Menu_x_Rol
                            ' row, and all of that menu's options are taken, with no per-option
                            ' selection.
                            SqlSelSeg_Menu_Opciones.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(CInt(dr("Menu_Id"))))
                            SqlSelSeg_Menu_Opciones.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(CInt(dr("Modulo_Id"))))
                            If SqlSelSeg_Menu_Opciones.Open Then
                                If SqlSelSeg_Menu_Opciones.Data.Rows.Count > 0 Then
                                    Dim ConsecutivosMenuOpciones As New DataTable
                                    ConsecutivosMenuOpciones = SqlSelSeg_Menu_Opciones.Data
                                    For Each drOpciones_Menu As DataRow In ConsecutivosMenuOpciones.Rows
                                        'Una vez almacenado el consecutivo de menu en la tabla Seg_Menu_Opciones
                                        'se almacena en la tabla Seg_Menu_Opciones_x_Rol
                                        Dim ISeg_Menu_Opciones_x_Rol As New TInsert(_Transaccion.Conexion)
                                        ' A new TInsert is created for each option, so no Clear is
                                        ' needed between rows.
                                        ISeg_Menu_Opciones_x_Rol.Table = "Seg_Menu_Opciones_x_Rol"
                                        ISeg_Menu_Opciones_x_Rol.Into("Modulo_Id", New TValue(CInt(drOpciones_Menu("Modulo_Id"))))
                                        ISeg_Menu_Opciones_x_Rol.Into("Menu_Id", New TValue(CInt(drOpciones_Menu("Menu_Id"))))
                                        ISeg_Menu_Opciones_x_Rol.Into("Opcion_Id", New TValue(CInt(drOpciones_Menu("Opcion_Id"))))
                                        ISeg_Menu_Opciones_x_Rol.Into("Rol_Id", New TValue(pRolID))
                                        If Not ISeg_Menu_Opciones_x_Rol.Execute Then
                                            Throw New Exception("Se produjo un error almacenando la informacion de la tabla Seg_Menu_Opciones_x_Rol.")

                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
            End Try
        End Sub
#End Region
    End Class
End Namespace
