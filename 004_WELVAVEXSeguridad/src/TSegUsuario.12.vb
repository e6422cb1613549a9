' Implements user administration against the Seg_Usuario table and its related security tables,
' all through the shared `_Transaccion.Conexion`. It deactivates users in bulk inside one
' transaction and logs notes. It loads a user row into `_Cols` and computes next ids as MAX + 1.
' It checks branch and chain assignments, builds a last-login inactivity report, and inserts new
' users, their schedule link and a connection token. Insertion must run in order:
' `Insertar_Usuario` assigns `_Cols.Usuario_Id`, which `Insertar_Horario_x_Usuario` and
' `InsertarConexion` then read. Failures are reported through `_MsgError`, `Save_Msg` or a
' returned message, never thrown to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports D_E = WELVAVEX.AccesoDatos.OperadoresFiltros

Namespace WELVAVEX.Seguridad
Partial Class TSegUsuario
    Inherits TmanagerTable

    ''' <summary>
    ''' Returns an empty string when every row was processed and committed; otherwise it returns the
    ''' message of the first failure, after rolling back every row of the batch. Each row of pDatos
    ''' must carry Usuario_Id, Usuario_Id_Crea and Nota.
    ''' </summary>
    Public Function Seg_Usuario_Baja_Masiva_Usuarios(ByVal pConexion As String, ByVal pDatos As DataTable) As String
        Dim _MsgReturn As String = ""

        Dim _Usuario As TRegSegUsuario
        Dim _BitUsuario As TSegBitacoraRolUsuario
        Dim _ParametrosSeguridad As TParametrosSeguridad

        Try
            _BitUsuario = New TSegBitacoraRolUsuario(_Transaccion.Conexion)

            _ParametrosSeguridad = New TParametrosSeguridad(_Transaccion.Conexion)

            ' The log object is built once and reused for every row, so these fixed values and any
            ' fields set in earlier iterations carry over to later inserts.
            _BitUsuario.Col.Rol_Id = 0
            _BitUsuario.Col.Bit_Tipo = "U"
            ' The transaction starts only after the helpers are built, so all removals and note
            ' inserts succeed or fail together.
            _Transaccion.BeginTransaction()
            For Each _Row As DataRow In pDatos.Rows
                _BitUsuario.Col.Bit_Usuario_Id = CType(_Row("Usuario_Id_Crea"), Integer)
                _Usuario = New TRegSegUsuario
                ' When the lookup succeeds, the loaded record in Me.Col is used; otherwise
                ' `_Usuario` stays an empty record and the error text below shows its default
                ' name.
                If Usuario_Id(CType(_Row("Usuario_Id"), Integer)) Then
                    _Usuario = Me.Col
                End If
                ' A False result aborts the whole batch by throwing, which jumps to the rollback.
                If Remove_Usuario_Seguridad_Masiva(CType(_Row("Usuario_Id_Crea"), Integer)) Then
                Else
                    Throw New Exception("Error dar de baja el usuario con nombre:  " & _Usuario.Nombre & ", línea número: " & pDatos.Rows.IndexOf(_Row) + 2)
                End If
                ' Only rows with a non-blank note write a log entry, and the note is stored
                ' untrimmed.
                If _Row("Nota").ToString.Trim() <> String.Empty Then
                    _BitUsuario.Col.Usuario_Id = _Usuario.Usuario_Id
                    _BitUsuario.Col.Bit_Tipo_Cambio = "NOTA"
                    _BitUsuario.Col.Bit_Descripcion = _Row("Nota").ToString
                    _BitUsuario.Insert()
                End If
            Next

            _Transaccion.Commit()

        Catch ex As Exception
            _MsgReturn = ex.Message
            _Transaccion.RollBack()
        Finally
            ' Runs on success and on failure, so the connection is always closed when the method
            ' returns.
            _Transaccion.Conexion.Close()
        End Try

        Return _MsgReturn

    End Function
    ''' <summary>
    ''' Copies the first row of the first table in `_Data` into `_Cols`. A DBNull in any column cast
    ''' here raises an InvalidCastException, and an empty result raises on Rows(0). Several
    ''' properties read from columns with different names, such as Nombre from Usuario_Nombre.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Usuario_Id = CType(.Item("Usuario_Id"), Int32)
            _Cols.Rol_Id = CType(.Item("Rol_Id"), Int32)
            _Cols.Rol_Nombre = CType(.Item("Rol_Nombre"), String)
            _Cols.Nombre = CType(.Item("Usuario_Nombre"), String)
            _Cols.Login = CType(.Item("Usuario_Login"), String)
            _Cols.Password = CType(.Item("Usuario_Password"), String)
            _Cols.Fecha_Exp_Pw = CType(.Item("Usuario_Fecha_Exp_Pw"), Date)
            _Cols.Corporativo = CType(.Item("Usuario_Corporativo"), Boolean)
            _Cols.Email = CType(.Item("Usuario_Email"), String)
            ' Llave is not read from the row; it is set to a fixed text that InsertarConexion
            ' later replaces with a real token.
            _Cols.Llave = "Nada"
            _Cols.Horario = CType(.Item("Horario_id"), Int32)
            _Cols.Expira = CType(.Item("Usuario_Expira"), Boolean)
            _Cols.Forzar_Politica_Pw = CType(.Item("Usuario_Forzar_Politica_Pw"), Boolean)
            _Cols.Cambiar_Pw_Siguiente_Ingreso = CType(.Item("Usuario_Cambiar_Pw_Siguiente_Ingreso"), Boolean)
            _Cols.Puede_Cambiar_Pw = CType(.Item("Usuario_Puede_Cambiar_Pw"), Boolean)
            _Cols.Cuenta_Deshabilitada = CType(.Item("Usuario_Cuenta_Deshabilitada"), Boolean)
            _Cols.Cuenta_Bloqueada = CType(.Item("Usuario_Cuenta_Bloqueada"), Boolean)
            _Cols.Cuenta_Bloqueada_Hasta = CType(.Item("Usuario_Cuenta_Bloqueada_Hasta"), Date)
            _Cols.Muestra_Costos = CType(.Item("Usuario_Muestra_Costos"), Boolean)
            _Cols.Usuario_Id_Crea = CType(.Item("Usuario_Id_Crea"), Int32)
            _Cols.Usuario_Id_Actualiza = CType(.Item("Usuario_Id_Actualiza"), Int32)
            _Cols.Usuario_Id_Inhabilita = CType(.Item("Usuario_Id_Inhabilita"), Int32)
            _Cols.Usuario_Fec_Creacion = CType(.Item("Usuario_Fec_Creacion"), Date)
            _Cols.Usuario_Fec_Deshabilitado = CType(.Item("Usuario_Fec_Deshabilitado"), Date)
            _Cols.Usuario_Fec_Actualizacion = CType(.Item("Usuario_Fec_Actualizacion"), Date)
            ' Stored as text with a 12-hour clock, so 14:05 becomes 02:05 followed by the
            ' culture's PM designator.
            _Cols.Usuario_Fec_Elimina_Huella = CType(.Item("Usuario_Fec_Elimina_Huella"), Date).ToString("dd/MM/yyyy hh:mm tt")
            _Cols.Mensaje = ""
            _Cols.Registro_Huella_Obligatorio = CType(.Item("Huella_Obligatorio"), Boolean)
        End With

    End Sub


    ''' <summary>
    ''' Called by Insertar_Usuario to choose the id of a new user just before the insert.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _Q_MaxIdProv As TQuery = New TQuery(_Transaccion.Conexion)
        _Q_MaxIdProv.Selected(New TMax(New TField("A", "Usuario_Id"), "Maximo"))
        _Q_MaxIdProv.From(New TFrom("Seg_Usuario", "A", True))
        ' Next id is MAX + 1, e.g. 41 gives 42; an empty table gives 1 and a query that fails to
        ' open raises its error.
        If _Q_MaxIdProv.Open() Then
            If IsDBNull(_Q_MaxIdProv.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CType(_Q_MaxIdProv.Data.Rows(0)("Maximo") + 1, Int64)
            End If
        End If
        Throw New Exception(_Q_MaxIdProv.MSG_Error)
    End Function
    ''' <summary>
    ''' Seg_Sucursal_X_Usuario and Seg_Usuario are joined through the Where clause on Usuario_Id,
    ''' and the result is True when that login has a row for the given company and branch. A query
    ''' error is logged and also yields False, so False does not distinguish between no assignment
    ''' and an error.
    ''' </summary>
    Private Function BuscarSucursal(ByVal pEmp_id As Int32, ByVal pSuc_id As Int32, ByVal pUsuario_Login As String) As Boolean
        Dim do_Query As New TQuery(_Transaccion.Conexion)
        With do_Query
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Sucursal_X_Usuario", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))
            .Where(New TField("A", "Usuario_Id"), D_E.Igual, New TField("B", "Usuario_Id"))
            .Where(New TField("A", "Emp_id"), D_E.Igual, New TValue(pEmp_id))
            .Where(New TField("A", "Suc_id"), D_E.Igual, New TValue(pSuc_id))
            .Where(New TField("B", "Usuario_Login"), D_E.Igual, New TValue(pUsuario_Login))
        End With
        If do_Query.Open Then
            If do_Query.Data.Rows.Count > 0 Then Return True
        Else
            Save_Msg(Me, do_Query.MSG_Error, "BuscarSucursal")
        End If
        Return False

    End Function

    ''' <summary>
    ''' Works like BuscarSucursal, but against Seg_Cadena_X_Usuario and a chain id instead of a
    ''' branch.
    ''' </summary>
    Private Function Buscar_Cadena(ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pUsuario_Login As String) As Boolean
        Dim do_Query As New TQuery(_Transaccion.Conexion)
        With do_Query
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Usuario", "A", True))
            .From(New TFrom("Seg_Cadena_X_Usuario", "B", True))
            .Where(New TField("A", "Usuario_Login"), D_E.Igual, New TValue(pUsuario_Login))
            .Where(New TField("B", "Emp_id"), D_E.Igual, New TValue(pEmp_Id))
            .Where(New TField("B", "Cadena_id"), D_E.Igual, New TValue(pCadena_Id))
            .Where(New TField("B", "Usuario_Id"), D_E.Igual, New TField("A", "Usuario_Id"))

        End With
        If do_Query.Open Then
            If do_Query.Data.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Else
            Save_Msg(Me, do_Query.MSG_Error, "Buscar_Cadena")
            Return False
        End If


    End Function
    ''' <summary>
    ''' Builds a report of logins whose most recent entry in the module log is older than
    ''' pDiasIngreso days, and appends it to `_Data.Tables`. Passing -1 as pEstatusUsuario skips the
    ''' disabled-account filter. Any other value is compared with Usuario_Cuenta_Deshabilitada.
    ''' </summary>
    Function Lista_Bitacora_Ingresos(pDiasIngreso As Integer, pEstatusUsuario As Integer) As Boolean
        Try
            ' Derived table t2 holds one row per login with its latest Bitacora_Fecha, as MaxDate.
            Dim _Q_Max_Bitacora As TQuery = New TQuery(_Transaccion.Conexion)
            _Q_Max_Bitacora.Selected(New TField("usuario_login"))
            _Q_Max_Bitacora.Selected(New TMax(New TField("Bitacora_Fecha"), "MaxDate"))
            _Q_Max_Bitacora.From(New TFrom("Seg_Bitacora_Ingreso_Modulo", "Seg_Bitacora_Ingreso_Modulo", True))
            _Q_Max_Bitacora.GroupBy("Seg_Bitacora_Ingreso_Modulo", "usuario_login")


            Dim _Q_join_Sub_Max_Bita As New TJoin(TTipoJoin.Inner, _Q_Max_Bitacora, "t2")
            _Q_join_Sub_Max_Bita.Where(New TField("t1", "usuario_login"), D_E.Igual, New TField("t2", "usuario_login"))
            ' The cutoff uses Now, including the time of day. With pDiasIngreso 30, a login last
            ' seen 31 days ago is kept and one seen 10 days ago is dropped.
            _Q_join_Sub_Max_Bita.Where(New TField("t2", "MaxDate"), D_E.Menor, New TValue(Now.AddDays(-pDiasIngreso)))

            Dim _Q_join_Usuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "t3", True)
            _Q_join_Usuario.Where(New TField("t1", "usuario_login"), D_E.Igual, New TField("t3", "usuario_login"))
            ' Users marked as deleted are excluded.
            _Q_join_Usuario.Where(New TField("t3", "Usuario_Eliminado"), D_E.Igual, New TValue(0))

            If pEstatusUsuario <> -1 Then _Q_join_Usuario.Where(New TField("t3", "Usuario_Cuenta_Deshabilitada"), D_E.Igual, New TValue(pEstatusUsuario))
            ' Left join on role 1 only; t4.Usuario_Id is null when the user lacks that role, which
            ' drives the Editable column below.
            Dim _Q_join_Bit_Rol As New TJoin(TTipoJoin.Left, "Seg_Usuario_x_Rol", "t4", True)
            _Q_join_Bit_Rol.Where(New TField("t3", "Usuario_Id"), D_E.Igual, New TField("t4", "Usuario_Id"))
            _Q_join_Bit_Rol.Where(New TField("t4", "Rol_Id"), D_E.Igual, New TValue(1))

            Dim _Q_join_Rol As New TJoin(TTipoJoin.Left, "Seg_Usuario_x_Rol", "z", True)
            _Q_join_Rol.Where(New TField("z", "Rol_Id"), D_E.Igual, New TField("r", "Rol_Id"))

            ' Correlated subquery that concatenates " / " plus the role name for every role of the
            ' t3 user. The FOR XML PATH('') text appended to the field name turns the rows into
            ' one string.
            Dim _Q_Lista_Roles As TQuery = New TQuery(_Transaccion.Conexion)
            _Q_Lista_Roles.Selected(New TField("", " ' / ' + r.Rol_Nombre"))
            _Q_Lista_Roles.From(New TFrom("Seg_Rol", "R", True))
            _Q_Lista_Roles.From(_Q_join_Rol)
            _Q_Lista_Roles.Where(New TField("z", "Usuario_Id"), D_E.Igual, New TField("t3", "Usuario_Id FOR XML PATH ( '' )"))
            ' Only generates the SQL text; this query is never opened, and its text is embedded in
            ' the outer select.
            _Q_Lista_Roles.Genere_Query()

            Dim _Q_Lista As TQuery = New TQuery(_Transaccion.Conexion)
            ' t1 has one row per log entry, so every entry of a login joins to the same t2 row.
            ' DISTINCT collapses them to one row per user.
            _Q_Lista.Distinct = True
            _Q_Lista.Selected(New TField("t1", "usuario_login"))
            ' STUFF removes the first 3 characters, the leading " / ", so " / A / B" becomes "A /
            ' B". The result is exposed as column Rol.
            _Q_Lista.Selected(New TValue("STUFF ((" & _Q_Lista_Roles.SQL & "),1,3,'' )", "Rol", True))
            _Q_Lista.Selected(New TField("t3", "usuario_Id"))
            _Q_Lista.Selected(New TField("t3", "usuario_Nombre"))
            _Q_Lista.Selected(New TField("t3", "Usuario_Cuenta_Deshabilitada"))
            _Q_Lista.Selected(New TField("t2", "MaxDate"))
            _Q_Lista.Selected(New TField("DateDiff(Day, MaxDate, GETDATE()) AS DiasTranscurridos"))
            ' Editable is 1 for users without role 1 and 0 for users who have it.
            _Q_Lista.Selected(New TField("CASE 
                                        When  t4.Usuario_Id IS null Then 1
                                        ELSE 0
                                        END AS Editable"))
            _Q_Lista.From(New TFrom("Seg_Bitacora_Ingreso_Modulo", "t1", True))
            _Q_Lista.From(_Q_join_Sub_Max_Bita)
            _Q_Lista.From(_Q_join_Usuario)
            _Q_Lista.From(_Q_join_Bit_Rol)
            ' Ascending MaxDate puts the users who have been inactive longest first.
            _Q_Lista.OrdenBy("t2", "MaxDate", TipoOrden.Ascendente)

            If _Q_Lista.Open Then
                ' The result is added as a new table, so repeated calls leave several tables in
                ' `_Data`.
                _Data.Tables.Add(_Q_Lista.Data)
                Return True
            Else
                Save_Msg(Me, _Q_Lista.MSG_Error, "Lista_Con_Roles")
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Numbering is per module: MAX + 1 within the given Modulo_Id, so a module with no entries
    ''' starts at 1. A query that fails to open raises its error.
    ''' </summary>
    Private Function Get_Next_Bitacora_Id(ByVal pModulo_Id As Integer) As Long
        Dim _Q_MaxIdProv As TQuery = New TQuery(_Transaccion.Conexion)
        _Q_MaxIdProv.Selected(New TMax(New TField("A", "Bitacora_id"), "Maximo"))
        _Q_MaxIdProv.From(New TFrom("Seg_Bitacora_Ingreso_Modulo", "A", True))
        _Q_MaxIdProv.Where(New TField("Modulo_Id"), D_E.Igual, New TValue(pModulo_Id))
        If _Q_MaxIdProv.Open() Then
            If IsDBNull(_Q_MaxIdProv.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CType(_Q_MaxIdProv.Data.Rows(0)("Maximo") + 1, Int64)
            End If
        End If
        Throw New Exception(_Q_MaxIdProv.MSG_Error)
    End Function


    ''' <summary>
    ''' True when another user already has `_Cols.Login`. The user's own id is excluded, so
    ''' re-saving an existing user does not count as a duplicate. A failed query or an exception
    ''' returns False, which reads as "no duplicate".
    ''' </summary>
    Private Function ExisteLogin() As Boolean

        Try
            Dim do_Query As New TQuery(_Transaccion.Conexion)
            do_Query.Selected(New TField("Usuario_Id"))
            do_Query.From(New TFrom("Seg_Usuario", True))
            do_Query.Where(New TField("Usuario_Login"), D_E.Igual, New TValue(_Cols.Login))
            do_Query.Where(New TField("Usuario_Id"), D_E.Diferente, New TValue(_Cols.Usuario_Id))
            If do_Query.Open Then
                Return do_Query.RowCount > 0
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False with `_MsgError` set for a duplicate login, an insert failure or an exception.
    ''' On success, `_Cols.Usuario_Id` holds the new id, which later inserts depend on.
    ''' </summary>
    Private Function Insertar_Usuario() As Boolean

        Try
            'Verificamos que no exista el login
            If Not ExisteLogin() Then
                ' The id is assigned only after the login check passes, so a rejected login does
                ' not change `_Cols.Usuario_Id`.
                _Cols.Usuario_Id = GetNext_Identity()
                Dim do_Insert As TInsert = New TInsert(_Transaccion.Conexion)
                do_Insert.Table = "Seg_Usuario"
                do_Insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                ' Rol_Id is always written as 0, whatever `_Cols.Rol_Id` holds.
                do_Insert.Into("Rol_Id", New TValue(0))
                do_Insert.Into("Usuario_Nombre", New TValue(_Cols.Nombre))
                do_Insert.Into("Usuario_Login", New TValue(_Cols.Login))
                ' The password is stored through EncriptarAES, and Usuario_Password_AES = 1 below
                ' flags the row as holding that form.
                do_Insert.Into("Usuario_Password", New TValue(EncriptarAES(_Cols.Password)))
                do_Insert.Into("Usuario_Fecha_Exp_Pw", New TValue(_Cols.Fecha_Exp_Pw))
                do_Insert.Into("Usuario_Corporativo", New TValue(_Cols.Corporativo))
                do_Insert.Into("Usuario_Email", New TValue(_Cols.Email))
                do_Insert.Into("Usuario_Expira", New TValue(_Cols.Expira))
                do_Insert.Into("Usuario_Forzar_Politica_Pw", New TValue(_Cols.Forzar_Politica_Pw))
                do_Insert.Into("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(_Cols.Cambiar_Pw_Siguiente_Ingreso))
                do_Insert.Into("Usuario_Puede_Cambiar_Pw", New TValue(_Cols.Puede_Cambiar_Pw))
                do_Insert.Into("Usuario_Cuenta_Deshabilitada", New TValue(_Cols.Cuenta_Deshabilitada))
                do_Insert.Into("Usuario_Cuenta_Bloqueada", New TValue(_Cols.Cuenta_Bloqueada))
                ' The lock-until date and the creation date are set to the current time, not taken
                ' from `_Cols`.
                do_Insert.Into("Usuario_Cuenta_Bloqueada_Hasta", New TValue(Now))
                do_Insert.Into("Usuario_Muestra_Costos", New TValue(_Cols.Muestra_Costos))
                do_Insert.Into("Usuario_Password_AES", New TValue(1))
                do_Insert.Into("Usuario_Fec_Creacion", New TValue(Now))
                do_Insert.Into("Usuario_Id_Crea", New TValue(_Cols.Usuario_Id_Crea))
                do_Insert.Into("Usuario_Registro_Huella_Obligatorio", New TValue(_Cols.Registro_Huella_Obligatorio))

                If do_Insert.Execute Then
                    Return True
                Else
                    _MsgError = do_Insert.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "El login ya existe, indique un nuevo login"
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Links `_Cols.Horario` to `_Cols.Usuario_Id` in the schedule-per-user table, so it must run
    ''' after the user id is set. Errors are returned through `_MsgError`.
    ''' </summary>
    Private Function Insertar_Horario_x_Usuario() As Boolean
        Try
            Dim do_Sql As New TSegHorarioXUsuario(_Transaccion.Conexion)
            With do_Sql
                .Col.Horario_Id = _Cols.Horario
                .Col.Usuario_Id = _Cols.Usuario_Id
                If .Insert Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Records a connection in Seg_Conexiones for `_Cols.Usuario_Id`, valid from midnight to 23:59
    ''' of the current day. On success the token is placed in `_Cols.Llave`; on failure it is logged
    ''' and copied to `_MsgError`.
    ''' </summary>
    Private Function InsertarConexion() As Boolean
        Dim do_Insert As TInsert = New TInsert(_Transaccion.Conexion)
        Dim do_InsertHU As TSegHorarioXUsuario = New TSegHorarioXUsuario(_Transaccion.Conexion)

        ' A GUID with its hyphens removed gives a 32-character hexadecimal token.
        Dim Token As String = Guid.NewGuid.ToString.Replace("-", "")
        do_Insert.Table = "Seg_Conexiones"
        do_Insert.Into("Token", New TValue(Token))
        do_Insert.Into("Usuario_ID", New TValue(_Cols.Usuario_Id))
        do_Insert.Into("Ultimo_Acceso", New TValue(Now))
        do_Insert.Into("Desde", New TValue(New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)))
        ' The window ends at 23:59:00, so the final minute of the day falls outside it.
        do_Insert.Into("Hasta", New TValue(New Date(Now.Year, Now.Month, Now.Day, 23, 59, 0)))

        If do_Insert.Execute Then
            _Cols.Llave = Token
            Return True
        Else
            Save_Msg(Me, do_Insert.MSG_Error, "InsertarConexion")
            _MsgError = do_Insert.MSG_Error
            Return False
        End If

    End Function
End Class


End Namespace
