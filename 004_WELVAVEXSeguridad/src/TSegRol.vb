' Manages security roles in Seg_Rol and their links to menus, menu options, companies, chains,
' branches and the role log, building every statement through the AccesoDatos query objects on the
' connection held by _Transaccion. The current role lives in _Cols: Insert, Modify and the delete
' methods read it, ListKey fills it through Record_Load, and several listing methods reset it
' after loading. Read methods either put result tables in _Data, some after Clear and some
' appended, or return lists of TRegSegRol; failures are logged through MENSAJES and kept in
' _MsgError, with False or Nothing as the result. Insert, the cascade deletes and the location
' savers open a transaction, commit on success and roll back on any exception, while Modify,
' Remove and the stored-procedure call open none of their own. Option Compare Text makes string
' comparisons case-insensitive, including the InStr checks on constraint names in
' Delete_Menu_x_Rol.
Option Compare Text

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad

    ''' <summary>
    ''' Table manager for one role at a time. It overrides the TManagerTable write, read and
    ''' identity members and uses the inherited _Transaccion, _Data, _Eof and _MsgError as the state
    ''' shared between its calls.
    ''' </summary>
    Public Class TSegRol
        Inherits WELVAVEX.AccesoTablas.TManagerTable

        ''' <summary>
        ''' The current role record. Insert, Modify, Remove and all private delete and copy helpers
        ''' take Rol_Id and Padre from here, so it must be filled before any of them runs.
        ''' </summary>
        Private _Cols As New WELVAVEX.AccesoTablas.TRegSegRol()

        ''' <summary>
        ''' The connection is only passed to the base class, and every query below reaches it again
        ''' through _Transaccion.Conexion.
        ''' </summary>
        Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        ''' <summary>
        ''' Setting Col replaces the record that the write methods read. ListKey and several listing
        ''' methods overwrite or reinitialize it, so set it again after those calls before writing.
        ''' </summary>
        Public Property Col() As WELVAVEX.AccesoTablas.TRegSegRol
            Get
                Return _Cols
            End Get
            Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegRol)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Creates the role and, for a child role, copies its parent's permissions, all inside one
        ''' transaction. Any step that returns False is turned into an exception so that the single
        ''' catch rolls back every row written so far and keeps the message in _MsgError.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                _Transaccion.BeginTransaction()
                ' Insertar_Rol also assigns the new Rol_Id into _Cols, and the two copy steps
                ' below depend on that id being set first.
                If Not Insertar_Rol() Then Throw New Exception(MSG_Error)
                ' A role with Padre 0 starts with no menus. Otherwise, with Padre 5 and new id 13,
                ' every menu row and every menu option row of role 5 is duplicated under role 13.
                If _Cols.Padre <> 0 Then
                    If Not Insertar_Menu_x_Rol() Then Throw New Exception(MSG_Error)
                    If Not Insertar_Menu_Opciones_x_Rol() Then Throw New Exception(MSG_Error)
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
        ''' Updates the role whose Rol_Id is in _Cols. It opens no transaction of its own, so it
        ''' runs under whatever state _Transaccion is in. The creator and creation date columns are
        ''' not part of the update and keep their stored values.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                Registros.Table = "Seg_Rol"
                Registros.SetValue("Rol_Nombre", New TValue(_Cols.Nombre))
                Registros.SetValue("Rol_Padre", New TValue(_Cols.Padre))
                Registros.SetValue("Rol_Nivel", New TValue(_Cols.Nivel))
                ' The update time comes from the local clock, as it does in Insertar_Rol.
                Registros.SetValue("Rol_Fec_Actualizacion", New TValue(Now))
                Registros.SetValue("Rol_Porc_Cambio_Precio", New TValue(_Cols.Porc_Cambio_Precio))
                Registros.SetValue("Rol_Ver_Todas_Sucursal_Rep", New TValue(_Cols.Ver_Todas_Sucursales))
                Registros.SetValue("Usuario_Id_Actualiza", New TValue(_Cols.Usuario_Id_Actualiza))
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                ' A failed execute is logged under the method name and its text is copied into
                ' _MsgError before returning False, without raising.
                If Not Registros.Execute Then
                    MENSAJES.Metodos.Save_Msg(Me, Registros.MSG_Error, "Modify")
                    _MsgError = Registros.MSG_Error
                    Return False
                End If
                Return True
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the role's child rows and then the Seg_Rol row. It begins no transaction, so a
        ''' failure part way leaves the earlier deletes in place unless a caller wraps it, as both
        ''' Eliminar_Rol_Cascada methods do.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try

                ' The order is child tables first and the Seg_Rol row last. Each helper writes its
                ' own message into _MsgError on failure, and that message becomes the exception
                ' text, so the first failing step stops the chain.
                If Not Delete_Menu_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Menu_Opciones_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Empresa_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Cadena_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Sucursal_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Bitacora_x_Rol() Then Throw New Exception(_MsgError)

                ' The final delete is keyed only by Rol_Id, and its own error text is used if it
                ' fails.
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Rol"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                If Not Registros.Execute() Then Throw New Exception(Registros.MSG_Error)
                Return True
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads one role by the Rol_Id already set in _Cols. On success it replaces _Data with the
        ''' single result table and copies its first row into _Cols through Record_Load.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Try

                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("A", "Rol_Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre"))
                Qry.Selected(New TField("A", "Rol_Nivel"))
                Qry.Selected(New TField("A", "Rol_Porc_Cambio_Precio"))
                Qry.Selected(New TField("A", "Rol_Ver_Todas_Sucursal_Rep"))
                Qry.Selected(New TField("A", "Usuario_Id_Crea"))
                Qry.Selected(New TField("A", "Usuario_Id_Actualiza"))
                Qry.Selected(New TField("A", "Rol_Fec_Creacion"))

                Qry.From(New TFrom("Seg_Rol", "A"))
                Qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                ' Three outcomes: rows found gives True with _Cols filled, no rows gives False
                ' with "No hay datos", and a query that fails to open gives False with the query's
                ' error.
                If Qry.Open Then
                    If Qry.RowCount > 0 Then
                        _Eof = False
                        ' Clear must come before the Add, because Record_Load reads table 0 of
                        ' _Data and would otherwise find an older table there.
                        Clear()
                        _Data.Tables.Add(Qry.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' Initialize resets _Cols, including the Rol_Id that was just searched
                        ' for, so a caller must set it again before retrying or writing.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Lists Id and Nombre of every role whose parent differs from Param.Id, into a freshly
        ''' cleared _Data. An empty result still returns True and only sets _Eof.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Id", "Id"))
                Qry.Selected(New TField("A", "Rol_Nombre", "Nombre"))
                Qry.From(New TFrom("Seg_Rol", "A"))
                ' With Param.Id 0, every role whose Rol_Padre is not 0 is returned, that is all
                ' child roles.
                Qry.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Diferente, New TValue(Param.Id))
                If Qry.Open() Then
                    ' _Eof is True exactly when no row came back.
                    _Eof = Qry.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    ' The current record is reset after loading, so _Cols no longer holds a role
                    ' after this call.
                    _MsgError = "" : _Cols.Initialize()
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Builds the full location tree of companies, chains, three levels and branches in a table
        ''' named Localizaciones, then adds the role's assigned company and branch pairs as the
        ''' Asociadas table through ObtenerLocalizacionesAsociadas.
        ''' </summary>
        Public Function Obtener_Localizacion(ByVal pRol_Id As Integer) As Boolean

            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                Qry.Selected(New TField("A", "Emp_Id"))
                Qry.Selected(New TField("A", "Emp_Nombre"))
                Qry.Selected(New TField("F", "Cadena_Id"))
                Qry.Selected(New TField("F", "Cadena_Nombre"))
                Qry.Selected(New TField("B", "Nivel1_Id"))
                Qry.Selected(New TField("B", "Nivel1_Nombre"))
                Qry.Selected(New TField("C", "Nivel2_Id"))
                Qry.Selected(New TField("C", "Nivel2_Nombre"))
                Qry.Selected(New TField("D", "Nivel3_Id"))
                Qry.Selected(New TField("D", "Nivel3_Nombre"))
                Qry.Selected(New TField("E", "Suc_Id"))
                Qry.Selected(New TField("E", "Suc_Nombre"))
                Qry.Selected(New TField("E", "Suc_CEDI"))
                ' Every row carries a constant Asociado column of 0, which the query itself never
                ' sets to anything else.
                Qry.Selected(New TValue(0, "Asociado"))

                ' The six tables are listed in From and linked only by the Where conditions below,
                ' so each result row is one branch with its full path.
                Qry.From(New TFrom("Empresa", "A"))
                Qry.From(New TFrom("Nivel1", "B"))
                Qry.From(New TFrom("Nivel2", "C"))
                Qry.From(New TFrom("Nivel3", "D"))
                Qry.From(New TFrom("Sucursal", "E"))
                Qry.From(New TFrom("Cadena", "F"))
                ' Each level is matched to the level above on company and on all ancestor ids.
                ' Only ids greater than 0 are kept at Nivel1, Nivel2, Nivel3 and branch, so a
                ' branch needs a real id at every level to appear.
                Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Qry.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

                Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                Qry.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
                Qry.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

                Qry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                Qry.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
                Qry.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
                Qry.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

                Qry.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                Qry.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                Qry.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
                Qry.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
                Qry.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

                ' The chain is matched to the branch on company and Cadena_Id, so a branch appears
                ' only when its chain exists in Cadena for the same company.
                Qry.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                Qry.Where(New TField("F", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))

                ' Ordering runs from company name down to branch name, giving a tree order for
                ' display.
                Qry.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("F", "Cadena_Nombre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

                If Qry.Open() Then
                    _Eof = Qry.RowCount <= 0
                    ' Clear comes first, so "Localizaciones" is the first table and "Asociadas"
                    ' the second. A later failure of ObtenerLocalizacionesAsociadas makes the
                    ' method return False.
                    Clear()
                    Qry.Data.TableName = "Localizaciones"
                    _Data.Tables.Add(Qry.Data)
                    If Not ObtenerLocalizacionesAsociadas(pRol_Id) Then Return False
                    ' ObtenerLocalizacionesAsociadas has already reset _Cols and cleared _MsgError
                    ' on success, and the same reset is repeated here.
                    _MsgError = "" : _Cols.Initialize()
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Obtener_Localizacion")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Loads company and chain rows for the role from the table function FN_Seg_EmpCad_x_Rol
        ''' into a cleared _Data as Localizaciones. It does not add an Asociadas table.
        ''' </summary>
        Public Function Obtener_LocalizacionFas(ByVal pRol_Id As Integer) As Boolean

            Try

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                ' rol_padre stays 0 when the role is not found or when the lookup fails to open,
                ' and neither case stops the method.
                Dim rol_padre As Integer = 0
                Dim rols As New TQuery(_Transaccion.Conexion)
                rols.Selected(New TField("Rol_Padre"))
                rols.From(New TFrom("Seg_Rol", True))
                rols.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If rols.Open Then
                    If rols.RowCount > 0 Then
                        ' Only the first row is read, and Rol_Id is matched by equality.
                        rol_padre = rols.Data.Rows(0)("Rol_Padre")
                    End If
                End If

                Qry.Selected(New TField("A", "Emp_Id"))
                Qry.Selected(New TField("A", "Emp_Nombre"))
                Qry.Selected(New TField("A", "Cadena_Id"))
                Qry.Selected(New TField("A", "Cadena_Nombre"))
                ' The last selected field text also carries the From clause, so the query reads
                ' from the table function called with the parent id and the role id. For parent 3
                ' and role 7 the text ends with FN_Seg_EmpCad_x_Rol(3,7) A.
                Qry.Selected(New TField("A", "Marcada " & String.Format("From FN_Seg_EmpCad_x_Rol({0},{1}) A", rol_padre, pRol_Id)))

                If Qry.Open() Then
                    _Eof = Qry.RowCount <= 0
                    Clear()
                    Qry.Data.TableName = "Localizaciones"
                    _Data.Tables.Add(Qry.Data)
                    _MsgError = "" : _Cols.Initialize()
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Obtener_LocalizacionFAS")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Lists id, name and parent of every role whose level differs from pNivel_Padre, ordered
        ''' by parent and then id. It calls no Clear, so the table is appended after any already in
        ''' _Data.
        ''' </summary>
        Public Function Lista_Hijos_Rol(ByVal pNivel_Padre As Integer) As Boolean
            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("A", "Rol_Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre"))

                Qry.From(New TFrom("Seg_Rol", "A"))
                ' With pNivel_Padre 1, all roles at any level other than 1 are returned.
                Qry.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.Diferente, New TValue(pNivel_Padre))
                Qry.OrdenBy("A", "Rol_Padre", TipoOrden.Ascendente)
                Qry.OrdenBy("A", "Rol_Id", TipoOrden.Ascendente)
                If Qry.Open Then
                    _Data.Tables.Add(Qry.Data)
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Lista_Hijos_Rol")
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns the direct children of the role given in Param.Id as records. An empty list
        ''' means no children, and Nothing means the query failed or a row could not be converted.
        ''' </summary>
        Public Function Lista_Rol_Hijos_x_Padre(ByVal Param As ParamFilter) As List(Of TRegSegRol)
            Dim ListaRoles As New List(Of TRegSegRol)
            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("A", "Rol_Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre"))
                Qry.Selected(New TField("A", "Rol_Nivel"))
                Qry.From(New TFrom("Seg_Rol", "A"))
                ' Only one level down is searched: grandchildren, whose Rol_Padre is a child's id,
                ' are not included.
                Qry.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If Qry.Open Then
                    For Each row As DataRow In Qry.Data.Rows
                        Dim regRol As New TRegSegRol
                        ' CInt and CStr raise on a NULL column, and the catch then returns Nothing
                        ' for the whole list.
                        regRol.Rol_Id = CInt(row("rol_id"))
                        regRol.Nombre = CStr(row("Rol_Nombre"))
                        regRol.Padre = CInt(row("Rol_Padre"))
                        regRol.Nivel = CInt(row("Rol_Nivel"))
                        ListaRoles.Add(regRol)
                    Next
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                    _MsgError = Qry.MSG_Error
                    Return Nothing
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try

            Return ListaRoles
        End Function

        ''' <summary>
        ''' Lists the roles whose level is above pNivel_Padre, with an inner query of the roles
        ''' linked to pEmpresa left-joined in as TMP. The result table is appended to _Data without
        ''' Clear.
        ''' </summary>
        Public Function Lista_RolesPorEmpresa(ByVal pNivel_Padre As Integer, ByVal pEmpresa As Integer) As Boolean
            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Dim Qr As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' The inner query joins Seg_Rol B to Seg_Empresa_x_Rol C on Rol_Id and keeps only
                ' the links for pEmpresa, for example the roles 2 and 5 when company 1 is linked
                ' to them.
                Dim J As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Seg_Empresa_x_Rol", "C", True)
                J.Where(New TField("C", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))

                Qry.Selected(New TField("B", "Rol_Id"))
                Qry.Selected(New TField("B", "Rol_Nombre"))

                Qry.From(New TFrom("Seg_Rol", "B"))
                Qry.From(J)
                Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

                ' The inner query is opened once on its own, and its failure ends the method with
                ' False. After that it is reused as the subquery TMP of the outer query.
                If Qry.Open Then
                    ' The TMP rows are matched to the outer Seg_Rol A on Rol_Id with a left join,
                    ' so the join alone drops no role of A.
                    Dim tmp As New TJoin(TTipoJoin.Left, Qry, "TMP")
                    tmp.Where(New TField("tmp", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))

                    Qr.Selected(New TField("A", "Rol_Id"))
                    Qr.Selected(New TField("A", "Rol_Nombre"))
                    Qr.Selected(New TField("A", "Rol_Padre"))

                    Qr.From(New TFrom("Seg_Rol", "A"))
                    Qr.From(tmp)
                    ' A strict greater-than: with pNivel_Padre 2, roles at levels 3 and up are
                    ' kept.
                    Qr.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.Mayor, New TValue(pNivel_Padre))

                    If Qr.Open Then
                        _Data.Tables.Add(Qr.Data)
                        Return True
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, Qr.MSG_Error, "Lista_Con_Roles")
                        _MsgError = Qr.MSG_Error
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Lista_Con_Roles")
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns every role whose level differs from Param.Id, ordered by parent and then name,
        ''' as TRegSegRol records. An empty list means no match, and Nothing means the query or a
        ''' conversion failed.
        ''' </summary>
        Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSegRol)
            Dim ListaRoles As New List(Of TRegSegRol)
            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("A", "Rol_Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre"))
                Qry.Selected(New TField("A", "Rol_Nivel"))
                Qry.From(New TFrom("Seg_Rol", "A"))
                Qry.Where(New TField("A", "Rol_Nivel"), OperadoresFiltros.Diferente, New TValue(Param.Id))
                ' Sorting by parent first groups the siblings together, so a caller reading in
                ' order meets each parent's children in one run.
                Qry.OrdenBy(New TField("A", "Rol_Padre"), TipoOrden.Ascendente)
                Qry.OrdenBy(New TField("A", "Rol_Nombre"), TipoOrden.Ascendente)
                If Qry.Open Then
                    For Each row As DataRow In Qry.Data.Rows
                        Dim regRol As New TRegSegRol
                        regRol.Rol_Id = CInt(row("rol_id"))
                        regRol.Nombre = CStr(row("Rol_Nombre"))
                        regRol.Padre = CInt(row("Rol_Padre"))
                        regRol.Nivel = CInt(row("Rol_Nivel"))
                        ListaRoles.Add(regRol)
                    Next
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                    _MsgError = Qry.MSG_Error
                    Return Nothing
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try

            Return ListaRoles
        End Function

        ''' <summary>
        ''' Deletes the role in _Cols inside one transaction, but only when no role has it as parent
        ''' and no user in Seg_Usuario points to it. Otherwise the caller gets False with the reason
        ''' in _MsgError.
        ''' </summary>
        Public Function Eliminar_Rol_Cascada() As Boolean
            Try

                _Transaccion.BeginTransaction()

                ' The menu links are deleted before the checks. When a check then throws, the
                ' rollback in the catch restores them, so a refused delete leaves the role as it
                ' was.
                If Not Delete_Menu_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Menu_Opciones_x_Rol() Then Throw New Exception(_MsgError)

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Nombre"))

                Qry.From(New TFrom("Seg_Rol", "A"))
                Qry.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

                ' A failed child-role query also aborts, with the query's error as the reason.
                If Qry.Open() Then
                    If Qry.Data.Rows.Count > 0 Then
                        Throw New Exception("No se puede eliminar el Rol porque esta asociado a uno o más roles.")
                    End If
                Else
                    Throw New Exception(Qry.MSG_Error)
                End If

                ' This check reads Rol_Id from Seg_Usuario directly. When this query does not
                ' open, no exception is raised and the method goes on to Remove.
                Dim Qry2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry2.Selected(New TField("A", "Usuario_Id"))

                Qry2.From(New TFrom("Seg_Usuario", "A"))
                Qry2.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

                If Qry2.Open() Then
                    If Qry2.Data.Rows.Count > 0 Then
                        Throw New Exception("No se puede eliminar el Rol porque esta asociado a uno o más usuarios.")
                    End If
                End If

                ' Remove repeats the menu deletes and then removes the remaining links and the
                ' role row, all under the transaction opened above.
                If Not Remove() Then Throw New Exception(_MsgError)

                _Transaccion.Commit()
                Return True
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same flow as Eliminar_Rol_Cascada, except that the user check reads Seg_Usuario_x_Rol,
        ''' so a role assigned to any user through that table cannot be deleted.
        ''' </summary>
        Public Function Eliminar_Rol_Cascada_Multiple() As Boolean
            Try

                _Transaccion.BeginTransaction()

                If Not Delete_Menu_x_Rol() Then Throw New Exception(_MsgError)
                If Not Delete_Menu_Opciones_x_Rol() Then Throw New Exception(_MsgError)

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Rol_Nombre"))

                Qry.From(New TFrom("Seg_Rol", "A"))
                Qry.Where(New TField("A", "Rol_Padre"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

                If Qry.Open() Then
                    If Qry.Data.Rows.Count > 0 Then
                        Throw New Exception("No se puede eliminar el Rol porque esta asociado a uno o más roles.")
                    End If
                Else
                    Throw New Exception(Qry.MSG_Error)
                End If

                Dim Qry2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry2.Selected(New TField("A", "Usuario_Id"))

                ' Any row in Seg_Usuario_x_Rol for this Rol_Id refuses the delete, and the
                ' rollback restores the menu links already removed.
                Qry2.From(New TFrom("Seg_Usuario_x_Rol", "A"))
                Qry2.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

                If Qry2.Open() Then
                    If Qry2.Data.Rows.Count > 0 Then
                        Throw New Exception("No se puede eliminar el Rol porque esta asociado a uno o más usuarios.")
                    End If
                End If

                If Not Remove() Then Throw New Exception(_MsgError)

                _Transaccion.Commit()
                Return True
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the largest Rol_Porc_Cambio_Precio over all roles assigned to the user. For
        ''' roles holding 5.0 and 12.5 the result is 12.5. Any failure returns 0.0, with the message
        ''' logged and kept in _MsgError.
        ''' </summary>
        Public Function Devuelve_PorcCambioPrecio(ByVal pUsuario_Id As Integer) As Double
            Dim BP As Double = 0.0
            Try
                Dim J As New TJoin(TTipoJoin.Inner, "Seg_Rol", "B", True)
                J.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' MAX gives one row even for a user with no roles, holding NULL. CDbl of that NULL
                ' raises, the catch logs it, and 0.0 is returned.
                Qry.Selected(New TMax(New TField("B", "Rol_Porc_Cambio_Precio"), "Rol_Porc_Cambio_Precio"))

                Qry.From(New TFrom("Seg_Usuario_x_Rol", "A"))
                Qry.From(J)
                Qry.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

                If Qry.Open Then
                    If Qry.RowCount > 0 Then
                        ' Only the first row is read, because the aggregate query yields at most
                        ' one row.
                        BP = CDbl(Qry.Data.Rows(0)("Rol_Porc_Cambio_Precio"))
                    End If
                Else
                    Throw New Exception(Qry.MSG_Error)
                End If

            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Devuelve_PorcCambioPrecio")
                _MsgError = ex.Message
            End Try
            Return BP
        End Function

        ''' <summary>
        ''' Returns the roles linked to the user through Seg_Usuario_x_Rol as TRegSegRol records. An
        ''' empty list means none, and Nothing means a failure recorded in _MsgError.
        ''' </summary>
        Public Function ListaRolesPorUsuarioId(ByVal pUsuarioId As Integer) As List(Of TRegSegRol)
            Dim ListaRoles As New List(Of TRegSegRol)
            Try

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' The inner join means a user with no role links gives no rows. A role listed
                ' twice for the user would come back twice, since no Distinct is set.
                Dim J As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Seg_Usuario_x_Rol", "B", True)
                J.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))

                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("A", "Rol_Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre"))
                Qry.Selected(New TField("A", "Rol_Nivel"))
                Qry.From(New TFrom("Seg_Rol", "A"))
                Qry.From(J)
                Qry.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioId))

                If Qry.Open Then
                    For Each row As DataRow In Qry.Data.Rows
                        Dim regRol As New TRegSegRol
                        regRol.Rol_Id = CInt(row("Rol_Id"))
                        regRol.Nombre = CStr(row("Rol_Nombre"))
                        regRol.Padre = CInt(row("Rol_Padre"))
                        regRol.Nivel = CInt(row("Rol_Nivel"))
                        ListaRoles.Add(regRol)
                    Next
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListaRolesPorUsuarioId")
                    _MsgError = Qry.MSG_Error
                    Return Nothing
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try

            Return ListaRoles
        End Function

        ''' <summary>
        ''' Copies the first row of table 0 of _Data into _Cols. It depends on ListKey having
        ''' cleared _Data and added its own result, which holds every column read here.
        ''' </summary>
        Protected Overrides Sub Record_Load()

            _Cols.Initialize()
            ' A NULL in any of these columns makes its conversion raise, and ListKey then returns
            ' False through its catch.
            With _Data.Tables(0).Rows(0)
                _Cols.Rol_Id = CInt(.Item("Rol_Id"))
                _Cols.Nombre = CStr(.Item("Rol_Nombre"))
                _Cols.Padre = CInt(.Item("Rol_Padre"))
                _Cols.Nivel = CInt(.Item("Rol_Nivel"))
                _Cols.Porc_Cambio_Precio = CDbl(.Item("Rol_Porc_Cambio_Precio"))
                _Cols.Ver_Todas_Sucursales = CBool(.Item("Rol_Ver_Todas_Sucursal_Rep"))
                _Cols.Usuario_Id_Crea = CInt(.Item("Usuario_Id_Crea"))
                _Cols.Usuario_Id_Actualiza = CInt(.Item("Usuario_Id_Actualiza"))
                _Cols.Rol_Fec_Creacion = CDate(.Item("Rol_Fec_Creacion"))
            End With
        End Sub

        ''' <summary>
        ''' Computes the next role id as the current maximum plus one, for example 13 after a
        ''' highest Rol_Id of 12. It reads on the same connection as the insert that follows.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Qry.Selected(New TMax(New TField("A", "Rol_Id"), "Maximo"))

            Qry.From(New TFrom("Seg_Rol", "A"))

            If Qry.Open() Then
                ' MAX over an empty Seg_Rol returns one row holding NULL, not zero rows, so the
                ' first role gets Id 1. A query that fails to open throws with the query's error.
                If IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return Qry.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
        End Function

        ''' <summary>
        ''' Inserts the Seg_Rol row using a freshly computed id. It has no Try of its own: an
        ''' exception from GetNext_Identity or the insert reaches the catch in Insert, which rolls
        ''' back.
        ''' </summary>
        Private Function Insertar_Rol() As Boolean

            Dim Registros As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ' The id is stored in _Cols before the insert, so Insertar_Menu_x_Rol and
            ' Insertar_Menu_Opciones_x_Rol copy the parent's rows under this new id.
            _Cols.Rol_Id = GetNext_Identity()
            Registros.Table = "Seg_Rol"
            Registros.Into("Rol_Id", New TValue(_Cols.Rol_Id))
            Registros.Into("Rol_Nombre", New TValue(_Cols.Nombre))
            Registros.Into("Rol_Padre", New TValue(_Cols.Padre))
            Registros.Into("Rol_Nivel", New TValue(_Cols.Nivel))
            ' Both the update and the creation timestamps take Now, while the creator comes from
            ' _Cols.Usuario_Id_Crea.
            Registros.Into("Rol_Fec_Actualizacion", New TValue(Now))
            Registros.Into("Rol_Porc_Cambio_Precio", New TValue(_Cols.Porc_Cambio_Precio))
            Registros.Into("Rol_Ver_Todas_Sucursal_Rep", New TValue(_Cols.Ver_Todas_Sucursales))
            Registros.Into("Usuario_Id_Crea", New TValue(_Cols.Usuario_Id_Crea))
            Registros.Into("Rol_Fec_Creacion", New TValue(Now))
            If Registros.Execute() Then
                Return True
            Else
                _MsgError = Registros.MSG_Error
                Return False
            End If
        End Function

        ''' <summary>
        ''' Copies every menu link of the parent role to the new role in one insert-from-select on
        ''' Seg_Menu_x_Rol.
        ''' </summary>
        Private Function Insertar_Menu_x_Rol() As Boolean
            Try

                Dim Registros As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                Registros.Table = "Seg_Menu_x_Rol"
                Registros.Into("Rol_Id", New TValue(_Cols.Rol_Id))
                ' Menu_Id and Modulo_Id come from each source row A, while Rol_Id is the new id
                ' and the date is the current time.
                Registros.Into("Menu_Id", New TField("A", "Menu_Id"))
                Registros.Into("Modulo_Id", New TField("A", "Modulo_Id"))
                Registros.Into("MxR_Fec_Actualizacion", New TValue(Date.Now))
                Registros.From(New TFrom("Seg_Menu_x_Rol", "A"))
                ' Source rows are those of the parent role in _Cols.Padre. A parent without menus
                ' inserts nothing.
                Registros.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Padre))
                If Registros.Execute() Then
                    Return True
                Else
                    _MsgError = Registros.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the role's per-user menu rows and then its own menu links, turning a failure on
        ''' the second delete into a message chosen by which foreign key name appears in the error
        ''' text.
        ''' </summary>
        Private Function Delete_Menu_x_Rol() As Boolean
            Try
                Try
                    Dim Registro As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                    ' Seg_Menu_x_Usuario goes first because a constraint named
                    ' FK_Seg_Menu_x_Usuario_Seg_Menu_x_Rol ties it to Seg_Menu_x_Rol, and rows
                    ' still referencing the links would make their delete fail.
                    Registro.Table = "Seg_Menu_x_Usuario"
                    Registro.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                    If Not Registro.Execute() Then
                        _MsgError = "No se ha podido eliminar el Rol, verifique!"
                        Return False
                    End If

                    ' The same TDelete object is reused with its table switched to Seg_Menu_x_Rol
                    ' and the Rol_Id filter given again.
                    Registro.Table = "Seg_Menu_x_Rol"
                    Registro.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                    If Not Registro.Execute() Then
                        Dim Codigo_Error As Integer = -1
                        ' InStr returns the 1-based position of the constraint name, or 0 when
                        ' absent, so a value above 0 means that constraint caused the failure.
                        ' Option Compare Text makes the match ignore case.
                        Codigo_Error = InStr(Registro.MSG_Error, "FK_Seg_Menu_x_Usuario_Seg_Menu_x_Rol")
                        If Codigo_Error > 0 Then
                            _MsgError = "No se puede eliminar el Rol si tiene usuarios asignados"
                            Return False
                        End If

                        Codigo_Error = -1
                        Codigo_Error = InStr(Registro.MSG_Error, "FK_Seg_Menu_x_Rol_Seg_Rol")
                        If Codigo_Error > 0 Then
                            _MsgError = "No se puede eliminar el Rol, debe eliminar referencia con seguridad Rol"
                            Return False
                        End If

                        Codigo_Error = -1
                        Codigo_Error = InStr(Registro.MSG_Error, "FK_Seg_Menu_x_Rol_Seg_Menu")
                        If Codigo_Error > 0 Then
                            _MsgError = "No se puede eliminar el Rol, debe eliminar referencia con seguridad Menú"
                            Return False
                        End If

                        ' Reached when none of the three constraint names appears in the error
                        ' text.
                        _MsgError = "No se ha podido eliminar el Rol, verifique!"
                        Return False
                    End If
                    Return True
                Catch ex As Exception
                    _MsgError = ex.Message
                    Return False
                End Try
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies every menu option of the parent role to the new role in one insert-from-select on
        ''' Seg_Menu_Opciones_x_Rol.
        ''' </summary>
        Private Function Insertar_Menu_Opciones_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                Registros.Table = "Seg_Menu_Opciones_x_Rol"
                Registros.Into("Rol_Id", New TValue(_Cols.Rol_Id))
                Registros.Into("Menu_Id", New TField("A", "Menu_Id"))
                Registros.Into("Opcion_Id", New TField("A", "Opcion_Id"))
                Registros.Into("Modulo_Id", New TField("A", "Modulo_Id"))
                Registros.Into("MOxR_Fec_Actualizacion", New TValue(Date.Now))
                Registros.From(New TFrom("Seg_Menu_Opciones_x_Rol", "A"))
                ' As in Insertar_Menu_x_Rol, the source rows are the parent's, and the copies keep
                ' Menu_Id, Opcion_Id and Modulo_Id under the new Rol_Id.
                Registros.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Padre))
                If Registros.Execute() Then
                    Return True
                Else
                    _MsgError = Registros.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes all menu option rows of the role. This helper and the four that follow share one
        ''' pattern: a failed execute sets a fixed message and returns False, and Remove turns that
        ''' message into its exception.
        ''' </summary>
        Private Function Delete_Menu_Opciones_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Menu_Opciones_x_Rol"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                If Not Registros.Execute() Then
                    _MsgError = "Los permisos no fueron eliminados"
                    Return False
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the role's chain links, which SalvarLocalizacionesFAS writes.
        ''' </summary>
        Private Function Delete_Cadena_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Cadena_x_Rol"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                If Not Registros.Execute() Then
                    _MsgError = "Los permisos no fueron eliminados"
                    Return False
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the role's branch links, which SalvarLocalizaciones writes.
        ''' </summary>
        Private Function Delete_Sucursal_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Sucursal_x_Rol"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                If Not Registros.Execute() Then
                    _MsgError = "Los permisos no fueron eliminados"
                    Return False
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the role's entries in Seg_Bitacora_Rol_Usuario.
        ''' </summary>
        Private Function Delete_Bitacora_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Bitacora_Rol_Usuario"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                ' Both conditions apply, so only entries with Bit_Tipo "R" for this role are
                ' removed and entries of other types stay.
                Registros.Where(New TField("Bit_Tipo"), OperadoresFiltros.Igual, New TValue("R"))
                If Not Registros.Execute() Then
                    _MsgError = "Los permisos no fueron eliminados"
                    Return False
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the role's company links. Remove runs it after the menu deletes and before the
        ''' chain and branch deletes.
        ''' </summary>
        Private Function Delete_Empresa_x_Rol() As Boolean
            Try
                Dim Registros As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                Registros.Table = "Seg_Empresa_x_Rol"
                Registros.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                If Not Registros.Execute() Then
                    _MsgError = "Los permisos no fueron eliminados"
                    Return False
                End If
                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the table Asociadas to _Data with one row for each company linked to the role and,
        ''' where present, each branch linked under that company. Obtener_Localizacion calls it
        ''' right after adding Localizaciones.
        ''' </summary>
        Private Function ObtenerLocalizacionesAsociadas(ByVal pRol_Id As Integer) As Boolean
            Try
                ' A left join keeps a company linked to the role even when it has no branch links,
                ' and such a row carries NULL in Suc_Id.
                Dim j As New TJoin(TTipoJoin.Left, "seg_sucursal_x_rol", "B", True)
                j.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                j.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Emp_Id"))
                Qry.Selected(New TField("B", "Suc_Id"))

                Qry.From(New TFrom("seg_empresa_x_rol", "A"))
                Qry.From(j)
                Qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

                If Qry.Open() Then
                    Qry.Data.TableName = "Asociadas"
                    _Data.Tables.Add(Qry.Data)
                    ' On success _MsgError is cleared and _Cols reset, which Obtener_Localizacion
                    ' then repeats.
                    _MsgError = "" : _Cols.Initialize()
                    Return True
                Else
                    _MsgError = Qry.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds a table Asociadas holding the company and chain pairs of the role, one row for each
        ''' chain link whose company is also linked to the role.
        ''' </summary>
        Private Function ObtenerLocalizacionesAsociadasFAS(ByVal pRol_Id As Integer) As Boolean
            Try

                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                Qry.Selected(New TField("A", "Emp_Id"))
                'de aqui puedo sacar el rol id
                'ahora voy a traer las cadenas
                Qry.Selected(New TField("A", "Rol_Id"))
                Qry.Selected(New TField("B", "Cadena_Id"))

                Qry.From(New TFrom("Seg_Empresa_x_Rol", "A"))
                ' The two link tables are listed in From and joined only through the Where
                ' conditions, so a chain link without a matching company link for the same role
                ' gives no row.
                Qry.From(New TFrom("Seg_Cadena_x_Rol", "B"))

                Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                Qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
                Qry.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

                If Qry.Open() Then
                    Qry.Data.TableName = "Asociadas"
                    _Data.Tables.Add(Qry.Data)
                    _MsgError = "" : _Cols.Initialize()
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends to _Data the users, with their role names, that hold a role and a branch
        ''' assignment in the given company and branch. It returns False both when nothing matches
        ''' and on a failure, and only the failure sets _MsgError.
        ''' </summary>
        Public Function Seg_Rol_Obtener_Localizacion_X_Sucursal_Lista_Usuarios(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean
            Dim dt As New DataTable
            Try

                ' The three inner joins go from user to role link, role link to role, and user to
                ' branch assignment. A user with two roles appears once for each role.
                Dim J01 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Seg_Usuario_x_Rol", "B", True)
                J01.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))

                Dim J02 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Seg_Rol", "C", True)
                J02.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("C", "Rol_Id"))

                Dim J03 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "D", True)
                J03.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))


                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Qry.Selected(New TField("A", "Usuario_id"))
                Qry.Selected(New TField("A", "Usuario_Nombre"))
                Qry.Selected(New TField("C", "Rol_Nombre"))

                Qry.From(New TFrom("Seg_Usuario", "A"))
                Qry.From(J01)
                Qry.From(J02)
                Qry.From(J03)

                Qry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' The branch filter passes pSuc_Id as text through TConjunto rather than as a
                ' TValue.
                Qry.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TConjunto(CStr(pSuc_Id)))

                If Qry.Open() Then
                    ' An empty result returns False without adding a table or setting a message,
                    ' so callers cannot tell it from a failure by _MsgError alone.
                    If Qry.Data.Rows.Count > 0 Then
                        MyBase.Data.Tables.Add(Qry.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Seg_Rol_Obtener_Localizacion_X_Sucursal_Lista_Usuarios")
                    _MsgError = Qry.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Replaces all branch links of the role with the rows of the Sucursales table in pDatos,
        ''' inside one transaction. Any failed delete or insert rolls back the lot, so the old links
        ''' survive an error.
        ''' </summary>
        Public Function SalvarLocalizaciones(ByVal pDatos As DataSet, ByVal pRol_Id As Integer) As Boolean
            Try
                Dim RowTemp As DataRow
                Dim MiInsert As WELVAVEX.AccesoDatos.TInsert

                _Transaccion.BeginTransaction()

                Dim MiDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                MiDelete.Clear()

                ' All existing links for pRol_Id go first, so the save is a full replacement
                ' rather than a merge.
                MiDelete.Table = "Seg_Sucursal_x_Rol"
                MiDelete.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If Not MiDelete.Execute() Then Throw New Exception(MiDelete.MSG_Error)

                ' A missing or empty Sucursales table leaves the role with no branch links after
                ' commit. pDatos itself must not be Nothing, because reading its Tables raises and
                ' the catch then rolls back.
                If Not IsNothing(pDatos.Tables("Sucursales")) Then
                    If pDatos.Tables("Sucursales").Rows.Count > 0 Then

                        MiInsert = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                        ' Each row needs Emp_Id and Suc_Id columns. The insert object is filled,
                        ' executed and cleared once for each row, so two rows produce two inserts
                        ' under the same Rol_Id.
                        For Each RowTemp In pDatos.Tables("Sucursales").Rows
                            MiInsert.Table = "Seg_Sucursal_x_Rol"
                            MiInsert.Into("Emp_Id", New TValue(RowTemp("Emp_Id")))
                            MiInsert.Into("Suc_Id", New TValue(RowTemp("Suc_Id")))
                            MiInsert.Into("Rol_Id", New TValue(pRol_Id))
                            MiInsert.Into("SxR_Fec_Actualizacion", New TValue(Now))
                            If Not MiInsert.Execute() Then Throw New Exception(MiInsert.MSG_Error)
                            MiInsert.Clear()
                        Next
                    End If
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
        ''' Replaces the role's company links and chain links with the Empresas and Cadenas tables
        ''' of pDatos, in one transaction that is rolled back on any failure.
        ''' </summary>
        Public Function SalvarLocalizacionesFAS(ByVal pDatos As DataSet, ByVal pRol_Id As Integer) As Boolean
            Try
                Dim RowTemp As DataRow
                Dim MiInsert As WELVAVEX.AccesoDatos.TInsert

                _Transaccion.BeginTransaction()

                Dim MiDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

                'eliminacion de cadenas
                MiDelete.Table = "Seg_Cadena_x_Rol"
                ' Chain links are deleted before company links, and on the insert side companies
                ' are written before chains, giving the reverse order for the removal.
                MiDelete.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If Not MiDelete.Execute() Then Throw New Exception(MiDelete.MSG_Error)

                'eliminacion de empresas
                MiDelete.Clear()
                ' The delete object is cleared and retargeted so this delete uses only the
                ' Seg_Empresa_x_Rol table and its own Rol_Id filter.
                MiDelete.Table = "Seg_Empresa_x_Rol"
                MiDelete.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
                If Not MiDelete.Execute() Then Throw New Exception(MiDelete.MSG_Error)

                ' Unlike SalvarLocalizaciones, a Nothing pDatos is accepted here: both deletes
                ' still run and the role ends with no company or chain links.
                If Not IsNothing(pDatos) Then
                    If Not IsNothing(pDatos.Tables("Empresas")) Then
                        If pDatos.Tables("Empresas").Rows.Count > 0 Then

                            MiInsert = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                            For Each RowTemp In pDatos.Tables("Empresas").Rows
                                MiInsert.Table = "Seg_Empresa_x_Rol"
                                MiInsert.Into("Emp_Id", New TValue(RowTemp("Emp_Id")))
                                MiInsert.Into("Rol_Id", New TValue(pRol_Id))
                                If Not MiInsert.Execute() Then Throw New Exception(MiInsert.MSG_Error)
                                MiInsert.Clear()
                            Next
                        End If
                    End If

                End If

                ' Chains are inserted after companies. For example Empresas rows 1 and 2 with a
                ' Cadenas row of company 1 and chain 10 give two company links and one chain link
                ' for the role.
                If Not IsNothing(pDatos) AndAlso Not IsNothing(pDatos.Tables("Cadenas")) Then
                    If pDatos.Tables("Cadenas").Rows.Count > 0 Then

                        Dim MiInsert2 = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                        ' Each Cadenas row needs Emp_Id and Cadena_Id columns, and the insert
                        ' object is cleared after each execute before the next row is filled.
                        For Each RowTemp In pDatos.Tables("Cadenas").Rows
                            MiInsert2.Table = "Seg_Cadena_x_Rol"
                            MiInsert2.Into("Emp_Id", New TValue(RowTemp("Emp_Id")))
                            MiInsert2.Into("Cadena_Id", New TValue(RowTemp("Cadena_Id")))
                            MiInsert2.Into("Rol_Id", New TValue(pRol_Id))
                            If Not MiInsert2.Execute() Then Throw New Exception(MiInsert2.MSG_Error)
                            MiInsert2.Clear()
                        Next
                    End If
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
        ''' Runs the stored procedure Seg_Actualiza_Localizaciones_Rol_Usuario with four input
        ''' values. It opens no transaction of its own, and a failed execute returns False with the
        ''' procedure's error in _MsgError.
        ''' </summary>
        Public Function ActualizarLocalizaciones_Rol_Usuario(ByVal pTipo_Registro As Integer, ByVal pTipo_Pantalla As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
            Try
                Dim Qry As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

                'Definicion del SP
                Qry.SpName = "Seg_Actualiza_Localizaciones_Rol_Usuario"
                'Parametros del SP
                Qry.Param(New TValue(pTipo_Registro), TTipoParamSP.Input)
                ' The parameters are added in the order type of record, type of screen, role and
                ' user, and that order has to stay the same.
                Qry.Param(New TValue(pTipo_Pantalla), TTipoParamSP.Input)
                Qry.Param(New TValue(pRol_Id), TTipoParamSP.Input)
                Qry.Param(New TValue(pUsuario_Id), TTipoParamSP.Input)

                If Not Qry.Execute() Then
                    _MsgError = Qry.MSG_Error
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the distinct roles that have at least one menu link in module 38, as TRegSegRol
        ''' records. An empty list means no match, while Nothing means the query failed or raised.
        ''' </summary>
        Public Function SegRol_ListaDashboard() As List(Of TRegSegRol)
            Try
                Dim ListaRol As New List(Of TRegSegRol)
                Dim Qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Dim J As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "seg_menu_X_rol", "B", True)
                J.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))
                ' The module condition sits on the join, so only roles with a menu link for module
                ' 38 remain, and Distinct collapses a role with several such links into one row.
                J.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))
                Qry.Distinct = True

                Qry.Selected(New TField("A", "Rol_Id", "Id"))
                Qry.Selected(New TField("A", "Rol_Nombre", "Nombre"))
                Qry.Selected(New TField("A", "Rol_Padre", "Padre"))
                Qry.Selected(New TField("A", "Rol_Nivel", "Nivel"))

                Qry.From(New TFrom("seg_rol", "A"))
                Qry.From(J)


                If Qry.Open() Then
                    If Qry.RowCount > 0 Then
                        ' CBool of the Id is False only for 0, so a role with Id 0 is left out.
                        ' From Ids 0 and 4, only role 4 becomes a record.
                        ListaRol = (From A In Qry.Data.Rows Where CBool(A("Id")) Select New TRegSegRol With {
                                        .Rol_Id = CInt(A("Id")),
                                        .Nombre = CStr(A("Nombre")),
                                        .Padre = CInt(A("Padre")),
                                        .Nivel = CInt(A("Nivel"))
                                    }).ToList
                    End If
                Else
                    ' A query that fails to open returns Nothing without logging or setting
                    ' _MsgError, unlike an exception, which does both.
                    ListaRol = Nothing
                End If
                Return ListaRol
            Catch ex As Exception
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function


    End Class

End Namespace
