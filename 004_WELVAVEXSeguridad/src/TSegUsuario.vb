' Manages a security user and the rows tied to it: creating the user with its schedule, menus and
' menu options, updating it, cloning roles, branches and permissions from another user, and
' deleting it with all its dependent rows. Each public operation begins a transaction on
' _Transaccion, runs its steps in a fixed order and commits only when every step returns True.
' Private steps report failure by returning False with _MsgError set, and the public method turns
' that into an exception so that one Catch logs it through Save_Msg, keeps the message in
' _MsgError and rolls back. Every step reads the target user from the shared Col record, so it
' must be filled before any call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Security.Cryptography

Namespace WELVAVEX.Seguridad
    Partial Public Class TSegUsuario
        Inherits TManagerTable

        ''' <summary>
        ''' Column values of the user being worked on; every insert, clone, update and delete reads
        ''' Usuario_Id from here.
        ''' </summary>
        Private _Cols As New TRegSegUsuario

#Region "Propiedades"

        Private Const Valor_Llave As String = "KEY_8CHR"
        Private Const Valor_Vector As String = "1234567890123456"
        Private Const Valor_Llave_AES As String = "REPLACE_WITH_AES_KEY_32_CHARS_XX"
        Private Const Modulo_PV As Integer = 2
        Private Const PV_Menu_Transaccional As Integer = 4
        Private Const PV_Menu_Administrativo As Integer = 5

#End Region

        ''' <summary>
        ''' The connection goes to TManagerTable, and every helper object below is built on
        ''' _Transaccion.Conexion so its statements run on that same connection.
        ''' </summary>
        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

