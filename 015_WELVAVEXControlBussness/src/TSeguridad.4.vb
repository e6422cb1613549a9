' Exposes security operations (logins, permission checks, menus, user lists, location assignments,
' password changes and role/menu links) as thin wrappers over TSegUsuario, TSegRol,
' TSegUsuarioXRol and TSegMenuXRol. Each method builds one entity on the inherited
' Me._Transaccion.Conexion, fills its Col record from the arguments and calls one operation. It
' then reads Col, Data or MSG_Error according to that call's Boolean result. Methods taking
' pConexion pass it to ValidarConexion first and touch the entity only when it returns True. Each
' method calls Close on the shared connection before returning, so every call is a self-contained
' unit.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas


Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports Newtonsoft.Json

Partial Public Class TSeguridad
       Inherits TControlBusiness


       ''' <summary>
       ''' Returns the entity's Col.Mensaje when PV_Valida_Acceso_Transaccional_Administrativo
       ''' succeeds for pMenu_id, an empty string when it returns False, a fixed text when the
       ''' connection fails validation, and the exception message if any step throws.
       ''' </summary>
       Public Function Seg_PV_Valida_Acceso_Transaccional_Administrativo(pConexion As String, pUsuario_Id As Integer, pMenu_id As Integer) As String
           Dim Resultado As String = ""
           Try
               If Me.ValidarConexion(pConexion) Then
                   Dim mSegUsuario As New TSegUsuario(Me._Transaccion.Conexion)
                   mSegUsuario.Col.Usuario_Id = pUsuario_Id
                   If mSegUsuario.PV_Valida_Acceso_Transaccional_Administrativo(pMenu_id) Then
                       Resultado = mSegUsuario.Col.Mensaje
                   End If
               Else
                   Resultado = "Conexion invalid!"
               End If
           Catch Ex As Exception
               Resultado = Ex.Message
           Finally
               ' Because the close sits in Finally, it runs on every path here, including the
               ' invalid-connection and exception branches.
               Me._Transaccion.Conexion.Close()
           End Try
           Return Resultado
       End Function

	''' <summary>
	''' Fingerprint login. pHuella arrives as JSON text and is turned into bytes before LoginHuella
	''' matches it for the given module and the pEmp_id and pSuc_id ids. Returns the filled Col on
	''' success and Nothing otherwise. No ValidarConexion step runs, so the connection already held
	''' by _Transaccion is used.
	''' </summary>
	Public Function Seg_Usuario_Login_Huella(pModulo_Id As Integer, pHuella As String, pTipoValidacion As Integer,
											  pEmp_id As Integer, pSuc_id As Integer) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           Dim HuellaBinaria As Byte()

           ' Newtonsoft reads a JSON string token into a Byte() by Base64-decoding it, and it also
           ' accepts a JSON array of numbers. Malformed text throws here, and the exception goes
           ' to the caller.
           HuellaBinaria = JsonConvert.DeserializeObject(pHuella, GetType(Byte()))


           ' No login or password is set on Col, so the match rests on the fingerprint bytes and
           ' the ids passed to LoginHuella.
           mUsuario.Col.TipoValidacion = pTipoValidacion
           If mUsuario.LoginHuella(pModulo_Id, pEmp_id, pSuc_id, HuellaBinaria) Then
               mResultado = mUsuario.Col
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

	''' <summary>
	''' Credential login that also passes pMaskAddress to LoginLicencia. Col carries Login, Password
	''' and TipoValidacion in, and that same Col object is returned when LoginLicencia succeeds;
	''' otherwise the result is Nothing.
	''' </summary>
	Public Function Seg_Usuario_Login_Licencia(
		pModulo_Id As Integer,
		pLogin As String,
		pPassword As String,
		pTipoValidacion As Integer,
		pEmp_id As Integer,
		pSuc_id As Integer,
		pMaskAddress As String) As TRegSegUsuario

           Dim mResultado As TRegSegUsuario = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)

           mUsuario.Col.Login = pLogin
           mUsuario.Col.Password = pPassword
           mUsuario.Col.TipoValidacion = pTipoValidacion
           If mUsuario.LoginLicencia(pModulo_Id, pEmp_id, pSuc_id, pMaskAddress) Then
               mResultado = mUsuario.Col
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' Returns an empty string when Verifica_Permisos succeeds for pMenu_Id in pModulo_Id for
       ''' pUsuario_Id, and the entity's MSG_Error otherwise. Callers therefore test for
       ''' String.Empty rather than for a flag.
       ''' </summary>
       Public Function Seg_Usuario_Verifica_Permisos(pModulo_Id As Integer, pMenu_Id As Integer, pUsuario_Id As Integer) As String
           Dim Resultado As String = String.Empty
           Dim mSegUsuario As New TSegUsuario(Me._Transaccion.Conexion)

           mSegUsuario.Col.Usuario_Id = pUsuario_Id

           If Not mSegUsuario.Verifica_Permisos(pModulo_Id, pMenu_Id) Then
               Resultado = mSegUsuario.MSG_Error
           End If
           mSegUsuario = Nothing
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Argument order differs: this wrapper takes user, role, module, but Genera_Menu_Usuario
       ''' receives module, role, user, so keep both orders straight when editing either side.
       ''' Returns the entity's Data on success and Nothing on failure.
       ''' </summary>
       Public Function Seg_Usuario_Generar_Menu(pUsuarioId As Integer, pRolId As Integer, pModuloId As Integer) _
           As DataSet
           Dim mResultado As DataSet = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           If mUsuario.Genera_Menu_Usuario(pModuloId, pRolId, pUsuarioId) Then
               mResultado = mUsuario.Data
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' Same flow and argument reordering as Seg_Usuario_Generar_Menu, but it calls
       ''' Genera_Menu_Usuario_Web instead.
       ''' </summary>
       Public Function Seg_Usuario_Generar_Menu_Web(pUsuarioId As Integer, pRolId As Integer, pModuloId As Integer) _
           As DataSet
           Dim mResultado As DataSet = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           If mUsuario.Genera_Menu_Usuario_Web(pModuloId, pRolId, pUsuarioId) Then
               mResultado = mUsuario.Data
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Returns whatever List_Usuarios builds from pParam. When the connection is invalid the
       ''' result stays Nothing, so callers must tell Nothing apart from an empty list.
       ''' </summary>
       Public Function Seg_Usuario_List_Usuarios(pConexion As String, pParam As ParamFilter) As List(Of TRegSegUsuario)
           Dim mResultado As List(Of TRegSegUsuario) = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mResultado = mUsuario.List_Usuarios(pParam)
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
	   
	''' <summary>
	''' Unlike Seg_Usuario_Lista_x_Nombre, a failed Lista_Con_Roles or an invalid connection yields
	''' Nothing rather than an error DataSet.
	''' </summary>
	Public Function Seg_Usuario_Lista_ConRoles(pConexion As String, pNivel_Padre As Integer) As DataSet
           Dim mResultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Lista_Con_Roles(pNivel_Padre) Then
                   mResultado = mUsuario.Data
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Passes pRolPadre straight to Lista_Con_Roles_x_Padre and returns its list, or Nothing
       ''' when the connection check fails.
       ''' </summary>
       Public Function Seg_Usuario_Lista_Con_Roles_x_Padre(pConexion As String, pRolPadre As Integer) As List(Of TRegSegUsuario)
           Dim mResultado As List(Of TRegSegUsuario) = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mResultado = mUsuario.Lista_Con_Roles_x_Padre(pRolPadre)
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
	''' <summary>
	''' Forwards both filters in order to Lista. Seg_Usuario_Lista_x_Roles below has the same shape
	''' but calls Lista_x_Roles.
	''' </summary>
	Public Function Seg_Usuario_Lista(pConexion As String, pNivel_Padre As Integer, pRolPadre As Integer) As List(Of TRegSegUsuario)
           Dim mResultado As List(Of TRegSegUsuario) = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mResultado = mUsuario.Lista(pNivel_Padre, pRolPadre)
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' On failure, GenereDSError wraps the entity's MSG_Error so the caller still gets a
       ''' DataSet. Only an invalid connection returns Nothing.
       ''' </summary>
       Public Function Seg_Usuario_Lista_x_Nombre(pConexion As String, pNombre As String) As DataSet
           Dim mResultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Lista_x_Nombre(pNombre) Then
                   mResultado = mUsuario.Data
               Else
                   mResultado = GenereDSError(mUsuario.MSG_Error)
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       Public Function Seg_Usuario_Lista_x_Roles(pConexion As String, pNivel_Padre As Integer, pRolPadre As Integer) As List(Of TRegSegUsuario)
           Dim mResultado As List(Of TRegSegUsuario) = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mResultado = mUsuario.Lista_x_Roles(pNivel_Padre, pRolPadre)
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Sets Usuario_Id on Col and lets Obtener_Nombre fill Col.Nombre. The single String result
       ''' carries either the name or an error text, so callers cannot tell the two apart by type.
       ''' </summary>
       Public Function Seg_Usuario_Consultar_Nombre(pConexion As String, pUsuario As Integer) As String
           Dim mResultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Usuario_Id = pUsuario
               If mUsuario.Obtener_Nombre Then
                   mResultado = mUsuario.Col.Nombre
               Else
                   mResultado = mUsuario.MSG_Error
               End If
           Else
               mResultado = "La conexión no es valida"
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Same lookup as Seg_Usuario_Consultar_Nombre, but with no pConexion argument or
       ''' ValidarConexion step; it works on the connection _Transaccion already holds.
       ''' </summary>
       Public Function Seg_Usuario_Consultar_Nombre_HandHeld(pUsuario As Integer) As String
           Dim mResultado As String = ""
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           mUsuario.Col.Usuario_Id = pUsuario
           If mUsuario.Obtener_Nombre Then
               mResultado = mUsuario.Col.Nombre
           Else
               mResultado = mUsuario.MSG_Error
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
	''' <summary>
	''' Passes the login and password on Col, and the three ids as arguments, to Validar_Opcion.
	''' Returns Col when the call succeeds and Nothing otherwise. The overload further down takes a
	''' TRegSegBitacoraValidacionOpcion instead.
	''' </summary>
	Public Function Seg_Usuario_Validar_Opcion(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer, pLogin As String, pPassword As String) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Login = pLogin
               mUsuario.Col.Password = pPassword
               If mUsuario.Validar_Opcion(pModulo_Id, pMenu_Id, pOpcion_Id) Then
                   mResultado = mUsuario.Col
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
	''' <summary>
	''' The three record-based validators (this one, _Cadena and the Validar_Opcion overload) copy
	''' Usuario_Login, Usuario_Pass and Tipo_Validacion from pOpcion into Col. They also hand
	''' pOpcion itself to the entity, so its other fields reach the entity method unchanged. They
	''' differ only in which TSegUsuario method runs.
	''' </summary>
	Public Function Seg_Usuario_Validar_OpcionSucursal(pConexion As String, pOpcion As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Login = pOpcion.Usuario_Login
               mUsuario.Col.Password = pOpcion.Usuario_Pass
               mUsuario.Col.TipoValidacion = pOpcion.Tipo_Validacion
               If mUsuario.Validar_OpcionSucursal(pOpcion) Then
                   mResultado = mUsuario.Col
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

	Public Function Seg_Usuario_Validar_Opcion_Cadena(pConexion As String, pOpcion As TRegSegBitacoraValidacionOpcion) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Login = pOpcion.Usuario_Login
               mUsuario.Col.Password = pOpcion.Usuario_Pass
               mUsuario.Col.TipoValidacion = pOpcion.Tipo_Validacion
               If mUsuario.Validar_Opcion_Cadena(pOpcion) Then
                   mResultado = mUsuario.Col
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

	''' <summary>
	''' This overload of Seg_Usuario_Validar_Opcion is chosen by the type of its second parameter:
	''' passing a TRegSegBitacoraValidacionOpcion selects it over the six-argument form.
	''' </summary>
	Public Function Seg_Usuario_Validar_Opcion(pConexion As String, pOpcion As TRegSegBitacoraValidacionOpcion) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Login = pOpcion.Usuario_Login
               mUsuario.Col.Password = pOpcion.Usuario_Pass
               mUsuario.Col.TipoValidacion = pOpcion.Tipo_Validacion
               If mUsuario.Validar_Opcion(pOpcion) Then
                   mResultado = mUsuario.Col
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Col carries the current login and password into Cambiar_Password. On success, a
       ''' TSegBitacoraRolUsuario audit row is written on the same connection. An empty string means
       ''' success.
       ''' </summary>
       Public Function Seg_Usuario_Cambiar_Password(pLogin As String, pPassword As String, pNuevoPassword As String) As String
           Dim Resultado As String = ""
           Dim pUsr As New TSegUsuario(Me._Transaccion.Conexion)

           Dim mBitacora As New WELVAVEX.Seguridad.TSegBitacoraRolUsuario(Me._Transaccion.Conexion)
           pUsr.Col.Login = pLogin
           pUsr.Col.Password = pPassword
           If Not pUsr.Cambiar_Password(pNuevoPassword) Then
               Resultado = pUsr.MSG_Error
           Else
               ' The audit row is built only after a successful change. Usuario_Id is read from
               ' pUsr.Col after the call because only Login and Password were set beforehand, and
               ' Rol_Id is set to 0.
               mBitacora.Col.Bit_Tipo = "U"
               mBitacora.Col.Rol_Id = 0
               mBitacora.Col.Usuario_Id = pUsr.Col.Usuario_Id
               mBitacora.Col.Bit_Tipo_Cambio = "CLAVE"
               mBitacora.Col.Bit_Usuario_Id = pUsr.Col.Usuario_Id
               mBitacora.Col.Bit_Descripcion = "Contraseña modificada por usuario"
               ' The Boolean from Insert is not inspected, so Resultado reflects only the outcome
               ' of the password change.
               mBitacora.Insert()
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Sets only the login, with no current password, before calling
       ''' Cambiar_Password_Usuario_Especifico. Returns an empty string on success and MSG_Error
       ''' otherwise.
       ''' </summary>
       Public Function Seg_Usuario_Cambiar_Password_Usuario_Especifico(pLogin As String, pNuevoPassword As String) As String
           Dim Resultado As String = ""
           Dim pUsr As New TSegUsuario(Me._Transaccion.Conexion)
           pUsr.Col.Login = pLogin
           If Not pUsr.Cambiar_Password_Usuario_Especifico(pNuevoPassword) Then
               Resultado = pUsr.MSG_Error
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Same shape as the previous method, but calls
       ''' Cambiar_Password_Usuario_Especifico_Automatico. Neither of these two wrappers writes an
       ''' audit row.
       ''' </summary>
       Public Function Seg_Usuario_Cambiar_Password_Usuario_Especifico_Automatico(pLogin As String, pNuevoPassword As String) As String
           Dim Resultado As String = ""
           Dim pUsr As New TSegUsuario(Me._Transaccion.Conexion)
           pUsr.Col.Login = pLogin
           If Not pUsr.Cambiar_Password_Usuario_Especifico_Automatico(pNuevoPassword) Then
               Resultado = pUsr.MSG_Error
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
	''' <summary>
	''' Location queries here always return a DataSet: the entity's Data on success, or a
	''' GenereDSError set built from MSG_Error, or from a fixed text when the connection is invalid.
	''' </summary>
	Public Function Seg_Usuario_Obtener_Localizacion(pConexion As String, pRol_Id As Integer, pUsuario_Id As Integer) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexión inválida")
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

	''' <summary>
	''' FAS variant keyed only by pUsuario_Id, with the same error-DataSet convention as
	''' Seg_Usuario_Obtener_Localizacion.
	''' </summary>
	Public Function Seg_Usuario_Obtener_LocalizacionFAS(pConexion As String, pUsuario_Id As Integer) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Obtener_LocalizacionFAS(pUsuario_Id) Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexión inválida")
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
	''' <summary>
	''' Same as Seg_Usuario_Obtener_Localizacion, but calls Obtener_Localizacion_x_Cadena.
	''' </summary>
	Public Function Seg_Usuario_Obtener_Localizacion_x_Cadena(pConexion As String, pRol_Id As Integer, pUsuario_Id As Integer) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Obtener_Localizacion_x_Cadena(pRol_Id, pUsuario_Id) Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexión inválida")
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
	''' <summary>
	''' Hands the caller's DataSet to SalvarLocalizaciones for pUsuario_Id. Returns an empty string
	''' on success, and MSG_Error or a fixed text otherwise.
	''' </summary>
	Public Function Seg_Usuario_Modificar_Localizacion(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If Not mUsuario.SalvarLocalizaciones(pDatos, pUsuario_Id) Then
                   Resultado = mUsuario.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       ''' <summary>
       ''' Two-step save. SalvarLocalizacionesFAS runs first, and only if it succeeds does
       ''' TSegRol.ActualizarLocalizaciones_Rol_Usuario run for the same user. An error from either
       ''' step is returned, and nothing in this method reverses the first step when the second
       ''' fails.
       ''' </summary>
       Public Function Seg_Usuario_Modificar_LocalizacionFAS(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               ' Created up front but used only in the success branch; both entities share
               ' _Transaccion.Conexion.
               Dim mRol As New TSegRol(Me._Transaccion.Conexion)

               If Not mUsuario.SalvarLocalizacionesFAS(pDatos, pUsuario_Id) Then
                   Resultado = mUsuario.MSG_Error
               Else
                   ' Mod_id is fixed at 2, pEstado at 1, and 0 fills the third argument; these
                   ' literals go to the role update as they stand.
                   Dim Mod_id As Integer = 2
                   Dim pEstado As Integer = 1
                   If Not mRol.ActualizarLocalizaciones_Rol_Usuario(Mod_id, pEstado, 0, pUsuario_Id) Then
                       Resultado = mRol.MSG_Error
                   End If
               End If
           Else
               Resultado = "Conexion invalid!"
               End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       ''' <summary>
       ''' Takes no filter arguments because Seleccionar_Usuario_Permisos_Facturacion takes none.
       ''' Errors come back as a GenereDSError DataSet.
       ''' </summary>
       Public Function Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion(pConexion As String) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Seleccionar_Usuario_Permisos_Facturacion Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexion invalid!")
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       ''' <summary>
       ''' pHuella1 and pHuella2 are passed as strings, unlike the Byte() used by
       ''' Seg_Usuario_Valida_Usuarios_Huella; any conversion happens inside
       ''' Actualizar_Usuario_Huellas.
       ''' </summary>
       Public Function Seg_Usuario_Actualizar_Usuario_Huellas(pConexion As String, pUsuario_id As Integer, pHuella1 As String, pHuella2 As String) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If Not mUsuario.Actualizar_Usuario_Huellas(pUsuario_id, pHuella1, pHuella2) Then
                   Resultado = mUsuario.MSG_Error
               End If
           Else
               Resultado = "Conexion invalida!"
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       Public Function Seg_Usuario_Lista_Usuarios_Huella(pConexion As String) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Lista_Usuarios_Huella Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexion invalida!")
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       ''' <summary>
       ''' Takes raw bytes, with no JSON step as in Seg_Usuario_Login_Huella, and forwards them to
       ''' Valida_Usuarios_HuellaVarbinay. Matches come back in Data.
       ''' </summary>
       Public Function Seg_Usuario_Valida_Usuarios_Huella(pConexion As String, pHuella() As Byte) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Valida_Usuarios_HuellaVarbinay(pHuella) Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexion invalida!")
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
       ''' <summary>
       ''' Only Col.Login is set before Valida_Usuario. On failure or an invalid connection the
       ''' result is Nothing rather than an error DataSet.
       ''' </summary>
       Public Function Seg_Usuario_Valida_Existencia(pConexion As String, pUsuario_Login As String) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               mUsuario.Col.Login = pUsuario_Login
               If mUsuario.Valida_Usuario Then
                   Resultado = mUsuario.Data
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' The login and password go to Usuario_Valido_Huella as arguments rather than through Col,
       ''' unlike the other credential checks in this class.
       ''' </summary>
       Public Function Seg_Usuario_Valida_Existencia_Huella(pConexion As String, pLogin As String, pPassword As String) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Usuario_Valido_Huella(pLogin, pPassword) Then
                   Resultado = mUsuario.Data
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Plain credential login, without the extra ids or validation type used by the fingerprint
       ''' and licence logins. Returns Col on success and Nothing otherwise.
       ''' </summary>
       Public Function Seg_Usuario_Login(pModulo_Id As Integer, pLogin As String, pPassword As String) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           mUsuario.Col.Login = pLogin
           mUsuario.Col.Password = pPassword
           If mUsuario.Login(pModulo_Id) Then
               mResultado = mUsuario.Col
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' mResultado starts as a new record, so a failure or an invalid connection returns a record
       ''' with only Mensaje filled rather than Nothing. On success, the entity's Col replaces it.
       ''' </summary>
       Public Function Seg_Usuario_Consulta_Login(pConexion As String, pNombreUsuario As String) As TRegSegUsuario
           Dim mResultado As New TRegSegUsuario
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Usuario_Login(pNombreUsuario) Then
                   mResultado = mUsuario.Col
               Else
                   mResultado.Mensaje = mUsuario.MSG_Error
               End If
           Else
               mResultado.Mensaje = "Conexión invalida!"
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' Filtered variant of Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion that passes
       ''' pParam through to the entity.
       ''' </summary>
       Public Function Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet
           Dim Resultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Seleccionar_Usuario_Permisos_Facturacion_Sucursal(pParam) Then
                   Resultado = mUsuario.Data
               Else
                   Resultado = Me.GenereDSError(mUsuario.MSG_Error)
               End If
           Else
               Resultado = Me.GenereDSError("Conexion invalid!")
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Returns Data from Lista_Con_RolesPorEmpresa, or Nothing; no error DataSet is built.
       ''' </summary>
       Public Function Seg_Usuario_Lista_ConRolesPorEmpresa(pConexion As String, pNivel_Padre As Integer, pEmpresa As Integer) As DataSet
           Dim mResultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Lista_Con_RolesPorEmpresa(pNivel_Padre, pEmpresa) Then
                   mResultado = mUsuario.Data
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' The variable is named mUsuario, but the entity here is TSegRol, so Data holds the result
       ''' of Lista_RolesPorEmpresa.
       ''' </summary>
       Public Function Seg_Lista_RolesPorEmpresa(pConexion As String, pNivel_Padre As Integer, pEmpresa As Integer) As DataSet
           Dim mResultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegRol(Me._Transaccion.Conexion)
               If mUsuario.Lista_RolesPorEmpresa(pNivel_Padre, pEmpresa) Then
                   mResultado = mUsuario.Data
               End If
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

	''' <summary>
	''' Only the login and module reach Obtiene_Token_Temporal. The returned Col carries whatever
	''' that call filled, or the result is Nothing on failure.
	''' </summary>
	Public Function Seg_Usuario_Obtiene_Token_Temporal(pModulo_Id As Integer, pLogin As String) As TRegSegUsuario
           Dim mResultado As TRegSegUsuario = Nothing
           Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
           mUsuario.Col.Login = pLogin
           If mUsuario.Obtiene_Token_Temporal(pModulo_Id) Then
               mResultado = mUsuario.Col
           End If
           mUsuario = Nothing
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
       ''' <summary>
       ''' Both outcomes return text: Col.Mensaje when Permiso_Modulo succeeds and MSG_Error when it
       ''' fails. A caller must therefore know the message contents to tell them apart, unlike
       ''' Seg_Usuario_Verifica_Permisos, where an empty string marks success.
       ''' </summary>
       Public Function Seg_Usuario_Permiso_Modulo(pConexion As String, pModulo As Integer, pMenu As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As String
           Dim Resultado As String = String.Empty
           If Me.ValidarConexion(pConexion) Then
               Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
               If mUsuario.Permiso_Modulo(pModulo, pMenu, pRol_Id, pUsuario_Id) Then
                   Resultado = mUsuario.Col.Mensaje
               Else
                   Resultado = mUsuario.MSG_Error
               End If
           Else
               Resultado = "Conexión invalida!"
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Same convention as Seg_Usuario_Permiso_Modulo, without the role id argument.
       ''' </summary>
       Public Function Seg_Usuario_Permiso_Modulo_Rol_Usuario(pConexion As String, pModulo As Integer, pMenu As Integer, pUsuario_Id As Integer) As String
		Dim Resultado As String = String.Empty
		If Me.ValidarConexion(pConexion) Then
			Dim mUsuario As New TSegUsuario(Me._Transaccion.Conexion)
			If mUsuario.Permiso_Modulo_Rol_Usuario(pModulo, pMenu, pUsuario_Id) Then
				Resultado = mUsuario.Col.Mensaje
			Else
				Resultado = mUsuario.MSG_Error
			End If
		Else
			Resultado = "Conexión invalida!"
		End If

		Me._Transaccion.Conexion.Close()
		Return Resultado
	End Function

       ''' <summary>
       ''' The whole caller record becomes Col, so every field it carries goes to Insert. Returns an
       ''' empty string on success.
       ''' </summary>
       Public Function Seg_Usuario_x_Rol_Insert(pConexion As String, pDatos As TRegSegUsuarioXRol) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsrRol As New TSegUsuarioXRol(Me._Transaccion.Conexion)
               mUsrRol.Col = pDatos
               If Not mUsrRol.Insert Then
                   Resultado = mUsrRol.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If


           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       ''' <summary>
       ''' Only Rol_Id and Usuario_Id are copied into the entity's own Col, so other fields in
       ''' pDatos play no part in Remove.
       ''' </summary>
       Public Function Seg_Usuario_x_Rol_Delete(pConexion As String, pDatos As TRegSegUsuarioXRol) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mUsrRol As New TSegUsuarioXRol(Me._Transaccion.Conexion)
               mUsrRol.Col.Rol_Id = pDatos.Rol_Id
               mUsrRol.Col.Usuario_Id = pDatos.Usuario_Id
               If Not mUsrRol.Remove Then
                   Resultado = mUsrRol.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function
	''' <summary>
	''' Returns the list from ListaXUsuario for pUsuario_Id, or Nothing when the connection check
	''' fails.
	''' </summary>
	Public Function Seg_Usuario_x_Rol_Lista(pConexion As String, pUsuario_Id As Integer) As List(Of TRegSegUsuarioXRol)
           Dim mResultado As List(Of TRegSegUsuarioXRol) = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mUsrRol As New TSegUsuarioXRol(Me._Transaccion.Conexion)
               mResultado = mUsrRol.ListaXUsuario(pUsuario_Id)
           End If
           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function
	''' <summary>
	''' Insert and Update for menu-role links both replace Col with the caller's record. Remove and
	''' ListKey below set only the three key fields Modulo_Id, Menu_Id and Rol_Id.
	''' </summary>
	Public Function Seg_Menu_x_Rol_Insert(pConexion As String, pDatos As TRegSegMenuXRol) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mMnuRol As New TSegMenuXRol(Me._Transaccion.Conexion)
               mMnuRol.Col = pDatos
               If Not mMnuRol.Insert Then
                   Resultado = mMnuRol.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       Public Function Seg_Menu_x_Rol_Update(pConexion As String, pDatos As TRegSegMenuXRol) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mMnuRol As New TSegMenuXRol(Me._Transaccion.Conexion)
               mMnuRol.Col = pDatos
               If Not mMnuRol.Modify Then
                   Resultado = mMnuRol.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function

       Public Function Seg_Menu_x_Rol_Delete(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pRol_Id As Integer) As String
           Dim Resultado As String = ""
           If Me.ValidarConexion(pConexion) Then
               Dim mMnuRol As New TSegMenuXRol(Me._Transaccion.Conexion)
               mMnuRol.Col.Modulo_Id = pModulo_Id
               mMnuRol.Col.Menu_Id = pMenu_Id
               mMnuRol.Col.Rol_Id = pRol_Id
               If Not mMnuRol.Remove Then
                   Resultado = mMnuRol.MSG_Error
               End If
           Else
               Resultado = "Conexion invalid!"
           End If

           Me._Transaccion.Conexion.Close()
           Return Resultado
       End Function


       ''' <summary>
       ''' Looks up one link by its three keys. ListKey fills Col, which is returned on success;
       ''' otherwise the result is Nothing.
       ''' </summary>
       Public Function Seg_Menu_x_Rol_ListKey(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pRol_Id As Integer) As TRegSegMenuXRol
           Dim mResultado As TRegSegMenuXRol = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mMnuRol As New TSegMenuXRol(Me._Transaccion.Conexion)
               mMnuRol.Col.Modulo_Id = pModulo_Id
               mMnuRol.Col.Menu_Id = pMenu_Id
               mMnuRol.Col.Rol_Id = pRol_Id
               If mMnuRol.ListKey Then
                   mResultado = mMnuRol.Col
               End If
           End If

           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

       ''' <summary>
       ''' The key fields are set on Col from pParam, and pParam is also passed to List, so the
       ''' entity can use either. Errors return a GenereDSError DataSet.
       ''' </summary>
       Public Function Seg_Menu_x_Rol_List(pConexion As String, pParam As ParamFilter) As DataSet
           Dim mResultado As DataSet = Nothing
           If Me.ValidarConexion(pConexion) Then
               Dim mMnuRol As New TSegMenuXRol(Me._Transaccion.Conexion)
               mMnuRol.Col.Modulo_Id = pParam.Modulo
               mMnuRol.Col.Menu_Id = pParam.Menu
               mMnuRol.Col.Rol_Id = pParam.Rol
               If mMnuRol.List(pParam) Then
                   mResultado = mMnuRol.Data
               Else
                   mResultado = Me.GenereDSError(mMnuRol.MSG_Error)
               End If
           Else
               mResultado = Me.GenereDSError("Conexion invalid!")
           End If

           Me._Transaccion.Conexion.Close()
           Return mResultado
       End Function

   End Class
