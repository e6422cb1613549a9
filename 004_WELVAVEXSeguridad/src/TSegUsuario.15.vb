' Data-access routines for the Seg_Usuario table and its related tables: updating a user's
' profile, password flag and disabled state, keeping a capped per-user password history, listing
' associated companies, and looking a user up by login. Every routine reads the key or values it
' needs from the shared _Cols row and runs on _Transaccion.Conexion. Results come back as a
' Boolean, and the reason for a failure goes into _MsgError, sometimes also through Save_Msg.
' Lookup routines write their results back into shared state, either filling _Cols or adding a
' table named "Asociadas" to _Data.
#Region "Imports"
Imports WELVAVEX.AccesoDatos
Imports System.Security.Cryptography
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
#End Region

Namespace WELVAVEX.Seguridad
Partial Public Class TSegUsuario
    Inherits TManagerTable


#Region "Funciones Y Procedimientos Privados"

    ''' <summary>
    ''' Rewrites the user's profile columns from _Cols for the row whose Usuario_Id equals
    ''' _Cols.Usuario_Id. The write only happens when ExisteLogin reports no clash. Otherwise
    ''' nothing is written and _MsgError holds the login-taken message.
    ''' </summary>
    Private Function Actualizar_Usuario() As Boolean
        Try
            ' The duplicate-login check runs before the update is built, so a rejected login
            ' leaves the row untouched.
            If Not ExisteLogin() Then
                Dim oUpdate As New TUpdate(_Transaccion.Conexion)
                oUpdate.Table = "Seg_Usuario"
                oUpdate.SetValue("Rol_Id", New TValue(0))
                oUpdate.SetValue("Usuario_Nombre", New TValue(_Cols.Nombre))
                oUpdate.SetValue("Usuario_Login", New TValue(_Cols.Login))
                oUpdate.SetValue("Usuario_Corporativo", New TValue(_Cols.Corporativo))
                oUpdate.SetValue("Usuario_Email", New TValue(_Cols.Email))
                oUpdate.SetValue("Usuario_Expira", New TValue(_Cols.Expira))
                ' The update timestamp comes from the local clock at the time of the call, not
                ' from _Cols.
                oUpdate.SetValue("Usuario_Fec_Actualizacion", New TValue(Now()))
                oUpdate.SetValue("Usuario_Forzar_Politica_Pw", New TValue(_Cols.Forzar_Politica_Pw))
                oUpdate.SetValue("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(_Cols.Cambiar_Pw_Siguiente_Ingreso))
                oUpdate.SetValue("Usuario_Puede_Cambiar_Pw", New TValue(_Cols.Puede_Cambiar_Pw))
                oUpdate.SetValue("Usuario_Cuenta_Deshabilitada", New TValue(_Cols.Cuenta_Deshabilitada))
                oUpdate.SetValue("Usuario_Cuenta_Bloqueada", New TValue(_Cols.Cuenta_Bloqueada))
                oUpdate.SetValue("Usuario_Muestra_Costos", New TValue(_Cols.Muestra_Costos))
                oUpdate.SetValue("Usuario_Cuenta_Bloqueada_Hasta", New TValue(_Cols.Cuenta_Bloqueada_Hasta))
                oUpdate.SetValue("Usuario_Id_Actualiza", New TValue(_Cols.Usuario_Id_Actualiza))
                oUpdate.SetValue("Usuario_Registro_Huella_Obligatorio", New TValue(_Cols.Registro_Huella_Obligatorio))
                ' A single equality filter on Usuario_Id, so at most the one user row is targeted.
                oUpdate.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                If oUpdate.Execute() Then
                    Return True
                Else
                    _MsgError = oUpdate.MSG_Error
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
    ''' Writes only the change-password-at-next-login flag, leaving every other column as it is. The
    ''' ExisteLogin check is skipped because the login is not touched.
    ''' </summary>
    Public Function Actualizar_Usuario_Cambiar_Contrasena_Proximo_Inicio() As Boolean
        Try
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Seg_Usuario"
            oUpdate.SetValue("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(_Cols.Cambiar_Pw_Siguiente_Ingreso))
            oUpdate.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If oUpdate.Execute() Then
                Return True
            Else
                _MsgError = oUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Disabling records who disabled the account (pUsuarioDeshabilita, default 0) and when.
    ''' Re-enabling writes only the flag, so the previous disabler and disable date stay in the row.
    ''' </summary>
    Public Function Actualizar_Deshabilitar_Usuario(Optional pUsuarioDeshabilita As Integer = 0) As Boolean
        Try
            Dim oTabla As New TUpdate(_Transaccion.Conexion)
            oTabla.Table = "Seg_Usuario"
            ' The audit columns are set only when the account is being disabled.
            If _Cols.Cuenta_Deshabilitada = True Then
                oTabla.SetValue("Usuario_Id_Inhabilita", New TValue(pUsuarioDeshabilita))
                oTabla.SetValue("Usuario_Fec_Deshabilitado", New TValue(Now()))
            End If
            oTabla.SetValue("Usuario_Cuenta_Deshabilitada", New TValue(_Cols.Cuenta_Deshabilitada))
            oTabla.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If oTabla.Execute() = True Then
                Return True
            Else
                _MsgError = oTabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the schedule from _Cols.Horario on the user's schedule link by delegating to
    ''' TSegHorarioXUsuario.
    ''' </summary>
    Private Function Actualizar_Horario_x_Usuario() As Boolean
        Try
            Dim oUser As New TSegHorarioXUsuario(_Transaccion.Conexion)
            oUser.Col.Horario_Id = _Cols.Horario
            oUser.Col.Usuario_Id = _Cols.Usuario_Id
            ' Modify's Boolean is passed straight back, so _MsgError here is set only by an
            ' exception.
            Return oUser.Modify()
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function Actualizar_Permisos_Menu_Opciones() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Appends the old password to the user's history and then trims the history by at most one
    ''' entry. pClaveEncriptada tells whether pClave is already AES-encrypted; if not, it is
    ''' encrypted here with EncriptarAES before storage.
    ''' </summary>
    Private Function GuardarClaveAnterior(ByVal pClave As String, ByVal pUsuario As Integer, ByVal pMaxHisto As Integer, ByVal pClaveEncriptada As Boolean) As Boolean
        Try
            Dim ohisto As New TSegPasswordHistorico(_Transaccion.Conexion)
            ' A Historia_Id of 0 is passed for the new entry.
            ohisto.Col.Historia_Id = 0
            ohisto.Col.Usuario_Id = pUsuario
            If pClaveEncriptada = True Then
                ohisto.Col.Password = pClave
            Else
                ohisto.Col.Password = EncriptarAES(pClave)
            End If
            ohisto.Col.Fecha_Cambio = Now()
            ' The trim step runs only after a successful insert, so the count it sees includes the
            ' password just added.
            If ohisto.Insert() = True Then
                Dim oTabla As New TQuery(_Transaccion.Conexion)
                oTabla.Selected(New TField("A", "Historia_Id"))
                oTabla.From(New TFrom("Seg_Password_Historico", "A", True))
                oTabla.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                ' Ascending order puts the lowest Historia_Id in row 0, which is the row removed
                ' when over the cap.
                oTabla.OrdenBy("A", "Historia_Id", TipoOrden.Ascendente)

                If oTabla.Open() = True Then
                    ' Example: with pMaxHisto = 3 and four rows after the insert, only the row
                    ' with the lowest Historia_Id is deleted. The trim removes one row per call,
                    ' so a history already well over the cap shrinks by one each time.
                    If oTabla.RowCount > pMaxHisto Then
                        Dim oDelete As New TDelete(_Transaccion.Conexion)
                        oDelete.Table = "Seg_Password_Historico"
                        oDelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                        oDelete.Where(New TField("Historia_Id"), OperadoresFiltros.Igual, New TValue(oTabla.Data.Rows(0).Item("Historia_Id")))
                        If oDelete.Execute() = True Then
                        Else
                            _MsgError = oDelete.MSG_Error
                            Return False
                        End If
                    End If
                End If
                ' A failed Open of the count query is not treated as an error, and the insert
                ' still counts as success.
                Return True
            Else
                _MsgError = ohisto.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports whether pNuevoPassword matches any of the user's newest pMaxHisto history entries.
    ''' The value is compared as given, with no encryption applied in this method, so the caller
    ''' must pass it in the stored form.
    ''' </summary>
    Private Function Esta_Clave_En_Historico(ByVal pNuevoPassword As String, ByVal pMaxHisto As Integer) As Boolean
        Try
            Dim pExist As Boolean
            pExist = False
            ' A pMaxHisto of 0 or less skips the check and returns False, meaning "not in
            ' history".
            If pMaxHisto > 0 Then
                Dim oTabla As New TQuery(_Transaccion.Conexion)
                Dim oTabla_2 As New TQuery(_Transaccion.Conexion)
                ' Top together with descending order limits the check to the most recent entries.
                ' Example: pMaxHisto = 5 with eight stored rows checks only the five highest
                ' Historia_Id values.
                oTabla.Top = pMaxHisto
                oTabla.Selected(New TField("A", "Historia_Id"))
                oTabla.From(New TFrom("Seg_Password_Historico", "A", True))
                oTabla.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                oTabla.OrdenBy("A", "Historia_Id", TipoOrden.Descendente)

                If oTabla.Open() = True Then
                    If oTabla.RowCount > 0 Then
                        ' One query per history id. The loop stops at the first match.
                        For Each oRow As DataRow In oTabla.Data.Rows
                            oTabla_2.Clear()
                            oTabla_2.Selected(New TField("A", "Historia_Id"))
                            oTabla_2.From(New TFrom("Seg_Password_Historico", "A", True))
                            oTabla_2.Where(New TField("A", "Historia_Id"), OperadoresFiltros.Igual, New TValue(oRow("Historia_Id")))
                            oTabla_2.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                            ' Equality on Historia_Password is what decides a match.
                            oTabla_2.Where(New TField("A", "Historia_Password"), OperadoresFiltros.Igual, New TValue(pNuevoPassword))
                            If oTabla_2.Open() = True Then
                                If oTabla_2.RowCount > 0 Then
                                    pExist = True
                                    Exit For
                                End If
                            Else
                                ' A failed per-row query is logged and the loop carries on, so
                                ' that row counts as not matching.
                                Save_Msg(Me, oTabla_2.MSG_Error, "Esta_Clave_En_Historico")
                            End If
                        Next
                    End If
                Else
                    Save_Msg(Me, oTabla.MSG_Error, "Esta_Clave_En_Historico")
                End If
            End If
            Return pExist

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the user's companies with their branches into _Data as table "Asociadas". Because this
    ''' is a left join, a company with no branch still appears, with an empty Suc_Id.
    ''' </summary>
    Private Function ObtenerLocalizacionesAsociadas(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim oJoin As New TJoin(TTipoJoin.Left, "seg_sucursal_x_usuario", "B", True)
            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            Dim oTabla As New TQuery(_Transaccion.Conexion)
            oTabla.Selected(New TField("A", "Emp_Id"))
            oTabla.Selected(New TField("B", "Suc_Id"))
            oTabla.From(New TFrom("seg_empresa_x_usuario", "A", True))
            oTabla.From(oJoin)
            oTabla.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            ' An Open failure returns False without setting _MsgError.
            If oTabla.Open() Then
                oTabla.Data.TableName = "Asociadas"
                _Data.Tables.Add(oTabla.Data)
                _MsgError = ""
                ' On success _MsgError is cleared and _Cols is reinitialized, so any user values
                ' previously loaded into _Cols are not kept.
                _Cols.Initialize()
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
    ''' Busca las Cadenas asociadas al usuario.
    ''' </summary>
    Private Function ObtenerLocalizacionesAsociadasFAS(ByVal pUsuario_Id As Integer) As Boolean
        Try
            ' Unlike the branch version, the chain table is joined through Where conditions, so a
            ' company with no matching Seg_Cadena_x_Usuario row is left out. The result also goes
            ' to _Data as "Asociadas".
            Dim oTabla As New TQuery(_Transaccion.Conexion)
            oTabla.Selected(New TField("A", "Emp_Id"))
            oTabla.Selected(New TField("B", "Cadena_Id"))
            oTabla.From(New TFrom("Seg_Empresa_x_Usuario", "A", True))
            oTabla.From(New TFrom("Seg_Cadena_x_Usuario", "B", True))
            oTabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oTabla.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            oTabla.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            If oTabla.Open() Then
                oTabla.Data.TableName = "Asociadas"
                _Data.Tables.Add(oTabla.Data)
                _MsgError = ""
                _Cols.Initialize()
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
    ''' Writes deletion-log rows into Bit_Tabla_Borrar for a user about to be removed: one entry for
    ''' Seg_Menu_Opciones_x_Usuario and one for the user's Seg_Usuario row.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Try

            Dim oTabla As New TQuery(_Transaccion.Conexion)
            oTabla.Selected(New TField("Consecutivo"))
            oTabla.From(New TFrom("Seg_Usuario", "A", True))
            oTabla.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            ' The Consecutivo lookup must succeed before any log row is written. Its failure is
            ' turned into an exception and handled by the catch below.
            If oTabla.Open = False Then Throw New Exception(oTabla.MSG_Error)

            '*** Registra bitácora de tabla borrada
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            oInsert.Table = "Bit_Tabla_Borrar"
            oInsert.Into("Tabla_Nombre", New TValue("Seg_Menu_Opciones_x_Usuario"))
            ' For the menu-options entry, the user id is stored as the Consecutivo.
            oInsert.Into("Consecutivo", New TValue(_Cols.Usuario_Id))
            oInsert.Into("Tabla_Fec_Borra", New TValue(Now()))
            If oInsert.Execute = False Then
                Save_Msg(Me, oInsert.MSG_Error, "GuardarBitacoraBorrar")
                _MsgError = oInsert.MSG_Error
                Return False
            End If
            '*** Registra bitácora de tabla borrada
            For Each oRow As DataRow In oTabla.Data.Rows
                ' The same TInsert is reused, so it is cleared before the table and values are set
                ' again.
                oInsert.Clear()
                oInsert.Table = "Bit_Tabla_Borrar"
                oInsert.Into("Tabla_Nombre", New TValue("Seg_Usuario"))
                oInsert.Into("Consecutivo", New TValue(oRow("Consecutivo")))
                oInsert.Into("Tabla_Fec_Borra", New TValue(Now()))
                ' The loop returns on the first row's result, so at most one Seg_Usuario log entry
                ' is written.
                If oInsert.Execute = True Then
                    Return True
                Else
                    Save_Msg(Me, oInsert.MSG_Error, "GuardarBitacoraBorrar")
                    _MsgError = oInsert.MSG_Error
                    Return False
                End If
            Next

            ' Reached only when the user query returned no rows. In that case only the
            ' menu-options entry was written.
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the user by _Cols.Login and, on a match, loads identity and expiry fields from the
    ''' first row into _Cols. There is no Try block here, so exceptions from Open or the assignments
    ''' reach the caller.
    ''' </summary>
    Private Function BuscarUsuarioTokenTemporal() As Boolean

        Dim oTabla As New TQuery(_Transaccion.Conexion)
        With oTabla
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Password"))

            .From(New TFrom("Seg_Usuario", "A", True))

            ' The filter is built from _Cols.Login before _Cols is reinitialized below.
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))
        End With
        If oTabla.Open() = True Then
            If oTabla.Data.Rows.Count > 0 Then
                With _Cols
                    ' _Cols is reset before being filled, so values the query does not supply are
                    ' not carried over from earlier use.
                    .Initialize()
                    .Usuario_Id = oTabla.Data.Rows(0)("Usuario_Id")
                    .Nombre = oTabla.Data.Rows(0)("Usuario_Nombre")
                    .Fecha_Exp_Pw = oTabla.Data.Rows(0)("Usuario_Fecha_Exp_Pw")
                    .Rol_Id = oTabla.Data.Rows(0)("Rol_Id")
                    .Corporativo = oTabla.Data.Rows(0)("Usuario_Corporativo")
                    .Email = oTabla.Data.Rows(0)("Usuario_Email")
                    .Expira = oTabla.Data.Rows(0)("Usuario_Expira")
                End With
                Return True
            Else
                Return False
            End If
        Else
            ' A query failure is logged, but _MsgError is not set, so the caller sees only False.
            Save_Msg(Me, oTabla.MSG_Error, "BuscarUsuarioTokenTemporal")
            Return False
        End If
    End Function


#End Region

#Region "Funciones Y Procedimientos Publicos"
#End Region

End Class

End Namespace
