' Role and user security operations, wrapped as service calls over the data classes TSegRol,
' TSegUsuario, the user-link classes and the audit-log class TSegBitacoraRolUsuario, all sharing
' _Transaccion.Conexion. Most public methods pass the caller's connection string to
' ValidarConexion, build a data object on the shared connection, load the caller's record into its
' Col, run one operation, and turn a False result into that object's MSG_Error text. String
' results mean success when empty; create calls instead return "ID:" plus the new id. User
' lifecycle changes write audit rows, and disabling runs its policy steps inside one transaction.
' The login and token methods skip ValidarConexion and work on the shared connection directly.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad

Partial Public Class TSeguridad
    Inherits TControlBusiness

    ''' <summary>
    ''' Public methods here return an empty string on success and error text otherwise. Each closes
    ''' the shared connection before returning. This one saves the role's FAS locations and then
    ''' pushes them to the role's users. The push runs only if the save succeeded, and an invalid
    ''' connection returns "Conexion invalid!".
    ''' </summary>
    Public Function Seg_Rol_Modificar_LocalizacionFAS(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pRol_Id As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objRol As New TSegRol(_Transaccion.Conexion)
            If Not objRol.SalvarLocalizacionesFAS(pDatos, pRol_Id) Then
                result = objRol.MSG_Error
            Else
                ' Both selectors are fixed at 1 for the FAS screen; the general overload below
                ' lets callers choose them and a specific user.
                Dim tipoRegistroVertodos As Integer = 1
                Dim tipoPantallaFAS As Integer = 1
                If Not objRol.ActualizarLocalizaciones_Rol_Usuario(tipoRegistroVertodos, tipoPantallaFAS, pRol_Id, 0) Then
                    result = objRol.MSG_Error
                End If
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Same pattern as above but with every selector chosen by the caller, so the FAS method is
    ''' this call with 1, 1 and user 0 after a successful save.
    ''' </summary>
    Public Function ActualizarLocalizaciones_Rol_Usuario(pConexion As String, pTipo_Registro As Integer, pTipo_Pantalla As Integer, pRol_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objRol As New TSegRol(_Transaccion.Conexion)
            If Not objRol.ActualizarLocalizaciones_Rol_Usuario(pTipo_Registro, pTipo_Pantalla, pRol_Id, pUsuario_Id) Then
                result = objRol.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

#Region "Rol"

    ''' <summary>
    ''' Returns Nothing when the connection is rejected, so callers cannot tell an invalid
    ''' connection from a null list result without checking.
    ''' </summary>
    Public Function Seg_Rol_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSegRol)
        Dim result As List(Of TRegSegRol) = Nothing
        If ValidarConexion(pConexion) Then
            Dim obj As New TSegRol(_Transaccion.Conexion)
            result = obj.Lista(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Filtering by parent is done inside TSegRol.Lista_Rol_Hijos_x_Padre; this wrapper only gates
    ''' on the connection and closes it.
    ''' </summary>
    Public Function Lista_Rol_Hijos_x_Padre(pConexion As String, pParam As ParamFilter) As List(Of TRegSegRol)
        Dim result As List(Of TRegSegRol) = Nothing
        If ValidarConexion(pConexion) Then
            Dim obj As New TSegRol(_Transaccion.Conexion)
            result = obj.Lista_Rol_Hijos_x_Padre(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

#End Region

#Region "Usuario"

#Region "Token Seguridad"

    ''' <summary>
    ''' No connection string is validated here. On success the token comes back in Col.Llave; on
    ''' failure the caller gets String.Empty, which is the only failure signal.
    ''' </summary>
    Public Function Seg_Usuario_Crear_Token_OffLine(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim result As String = String.Empty
        Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
        objUsuario.Col.Usuario_Id = pUsuario_Id
        If objUsuario.Crear_Token_OffLine(pModulo_Id) Then
            result = objUsuario.Col.Llave
        End If
        objUsuario = Nothing
        _Transaccion.Conexion.Close()
        Return result
    End Function

#End Region

#Region "Usuarios modificaciones"

    ''' <summary>
    ''' pModulo_Id is accepted but not passed to Insert. A success result looks like "ID:57" when
    ''' the new user gets id 57, so callers must strip the prefix to get the number.
    ''' </summary>
    Public Function Seg_Usuario_Insert(pConexion As String, pModulo_Id As Integer, pDatos As TRegSegUsuario) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col = pDatos
            If Not objUsuario.Insert() Then
                result = objUsuario.MSG_Error
            Else
                result = "ID:" & objUsuario.Col.Usuario_Id
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Insert_Sin_Rol is called with True here, while the bulk upload below calls it with False;
    ''' the flag is the only difference between the two creation paths.
    ''' </summary>
    Public Function Seg_Usuario_Insert_Sin_Rol(pConexion As String, pDatos As TRegSegUsuario) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col = pDatos
            If Not objUsuario.Insert_Sin_Rol(True) Then
                result = objUsuario.MSG_Error
            Else
                result = "ID:" & objUsuario.Col.Usuario_Id
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' The three Boolean flags choose which of roles, branches and permissions the clone takes from
    ''' pUsuarioHereda; the new id is returned in the same "ID:n" form as Insert.
    ''' </summary>
    Public Function Seg_Usuario_Clonar(pConexion As String, pDatos As TRegSegUsuario, ByVal pAsociarRoles As Boolean, ByVal pAsociarSucursales As Boolean, ByVal pAsociarPermisos As Boolean, ByVal pUsuarioHereda As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col = pDatos
            If Not objUsuario.Clonar_Usuario(pAsociarRoles, pAsociarSucursales, pAsociarPermisos, pUsuarioHereda) Then
                result = objUsuario.MSG_Error
            Else
                result = "ID:" & objUsuario.Col.Usuario_Id
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Creates one user per row of pDatos, then links a role, company and branch, writing audit
    ''' rows as it goes. The table must have columns Nombre, Login, Contrasena, Correo, Horario,
    ''' Usuario_Id_Crea, "Rol Base", Emp_Id and "Sucursal Base". An empty table returns an empty
    ''' string. No transaction is opened here, so rows processed before a failing row stay written.
    ''' </summary>
    Public Function Seg_Usuario_AltaMasiva(pConexion As String, pDatos As DataTable) As String

        ' Any exception, including the row errors thrown below and CInt failures on bad numbers,
        ' is caught at the end and returned as its message text.
        Try

            Dim result As String = ""
            If ValidarConexion(pConexion) Then


                Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
                Dim objUsaurioxRol As New TSegUsuarioXRol(_Transaccion.Conexion)
                Dim objUsaurioxEmp As New TSegEmpresaXUsuario(_Transaccion.Conexion)
                Dim objUsaurioxSuc As New TSegSucursalXUsuario(_Transaccion.Conexion)
                Dim objBitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
                ' One audit object is reused for every row; only the fields that change per entry
                ' are reassigned before each Insert.
                objBitacora.Col.Rol_Id = 0
                objBitacora.Col.Bit_Tipo = "U"


                For Each rwUsuario As DataRow In pDatos.Rows
                    Dim regUsuario As New TRegSegUsuario
                    Dim regRol As New TRegSegUsuarioXRol
                    Dim regEmp As New TRegSegEmpresaXUsuario
                    Dim regSuc As New TRegSegSucursalXUsuario

                    regUsuario.Nombre = rwUsuario("Nombre").ToString()
                    regUsuario.Login = rwUsuario("Login").ToString()
                    regUsuario.Password = rwUsuario("Contrasena").ToString()
                    regUsuario.Rol_Id = 0
                    regUsuario.Email = rwUsuario("Correo").ToString()
                    ' CInt of a non-numeric Horario throws, and that conversion message is what
                    ' the caller receives.
                    regUsuario.Horario = CInt(rwUsuario("Horario").ToString())
                    ' New users must change their password at next login, and the expiry set to
                    ' Now makes the password already due.
                    regUsuario.Cambiar_Pw_Siguiente_Ingreso = True
                    regUsuario.Forzar_Politica_Pw = True
                    regUsuario.Fecha_Exp_Pw = Now()
                    regUsuario.Usuario_Fec_Creacion = Now()
                    regUsuario.Usuario_Id_Crea = CInt(rwUsuario("Usuario_Id_Crea").ToString())
                    objUsuario.Col = regUsuario
                    objBitacora.Col.Bit_Usuario_Id = CInt(rwUsuario("Usuario_Id_Crea").ToString())

                    If Not objUsuario.Insert_Sin_Rol(False) Then
                        If objUsuario.MSG_Error.Contains("FOREIGN KEY") Then
                            Throw New Exception("Error al crear el usuario con nombre: " & regUsuario.Nombre & ", fallo en asignar horario, línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                        Else
                            Throw New Exception("Error al crear el usuario con nombre: " & regUsuario.Nombre & ", línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                        End If
                    End If


                    objBitacora.Col.Usuario_Id = regUsuario.Usuario_Id
                    objBitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                    objBitacora.Col.Bit_Descripcion = "Se crea usuario – Método de Alta Masiva"
                    ' The audit insert result is not checked, so a logging failure does not stop
                    ' the row.
                    objBitacora.Insert()

                    ' The role, company and branch links reuse the same data objects across rows,
                    ' each with a fresh record per row.
                    regRol.Rol_Id = CInt(rwUsuario("Rol Base"))
                    regRol.Usuario_Id = regUsuario.Usuario_Id
                    objUsaurioxRol.Col = regRol
                    If Not objUsaurioxRol.Insert Then
                        Throw New Exception("Error al crear el usuario con nombre: " & regUsuario.Nombre & ", fallo en asignar rol, línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                    End If

                    objBitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    objBitacora.Col.Bit_Descripcion = "Se asocian roles – Método de Alta Masiva"
                    objBitacora.Insert()

                    regEmp.Usuario_Id = regUsuario.Usuario_Id
                    regEmp.Emp_Id = CInt(rwUsuario("Emp_Id"))
                    objUsaurioxEmp.Col = regEmp
                    If Not objUsaurioxEmp.Insert Then
                        Throw New Exception("Error al crear el usuario con nombre: " & regUsuario.Nombre & ", fallo en asignar empresa, línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                    End If

                    ' The branch link carries Emp_Id as well as Suc_Id, taken from the same row as
                    ' the company link.
                    regSuc.Usuario_Id = regUsuario.Usuario_Id
                    regSuc.Emp_Id = CInt(rwUsuario("Emp_Id"))
                    regSuc.Suc_Id = CInt(rwUsuario("Sucursal Base"))
                    objUsaurioxSuc.Col = regSuc
                    If Not objUsaurioxSuc.Insert Then
                        Throw New Exception("Error al crear el usuario con nombre: " & regUsuario.Nombre & ", fallo en asignar sucursal, línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                    End If


                    objBitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                    objBitacora.Col.Bit_Descripcion = "Se asocian sucursal – Método de Alta Masiva"
                    objBitacora.Insert()

                Next
            Else
                result = "Conexion invalid!"
            End If
            _Transaccion.Conexion.Close()
            Return result
        Catch ex As Exception
            _Transaccion.Conexion.Close()
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Disables each login listed in pDatos, which needs columns Login, Usuario_Id_Crea and Nota.
    ''' Each row goes through Seg_Usuario_Deshabilitar_Cuenta, so the security-parameter policy
    ''' applies to every account. The first failing row throws, and its message is returned; earlier
    ''' rows stay disabled.
    ''' </summary>
    Public Function Seg_Usuario_BajaMasiva(pConexion As String, pDatos As DataTable) As String

        Try

            Dim result As String = ""
            If ValidarConexion(pConexion) Then


                Dim reg As TRegSegUsuario
                Dim objBitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
                objBitacora.Col.Rol_Id = 0
                objBitacora.Col.Bit_Tipo = "U"


                For Each rwUsuario As DataRow In pDatos.Rows
                    ' The login lookup goes through Seg_Usuario_Consulta_Login with the caller's
                    ' connection string; a login that is not found is detected by a Usuario_Id of
                    ' 0.
                    reg = Seg_Usuario_Consulta_Login(pConexion, rwUsuario("Login").ToString())
                    objBitacora.Col.Bit_Usuario_Id = CInt(rwUsuario("Usuario_Id_Crea"))

                    If reg.Usuario_Id = 0 Then
                        Throw New Exception("Error dar de baja el login: " & rwUsuario("Login").ToString() & ", el login no existe, línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                    Else

                        ' Any non-empty result from the disable call counts as failure; its
                        ' specific text is replaced by a message naming the user and the row.
                        If Seg_Usuario_Deshabilitar_Cuenta(pConexion, reg.Usuario_Id, CInt(rwUsuario("Usuario_Id_Crea"))) <> String.Empty Then
                            Throw New Exception("Error dar de baja el usuario con nombre: " & reg.Nombre & ", línea número: " & pDatos.Rows.IndexOf(rwUsuario) + 2)
                        End If

                        ' A note is logged only when it is non-blank after trimming, so a note of
                        ' spaces writes no audit row.
                        If rwUsuario("Nota").ToString().Trim() <> String.Empty Then
                            objBitacora.Col.Usuario_Id = reg.Usuario_Id
                            objBitacora.Col.Bit_Tipo_Cambio = "NOTA"
                            objBitacora.Col.Bit_Descripcion = rwUsuario("Nota").ToString()
                            objBitacora.Insert()
                        End If

                    End If

                Next
            Else
                result = "Conexion invalid!"
            End If
            _Transaccion.Conexion.Close()
            Return result
        Catch ex As Exception
            _Transaccion.Conexion.Close()
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Modify receives the caller's record unchanged; which columns it writes is decided by
    ''' TSegUsuario.
    ''' </summary>
    Public Function Seg_Usuario_Update(pConexion As String, pDatos As TRegSegUsuario) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col = pDatos
            If Not objUsuario.Modify() Then
                result = objUsuario.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Only the flag that forces a password change at next login is updated, using the id and
    ''' values in pDatos.
    ''' </summary>
    Public Function Seg_Usuario_Cambiar_Contrasena_Proximo_Inicio(pConexion As String, pDatos As TRegSegUsuario) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col = pDatos
            If Not objUsuario.Actualizar_Usuario_Cambiar_Contrasena_Proximo_Inicio() Then
                result = objUsuario.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function


    ''' <summary>
    ''' Disables an account by applying up to four optional policy steps read from the security
    ''' parameters, always in this order: unlink roles, assign the inactive role, remove menu
    ''' permissions, unlink branches. The account flag is then set. Each step that runs writes an
    ''' audit row, all inside one transaction. A failed step rolls back and returns that step's
    ''' MSG_Error. An exception rolls back and returns a fixed message.
    ''' </summary>
    Public Function Seg_Usuario_Deshabilitar_Cuenta(pConexion As String, pUsuario_Id As Integer, pUsuario_Id_Deshabilita As Integer) As String
        Dim result As String = ""

        If ValidarConexion(pConexion) Then
            ' The parameters are read before the transaction starts, so the policy flags are fixed
            ' for the whole run.
            Dim reg As TRegParamSeguridad = Parametros_Seguridad_ListKey(pConexion)
            Try
                ' Every data object below is created after BeginTransaction so their work joins
                ' the same transaction.
                _Transaccion.BeginTransaction()
                Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
                Dim objRoles As New TSegUsuarioXRol(_Transaccion.Conexion)
                Dim objBitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
                objUsuario.Col.Usuario_Id = pUsuario_Id
                objUsuario.Col.Cuenta_Deshabilitada = True
                objBitacora.Col.Bit_Usuario_Id = pUsuario_Id_Deshabilita
                objBitacora.Col.Usuario_Id = pUsuario_Id
                objBitacora.Col.Rol_Id = 0
                objBitacora.Col.Bit_Tipo = "U"

                ' Each policy branch returns immediately on failure after rollback, so later steps
                ' and the final flag update never run once any step fails.
                If reg.Deshabilitar_Cuenta_Roles Then
                    If Not objUsuario.Eliminar_Roles_x_Usuario() Then
                        _Transaccion.RollBack()
                        Return objUsuario.MSG_Error
                    End If
                    objBitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    objBitacora.Col.Bit_Descripcion = "Se desligan Roles – Política al deshabilitar usuario"
                    objBitacora.Insert()
                End If

                ' The inactive role id comes from the parameters; Seg_Usuario_Habilitar_Cuenta
                ' removes this same role id when the account is re-enabled.
                If reg.Deshabilitar_Cuenta_Asignar_Rol Then
                    objRoles.Col.Usuario_Id = pUsuario_Id
                    objRoles.Col.Rol_Id = reg.Deshabilitar_Cuenta_Asignar_Rol_Id
                    If Not objRoles.Insert() Then
                        _Transaccion.RollBack()
                        Return objRoles.MSG_Error
                    End If
                    objBitacora.Col.Bit_Tipo_Cambio = "ROLES"
                    objBitacora.Col.Bit_Descripcion = "Se Asigna Rol Inactivo – Política al deshabilitar usuario"
                    objBitacora.Insert()
                End If

                If reg.Deshabilitar_Cuenta_Permisos Then
                    If Not objUsuario.Eliminar_Menu_Opciones_x_Usuario() Then
                        _Transaccion.RollBack()
                        Return objUsuario.MSG_Error
                    End If
                    objBitacora.Col.Bit_Tipo_Cambio = "OPCIONES"
                    objBitacora.Col.Bit_Descripcion = "Se Desactivan Permisos – Política al deshabilitar usuario"
                    objBitacora.Insert()
                End If

                If reg.Deshabilitar_Cuenta_Sucursales Then
                    If Not objUsuario.Eliminar_Sucursales_x_Usuario() Then
                        _Transaccion.RollBack()
                        Return objUsuario.MSG_Error
                    End If
                    objBitacora.Col.Bit_Tipo_Cambio = "SUCURSALES"
                    objBitacora.Col.Bit_Descripcion = "Se desligan Sucursales – Política al deshabilitar usuario"
                    objBitacora.Insert()
                End If

                ' The disabling user's id is passed so the data layer can record who disabled the
                ' account; this step runs whatever the policy flags are.
                If Not objUsuario.Actualizar_Deshabilitar_Usuario(pUsuario_Id_Deshabilita) Then
                    _Transaccion.RollBack()
                    Return objUsuario.MSG_Error
                End If
                objBitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                objBitacora.Col.Bit_Descripcion = "Se deshabilita la cuenta de usuario"
                objBitacora.Insert()

                ' Commit is reached only when every enabled step and the flag update succeed.
                _Transaccion.Commit()
            Catch ex As Exception
                _Transaccion.RollBack()
                Return "Error al deshabilitar el usuario"
            Finally
                _Transaccion.Conexion.Close()
            End Try
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Re-enables an account in one transaction. Only the policy's inactive role is removed and the
    ''' disabled flag cleared. Roles, permissions and branches removed on disable are not added back
    ''' here. A failure rolls back and returns MSG_Error; an exception rolls back and returns a
    ''' fixed message.
    ''' </summary>
    Public Function Seg_Usuario_Habilitar_Cuenta(pConexion As String, pUsuario_Id As Integer) As String
        Dim result As String = ""

        If ValidarConexion(pConexion) Then
            Dim reg As TRegParamSeguridad = Parametros_Seguridad_ListKey(pConexion)
            Try
                _Transaccion.BeginTransaction()
                Dim objRoles As New TSegUsuarioXRol(_Transaccion.Conexion)
                Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)

                objUsuario.Col.Usuario_Id = pUsuario_Id
                objUsuario.Col.Cuenta_Deshabilitada = False

                ' The role is removed only when the assign-role policy is on now, since the
                ' parameters are read again at enable time rather than remembered from the
                ' disable.
                If reg.Deshabilitar_Cuenta_Asignar_Rol Then
                    objRoles.Col.Usuario_Id = pUsuario_Id
                    objRoles.Col.Rol_Id = reg.Deshabilitar_Cuenta_Asignar_Rol_Id
                    If Not objRoles.Remove() Then
                        _Transaccion.RollBack()
                        Return objRoles.MSG_Error
                    End If
                End If

                ' 0 is passed as the acting user id together with Cuenta_Deshabilitada = False set
                ' above.
                If Not objUsuario.Actualizar_Deshabilitar_Usuario(0) Then
                    _Transaccion.RollBack()
                    Return objUsuario.MSG_Error
                End If

                _Transaccion.Commit()
            Catch ex As Exception
                _Transaccion.RollBack()
                Return "Error al deshabilitar el usuario"
            Finally
                _Transaccion.Conexion.Close()
            End Try
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Returns the first table filled by Lista_Bitacora_Ingresos for the given day count and user
    ''' status. It returns Nothing when the connection is rejected or an exception occurs.
    ''' </summary>
    Public Function Seg_Usuario_Lista_Bitacora_Ingresos(pConexion As String, pDiasIngreso As Integer, ByVal pEstatusUsuario As Integer) As DataTable
        Dim result As New DataTable
        If ValidarConexion(pConexion) Then
            Try
                Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
                If Not objUsuario.Lista_Bitacora_Ingresos(pDiasIngreso, pEstatusUsuario) Then
                    result = Nothing
                End If

                ' This reads Data.Tables(0) on every path that does not throw, so a missing table
                ' surfaces as an exception caught below.
                result = objUsuario.Data.Tables(0)
            Catch ex As Exception
                _Transaccion.RollBack()
                Return Nothing
            Finally
                _Transaccion.Conexion.Close()
            End Try
        Else
            result = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

#End Region

#Region "Usuarios Eliminacion"

    ''' <summary>
    ''' Only Usuario_Id is set before Remove, so the delete is keyed on that id alone.
    ''' </summary>
    Public Function Seg_Usuario_Delete(pConexion As String, pUsuario_Id As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col.Usuario_Id = pUsuario_Id
            If Not objUsuario.Remove() Then
                result = objUsuario.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Delete variant that goes through TSegUsuario's licence-aware removal; the next method is the
    ''' same call through the variant without roles.
    ''' </summary>
    Public Function Seg_Usuario_Delete_Seguridad_Licencias(pConexion As String, pUsuario_Id As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col.Usuario_Id = pUsuario_Id
            If Not objUsuario.Remove_Usiario_Seguridad_Licencias() Then
                result = objUsuario.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    Public Function Seg_Usuario_Delete_Seguridad_Licencias_Sin_Rol(pConexion As String, pUsuario_Id As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            objUsuario.Col.Usuario_Id = pUsuario_Id
            If Not objUsuario.Remove_Usiario_Seguridad_Licencias_Sin_Rol() Then
                result = objUsuario.MSG_Error
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Removes the account and, only when removal succeeds, writes a "CAMBIO" audit row crediting
    ''' pUsuario_Id_Deshabilita. A failed removal returns MSG_Error and logs nothing.
    ''' </summary>
    Public Function Seg_Usuario_Delete_X_Bit(pConexion As String, pUsuario_Id As Integer, pUsuario_Id_Deshabilita As Integer) As String
        Dim result As String = ""
        If ValidarConexion(pConexion) Then
            Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
            Dim objBitacora As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
            objUsuario.Col.Usuario_Id = pUsuario_Id
            If Not objUsuario.Remove_Usuario_Seguridad_x_Bit(pUsuario_Id_Deshabilita) Then
                result = objUsuario.MSG_Error
            Else
                objBitacora.Col.Bit_Usuario_Id = pUsuario_Id_Deshabilita
                objBitacora.Col.Usuario_Id = pUsuario_Id
                objBitacora.Col.Rol_Id = 0
                objBitacora.Col.Bit_Tipo = "U"
                objBitacora.Col.Bit_Tipo_Cambio = "CAMBIO"
                objBitacora.Col.Bit_Descripcion = "Se elimina la cuenta de usuario"
                objBitacora.Insert()
            End If
        Else
            result = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

#End Region

#Region "Consultas"

    ''' <summary>
    ''' Loads one user by id, or Nothing if the connection is rejected or the id is not found.
    ''' </summary>
    Public Function Seg_Usuario_ListKey(pConexion As String, pUsuario_Id As Integer) As TRegSegUsuario
        Dim result As TRegSegUsuario = Nothing
        If ValidarConexion(pConexion) Then
            Dim obj As New TSegUsuario(_Transaccion.Conexion)
            obj.Col.Usuario_Id = pUsuario_Id
            If obj.ListKey() Then
                ' The returned record is altered before it leaves. Llave carries the caller's
                ' connection string, and Password is masked as "xxx", so the result must not be
                ' sent back to Modify without restoring the password.
                obj.Col.Llave = pConexion
                obj.Col.Password = "xxx"
                ' An expired lock is reported as unlocked. If Cuenta_Bloqueada_Hasta is 10:00 and
                ' it is now 10:05, the caller sees Cuenta_Bloqueada False. Only the returned
                ' record changes; nothing is written back.
                If obj.Col.Cuenta_Bloqueada AndAlso Now() >= obj.Col.Cuenta_Bloqueada_Hasta Then
                    obj.Col.Cuenta_Bloqueada = False
                End If
                result = obj.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Callers always get a DataSet, since errors are wrapped by GenereDSError instead of returning
    ''' Nothing.
    ''' </summary>
    Public Function Seg_Usuario_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim result As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim obj As New TSegUsuario(_Transaccion.Conexion)
            If obj.List(pParam) Then
                result = obj.Data
            Else
                result = GenereDSError(obj.MSG_Error)
            End If
        Else
            result = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Filtering is done by Lista_Usuarios; Nothing means the connection was rejected.
    ''' </summary>
    Public Function Seg_Usuario_Lista_Usuarios(pConexion As String, pParam As ParamFilter) As List(Of TRegSegUsuario)
        Dim result As List(Of TRegSegUsuario) = Nothing
        If ValidarConexion(pConexion) Then
            Dim LisUsuarios As New TSegUsuario(_Transaccion.Conexion)
            result = LisUsuarios.Lista_Usuarios(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    Public Function Seg_Usuario_Lista_Usuarios_x_Modulo(pConexion As String, pParam As ParamFilter) As List(Of TRegSegUsuario)
        Dim result As List(Of TRegSegUsuario) = Nothing
        If ValidarConexion(pConexion) Then
            Dim LisUsuarios As New TSegUsuario(_Transaccion.Conexion)
            result = LisUsuarios.Lista_Usuarios_x_Modulo(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Credentials and validation type go into Col, and Login fills Col with the user on success;
    ''' failure returns Nothing with no error text.
    ''' </summary>
    Public Function Seg_Usuario_Login(pModulo_Id As Integer, pLogin As String, pPassword As String, pTipoValidacion As Integer) As TRegSegUsuario
        Dim result As TRegSegUsuario = Nothing
        Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
        objUsuario.Col.Login = pLogin
        objUsuario.Col.Password = pPassword
        objUsuario.Col.TipoValidacion = pTipoValidacion

        If objUsuario.Login(pModulo_Id) Then
            result = objUsuario.Col
        End If

        _Transaccion.Conexion.Close()

        Return result
    End Function

    ''' <summary>
    ''' Token login fills Col from the key for the given module, or returns Nothing when Login_Token
    ''' fails.
    ''' </summary>
    Public Function Seg_Usuario_Llave(pModulo_Id As Integer, pLlave As String) As TRegSegUsuario
        Dim result As TRegSegUsuario = Nothing
        Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
        If objUsuario.Login_Token(pModulo_Id, pLlave) Then
            result = objUsuario.Col
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function


    ''' <summary>
    ''' The agent login also scopes by company through Col.Emp_Id and calls Login_Agente instead of
    ''' Login.
    ''' </summary>
    Public Function Seg_Usuario_Login_Agente(pModulo_Id As Integer, pEmp_Id As Integer, pLogin As String, pPassword As String) As TRegSegUsuario
        Dim result As TRegSegUsuario = Nothing
        Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
        objUsuario.Col.Login = pLogin
        objUsuario.Col.Password = pPassword
        objUsuario.Col.Emp_Id = pEmp_Id
        If objUsuario.Login_Agente(pModulo_Id) Then
            result = objUsuario.Col
        End If
        _Transaccion.Conexion.Close()
        Return result
    End Function

    ''' <summary>
    ''' Same as Seg_Usuario_Login but uses the Login overload that also takes company and branch
    ''' ids, so a user can be accepted or refused per branch.
    ''' </summary>
    Public Function Seg_Usuario_Login_PV(pModulo_Id As Integer, pLogin As String, pPassword As String, pTipoValidacion As Integer, pEmp_id As Integer, pSuc_id As Integer) As TRegSegUsuario
        Dim result As TRegSegUsuario = Nothing
        Dim objUsuario As New TSegUsuario(_Transaccion.Conexion)
        objUsuario.Col.Login = pLogin
        objUsuario.Col.Password = pPassword
        objUsuario.Col.TipoValidacion = pTipoValidacion

        If objUsuario.Login(pModulo_Id, pEmp_id, pSuc_id) Then
            result = objUsuario.Col
        End If

        _Transaccion.Conexion.Close()

        Return result
    End Function

#End Region

#End Region

End Class
