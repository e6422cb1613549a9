' Exposes the loyalty-plan operations as thin wrappers over data-access objects: frequent members,
' wallet cards and plans, five filter tables, general parameters, email schemas, the four location
' levels, locations and colours. Each function builds its data object on the shared
' _Transaccion.Conexion from TControlBusiness, often gates the work on ValidarConexion(pConexion),
' calls one operation, and turns the Boolean or record it yields into a return value. Results
' follow a few shapes: "" for success or an error text; a text carrying "ID:" or "Hash:" plus the
' new key; a record whose Mensaje holds the error; or Nothing or an empty list. Every function
' closes the shared connection before its normal return, so nothing but that connection object is
' shared between calls.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PlanLealtad

''' <summary>
''' All members are public functions that use the one connection reached through _Transaccion from
''' the base class. Each of them also closes that connection. The only other base member used here
''' is ValidarConexion, which decides whether the gated functions do any work.
''' </summary>
Public Class TPlanLealtad
	Inherits TControlBusiness

	Public Sub New()
		' This is the only setup the class does. _Transaccion, which every function below reads,
		' comes from the base class constructed with GalvoVel.PlanLealtad.
		MyBase.New(GalvoVel.PlanLealtad)
	End Sub


	''' <summary>
	''' Registers a member by card, name, password and email, with no connection gate. It returns ""
	''' when Registro succeeds and otherwise the data object's MSG_Error text. Unlike the e-commerce
	''' and social-network variants below, it returns no key on success.
	''' </summary>
	Public Function Socio_Frecuente_Registro(pTarjeta As String, _
																					 pNombre As String, _
																					 pClave As String, _
																					 pCorreo As String) As String
		 
		Dim Msg As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If Not SocioFrecuente.Registro(pTarjeta, pNombre, pClave, pCorreo) Then
			Msg = SocioFrecuente.MSG_Error
		End If
		' MSG_Error has already been copied into Msg by this point, so closing the connection now
		' loses nothing the caller needs.
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' E-commerce registration with the same inputs as Socio_Frecuente_Registro. On success it
	''' returns "Hash:" followed by the Socio_Codigo_Activacion that RegistroEcommerce left in Col;
	''' for a code k9 the result is "Hash:k9". On failure it returns the bare MSG_Error.
	''' </summary>
	Public Function Socio_Frecuente_Registro_Ecommerce(pTarjeta As String, _
																					 pNombre As String, _
																					 pClave As String, _
																					 pCorreo As String) As String

		Dim Msg As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If Not SocioFrecuente.RegistroEcommerce(pTarjeta, pNombre, pClave, pCorreo) Then
			Msg = SocioFrecuente.MSG_Error
		Else
			' The prefix is what lets a caller tell success from failure inside the single String
			' result. The caller splits at the first colon to read the code.
			Msg = "Hash:" & SocioFrecuente.Col.Socio_Codigo_Activacion
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Registration keyed by an external social-network id and a name only. On success it returns
	''' "ID:" followed by the member Id that RegistroRedesSociales left in Col. For a new member
	''' with Id 125, the result is "ID:125".
	''' </summary>
	Public Function Socio_Frecuente_Registro_RedesSociales(pId As String, _
																					 pNombre As String) As String

		Dim Msg As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If Not SocioFrecuente.RegistroRedesSociales(pId, pNombre) Then
			Msg = SocioFrecuente.MSG_Error
		Else
			Msg = "ID:" & SocioFrecuente.Col.Id
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Runs the same registration as Socio_Frecuente_Registro but returns the stored record instead
	''' of a text. There are three outcomes: a filled record read back by ListKey; a fresh record
	''' whose Mensaje is "No se creo el Socio Frecuente"; or a fresh record whose Mensaje is
	''' MSG_Error when Registro itself fails.
	''' </summary>
	Public Function Socio_Frecuente_RegistroID(pTarjeta As String, _
																					 pNombre As String, _
																					 pClave As String, _
																					 pCorreo As String) As TRegSocioFrecuente

		Dim Resp As New TRegSocioFrecuente

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If SocioFrecuente.Registro(pTarjeta, pNombre, pClave, pCorreo) Then
			' ListKey searches by whatever key Col holds after Registro, and the code then returns
			' Col as the result. A False here means registration reported success but the record
			' could not be read back.
			If SocioFrecuente.ListKey Then
				Resp = SocioFrecuente.Col
			Else
				Resp.Mensaje = "No se creo el Socio Frecuente"
			End If
		Else
			Resp.Mensaje = SocioFrecuente.MSG_Error
		End If
		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Changes a member's password after the connection gate. It returns "" on success, MSG_Error
	''' when CambiarClave fails and "Conexion Invalida" when the gate fails. The current password is
	''' not checked by this function, so a caller that wants that check calls
	''' Socio_Frecuente_ValidaClave first.
	''' </summary>
	Public Function Socio_Frecuente_CambiarClave(pConexion As String, _
																							 pSocio_Id As Long, _
																							 pClaveNueva As String) As String

		Dim Resp As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not SocioFrecuente.CambiarClave(pSocio_Id, pClaveNueva) Then
				Resp = SocioFrecuente.MSG_Error
			End If
		Else
			Resp = "Conexion Invalida"
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Checks a member's password after the gate. Any False from VerificarClave yields the same
	''' fixed text about the current password instead of MSG_Error, so the caller gets one message
	''' for every kind of failed check.
	''' </summary>
	Public Function Socio_Frecuente_ValidaClave(pConexion As String, _
																							 pSocio_Id As Long, _
																							 pClave As String) As String
		Dim Msg As String = ""
		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not SocioFrecuente.VerificarClave(pSocio_Id, pClave) Then
				Msg = "La contraseña actual es incorrecta."
			End If
		Else
			Msg = "Conexion Invalida"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function


	''' <summary>
	''' Reads one member by Id, with no connection gate. The result is Nothing when ListKey finds
	''' nothing, so callers must test for Nothing before reading fields. On success the data
	''' object's own Col record is returned.
	''' </summary>
	Public Function Socio_Frecuente_ListKey(pSocio_ID As Long) As TRegSocioFrecuente

		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		' The key has to be placed in Col before ListKey runs, because ListKey looks the row up
		' from Col. The code then treats Col as the loaded record.
		SocioFrecuente.Col.Id = pSocio_ID
		If SocioFrecuente.ListKey Then
			Resp = SocioFrecuente.Col
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Logs in by identifier and password, with no gate. Whatever Ingreso returns is passed through
	''' unchanged, so TSocioFrecuente decides how a failure looks: Nothing or a record with a
	''' message.
	''' </summary>
	Public Function Socio_Frecuente_Ingreso(pID_Ingreso As String, _
																					pClave As String) As TRegSocioFrecuente

		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.Ingreso(pID_Ingreso, pClave)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' E-commerce login. It passes the result through in the same way as Socio_Frecuente_Ingreso,
	''' but goes through IngresoEcommerce.
	''' </summary>
	Public Function Socio_Frecuente_Ingreso_Ecommerce(pID_Ingreso As String, _
																					pClave As String) As TRegSocioFrecuente

		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.IngresoEcommerce(pID_Ingreso, pClave)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Social-network login takes only the external id and no password. IngresoRedesSociales alone
	''' decides whether a member matches, and its record is returned unchanged.
	''' </summary>
	Public Function Socio_Frecuente_Ingreso_RedesSociales(pId As String) As TRegSocioFrecuente

		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.IngresoRedesSociales(pId)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function


	''' <summary>
	''' Starts a password reset for an email address with no gate. The record built by
	''' ReiniciarClave goes back to the caller untouched.
	''' </summary>
	Public Function Socio_Frecuente_ReiniciarClave(pCorreo As String) As TRegSocioFrecuente

		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.ReiniciarClave(pCorreo)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Lists a member's cards after the gate. A failed gate returns the empty list created here,
	''' not Nothing, so an empty result can mean either no cards or a rejected connection.
	''' </summary>
	Public Function Socio_Frecuente_ConsultaTarjeta(pConexion As String, _
																								 pSocio_Id As Long) As List(Of TRegSocioFrecuenteXTarjeta)

		Dim Resp As New List(Of TRegSocioFrecuenteXTarjeta)

		Dim Tarjeta As New TSocioFrecuente(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			Resp = Tarjeta.ConsultaTarjeta(pSocio_Id)
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Returns the member's main card after the gate. When the gate fails, the caller gets the
	''' empty TRegSocioFrecuenteXTarjeta created here rather than Nothing.
	''' </summary>
	Public Function Socio_Frecuente_ConsultaPrincipal(pConexion As String, _
																								 pSocio_Id As Long) As TRegSocioFrecuenteXTarjeta

		Dim Resp As New TRegSocioFrecuenteXTarjeta

		Dim Tarjeta As New TSocioFrecuente(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			Resp = Tarjeta.ConsultaPrincipal(pSocio_Id)
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Lists cards linked to another card through TarjetaAdicional, looked up by pTarjeta. An empty
	''' list comes back when the gate fails.
	''' </summary>
	Public Function Socio_Frecuente_TarjetaAdicional(pConexion As String, _
																								 pSocio_Id As Long,
																								 pTarjeta As String) As List(Of TRegMonederoTarjetaPlanLealtad)

		Dim Resp As New List(Of TRegMonederoTarjetaPlanLealtad)

		Dim Tarjeta As New TSocioFrecuente(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			Resp = Tarjeta.TarjetaAdicional(pTarjeta)
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Saves a whole member record supplied by the caller. pDatos becomes Col as it stands, so
	''' every field the caller leaves at its default is what Modify receives.
	''' </summary>
	Public Function Socio_Frecuente_Modify(pConexion As String, _
																				 pDatos As TRegSocioFrecuente) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

			SocioFrecuente.Col = pDatos

			If Not SocioFrecuente.Modify() Then
				Msg = SocioFrecuente.MSG_Error
			End If
		Else
			' The wording of the connection-failure text differs between functions ("Conexion
			' invalid!", "Conexion invalida!", "Conexion Invalida", "Error en Conexión", "Conexión
			' Invalida"). A caller comparing texts must match the exact variant of the function it
			' calls.
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function


	''' <summary>
	''' Updates profile data coming from an app. It builds a fresh record holding Id, name, birth
	''' date and two filter values and sends it to Modify. This is the only function here that wraps
	''' its work in Try/Finally, so the connection is closed even when building the date throws.
	''' </summary>
	Public Function Socio_Frecuente_ActualizaDatosApp(pConexion As String, _
																										pSocio_Id As Integer, _
																										pNombre As String, _
																										pFecNacDia As Integer, _
																										pFecNacMes As Integer, _
																										pFecNacAno As Integer, _
																										pFiltro1 As Integer, _
																										pFiltro2 As Integer) As String

		Dim Msg As String = ""

		Dim pDatos As New TRegSocioFrecuente
		Try
		If ValidarConexion(pConexion) Then

			Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

			' The member Id arrives as Integer here, while the other member functions take it as
			' Long.
			pDatos.Id = pSocio_Id
			pDatos.Nombre = pNombre
			' The date is built as yyyy-MM-dd text and parsed by CDate. For example, year 1990,
			' month 3, day 7 gives "1990-03-07". An impossible date such as year 2021, month 2,
			' day 30 makes CDate throw InvalidCastException. The exception then leaves the
			' function after Finally runs, and no message string is returned.
			pDatos.Fecha_Nacimiento = CDate(Format(pFecNacAno, "0000") & "-" & Format(pFecNacMes, "00") & "-" & Format(pFecNacDia, "00"))
			pDatos.Filtro_1 = pFiltro1
			pDatos.Filtro_2 = pFiltro2
			' Only these five fields are set. Every other field of the new record keeps its
			' initial value when it is handed to Modify.
			SocioFrecuente.Col = pDatos

			If Not SocioFrecuente.Modify() Then
				Msg = SocioFrecuente.MSG_Error
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		Finally
			' Runs on every path, including the exception from CDate.
			_Transaccion.Conexion.Close()
		End Try

		Return Msg
	End Function

	''' <summary>
	''' Builds the HTML for a contact email through TGeneral, with no connection gate. The text
	''' returned is whatever HTML_Correo_Contactenos produces.
	''' </summary>
	Public Function General_HTML_Correo_Contactenos(pTipoEmail As Integer,
																									pNombre As String,
																									pAsunto As String,
																									pCorreo As String,
																									pMensaje As String) As String

		Dim Resp As String = ""
		Dim Param As New TGeneral(_Transaccion.Conexion)

		Resp = Param.HTML_Correo_Contactenos(pTipoEmail, pNombre, pAsunto, pCorreo, pMensaje)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Builds the HTML for a password-reset email for the given member id and message, passing
	''' TGeneral's result through.
	''' </summary>
	Public Function General_HTML_Correo_Reiniciar(pTipoEmail As Integer,
																									pSocio_id As Long,
																									pMensaje As String) As String

		Dim Resp As String = ""
		Dim Param As New TGeneral(_Transaccion.Conexion)

		Resp = Param.HTML_Correo_Reiniciar(pTipoEmail, pSocio_id, pMensaje)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Builds the HTML for a registration email from the email type, message and subject.
	''' </summary>
	Public Function General_HTML_Correo_Registro(pTipoEmail As Integer,
																									pSocio_id As Long,
																							  	pMensaje As String,
																									pAsunto As String) As String

		Dim Resp As String = ""
		Dim Param As New TGeneral(_Transaccion.Conexion)

		Resp = Param.HTML_Correo_Registro(pTipoEmail, pMensaje, pAsunto)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

     ''' <summary>
     ''' Builds the HTML for an order-created email from the member id and name, order id, message
     ''' and subject, returning TGeneral's text unchanged.
     ''' </summary>
     Public Function Generar_HTML_Correo_Orden_Creada(pTipoEmail As Integer,
                                                        pSocio_id As Long,
                                                        pSocio_Nombre As String,
                                                        pOrden_Id As Integer,
                                                        pMensaje As String,
                                                        pAsunto As String) As String

          Dim Resp As String = ""
          Dim Param As New TGeneral(_Transaccion.Conexion)

          Resp = Param.HTML_Correo_Orden_Creada(pTipoEmail, pSocio_id, pSocio_Nombre, pOrden_Id, pMensaje, pAsunto)

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Reads one wallet card by its string Id after the gate. The result is Nothing both when the
     ''' gate fails and when ListKey finds nothing, so the two cases look the same to the caller.
     ''' </summary>
     Public Function Monedero_Tarjeta_ListKey(pConexion As String, _
																							pTarjeta_Id As String) As TRegMonederoTarjetaPlanLealtad

		Dim Resp As TRegMonederoTarjetaPlanLealtad = Nothing

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			Tarjeta.Col.Id = pTarjeta_Id
			If Tarjeta.ListKey Then
				Resp = Tarjeta.Col
			End If
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Queries a gift card. Resp starts as an initialised record so that each error branch can
	''' still return an object carrying only Mensaje. On success, Col from the data object replaces
	''' it.
	''' </summary>
	Public Function Monedero_Tarjeta_Consulta_GifsCard(pConexion As String, _
																							pTarjeta_Id As String) As TRegMonederoTarjetaPlanLealtad

		Dim Resp As New TRegMonederoTarjetaPlanLealtad
		Resp.Initialize()

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		' The card Id is set before the gate. Nothing reads it when validation fails.
		Tarjeta.Col.Id = pTarjeta_Id

		If ValidarConexion(pConexion) Then
			If Tarjeta.Consulta_GifsCard Then
				Resp = Tarjeta.Col
			Else
				Resp.Mensaje = Tarjeta.MSG_Error
			End If
		Else
			Resp.Mensaje = "Conexion Invalida"
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Adds pMonto to the card named by pTarjeta_Id through RecargaGifsCard. It returns "" on
	''' success and MSG_Error otherwise. The amount is a Double at this layer.
	''' </summary>
	Public Function Monedero_Tarjeta_RecargaGifsCard(pConexion As String, _
																										pTarjeta_Id As String, _
																										pMonto As Double) As String
		Dim Msg As String = ""

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		Tarjeta.Col.Id = pTarjeta_Id

		If ValidarConexion(pConexion) Then

			If Not Tarjeta.RecargaGifsCard(pMonto) Then
				Msg = Tarjeta.MSG_Error
			End If

		Else
			Msg = "Conexion invalid!"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Activates the cards from pRangoInicial to pRangoFinal for one company and plan, recording
	''' the user, category and description. How the bounds are treated is left to Activacion. The
	''' result is "" or MSG_Error.
	''' </summary>
	Public Function Monedero_Tarjeta_Activacion(pConexion As String, _
																							pEmp_Id As Integer, _
																							pPlan_Id As Integer, _
																						  pRangoInicial As Integer, _
																						  pRangoFinal As Integer, _
																						  pUsuario As Integer, _
																						  pCategoria As Integer, _
																							pDescripcion As String) As String

		Dim Msg As String = ""

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not Tarjeta.Activacion(pEmp_Id, pPlan_Id, pRangoInicial, pRangoFinal, pUsuario, pCategoria, pDescripcion) Then
				Msg = Tarjeta.MSG_Error
			End If
		Else
			Msg = "Conexion invalid!"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Same range activation with a starting amount. Here pMonto is an Integer, while recharge and
	''' payment take a Double.
	''' </summary>
	Public Function Monedero_Tarjeta_Activacion_Monto(pConexion As String, _
																										pEmp_Id As Integer, _
																										pPlan_Id As Integer, _
																									  pRangoInicial As Integer, _
																									  pRangoFinal As Integer, _
																									  pMonto As Integer, _
																									  pUsuario As Integer, _
																									  pCategoria As Integer, _
																										pDescripcion As String) As String

		Dim Msg As String = ""

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not Tarjeta.Activacion_Monto(pEmp_Id, pPlan_Id, pRangoInicial, pRangoFinal, pMonto, pUsuario, pCategoria, pDescripcion) Then
				Msg = Tarjeta.MSG_Error
			End If
		Else
			Msg = "Conexion invalid!"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Credits a card for a sale, passing the ticket and its product list to Bonifica. On success
	''' the movement left in Tarjeta.Mov is returned. Otherwise the caller gets a fresh movement
	''' carrying only Mensaje, so callers check Mensaje before reading amounts.
	''' </summary>
	Public Function Monedero_Tarjeta_Bonifica(pConexion As String, _
																						pEmp_Id As Integer, _
																						pSuc_Id As Integer, _
																						pCaja_Id As Integer, _
																						pPlan_Id As Integer, _
																						pTarjeta As String, _
																						pTicket As Long,
																						pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

		Dim Resp As New TRegMonederoTarjetasMov

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not Tarjeta.Bonifica(pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto) Then
				Resp.Mensaje = Tarjeta.MSG_Error
			Else
				Resp = Tarjeta.Mov
			End If
		Else
			Resp.Mensaje = "Conexion Invalida"
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

     ''' <summary>
     ''' Takes the same inputs as Monedero_Tarjeta_Bonifica but calls Consulta_Descuento. It returns
     ''' the movement that call leaves in Tarjeta.Mov, or a movement carrying MSG_Error.
     ''' </summary>
     Public Function Consulta_Descuento_Monedero(pConexion As String, _
                                                                                  pEmp_Id As Integer, _
                                                                                  pSuc_Id As Integer, _
                                                                                  pCaja_Id As Integer, _
                                                                                  pPlan_Id As Integer, _
                                                                                  pTarjeta As String, _
                                                                                  pTicket As Long,
                                                                                  pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

          Dim Resp As New TRegMonederoTarjetasMov

          Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

          If ValidarConexion(pConexion) Then
               If Not Tarjeta.Consulta_Descuento(pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto) Then
                    Resp.Mensaje = Tarjeta.MSG_Error
               Else
                    Resp = Tarjeta.Mov
               End If
          Else
               ' In this branch Mensaje is copied from MSG_Error of an object on which no
               ' operation has run, instead of a fixed connection text.
               Resp.Mensaje = Tarjeta.MSG_Error
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Reverses a sale credit. It takes the same arguments and returns the same result shape as
     ''' Monedero_Tarjeta_Bonifica, but calls Reverso_Bonifica.
     ''' </summary>
     Public Function Monedero_Tarjeta_Reverso_Bonifica(pConexion As String, _
																						pEmp_Id As Integer, _
																						pSuc_Id As Integer, _
																						pCaja_Id As Integer, _
																						pPlan_Id As Integer, _
																						pTarjeta As String, _
																						pTicket As Long,
																						pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

		Dim Resp As New TRegMonederoTarjetasMov

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
			If Not Tarjeta.Reverso_Bonifica(pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto) Then
				Resp.Mensaje = Tarjeta.MSG_Error
			Else
				Resp = Tarjeta.Mov
			End If
		Else
			Resp.Mensaje = "Conexion Invalida"
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

     ''' <summary>
     ''' Pays from a card. The last argument "PA" is what sets this call apart from
     ''' Monedero_Tarjeta_PagoOC, which calls the same Pago with "OC". The result is Tarjeta.Mov, or
     ''' a movement holding only Mensaje.
     ''' </summary>
     Public Function Monedero_Tarjeta_Pago(pConexion As String, _
															pEmp_Id As Integer, _
															pSuc_id As Integer, _
															pCaja_Id As Integer, _
															pTicket As Long, _
															pPlan_Id As Integer, _
															pTarjeta As String, _
															pReferencia As String, _
															pMonto As Double, _
															pUsuario As Integer) As TRegMonederoTarjetasMov

		Dim Resp As New TRegMonederoTarjetasMov

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then
               If Not Tarjeta.Pago(pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario, "PA") Then
                    Resp.Mensaje = Tarjeta.MSG_Error
               Else
                    Resp = Tarjeta.Mov
               End If
          Else
               Resp.Mensaje = "Conexion Invalida"
          End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

     ''' <summary>
     ''' Identical to Monedero_Tarjeta_Pago except for the "OC" code handed to Pago.
     ''' </summary>
     Public Function Monedero_Tarjeta_PagoOC(pConexion As String, _
															pEmp_Id As Integer, _
															pSuc_id As Integer, _
															pCaja_Id As Integer, _
															pTicket As Long, _
															pPlan_Id As Integer, _
															pTarjeta As String, _
															pReferencia As String, _
															pMonto As Double, _
															pUsuario As Integer) As TRegMonederoTarjetasMov

          Dim Resp As New TRegMonederoTarjetasMov

          Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

          If ValidarConexion(pConexion) Then
               If Not Tarjeta.Pago(pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario, "OC") Then
                    Resp.Mensaje = Tarjeta.MSG_Error
               Else
                    Resp = Tarjeta.Mov
               End If
          Else
               Resp.Mensaje = "Conexion Invalida"
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function


     ''' <summary>
     ''' Reverses a payment. It takes the same arguments as the payment functions, but Reverso_Pago
     ''' receives no PA/OC code.
     ''' </summary>
     Public Function Monedero_Tarjeta_Reverso_Pago(pConexion As String, _
                                              pEmp_Id As Integer, _
                                              pSuc_id As Integer, _
                                              pCaja_Id As Integer, _
                                              pTicket As Long, _
                                              pPlan_Id As Integer, _
                                              pTarjeta As String, _
                                              pReferencia As String, _
                                              pMonto As Double, _
                                              pUsuario As Integer) As TRegMonederoTarjetasMov

          Dim Resp As New TRegMonederoTarjetasMov

          Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

          If ValidarConexion(pConexion) Then
               If Not Tarjeta.Reverso_Pago(pEmp_Id, pSuc_id, pCaja_Id, pTicket, pPlan_Id, pTarjeta, pReferencia, pMonto, pUsuario) Then
                    Resp.Mensaje = Tarjeta.MSG_Error
               Else
                    Resp = Tarjeta.Mov
               End If
          Else
               Resp.Mensaje = "Conexion Invalida"
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists the cards of one wallet (pMonedero_Id) within a company. An empty list comes back
     ''' when the gate fails.
     ''' </summary>
     Public Function Monedero_Tarjeta_Lista_x_Plan(pConexion As String, _
																								pEmp_Id As Integer, _
																								pMonedero_Id As Integer) As List(Of TRegMonederoTarjetaPlanLealtad)

		Dim Resp As New List(Of TRegMonederoTarjetaPlanLealtad)

		If ValidarConexion(pConexion) Then
			Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

			Resp = Tarjeta.Lista_x_Monedero(pEmp_Id, pMonedero_Id)
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Resets every card in pListaTarjeta for one wallet. The list goes whole to ReiniciarTarjetas
	''' and the outcome is a single Boolean, so one message covers the batch.
	''' </summary>
	Public Function Monedero_Tarjeta_Reinicia_Tarjetas(pConexion As String, _
																									 pEmp_Id As Integer, _
																									 pMonedero_Id As Integer, _
																									 pListaTarjeta As List(Of String),
																									 pUsuario As Integer) As String
		Dim Msg As String = ""

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then

			If Not Tarjeta.ReiniciarTarjetas(pEmp_Id, pMonedero_Id, pListaTarjeta, pUsuario) Then
				Msg = Tarjeta.MSG_Error
			End If

		Else
			Msg = "Conexion invalid!"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Moves the listed cards from the origin wallet to the destination wallet in one call. A
	''' single Boolean outcome gives "" or one MSG_Error for the whole list.
	''' </summary>
	Public Function Monedero_Tarjeta_Trasladar_Tarjetas(pConexion As String, _
																											pEmp_Id As Integer, _
																											pMonedero_Origen_Id As Integer, _
																											pMonedero_Destino_Id As Integer, _
																									 		pListaTarjeta As List(Of String)) As String
		Dim Msg As String = ""

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then

			If Not Tarjeta.TrasladarTarjetas(pEmp_Id, pMonedero_Origen_Id, pMonedero_Destino_Id, pListaTarjeta) Then
				Msg = Tarjeta.MSG_Error
			End If

		Else
			Msg = "Conexion invalid!"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Resets one card, passing the code "RE" to Reinicio, and returns the resulting movement. As
	''' in Consulta_Descuento_Monedero, a failed gate puts in Mensaje the MSG_Error of an object on
	''' which nothing has run.
	''' </summary>
	Public Function Monedero_Tarjeta_Reinicio(pConexion As String, _
																							pEmp_Id As Integer, _
																						  pPlan_Id As Integer, _
																						  pTarjeta As String, _
																						  pUsuario As Integer) As TRegMonederoTarjetasMov

		Dim Resp As New TRegMonederoTarjetasMov

		Dim Tarjeta As New TMonederoTarjetaPlanLealtad(_Transaccion.Conexion)

		If ValidarConexion(pConexion) Then

			If Not Tarjeta.Reinicio(pEmp_Id, pPlan_Id, pTarjeta, pUsuario, "RE") Then
				Resp.Mensaje = Tarjeta.MSG_Error
			Else
				Resp = Tarjeta.Mov
			End If

		Else
			Resp.Mensaje = Tarjeta.MSG_Error
		End If

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Checks an email address, with no gate. The address travels in Col.Correo, and the String
	''' from the data object is returned as is.
	''' </summary>
	Public Function Socio_Frecuente_Existe_Correo(pCorreo As String) As String

		Dim Resp As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		SocioFrecuente.Col.Correo = pCorreo

		Resp = SocioFrecuente.Socio_Frecuente_Existe_Correo

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Looks up an activation code, with no gate, and passes the String result through.
	''' </summary>
	Public Function Socio_Frecuente_Consultar_Codigo_Activacion(pCodigoActivacion As String) As String
		Dim Resp As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.Socio_Frecuente_Consultar_Codigo_Activacion(pCodigoActivacion)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Returns a member's state looked up by email. The address is set in Col.Correo first. Resp
	''' has no initial value, but it always receives the call's result.
	''' </summary>
	Public Function Socio_Frecuente_Consultar_Estado_Socio(pCorreo As String) As TRegSocioFrecuente
		Dim Resp As TRegSocioFrecuente

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)
		SocioFrecuente.Col.Correo = pCorreo

		Resp = SocioFrecuente.Socio_Frecuente_Consultar_Estado_Socio()

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Stores a new activation code for a member. pId is Long, but CInt narrows it to Integer, so
	''' an Id above 2147483647 raises OverflowException before the data object is called.
	''' </summary>
	Public Function Socio_Frecuente_Actualizar_Codigo_Activacion(pId As Long, pCodigoActivacion As String) As Boolean
		Dim Resp As Boolean = False

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)
		Resp = SocioFrecuente.Socio_Frecuente_Actualizar_Codigo_Activacion(CInt(pId), pCodigoActivacion)

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Returns the full member list from Socio_Frecuente_Lista_Desencriptada with no connection
	''' gate. The empty list made here is replaced by whatever that call returns.
	''' </summary>
	Public Function Socio_Frecuente_Lista_Desencriptada() As List(Of TRegSocioFrecuente)
		Dim Resp As New List(Of TRegSocioFrecuente)

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)

		Resp = SocioFrecuente.Socio_Frecuente_Lista_Desencriptada

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Starts a reset by confirmation code for the member with this email. Col.Correo is the only
	''' input set before the call.
	''' </summary>
	Public Function Reiniciar_Clave_Por_Codigo_Confirmacion(pCorreo As String) As TRegSocioFrecuente
		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)
		SocioFrecuente.Col.Correo = pCorreo

		Resp = SocioFrecuente.Reiniciar_Clave_Por_Codigo_Confirmacion()

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Checks a reset code. Both Col.Id and Col.Socio_Codigo_Activacion must be set before the
	''' call, which reads them from Col.
	''' </summary>
	Public Function Validar_Codigo_Reinicio_Contrasena_Por_Socio(pSocioId As Long, pCodigo As String) As TRegSocioFrecuente
		Dim Resp As TRegSocioFrecuente = Nothing

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)
		SocioFrecuente.Col.Id = pSocioId
		SocioFrecuente.Col.Socio_Codigo_Activacion = pCodigo

		Resp = SocioFrecuente.Validar_Codigo_Reinicio_Contrasena_Por_Socio()

		_Transaccion.Conexion.Close()

		Return Resp
	End Function

	''' <summary>
	''' Sets a new password for a member Id through Col.Password. It returns "" or MSG_Error. Unlike
	''' Socio_Frecuente_CambiarClave, it has no connection gate.
	''' </summary>
	Public Function Cambiar_Contrasena_Socio(pSocioId As Long, pPassword As String) As String
		Dim Msg As String = ""

		Dim SocioFrecuente As New TSocioFrecuente(_Transaccion.Conexion)
		SocioFrecuente.Col.Id = pSocioId
		SocioFrecuente.Col.Password = pPassword

		If Not SocioFrecuente.Cambiar_Contrasena_Socio() Then
			Msg = SocioFrecuente.MSG_Error
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Lists a company's wallet plans after the gate. An empty list comes back when the gate fails.
	''' </summary>
	Public Function MonederoPlan_Lista(pConexion As String,
							  pEmp_Id As Integer) As List(Of TRegMonederoPlanLealtad)
		Dim Result As New List(Of TRegMonederoPlanLealtad)

		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)

			Result = q.Lista(pEmp_Id)
		End If

		_Transaccion.Conexion.Close()

		Return Result
	End Function

	''' <summary>
	''' Lists a company's plans of one plan type. pConArticulos is forwarded unchanged to
	''' Lista_x_TipoPLan.
	''' </summary>
	Public Function MonederoPlan_Lista_x_TipoPlan(pConexion As String,
							  pEmp_Id As Integer,
                                                pTipoPLan_Id As Integer,
                                                  pConArticulos As Boolean) As List(Of TRegMonederoPlanLealtad)
		Dim Result As New List(Of TRegMonederoPlanLealtad)

		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)

               Result = q.Lista_x_TipoPLan(pEmp_Id, pTipoPLan_Id, pConArticulos)
		End If

		_Transaccion.Conexion.Close()

		Return Result
	End Function

	''' <summary>
	''' Voids a plan. pTipoPLan_Id is stored as Col.Monedero_Id together with the company, so the
	''' value passed is used as the wallet key. Result is declared without a value, but each branch
	''' assigns it: "" on success.
	''' </summary>
	Public Function MonederoPlan_Anular(pConexion As String,
							  pEmp_Id As Integer,
							  pTipoPLan_Id As Integer) As String
		Dim Result As String
		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)
			q.Col.Emp_Id = pEmp_Id
			q.Col.Monedero_Id = pTipoPLan_Id

			If q.Anular Then
				Result = ""
			Else
				Result = q.MSG_Error
			End If
		Else
			Result = "Error en Conexión"
		End If

		_Transaccion.Conexion.Close()

		Return Result
	End Function


	''' <summary>
	''' Marks a plan as expired through Vence. It uses the same Emp_Id and Monedero_Id key pair as
	''' MonederoPlan_Anular and returns "" on success.
	''' </summary>
	Public Function MonederoPlan_Vence(pConexion As String,
							  pEmp_Id As Integer,
							  pTipoPLan_Id As Integer) As String
		Dim Msg As String = ""
		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)
			q.Col.Emp_Id = pEmp_Id
			q.Col.Monedero_Id = pTipoPLan_Id

			If q.Vence Then
				Msg = ""
			Else
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Error en Conexión"
		End If

		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Inserts a plan. On success it returns "ID:" followed by the Monedero_Id that Insert left in
	''' Col; for a new plan 12, the result is "ID:12".
	''' </summary>
	Public Function MonederoPlan_Insert(pConexion As String, _
							  pDatos As TRegMonederoPlanLealtad) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Monedero_Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Removes a plan by Monedero_Id and Emp_Id. Here the plan id comes before the company id in
	''' the parameter list, the reverse of the other functions.
	''' </summary>
	Public Function MonederoPlan_Delete(pConexion As String, _
								 pMonederoPlan_Id As Integer,
                                        pEmp_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim MonederoPlan As New TMonederoPlanLealtad(_Transaccion.Conexion)

			MonederoPlan.Col.Monedero_Id = pMonederoPlan_Id
               MonederoPlan.Col.Emp_Id = pEmp_Id

			If Not MonederoPlan.Remove Then
				Msg = MonederoPlan.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a plan from the caller's full record, handed to Modify as Col. The result is "" or
	''' MSG_Error.
	''' </summary>
	Public Function MonederoPlan_Update(pConexion As String, _
							  pDatos As TRegMonederoPlanLealtad) As String
		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TMonederoPlanLealtad(_Transaccion.Conexion)
			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Returns all filter lists at once in one TRegListaFiltro. An empty new record comes back when
	''' the gate fails.
	''' </summary>
	Public Function Filtro_Lista(pConexion As String) As TRegListaFiltro
		Dim Result As New TRegListaFiltro

		If ValidarConexion(pConexion) Then

			Dim q As New TListaFiltro(_Transaccion.Conexion)

			Result = q.Lista
		End If

		_Transaccion.Conexion.Close()

		Return Result
	End Function

	''' <summary>
	''' Filters 1 to 5 share one shape, each with its own data class (TFiltro1 to TFiltro5) and a
	''' common TRegFiltro record. Insert returns "ID:" with the new Id; Update and Delete return ""
	''' or MSG_Error.
	''' </summary>
	Public Function Filtro1_Insert(pConexion As String, _
											  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro1(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a first filter entry from the caller's TRegFiltro.
	''' </summary>
	Public Function Filtro1_Update(pConexion As String, _
							  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro1(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Deletes a first filter entry by Id alone. Unlike the level and colour deletes, no company
	''' key is set.
	''' </summary>
	Public Function Filtro1_Delete(pConexion As String, _
								 pFiltro_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim Filtro As New TFiltro1(_Transaccion.Conexion)

			Filtro.Col.Id = pFiltro_Id

			If Not Filtro.Remove Then
				Msg = Filtro.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function


	''' <summary>
	''' Inserts into the second filter and returns "ID:" with the Id that Insert put in Col.
	''' </summary>
	Public Function Filtro2_Insert(pConexion As String, _
											  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro2(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a second filter entry from the caller's record.
	''' </summary>
	Public Function Filtro2_Update(pConexion As String, _
							  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro2(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Deletes a second filter entry by Id alone.
	''' </summary>
	Public Function Filtro2_Delete(pConexion As String, _
								 pFiltro_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim Filtro As New TFiltro2(_Transaccion.Conexion)

			Filtro.Col.Id = pFiltro_Id

			If Not Filtro.Remove Then
				Msg = Filtro.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function


	''' <summary>
	''' Inserts into the third filter and returns "ID:" with the new Id.
	''' </summary>
	Public Function Filtro3_Insert(pConexion As String, _
											  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro3(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a third filter entry from the caller's record.
	''' </summary>
	Public Function Filtro3_Update(pConexion As String, _
							  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro3(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Deletes a third filter entry by Id alone.
	''' </summary>
	Public Function Filtro3_Delete(pConexion As String, _
								 pFiltro_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim Filtro As New TFiltro3(_Transaccion.Conexion)

			Filtro.Col.Id = pFiltro_Id

			If Not Filtro.Remove Then
				Msg = Filtro.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Inserts into the fourth filter and returns "ID:" with the new Id.
	''' </summary>
	Public Function Filtro4_Insert(pConexion As String, _
											  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro4(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a fourth filter entry from the caller's record.
	''' </summary>
	Public Function Filtro4_Update(pConexion As String, _
							  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro4(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Deletes a fourth filter entry by Id alone.
	''' </summary>
	Public Function Filtro4_Delete(pConexion As String, _
								 pFiltro_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim Filtro As New TFiltro4(_Transaccion.Conexion)

			Filtro.Col.Id = pFiltro_Id

			If Not Filtro.Remove Then
				Msg = Filtro.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Inserts into the fifth filter and returns "ID:" with the new Id.
	''' </summary>
	Public Function Filtro5_Insert(pConexion As String, _
											  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro5(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Insert Then
				Msg = q.MSG_Error
			Else
				Msg = "ID:" & q.Col.Id
			End If
		Else
			Msg = "Conexion invalid!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Updates a fifth filter entry from the caller's record.
	''' </summary>
	Public Function Filtro5_Update(pConexion As String, _
							  pDatos As TRegFiltro) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim q As New TFiltro5(_Transaccion.Conexion)

			q.Col = pDatos

			If Not q.Modify Then
				Msg = q.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

	''' <summary>
	''' Deletes a fifth filter entry by Id alone.
	''' </summary>
	Public Function Filtro5_Delete(pConexion As String, _
								 pFiltro_Id As Integer) As String

		Dim Msg As String = ""

		If ValidarConexion(pConexion) Then

			Dim Filtro As New TFiltro5(_Transaccion.Conexion)

			Filtro.Col.Id = pFiltro_Id

			If Not Filtro.Remove Then
				Msg = Filtro.MSG_Error
			End If
		Else
			Msg = "Conexion invalida!"
		End If
		_Transaccion.Conexion.Close()

		Return Msg
	End Function

     ''' <summary>
     ''' Saves the general parameters. The caller's whole TRegParamGeneralesPL is assigned to Param,
     ''' and Save writes it. The result is "" or MSG_Error.
     ''' </summary>
     Public Function ParametroGeneral_Save(pConexion As String, _
                                           pDatos As TRegParamGeneralesPL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim Param As New TParametrosGeneralPL(_Transaccion.Conexion)

               Param.Param = pDatos

               If Not Param.Save() Then
                    Msg = Param.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Loads the general parameters after the gate. Nothing comes back both when the gate fails
     ''' and when Load returns False.
     ''' </summary>
     Public Function ParametroGeneral_List(pConexion As String) As TRegParamGeneralesPL

		Dim Res As TRegParamGeneralesPL = Nothing

		If ValidarConexion(pConexion) Then

			Dim Param As New TParametrosGeneralPL(_Transaccion.Conexion)

			If Param.Load Then
				Res = Param.Param
			End If
		End If

		_Transaccion.Conexion.Close()

		Return Res
	End Function

     ''' <summary>
     ''' Performs the same load without ValidarConexion, so it can be called without a connection
     ''' string.
     ''' </summary>
     Public Function ParametroGeneral_List_Inicial() As TRegParamGeneralesPL

          Dim Res As TRegParamGeneralesPL = Nothing

          Dim Param As New TParametrosGeneralPL(_Transaccion.Conexion)

          If Param.Load Then
               Res = Param.Param
          End If

          _Transaccion.Conexion.Close()

          Return Res
     End Function

     ''' <summary>
     ''' Stores the menu value pFiltroMenu for the filter named pFiltro through SetFiltroMenu. The
     ''' result is "" or MSG_Error.
     ''' </summary>
     Public Function ParametroGeneral_SetFiltroMenu(pConexion As String, _
                                                    pFiltro As String, _
                                                    pFiltroMenu As String) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim Parm As New TParametrosGeneralPL(_Transaccion.Conexion)

               If Not Parm.SetFiltroMenu(pFiltro,
                                    pFiltroMenu) Then
                    Msg = Parm.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Passes the connection string itself on to Aumento_Documento and returns that call's text.
     ''' The failure text in the gate branch comes back in the same String.
     ''' </summary>
     Public Function Aumento_Documento(ByVal pConexion As String) As String

          Dim Resp As String

          If ValidarConexion(pConexion) Then

               Dim Param As New TParametrosGeneralPL(_Transaccion.Conexion)

               Resp = Param.Aumento_Documento(pConexion)
          Else
               Resp = "Conexión Invalida"
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists email schemas for a classification. Col.Email_Clasificacion has to be set before
     ''' Lista, which reads it. Nothing comes back when the gate fails.
     ''' </summary>
     Public Function Consultar_Nombre_Email_Por_Tipo(pConexion As String,
                                                   pClasificacion As String) As List(Of TRegEsquemaEmailUso)

          Dim Resp As List(Of TRegEsquemaEmailUso) = Nothing

          If ValidarConexion(pConexion) Then

               Dim Esquema As New TEsquemaEmailUso(_Transaccion.Conexion)
               Esquema.Col.Email_Clasificacion = pClasificacion

               Resp = Esquema.Lista

          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Returns the schema text for an email type set in Col.Email_Tipo. The error text of a failed
     ''' gate comes back in the same String, so the type alone cannot tell it from a schema.
     ''' </summary>
     Public Function Obtener_Esquema_Mail(pConexion As String,
                                                   pEmailTipo As Integer) As String


          Dim Resp As String

          If ValidarConexion(pConexion) Then

               Dim EsquemaEmail As New TEsquemaEmailUso(_Transaccion.Conexion)

               EsquemaEmail.Col.Email_Tipo = pEmailTipo

               Resp = EsquemaEmail.Obtener_Esquema_Mail()
          Else
               Resp = "Conexión Invalida"
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Inserts a first-level location entry and returns "ID:" with the Nivel1_id that Insert left
     ''' in Col.
     ''' </summary>
     Public Function Nivel1_Insert(pConexion As String, _
                              pDatos As TRegNivel1_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel1_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Nivel1_id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a first-level entry from the caller's record.
     ''' </summary>
     Public Function Nivel1_Update(pConexion As String, _
                              pDatos As TRegNivel1_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel1_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' First-level entries are keyed by company and Nivel1_id, and both must be set before Remove.
     ''' </summary>
     Public Function Nivel1_Delete(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel1_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one first-level entry by company and id. Nothing comes back when the gate fails or
     ''' ListKey finds nothing.
     ''' </summary>
     Public Function Nivel1_ListKey(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer) As TRegNivel1_PL

          Dim Resp As TRegNivel1_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel1_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists a company's first-level entries. A failed gate returns Nothing here, not an empty
     ''' list as the wallet functions do.
     ''' </summary>
     Public Function Nivel1_Lista_PL(pConexion As String,
                                             pEmpresa_Id As Integer) As List(Of TRegNivel1_PL)

          Dim Resp As List(Of TRegNivel1_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel1_PL(_Transaccion.Conexion)

               Resp = clase.Lista(pEmpresa_Id)
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Inserts a second-level entry and returns "ID:" with its Nivel2_id. The parent Nivel1_id is
     ''' expected inside the caller's record.
     ''' </summary>
     Public Function Nivel2_Insert(pConexion As String, _
                              pDatos As TRegNivel2_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel2_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Nivel2_id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a second-level entry from the caller's record.
     ''' </summary>
     Public Function Nivel2_Update(pConexion As String, _
                              pDatos As TRegNivel2_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel2_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Delete needs the whole path. For example, removing item 3 under first-level item 5 of
     ''' company 1 sets Emp_id 1, Nivel1_id 5 and Nivel2_id 3.
     ''' </summary>
     Public Function Nivel2_Delete(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel2_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one second-level entry by its three-part key. Nothing comes back when the gate fails
     ''' or ListKey finds nothing.
     ''' </summary>
     Public Function Nivel2_ListKey(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer) As TRegNivel2_PL

          Dim Resp As TRegNivel2_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel2_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id

               If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists second-level entries matching the caller's ParamFilter. Nothing comes back when the
     ''' gate fails.
     ''' </summary>
     Public Function Nivel2_Lista_PL(pConexion As String,
                                        pParam As ParamFilter) As List(Of TRegNivel2_PL)

          Dim Resp As List(Of TRegNivel2_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel2_PL(_Transaccion.Conexion)

               Resp = clase.Lista(pParam)
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Inserts a third-level entry and returns "ID:" with its Nivel3_id.
     ''' </summary>
     Public Function Nivel3_Insert(pConexion As String, _
                              pDatos As TRegNivel3_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel3_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Nivel3_id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a third-level entry from the caller's record.
     ''' </summary>
     Public Function Nivel3_Update(pConexion As String, _
                              pDatos As TRegNivel3_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel3_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' A third-level entry is identified by four parts: company plus the ids of levels 1 to 3. All
     ''' four must be set before Remove.
     ''' </summary>
     Public Function Nivel3_Delete(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer, _
                              pNivel3_id As Integer) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel3_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id
               clase.Col.Nivel3_id = pNivel3_id

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one third-level entry by its four-part key, returning Nothing when the gate fails or
     ''' nothing is found.
     ''' </summary>
     Public Function Nivel3_ListKey(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer, _
                              pNivel3_id As Integer) As TRegNivel3_PL

          Dim Resp As TRegNivel3_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel3_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id
               clase.Col.Nivel3_id = pNivel3_id

               If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists third-level entries matching the ParamFilter.
     ''' </summary>
     Public Function Nivel3_Lista_PL(pConexion As String,
                                        pParam As ParamFilter) As List(Of TRegNivel3_PL)

          Dim Resp As List(Of TRegNivel3_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel3_PL(_Transaccion.Conexion)

               Resp = clase.Lista(pParam)
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Inserts a fourth-level entry and returns "ID:" with its Nivel4_id.
     ''' </summary>
     Public Function Nivel4_Insert(pConexion As String, _
                              pDatos As TRegNivel4_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel4_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Nivel4_id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a fourth-level entry from the caller's record.
     ''' </summary>
     Public Function Nivel4_Update(pConexion As String, _
                              pDatos As TRegNivel4_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel4_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' A fourth-level entry needs all five key parts, company and levels 1 to 4, set in Col before
     ''' Remove.
     ''' </summary>
     Public Function Nivel4_Delete(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer, _
                              pNivel3_id As Integer, _
                              pNivel4_id As Integer) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel4_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id
               clase.Col.Nivel3_id = pNivel3_id
               clase.Col.Nivel4_id = pNivel4_id

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one fourth-level entry by its five-part key, returning Nothing when the gate fails or
     ''' nothing is found.
     ''' </summary>
     Public Function Nivel4_ListKey(pConexion As String, _
                              pEmp_id As Integer, _
                              pNivel1_id As Integer, _
                              pNivel2_id As Integer, _
                              pNivel3_id As Integer, _
                              pNivel4_id As Integer) As TRegNivel4_PL

          Dim Resp As TRegNivel4_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel4_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_id
               clase.Col.Nivel1_id = pNivel1_id
               clase.Col.Nivel2_id = pNivel2_id
               clase.Col.Nivel3_id = pNivel3_id
               clase.Col.Nivel4_id = pNivel4_id

               If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists fourth-level entries matching the ParamFilter.
     ''' </summary>
     Public Function Nivel4_Lista_PL(pConexion As String,
                                        pParam As ParamFilter) As List(Of TRegNivel4_PL)

          Dim Resp As List(Of TRegNivel4_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TNivel4_PL(_Transaccion.Conexion)

               Resp = clase.Lista(pParam)
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Inserts a location and returns "ID:" with the Ubicacion_Id that Insert left in Col.
     ''' </summary>
     Public Function Ubicacion_Insert_PL(pConexion As String, _
                                         pDatos As TRegUbicacion_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TUbicacion_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Ubicacion_Id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a location from the caller's record.
     ''' </summary>
     Public Function Ubicacion_Update_PL(pConexion As String, _
                                         pDatos As TRegUbicacion_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TUbicacion_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Delete keys on company, Ubicacion_Direccion_Id and Socio_Id. pUbicacion_Id goes into
     ''' Ubicacion_Direccion_Id, not into Ubicacion_Id.
     ''' </summary>
     Public Function Ubicacion_Delete_PL(pConexion As String, _
                                         pEmp_Id As Integer,
                                         pUbicacion_Id As Integer,
                                         pSocioId As Long) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TUbicacion_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_Id
               clase.Col.Ubicacion_Direccion_Id = pUbicacion_Id
               clase.Col.Socio_Id = pSocioId

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one location. It takes no member id, unlike the delete above.
     ''' </summary>
     Public Function Ubicacion_ListKey_PL(pConexion As String, _
                              pEmp_Id As Integer, _
                              pUbicacion_Id As Integer) As TRegUbicacion_PL

          Dim Resp As TRegUbicacion_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TUbicacion_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_Id
               clase.Col.Ubicacion_Id = pUbicacion_Id
			' Both Ubicacion_Id and Ubicacion_Direccion_Id receive the same value, so ListKey
			' finds it in whichever field it reads.
			clase.Col.Ubicacion_Direccion_Id = pUbicacion_Id
			If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists a company's locations. The company goes into Col.Emp_id, which Lista reads, and
     ''' Nothing comes back when the gate fails.
     ''' </summary>
     Public Function Ubicacion_Lista_PL(pConexion As String,
                                             pEmpresa As Integer) As List(Of TRegUbicacion_PL)

          Dim Resp As List(Of TRegUbicacion_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim Ubic As New TUbicacion_PL(_Transaccion.Conexion)
               Ubic.Col.Emp_id = pEmpresa
               Resp = Ubic.Lista
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

	''' <summary>
	''' Lists the locations of one member in a company. Both Emp_id and Socio_Id are set in Col
	''' before Lista_Por_Socio.
	''' </summary>
	Public Function Ubicacion_Lista_Por_Socio_PL(pConexion As String, _
																								pEmpresa As Integer, pSocio As Long) As List(Of TRegUbicacion_PL)

          Dim Resp As List(Of TRegUbicacion_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim Ubic As New TUbicacion_PL(_Transaccion.Conexion)
               Ubic.Col.Emp_id = pEmpresa
			Ubic.Col.Socio_Id = pSocio
			Resp = Ubic.Lista_Por_Socio
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Returns the names matching the four level ids of a location, as produced by TUbicacion_PL.
     ''' On a failed gate the empty list made here is replaced by Nothing.
     ''' </summary>
     Public Function Nombres_Niveles_Ubicacion(pConexion As String,
                                        pEmp_Id As Integer,
                                        pNivel1_Id As Integer,
                                        pNivel2_Id As Integer,
                                        pNivel3_Id As Integer,
                                        pNivel4_Id As Integer) As List(Of String)

          Dim Result As New List(Of String)


          If ValidarConexion(pConexion) Then
               Dim Ubic As New TUbicacion_PL(_Transaccion.Conexion)
               Result = Ubic.Nombres_Niveles_Ubicacion(pEmp_Id,
                                                       pNivel1_Id,
                                                       pNivel2_Id,
                                                       pNivel3_Id,
                                                       pNivel4_Id)
          Else
               Result = Nothing
          End If

          _Transaccion.Conexion.Close()

          Return Result
     End Function

     ''' <summary>
     ''' Inserts a colour and returns "ID:" with the Color_id that Insert left in Col.
     ''' </summary>
     Public Function Color_Insert(pConexion As String, _
                            pDatos As TRegColor_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TColor_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Insert Then
                    Msg = clase.MSG_Error
               Else
                    Msg = "ID:" & clase.Col.Color_id
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Updates a colour from the caller's record.
     ''' </summary>
     Public Function Color_Update(pConexion As String, _
                            pDatos As TRegColor_PL) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TColor_PL(_Transaccion.Conexion)

               clase.Col = pDatos

               If Not clase.Modify Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Colours are keyed by company and Color_id, and both must be set before Remove.
     ''' </summary>
     Public Function Color_Delete(pConexion As String, _
                            pEmp_id As Integer, _
                            pColor_id As Integer) As String

          Dim Msg As String = ""

          If ValidarConexion(pConexion) Then

               Dim clase As New TColor_PL(_Transaccion.Conexion)

               clase.Col.Emp_id = pEmp_id
               clase.Col.Color_id = pColor_id

               If Not clase.Remove Then
                    Msg = clase.MSG_Error
               End If
          Else
               Msg = "Conexion invalid!"
          End If
          _Transaccion.Conexion.Close()

          Return Msg
     End Function

     ''' <summary>
     ''' Reads one colour by company and id, returning Nothing when the gate fails or ListKey finds
     ''' nothing.
     ''' </summary>
     Public Function Color_ListKey(pConexion As String, _
                            pEmp_id As Integer, _
                            pColor_id As Integer) As TRegColor_PL

          Dim Resp As TRegColor_PL = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TColor_PL(_Transaccion.Conexion)
               clase.Col.Emp_id = pEmp_id
               clase.Col.Color_id = pColor_id
               If clase.ListKey Then
                    Resp = clase.Col
               End If
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

     ''' <summary>
     ''' Lists a company's colours, returning Nothing when the gate fails.
     ''' </summary>
     Public Function Color_Lista_PL(pConexion As String,
                                              pEmpresa_Id As Integer) As List(Of TRegColor_PL)

          Dim Resp As List(Of TRegColor_PL) = Nothing

          If ValidarConexion(pConexion) Then

               Dim clase As New TColor_PL(_Transaccion.Conexion)

               Resp = clase.Lista(pEmpresa_Id)
          End If

          _Transaccion.Conexion.Close()

          Return Resp
     End Function

End Class
