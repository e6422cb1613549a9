' Handles the login lookups, account-state checks and link-row cleanup for security users, using
' the partial class's shared `_Cols` record and the transaction's connection for every query.
' `BuscarUsuarioAgente` loads a user by `_Cols.Login` and `_Cols.Emp_Id`, then walks a fixed
' sequence of checks and leaves the outcome in `_Cols.Mensaje`. The database failed-attempt
' counter is raised, reset or turned into a time lock through `AumentaIntento`,
' `BloqueoCuentaXIntenoFallido` and `DesBloqueoCuentaXIntenoFallido`. `Verificar_Empresa_Sucursal`
' needs `_Cols.Usuario_Id` already filled, for example by a lookup. The `Eliminar_*` methods need
' `Col.Usuario_Id` set and report failures through `_MsgError` instead of `Save_Msg`.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns False only when no row matches or the query fails. Any found user returns True, and
    ''' the caller must read `_Cols.Mensaje`: empty means accepted, "cambiar" means a password
    ''' change is required, and any other text is a refusal.
    ''' </summary>
    Private Function BuscarUsuarioAgente() As Boolean
        Dim mConsulta As TQuery

        mConsulta = New TQuery(_Transaccion.Conexion)
        Dim ljVendedor As TJoin
        ' This is an inner join filtered by `_Cols.Emp_Id`, so a login with no
        ' `Vendedor_x_Usuario` row for this company yields no row and the method returns False as
        ' if the login were unknown.
        ljVendedor = New TJoin(TTipoJoin.Inner, "Vendedor_x_Usuario", "B", True)
        ljVendedor.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ljVendedor.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

        With mConsulta
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Intento"))
            .Selected(New TField("A", "Usuario_Puede_Cambiar_Pw"))
            .Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            .Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada_Hasta"))
            .Selected(New TField("A", "Usuario_Password_AES"))
            .Selected(New TField("B", "Vendedor_Id"))

            .From(New TFrom("Seg_Usuario", "A", True))
            .From(ljVendedor)

            ' The login is the only filter on the user table, so only the first matching row is
            ' ever read below.
            .Where(New TField("A", "Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))

        End With

        If mConsulta.Open Then

            If mConsulta.Data.Rows.Count > 0 Then

                With _Cols
                    .Usuario_Id = mConsulta.Data.Rows(0)("Usuario_Id")
                    .Nombre = mConsulta.Data.Rows(0)("Usuario_Nombre")
                    .Fecha_Exp_Pw = mConsulta.Data.Rows(0)("Usuario_Fecha_Exp_Pw")
                    .Rol_Id = mConsulta.Data.Rows(0)("Rol_Id")
                    .Corporativo = mConsulta.Data.Rows(0)("Usuario_Corporativo")
                    .Email = mConsulta.Data.Rows(0)("Usuario_Email")
                    .Expira = mConsulta.Data.Rows(0)("Usuario_Expira")
                    .Puede_Cambiar_Pw = mConsulta.Data.Rows(0)("Usuario_Puede_Cambiar_Pw")
                    .Cambiar_Pw_Siguiente_Ingreso = mConsulta.Data.Rows(0)("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                    .Cuenta_Deshabilitada = mConsulta.Data.Rows(0)("Usuario_Cuenta_Deshabilitada")
                    .Cuenta_Bloqueada = mConsulta.Data.Rows(0)("Usuario_Cuenta_Bloqueada")
                    ' The message is cleared on every successful lookup so that a leftover value
                    ' from an earlier call cannot be taken as a refusal.
                    .Mensaje = ""
                    .Cuenta_Bloqueada_Hasta = mConsulta.Data.Rows(0)("Usuario_Cuenta_Bloqueada_Hasta")
                    .Password_AES = mConsulta.Data.Rows(0)("Usuario_Password_AES")

                    ' A null seller id becomes 0, which the final check turns into the no-seller
                    ' message.
                    If IsDBNull(mConsulta.Data.Rows(0)("Vendedor_Id")) Then
                        .Vendedor_Id = 0
                    Else
                        .Vendedor_Id = mConsulta.Data.Rows(0)("Vendedor_Id")
                    End If

                End With

                ' The checks run in a fixed order: disabled, forced change, active lock, password,
                ' then schedule or AES flag, then seller. The first refusal returns without
                ' checking the password or touching the attempt counter.
                If _Cols.Cuenta_Deshabilitada = True Then
                    _Cols.Mensaje = "Su Cuenta ha sido deshabilitada.  Comuníquese con el administrador del sistema"
                    Return True
                End If

                If _Cols.Cambiar_Pw_Siguiente_Ingreso = True Then
                    _Cols.Mensaje = "cambiar"
                    Return True
                End If

                ' The lock counts only while `Cuenta_Bloqueada_Hasta` is later than the current
                ' time; a flagged account whose date has passed falls through to the unlock below.
                If _Cols.Cuenta_Bloqueada = True And _Cols.Cuenta_Bloqueada_Hasta > Now Then
                    _Cols.Mensaje = "Su Cuenta ha sido Bloqueada hasta " & Format(_Cols.Cuenta_Bloqueada_Hasta, "dd/MM/yyyy") & ". Comuníquese con el administrador del sistema."
                    Return True
                End If

                ' The lock period has passed, so the account is unlocked and the failed-attempt
                ' count starts again.
                If _Cols.Cuenta_Bloqueada Then
                    DesBloqueoCuentaXIntenoFallido()
                    ' Only the in-memory row is reset here, because `vIntento` is computed from
                    ' it. The next wrong password then counts as attempt 1 instead of continuing
                    ' from the old total.
                    mConsulta.Data.Rows(0).Item("Usuario_Intento") = 0
                End If

                Dim mPw As String
                mPw = mConsulta.Data.Rows(0)("Usuario_Password")

                ' Every failure path below returns True with a message, so a wrong password never
                ' reaches the schedule or seller checks.
                If VerificarClave() = False Then

                    Dim prmSeguridad As Welvavex.Parametros.TParametrosSeguridad
                    prmSeguridad = New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
                    If prmSeguridad.ListKey Then
                        Dim vIntento As Integer
                        ' Example: with `Cantidad_Intentos_Fallidos` = 3 and a stored count of 1,
                        ' `vIntento` is 2. Since 3 <= 2 is false, the message shows "2 de 3" and
                        ' the count is saved as 2. On the next failure `vIntento` is 3, 3 <= 3
                        ' holds, and the account is locked for `Tiempo_Bloqueo` minutes.
                        vIntento = mConsulta.Data.Rows(0).Item("Usuario_Intento") + 1
                        If prmSeguridad.Col.Bloquear_Cuenta_Intentos_Fallidos Then
                            ' The lock is triggered when the new count reaches or passes the
                            ' limit.
                            If prmSeguridad.Col.Cantidad_Intentos_Fallidos <= vIntento Then
                                BloqueoCuentaXIntenoFallido(prmSeguridad.Col.Tiempo_Bloqueo)
                                _Cols.Mensaje = "Ha excedido la cantidad máxima de intentos de logueo.  Su cuenta será bloqueada durante los siguientes " & prmSeguridad.Col.Tiempo_Bloqueo.ToString & " minutos."
                                Return True
                            Else
                                _Cols.Mensaje = "El Password indicado es incorrecto, ha utilizado " & vIntento & " de " & prmSeguridad.Col.Cantidad_Intentos_Fallidos & " intentos posibles. Si alcanza el total de intentos su cuenta será bloqueada."
                                AumentaIntento(vIntento)
                                Return True
                            End If
                        Else
                            ' When the policy does not lock on failed attempts, the counter is
                            ' neither read nor saved, so repeated failures leave no trace in it.
                            _Cols.Mensaje = "Password Incorrecto."
                            Return True
                        End If
                    Else
                        _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."
                        Return True
                    End If
                End If

                ' A correct password clears the stored counter only when the AES flag is set and
                ' the schedule check passes. With the flag off the user is sent to change the
                ' password, and the counter is not reset.
                If _Cols.Password_AES Then

                    If VerificarHorario() Then
                        AumentaIntento(0)
                    Else
                        _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                    End If
                Else
                    _Cols.Mensaje = "cambiar"
                End If

                With _Cols
                    ' This runs after the schedule and AES messages and overwrites either of them,
                    ' so a user without a seller always sees the seller message.
                    If .Vendedor_Id = 0 Then
                        .Mensaje = "El usuario no tiene un vendedor asociado."
                        Return True
                    End If
                End With

                Return True

            Else
                'There are not row, then Wrong Alias.
                Return False
            End If

        Else
            'Error in query.
            Save_Msg(Me, mConsulta.MSG_Error, "BuscarUsuario")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Plain lookup by login with no join and no account-state checks. It also fills
    ''' `_Cols.Password` and `Forzar_Politica_Pw`, which the agent lookup does not load. It returns
    ''' False for an unknown login or a failed query; only the latter is logged.
    ''' </summary>
    Private Function BuscarUsuarioEspecifico() As Boolean

        Dim mConsulta As TQuery

        mConsulta = New TQuery(_Transaccion.Conexion)

        With mConsulta

            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Forzar_Politica_Pw"))

            .From(New TFrom("Seg_Usuario", "A", True))
            ' The login field is unqualified here, unlike the agent lookup; it resolves against
            ' the single table in the FROM clause.
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))

        End With

        If mConsulta.Open Then

            If mConsulta.Data.Rows.Count > 0 Then

                With _Cols
                    .Usuario_Id = mConsulta.Data.Rows(0)("Usuario_Id")
                    .Nombre = mConsulta.Data.Rows(0)("Usuario_Nombre")
                    .Fecha_Exp_Pw = mConsulta.Data.Rows(0)("Usuario_Fecha_Exp_Pw")
                    .Rol_Id = mConsulta.Data.Rows(0)("Rol_Id")
                    .Corporativo = mConsulta.Data.Rows(0)("Usuario_Corporativo")
                    .Email = mConsulta.Data.Rows(0)("Usuario_Email")
                    .Expira = mConsulta.Data.Rows(0)("Usuario_Expira")
                    .Password = mConsulta.Data.Rows(0)("Usuario_Password")
                    .Forzar_Politica_Pw = mConsulta.Data.Rows(0)("Usuario_Forzar_Politica_Pw")
                End With

                Return True

            Else
                'There are not row, then Wrong Alias.
                Return False
            End If

        Else
            'Error in query.
            Save_Msg(Me, mConsulta.MSG_Error, "BuscarUsuario")
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the `Usuario_Id` for `pLogin` without changing `_Cols`. A result of 0 means either
    ''' no such login or a failed query, and only the failure is logged through `Save_Msg`.
    ''' </summary>
    Public Function BuscarUsuarioEspecificoTomaFisica(ByVal pLogin As String) As Integer

        Dim mConsulta As TQuery

        mConsulta = New TQuery(_Transaccion.Conexion)

        With mConsulta

            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Password"))

            .From(New TFrom("Seg_Usuario", "A", True))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(pLogin))

        End With

        If mConsulta.Open Then

            If mConsulta.Data.Rows.Count > 0 Then

                With _Cols
                    Return mConsulta.Data.Rows(0)("Usuario_Id")
                End With

            Else
                'There are not row, then Wrong Alias.
                Return 0
            End If

        Else
            'Error in query.
            Save_Msg(Me, mConsulta.MSG_Error, "BuscarUsuario")
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Requires a company-user link first and then a branch-user link for the same company. Both
    ''' must exist for True, so a user linked to the company but not to that branch gets False.
    ''' </summary>
    Private Function Verificar_Empresa_Sucursal(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean

        Dim mEmpresaXUsuario As TSegEmpresaXUsuario
        mEmpresaXUsuario = New TSegEmpresaXUsuario(_Transaccion.Conexion)

        mEmpresaXUsuario.Col.Emp_Id = pEmp_Id
        mEmpresaXUsuario.Col.Usuario_Id = _Cols.Usuario_Id

        ' `ListKey` is used only as an existence test on the key fields set just above; the
        ' returned records are not read.
        If mEmpresaXUsuario.ListKey() Then

            Dim mSucursalXUsuario As TSegSucursalXUsuario
            mSucursalXUsuario = New TSegSucursalXUsuario(_Transaccion.Conexion)

            mSucursalXUsuario.Col.Emp_Id = pEmp_Id
            mSucursalXUsuario.Col.Suc_Id = pSuc_Id
            mSucursalXUsuario.Col.Usuario_Id = _Cols.Usuario_Id

            If mSucursalXUsuario.ListKey() Then

                'Las condiciones se cumplen.
                Return True

            Else

                Return False

            End If

        Else

            Return False

        End If

    End Function

    Private Function Insertar_Menu_x_Usuario() As Boolean
        Return True
    End Function

    Private Function Insertar_Menu_Opciones_x_Usuario() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Removes every menu-option permission of `Col.Usuario_Id`, whatever its origin. A False from
    ''' `Execute` gives a fixed message, while an exception gives its own text in `_MsgError`.
    ''' </summary>
    Function Eliminar_Menu_Opciones_x_Usuario() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Seg_Menu_Opciones_x_Usuario"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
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
    ''' Deletes all branch links of `Col.Usuario_Id`, after which `Verificar_Empresa_Sucursal`
    ''' returns False for that user on every branch.
    ''' </summary>
    Function Eliminar_Sucursales_x_Usuario() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Seg_Sucursal_x_Usuario"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
                _MsgError = "Las sucursales no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every role assignment of `Col.Usuario_Id` in one statement, with the same error
    ''' reporting as the other deletions.
    ''' </summary>
    Function Eliminar_Roles_x_Usuario() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Seg_Usuario_x_Rol"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
                _MsgError = "Los roles no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the user's rows from `Seg_Cadena_x_Usuario`; the message set on failure is the same
    ''' text used by the branch deletion.
    ''' </summary>
    Function Eliminar_Usuario_x_Cadena() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Seg_Cadena_x_Usuario"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
                _MsgError = "Las sucursales no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the user's client links by `Col.Usuario_Id` only, with no company filter.
    ''' </summary>
    Function Eliminar_Usuario_x_Cliente() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Cliente_x_Usuario"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
                _MsgError = "Las sucursales no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deleting these rows means a later `BuscarUsuarioAgente` for this login finds no joined row
    ''' and returns False.
    ''' </summary>
    Function Eliminar_Usuario_x_Vendedor() As Boolean
        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Vendedor_x_Usuario"
            mConsulta_del.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Col.Usuario_Id))
            If mConsulta_del.Execute = False Then
                _MsgError = "Las sucursales no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the parameterless overload, this deletes only the user's option rows that the role
    ''' also grants. Example: if role 5 grants options (1,2,3) and (1,2,4) and the user holds
    ''' (1,2,3) and (1,9,9), only (1,2,3) is removed.
    ''' </summary>
    Function Eliminar_Menu_Opciones_x_Usuario(ByVal pUsuario_Id As Integer, ByVal pRol_Id As Integer) As Boolean

        Try

            Dim mConsulta_del As TDelete
            mConsulta_del = New TDelete(_Transaccion.Conexion)
            mConsulta_del.Table = "Seg_Menu_Opciones_x_Usuario"
            ' Both tables are listed so the WHERE clause can compare their module, menu and option
            ' columns, while `Table` names the one whose rows are deleted.
            mConsulta_del.From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A", True))
            mConsulta_del.From(New TFrom("Seg_Menu_Opciones_x_Rol", "B", True))

            mConsulta_del.Where(New TField("A", "modulo_id"), OperadoresFiltros.Igual, New TField("B", "modulo_id"))
            mConsulta_del.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
            mConsulta_del.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TField("B", "Opcion_Id"))
            mConsulta_del.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            mConsulta_del.Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))

            If mConsulta_del.Execute = False Then
                _MsgError = "Los permisos no fueron eliminados"
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
End Namespace
