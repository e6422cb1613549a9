' Logs a user in against Seg_Usuario and checks which menus they may open, building every query as
' a TQuery on the shared _Transaccion connection and keeping all state in the _Cols record.
' BuscarUsuario is the entry point. It loads the row for _Cols.Login, then checks the account
' state, the password through VerificarClave, failed attempts against TParametrosSeguridad, and
' the schedule through VerificarHorario. The outcome is reported in _Cols.Mensaje, not the return
' value. The two permission methods read _Cols.Usuario_Id and _Cols.Rol_Id, so they give
' meaningful answers only after BuscarUsuario has filled them.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports System.Security.Cryptography
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Variables Privadas"

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Transforms the typed password and asks the database for a row whose login and stored
    ''' password both equal the transformed value, so passwords are compared in SQL rather than in
    ''' memory. It returns True only when at least one row comes back, and a failed query counts as
    ''' a wrong password.
    ''' </summary>
    Private Function VerificarClave() As Boolean
        VerificarClave = False

        Dim password As String
        ' The flag picks EncriptarAES or Encriptar, and it must match how the stored value was
        ' produced, otherwise no row can match. BuscarUsuario loads Password_AES before calling
        ' here.
        If Col.Password_AES Then
            password = EncriptarAES(_Cols.Password)
        Else
            password = Encriptar(_Cols.Password)
        End If

        Dim Qry As New TQuery(_Transaccion.Conexion)

        With Qry
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Usuario", "A"))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))
            .Where(New TField("Usuario_Password"), OperadoresFiltros.Igual, New TValue(password))
        End With

        If Qry.Open() Then
            If Qry.Data.Rows.Count > 0 Then
                VerificarClave = True
            Else
                VerificarClave = False
            End If

        Else
            VerificarClave = False
        End If
    End Function

    ''' <summary>
    ''' True only when the user has a schedule whose start and end dates cover now, and whose detail
    ''' row for today's weekday has an entry hour equal to the current hour. For example, at 14:35 a
    ''' detail row entered at 14:00 matches, while one entered at 08:00 does not.
    ''' </summary>
    Private Function VerificarHorario() As Boolean
        VerificarHorario = False

        Dim Qry As New TQuery(_Transaccion.Conexion)

        With Qry
            .Selected(New TField("U", "Usuario_Id"))
            .From(New TFrom("seg_horario_x_usuario", "U"))
            .From(New TFrom("seg_horario", "H"))
            .From(New TFrom("Seg_Horario_Detalle", "D"))
            .Where(New TField("H", "Horario_id"), OperadoresFiltros.Igual, New TField("U", "Horario_id"))
            .Where(New TField("H", "Horario_id"), OperadoresFiltros.Igual, New TField("D", "Horario_id"))
            .Where(New TField("U", "usuario_id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            ' The weekday comes from the database clock through GETDATE and DatePart DW, whose
            ' numbering follows the server's DATEFIRST setting. The hour and the date bounds below
            ' come from the application clock through Now.
            .Where(New TField("D", "Horario_dia"), OperadoresFiltros.Igual, New TDatePart(New TField("Getdate()"), PartOfDate.DW, ""))
            .Where(New TDatePart(New TField("D", "Horario_Hora_Entrada"), PartOfDate.HH, ""), OperadoresFiltros.Igual, New TValue(Now.Hour))
            .Where(New TField("H", "Horario_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            .Where(New TField("H", "Horario_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
        End With

        If Qry.Open() Then
            If Qry.Data.Rows.Count > 0 Then
                VerificarHorario = True
            Else
                VerificarHorario = False
            End If

        Else
            VerificarHorario = False
        End If

    End Function

    ''' <summary>
    ''' Returns True whenever the login's row was found, even when access is denied, and False when
    ''' no row exists or the query fails. An empty Mensaje after a True return means the login was
    ''' accepted, and "cambiar" means a password change is required. pEsWeb exempts the caller from
    ''' the fingerprint requirement.
    ''' </summary>
    Private Function BuscarUsuario(Optional ByVal pEsLogin As Boolean = False, Optional ByVal pEsWeb As Boolean = False) As Boolean

        Dim Qry As New TQuery(_Transaccion.Conexion)

        With Qry
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Login"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Forzar_Politica_Pw"))
            .Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            .Selected(New TField("A", "Usuario_Puede_Cambiar_Pw"))
            .Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada_Hasta"))
            .Selected(New TField("A", "Usuario_Intento"))
            .Selected(New TField("A", "Usuario_Muestra_Costos"))
            .Selected(New TField("A", "Usuario_Password_AES"))
            .Selected(New TField("A", "Usuario_Registro_Huella_Obligatorio"))
            .Selected(New TField("A", "Usuario_Eliminado"))

            .From(New TFrom("Seg_Usuario", "A"))

            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))

        End With

        If Qry.Open Then

            If Qry.Data.Rows.Count > 0 Then

                With _Cols

                    ' Usuario_Intento is selected but not copied into _Cols, because the
                    ' failed-attempt logic below reads it from this loaded row.
                    .Usuario_Id = Qry.Data.Rows(0).Item("Usuario_Id")
                    .Login = Qry.Data.Rows(0).Item("Usuario_Login")
                    .Rol_Id = Qry.Data.Rows(0).Item("Rol_Id")
                    .Nombre = Qry.Data.Rows(0).Item("Usuario_Nombre")
                    .Fecha_Exp_Pw = Qry.Data.Rows(0).Item("Usuario_Fecha_Exp_Pw")
                    .Corporativo = Qry.Data.Rows(0).Item("Usuario_Corporativo")
                    .Email = Qry.Data.Rows(0).Item("Usuario_Email")
                    .Expira = Qry.Data.Rows(0).Item("Usuario_Expira")
                    .Forzar_Politica_Pw = Qry.Data.Rows(0).Item("Usuario_Forzar_Politica_Pw")
                    .Cambiar_Pw_Siguiente_Ingreso = Qry.Data.Rows(0).Item("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                    .Puede_Cambiar_Pw = Qry.Data.Rows(0).Item("Usuario_Puede_Cambiar_Pw")
                    .Cuenta_Deshabilitada = Qry.Data.Rows(0).Item("Usuario_Cuenta_Deshabilitada")
                    .Cuenta_Bloqueada = Qry.Data.Rows(0).Item("Usuario_Cuenta_Bloqueada")
                    .Cuenta_Bloqueada_Hasta = Qry.Data.Rows(0).Item("Usuario_Cuenta_Bloqueada_Hasta")
                    .Muestra_Costos = Qry.Data.Rows(0).Item("Usuario_Muestra_Costos")
                    ' Cleared here so that any message still present after the checks is the
                    ' reason for denial.
                    .Mensaje = ""
                    .Password_AES = Qry.Data.Rows(0).Item("Usuario_Password_AES")
                    .Registro_Huella_Obligatorio = Qry.Data.Rows(0).Item("Usuario_Registro_Huella_Obligatorio")
                    .Usuario_Eliminado = Qry.Data.Rows(0).Item("Usuario_Eliminado")


                    ' The checks run in a fixed order: disabled, lock still active, lock expired,
                    ' then deleted. The first denial returns at once.
                    If .Cuenta_Deshabilitada Then
                        _Cols.Mensaje = "Su Cuenta ha sido deshabilitada.  Comuníquese con el administrador del sistema"
                        Return True
                    End If

                    ' For example, a lock ending tomorrow stops the login here and shows that date
                    ' as dd/MM/yyyy.
                    If .Cuenta_Bloqueada And .Cuenta_Bloqueada_Hasta > Now Then
                        _Cols.Mensaje = "Su Cuenta ha sido Bloqueada hasta " & Format(.Cuenta_Bloqueada_Hasta, "dd/MM/yyyy") & ". Comuníquese con el administrador del sistema."
                        Return True
                    End If


                    ' After an expired lock, the stored lock is released and the in-memory attempt
                    ' count is set to 0. A wrong password later in this call then counts as
                    ' attempt 1, not as the old total plus one.
                    If .Cuenta_Bloqueada And .Cuenta_Bloqueada_Hasta < Now Then
                        DesBloqueoCuentaXIntenoFallido()
                        Qry.Data.Rows(0).Item("Usuario_Intento") = 0
                    End If

                    If .Usuario_Eliminado Then
                        _Cols.Mensaje = "Su Cuenta ha sido Eliminada. Comuníquese con el administrador del sistema"
                        Return True
                    End If

                    ' With TipoValidacion 0 the password and attempt rules apply. With any other
                    ' value, only the schedule is checked further down.
                    If .TipoValidacion = 0 Then

                        ' Only a login call outside the web path is refused for users who must
                        ' register by fingerprint.
                        If (pEsLogin AndAlso .Registro_Huella_Obligatorio) And Not pEsWeb Then
                            _Cols.Mensaje = "El usuario debe hacer el ingreso a través de huella."
                            Return True
                        End If

                        Dim Tparam As New TParametrosSeguridad(_Transaccion.Conexion)

                        ' Security parameters are loaded before the password check but are read
                        ' only on the paths that need them.
                        If Not VerificarClave() Then

                            If Tparam.ListKey Then


                                Dim Nuevo_Intento_Valor As Integer

                                ' Example: with a stored count of 2 and a limit of 3, the new
                                ' value is 3 and the account is locked for Tiempo_Bloqueo minutes.
                                ' With a stored count of 0, the new value is 1, the message reads
                                ' "1 de 3", and 1 is saved.
                                Nuevo_Intento_Valor = Qry.Data.Rows(0).Item("Usuario_Intento") + 1

                                If Tparam.Col.Bloquear_Cuenta_Intentos_Fallidos Then

                                    ' The lock happens when the new count reaches or passes the
                                    ' limit. On that path the counter is not written with the
                                    ' new value.
                                    If Tparam.Col.Cantidad_Intentos_Fallidos <= Nuevo_Intento_Valor Then

                                        BloqueoCuentaXIntenoFallido(Tparam.Col.Tiempo_Bloqueo)
                                        _Cols.Mensaje = "Ha excedido la cantidad máxima de intentos de logueo.  Su cuenta será bloqueada durante los siguientes " & Tparam.Col.Tiempo_Bloqueo.ToString & " minutos."

                                        Return True
                                    End If

                                    _Cols.Mensaje = "El Password indicado es incorrecto, ha utilizado " & Nuevo_Intento_Valor & " de " & Tparam.Col.Cantidad_Intentos_Fallidos & " intentos posibles. Si alcanza el total de intentos su cuenta será bloqueada."
                                    AumentaIntento(Nuevo_Intento_Valor)

                                    Return True

                                End If

                                ' When lockout is turned off, a wrong password neither changes the
                                ' counter nor says how many attempts remain.
                                _Cols.Mensaje = "Password Incorrecto."

                                Return True
                            Else
                                _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."

                                Return True
                            End If

                        End If

                        ' Reached only with a correct password. AES users with a pending forced
                        ' change get "cambiar" and skip the schedule check. Otherwise, passing the
                        ' schedule resets the counter to 0, while failing it leaves the counter as
                        ' it is.
                        If _Cols.Password_AES Then
                            If _Cols.Cambiar_Pw_Siguiente_Ingreso Then
                                _Cols.Mensaje = "cambiar"
                                Return True
                            Else
                                If VerificarHorario() Then
                                    AumentaIntento(0)
                                Else
                                    _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                                End If
                            End If
                        Else

                            ' The stored password is in the older format. If the parameters enable
                            ' AES, the user is sent to change the password. The flag is set in
                            ' memory and saved through
                            ' Actualizar_Usuario_Cambiar_Contrasena_Proximo_Inicio, and the
                            ' schedule is not checked on this path.
                            If Tparam.ListKey Then
                                If Tparam.Col.Habilitar_Encriptacion_AES Then
                                    _Cols.Cambiar_Pw_Siguiente_Ingreso = True
                                    _Cols.Mensaje = "cambiar"

                                    If Not Actualizar_Usuario_Cambiar_Contrasena_Proximo_Inicio() Then
                                        _Cols.Mensaje = "Problemas al actualizar password siguiente ingreso."
                                    End If
                                Else
                                    If VerificarHorario() Then
                                        AumentaIntento(0)
                                    Else
                                        _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                                    End If
                                End If

                            Else
                                _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."

                                Return True
                            End If
                        End If


                    Else
                        ' This path skips password verification and attempt counting entirely, so
                        ' the schedule is the only gate.
                        If Not VerificarHorario() Then
                            _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                        End If
                    End If
                End With

                ' Every found user ends here unless an earlier Return fired, so callers must
                ' inspect Mensaje to tell acceptance from denial.
                Return True

            End If

            ' The login does not exist. Mensaje is left as the caller set it, so a False return is
            ' the only signal.
            Return False

        Else
            ' The query error is saved under this method's name so the caller can report it.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "BuscarUsuario")
            Return False
        End If


    End Function

    ''' <summary>
    ''' Grants access when any role linked to the user in Seg_Usuario_x_Rol has the menu under
    ''' module 2 in Seg_Menu_x_Rol, not just _Cols.Rol_Id. True means the query ran. A denial is
    ''' reported only through Mensaje, with pMenu_Id 5 choosing the administrative wording and any
    ''' other id the transactional one.
    ''' </summary>
    Public Function PV_Valida_Acceso_Transaccional_Administrativo(ByVal pMenu_Id As Integer) As Boolean

        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                ' The " distinct A" prefix folds several granting roles into one row. Only the row
                ' count matters.
                .Selected(New TField(" distinct A", "Usuario_Id", "Id"))

                .From(New TFrom("Seg_Usuario_x_Rol", "A"))
                .From(New TFrom("Seg_Menu_x_Rol", "B"))

                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(2))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TField("A", "Rol_Id"))
            End With

            If Qry.Open Then

                If Qry.Data.Rows.Count <= 0 Then
                    If pMenu_Id = 5 Then
                        _Cols.Mensaje = "El usuario no tiene permisos para ingresar de forma administrativa"
                    Else
                        _Cols.Mensaje = "El usuario no tiene permisos para ingresar de forma transaccional "
                    End If
                End If

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Validar_Permisos")
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are recorded and return False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "PV_Valida_Acceso_Transaccional_Administrativo")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Reads grants directly from Seg_Menu_x_Usuario for the current user and the single role
    ''' loaded in _Cols, leaving out module 2 rows. It follows the same convention as the method
    ''' above: True means the query ran, and a denial is set in Mensaje.
    ''' </summary>
    Public Function Validar_Permisos(ByVal pMenu_Id As Integer) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            With Qry
                .Selected(New TField(" distinct A", "Usuario_Id", "Id"))

                .From(New TFrom("Seg_Menu_x_Usuario", "A"))
                ' The Diferente filter against TConjunto("2") leaves out module 2 rows, so a
                ' module 2 grant alone never satisfies this check.
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Diferente, New TConjunto("2"))
                .Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
                .Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
                .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            End With

            If Qry.Open Then

                If Qry.Data.Rows.Count <= 0 Then
                    If pMenu_Id = 5 Then
                        _Cols.Mensaje = "El usuario no tiene permisos para ingresar de forma administrativa"
                    Else
                        _Cols.Mensaje = "El usuario no tiene permisos para ingresar de forma transaccional "
                    End If
                End If

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Validar_Permisos")
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are recorded and return False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Validar_Permisos")
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