#Region "Basic Methosd"

        ''' <summary>
        ''' Assigning a new record replaces the user that all later Insert, Modify, Remove and clone
        ''' calls act on.
        ''' </summary>
        Public Property Col As TRegSegUsuario
            Get
                Return _Cols
            End Get
            Set(value As TRegSegUsuario)
                _Cols = value
            End Set
        End Property

        Public Overrides Function Insert() As Boolean
            Try
                ' Header, schedule, menus and menu options are written inside one transaction, so
                ' a failure in any later step also undoes the rows already inserted.
                _Transaccion.BeginTransaction()

                ' Each step leaves its reason in _MsgError on failure; throwing it sends control
                ' to the single Catch, which rolls back everything done so far.
                If Not Insertar_Usuario() Then Throw New Exception(_MsgError)

                If Not Insertar_Horario_x_Usuario() Then Throw New Exception(_MsgError)

                If Not Insertar_Menu_x_Usuario() Then Throw New Exception(_MsgError)

                If Not Insertar_Menu_Opciones_x_Usuario() Then Throw New Exception(_MsgError)

                _Transaccion.Commit()

                Return True
            Catch ex As Exception
                ' The message is logged first, then kept in _MsgError for the caller, and the
                ' rollback runs last.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Guarda unicamente la cabecera del usuario
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Insert_Sin_Rol(Optional ByVal pRequiereCommit As Boolean = True) As Boolean
            Try
                ' With pRequiereCommit False no transaction is begun, committed or rolled back
                ' here, so the caller must already have one open and must roll back itself when
                ' this returns False.
                If pRequiereCommit Then _Transaccion.BeginTransaction()

                ' Only the header and schedule are written; no menu or menu option rows are
                ' created, unlike Insert.
                If Not Insertar_Usuario() Then Throw New Exception(_MsgError)

                If Not Insertar_Horario_x_Usuario() Then Throw New Exception(_MsgError)

                If pRequiereCommit Then _Transaccion.Commit()
                Return True
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                If pRequiereCommit Then _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Realiza la clonacion del usuario. Guarda todo lo seleccionado
        ''' </summary>
        ''' <param name="pAsociarRoles">Clona los roles</param>
        ''' <param name="pAsociarSucursales">Clona las sucursales</param>
        ''' <param name="pAsociarPermisos">Clona los permisos</param>
        ''' <param name="pUsuarioHereda">Usuario del que se va a clonar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Clonar_Usuario(ByVal pAsociarRoles As Boolean, ByVal pAsociarSucursales As Boolean, ByVal pAsociarPermisos As Boolean, ByVal pUsuarioHereda As Integer) As Boolean
            Try
                ' The new user, its schedule, every chosen association and every log entry share
                ' this one transaction.
                _Transaccion.BeginTransaction()

                ' One log object is reused for every entry; only its change type and description
                ' are rewritten before each Insert.
                Dim Bitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
                ' The creator, Rol_Id 0 and Bit_Tipo "U" are set once and stay the same on every
                ' log row this method writes.
                Bitacora.Col.Bit_Usuario_Id = Col.Usuario_Id_Crea
                Bitacora.Col.Rol_Id = 0
                Bitacora.Col.Bit_Tipo = "U"

                ''Guarda unicamente la cabecera del usuario
                If Not Insertar_Usuario() Then Throw New Exception(_MsgError)
                ' Usuario_Id is copied from Col only after Insertar_Usuario has run, so the log
                ' rows carry the id of the user just inserted.
                Bitacora.Col.Usuario_Id = Col.Usuario_Id
                Bitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                Bitacora.Col.Bit_Descripcion = "Se crea usuario – Método de clonación"
                If Not Bitacora.Insert() Then Throw New Exception(Bitacora.MSG_Error)

                ''Se agrega la configuracion del usuario
                If Not Insertar_Horario_x_Usuario() Then Throw New Exception(_MsgError)

                ' Each flag adds its own copy step and its own log row; for example roles True and
                ' the other two False writes two log rows, CAMBIO and ROLES, and copies nothing
                ' but roles.
                If pAsociarRoles Then
                    If Not AsociarRolesUsuarioClon(pUsuarioHereda) Then Throw New Exception(_MsgError)
                    Bitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    Bitacora.Col.Bit_Descripcion = "Se asocian roles – Método de clonación"
                    If Not Bitacora.Insert() Then Throw New Exception(Bitacora.MSG_Error)
                End If

                If pAsociarSucursales Then
                    ' Chains, then companies, then branches are copied from the source user; the
                    ' first of these to fail stops the clone and rolls everything back.
                    If Not AsociarCadena_x_UsuarioClon(pUsuarioHereda) Then Throw New Exception(_MsgError)
                    If Not AsociarEmpresaUsuarioClon(pUsuarioHereda) Then Throw New Exception(_MsgError)
                    If Not AsociarSucursalesUsuarioClon(pUsuarioHereda) Then Throw New Exception(_MsgError)

                    Bitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                    Bitacora.Col.Bit_Descripcion = "Se asocian sucursales – Método de clonación"
                    If Not Bitacora.Insert() Then Throw New Exception(Bitacora.MSG_Error)
                End If

                If pAsociarPermisos Then
                    If Not AsociarPermisosUsuarioClon(pUsuarioHereda) Then Throw New Exception(_MsgError)
                    Bitacora.Col.Bit_Tipo_Cambio = "OPCIONES"
                    Bitacora.Col.Bit_Descripcion = "Se asocian permisos – Método de clonación"
                    If Not Bitacora.Insert() Then Throw New Exception(Bitacora.MSG_Error)
                End If

                ' The commit is reached only when the header, schedule, every selected copy and
                ' every log insert succeeded.
                _Transaccion.Commit()

                Return True
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads every Rol_Id of the source user from Seg_Usuario_x_Rol and inserts one role link
        ''' per row for Col.Usuario_Id; a source user with no roles returns True with nothing
        ''' inserted.
        ''' </summary>
        Private Function AsociarRolesUsuarioClon(ByVal pUsuarioHereda As Integer) As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("A", "Rol_Id"))
                Query.From(New TFrom("Seg_Usuario_x_Rol", "A", True))
                Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioHereda))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        ' A single link object is reused; its Rol_Id, Usuario_Id and date are
                        ' overwritten on each pass before inserting.
                        Dim Asociar As New TSegUsuarioXRol(_Transaccion.Conexion)
                        For Each dr As DataRow In Query.Data.Rows
                            Asociar.Col.Rol_Id = CInt(dr("Rol_Id"))
                            Asociar.Col.Usuario_Id = Col.Usuario_Id
                            Asociar.Col.Fec_Actualizacion = Now

                            ' Stops at the first failed link and replaces the underlying error
                            ' with a fixed message; earlier links stay until the caller rolls
                            ' back.
                            If Not Asociar.Insertar_Usuario_X_Rol Then
                                _MsgError = "Los permisos no fueron generados"
                                Return False
                            End If
                        Next

                        Return True
                    Else
                        Return True
                    End If
                Else
                    ' A failed read passes the query's own message up through _MsgError.
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies each Emp_Id and Cadena_Id pair of the source user into Seg_Cadena_x_Usuario for
        ''' the new user, writing rows directly with TInsert instead of a table class.
        ''' </summary>
        Private Function AsociarCadena_x_UsuarioClon(ByVal pUsuarioHereda As Integer) As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("A", "Emp_Id"))
                Query.Selected(New TField("A", "Cadena_Id"))
                Query.From(New TFrom("Seg_Cadena_x_Usuario", "A", True))
                Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioHereda))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        ' The same TInsert is reused for every row, so its table name is set again
                        ' at the top of each pass.
                        Dim Insertar As New TInsert(_Transaccion.Conexion)
                        For Each dr As DataRow In Query.Data.Rows
                            Insertar.Table = "Seg_Cadena_x_Usuario"
                            Insertar.Into("Emp_Id", New TValue(dr("Emp_Id")))
                            Insertar.Into("Cadena_Id", New TValue(dr("Cadena_Id")))
                            Insertar.Into("Usuario_Id", New TValue(Col.Usuario_Id))
                            Insertar.Into("CxU_Fec_Actualizacion", New TValue(Now))

                            ' A failed row is thrown into the Catch, which stores the insert's
                            ' message in _MsgError and returns False.
                            If Not Insertar.Execute Then Throw New Exception(Insertar.MSG_Error)

                            ' Clearing drops this row's column values so the next pass does not
                            ' add its Into values on top of them.
                            Insertar.Clear()
                        Next
                        Return True
                    Else
                        Return True
                    End If
                Else
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies each Emp_Id of the source user from seg_empresa_x_usuario into a company link for
        ''' the new user; no rows returns True.
        ''' </summary>
        Private Function AsociarEmpresaUsuarioClon(ByVal pUsuarioHereda As Integer) As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("A", "Emp_Id"))
                Query.From(New TFrom("seg_empresa_x_usuario", "A", True))
                Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioHereda))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        Dim Asociar As New TSegEmpresaXUsuario(_Transaccion.Conexion)
                        For Each dr As DataRow In Query.Data.Rows
                            Asociar.Col.Emp_Id = CInt(dr("Emp_Id"))
                            Asociar.Col.Usuario_Id = Col.Usuario_Id
                            Asociar.Col.Fec_Actualizacion = Now

                            ' The first failed company link stops the loop with a fixed message;
                            ' links already written remain until the caller rolls back.
                            If Not Asociar.Insert Then
                                _MsgError = "Los permisos no fueron generados"
                                Return False
                            End If
                        Next

                        Return True
                    Else
                        Return True
                    End If
                Else
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies each Emp_Id and Suc_Id pair of the source user into a branch link for the new
        ''' user; no rows returns True.
        ''' </summary>
        Private Function AsociarSucursalesUsuarioClon(ByVal pUsuarioHereda As Integer) As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("A", "Emp_Id"))
                Query.Selected(New TField("A", "Suc_Id"))
                Query.From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
                Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioHereda))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        Dim Asociar As New TSegSucursalXUsuario(_Transaccion.Conexion)
                        For Each dr As DataRow In Query.Data.Rows
                            Asociar.Col.Emp_Id = CInt(dr("Emp_Id"))
                            Asociar.Col.Suc_Id = CInt(dr("Suc_Id"))
                            Asociar.Col.Usuario_Id = Col.Usuario_Id
                            Asociar.Col.Fec_Actualizacion = Now

                            ' As with the other copies, the first failed branch link ends the loop
                            ' with a fixed message.
                            If Not Asociar.Insert Then
                                _MsgError = "Los permisos no fueron generados"
                                Return False
                            End If
                        Next

                        Return True
                    Else
                        Return True
                    End If
                Else
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies all menu options of the source user in one INSERT built on a SELECT, so no rows
        ''' are read into memory here.
        ''' </summary>
        Private Function AsociarPermisosUsuarioClon(ByVal pUsuarioHereda As Integer) As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Dim Insertar As TInsert
                With Query
                    .Selected(New TField("Modulo_Id"))
                    .Selected(New TField("Menu_Id"))
                    .Selected(New TField("Opcion_Id"))
                    ' The new user's id is selected as a quoted literal aliased Usuario_Id;
                    ' cloning user 7 into new user 12 selects Modulo_Id, Menu_Id, Opcion_Id and
                    ' '12' for every row whose Usuario_Id is '7'.
                    .Selected(New TValue("'" & Col.Usuario_Id & "'", " As Usuario_Id"))
                    .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A", True))
                    .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue("'" & pUsuarioHereda & "'"))

                End With

                Insertar = New TInsert(_Transaccion.Conexion)
                Insertar.Table = "Seg_Menu_Opciones_x_Usuario"
                ' Each inserted column takes its value from the alias A of the SELECT, so these
                ' names must match the fields selected above.
                Insertar.Into("Modulo_Id", New TField("A", "Modulo_Id"))
                Insertar.Into("Menu_Id", New TField("A", "Menu_Id"))
                Insertar.Into("Opcion_Id", New TField("A", "Opcion_Id"))
                Insertar.Into("Usuario_Id", New TField("A", "Usuario_Id"))
                ' The update date is a single value supplied with the statement, so every copied
                ' row gets the same date.
                Insertar.Into("Opcion_Fec_Actualizacion", New TValue(Now))

                ' The SELECT above becomes the source of the insert under the alias A.
                Insertar.From(New TFrom(Query, "A"))

                If Not Insertar.Execute Then Throw New Exception(Insertar.MSG_Error)

                Return True
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates the schedule and then the header in one transaction, so a failure in either
        ''' leaves both unchanged.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                _Transaccion.BeginTransaction()

                If Not Actualizar_Horario_x_Usuario() Then Throw New Exception(_MsgError)

                If Not Actualizar_Usuario() Then Throw New Exception(_MsgError)

                _Transaccion.Commit()

                Return True
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Remove fisico usuario
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Remove() As Boolean
            Try
                ' The log entry and every delete below share one transaction.
                _Transaccion.BeginTransaction()

                ' The deletion log is written before any delete, while the user's rows still
                ' exist.
                If Not GuardarBitacoraBorrar() Then Throw New Exception(_MsgError)

                ' One TDelete is reused for every table; Clear resets it between tables so a
                ' previous table name or filter does not carry over.
                Dim Eliminar As New TDelete(_Transaccion.Conexion)

                'menu opciones
                Eliminar.Table = "Seg_Menu_Opciones_x_Usuario"
                ' Every delete filters on the same Usuario_Id from _Cols, so the record must hold
                ' the user to remove.
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    ' A failed delete stops the sequence; the Catch keeps the exception's message
                    ' in _MsgError and rolls back the deletes already done.
                    Throw New Exception(MyBase.MSG_Error)
                End If

                Eliminar.Clear()
                ' Menu rows go after menu options, and the schedule, password history, company,
                ' branch, role and chain rows follow in turn.
                Eliminar.Table = "Seg_Menu_x_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If

                Eliminar.Clear()
                Eliminar.Table = "Seg_Horario_x_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If

                Eliminar.Clear()
                ' Stored password history is removed too, so nothing for this user remains in
                ' Seg_Password_Historico.
                Eliminar.Table = "Seg_Password_Historico"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If

                Eliminar.Clear()
                Eliminar.Table = "Seg_Empresa_x_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If

                Eliminar.Clear()
                Eliminar.Table = "Seg_Sucursal_x_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If
                Eliminar.Clear()

                ' Role links are removed here, after companies and branches and before chains.
                Eliminar.Table = "Seg_Usuario_x_Rol"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If
                Eliminar.Clear()

                Eliminar.Table = "Seg_Cadena_x_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If
                Eliminar.Clear()

                ' The user row itself is deleted last, only after every other table filtered by
                ' Usuario_Id here has been cleared.
                Eliminar.Table = "Seg_Usuario"
                Eliminar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

                If Not Eliminar.Execute Then
                    _MsgError = Eliminar.MSG_Error
                    Throw New Exception(MyBase.MSG_Error)
                End If

                ' The commit makes the log entry and all nine deletes final together.
                _Transaccion.Commit()

                Return True
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        End Function

#End Region

    End Class
End Namespace
