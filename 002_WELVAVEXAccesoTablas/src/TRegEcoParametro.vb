' Carries settings tied to an Emp_id and a Suc_Id: Mensaje and Imagen strings for several page
' sections, Email strings, Mostrar switches, meta descriptions, sub-document ids, Facebook and
' Google reCAPTCHA strings, and a chat script. Every property is a plain pass-through with no
' parsing or validation. There is no Initialize, so each String starts as Nothing, the Boolean as
' False and the Integers as 0 until the caller assigns them. Fields are Protected, so a derived
' class can read them directly.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoParametro
	''' <summary>
	''' Backs the Emp_id property. The field and property names differ, so a derived class must
	''' refer to it as _Empresa.
	''' </summary>
	Protected _Empresa As Integer
    Protected _Validad_Existencia_LDCOM As Boolean
    Protected _BannerBusqueda_Imagen As String
    Protected _Metodo_Pago_Mensaje As String
    Protected _Metodo_Pago_Imagen As String
    Protected _EntregaYDevoluciones_Mensaje As String
    Protected _EntregaYDevoluciones_Imagen As String
    Protected _PoliticasDePrivacidad_Mensaje As String
    Protected _PoliticasDePrivacidad_Imagen As String
    Protected _TerminosYCondiciones_Mensaje As String
    Protected _TerminosYCondiciones_Imagen As String
    Protected _PoliticasCookies_Mensaje As String
    Protected _PoliticasCookies_Imagen As String
    Protected _PoliticasFAQ_Mensaje As String
    Protected _PoliticasFAQ_Imagen As String
    Protected _FormasDe_Pago As String
    Protected _Call_Center As String
    Protected _Autorizador_Tarjeta As String
    Protected _Suc_Id As Integer
    Protected _URL_Site_Portal_Ecommerce As String
    Protected _Logo_Sucursal_Imagen As String
    Protected _EmailContactenos As String
    Protected _EmailRegistro As String
    Protected _EmailReinicioContrasena As String
    Protected _EmailConfirmacionOrden As String
    Protected _MostrarCategoria As String
    Protected _MostrarDepartamento As String
    Protected _MostrarMarca As String
    Protected _CantidadDiasCalculoTopVentas As String
    Protected _CantidadArticulosTopVentas As String
    Protected _Nombre_Site As String
    Protected _Meta_Descripcion_Site As String
    Protected _Meta_Descripcion_Contactenos As String
    Protected _Meta_Descripcion_Preguntas_Frecuentes As String
    Protected _UsaFacturaElectronica As String
    Protected _SubDocumento_TE_Id As String
    Protected _SubDocumento_FE_Id As String
    Protected _Login_Con_Facebook As String
    Protected _Identificador_Aplicacion_Facebook As String
    Protected _Direccion_Email_Contactenos As String
    Protected _Etiqueta_Seccion_Links As String
    ''' <summary>
    ''' This field is Private rather than Protected like its neighbours, so a derived class can
    ''' reach this value only through the Simbolo_Moneda property.
    ''' </summary>
    Private _Simbolo_Moneda As String
    Protected _Recaptcha_Google As String
    Protected _Clave_Sitio_Recaptcha_Google As String
    Protected _Script_Widget_Chat As String

	''' <summary>
	''' Reads and writes _Empresa. The spelling Emp_id differs in case from Emp_Id in the other
	''' record classes. VB code does not notice, but reflection lookups, which are case-sensitive by
	''' default, do.
	''' </summary>
	Public Property Emp_id() As Integer
		Get
			Return _Empresa
		End Get
		Set(ByVal value As Integer)
			_Empresa = value
		End Set
	End Property

    ''' <summary>
    ''' This is the only Boolean setting here, and it reads False when never assigned.
    ''' </summary>
    Public Property Validad_Existencia_LDCOM() As Boolean
        Get
            Return _Validad_Existencia_LDCOM
        End Get
        Set(ByVal value As Boolean)
            _Validad_Existencia_LDCOM = value
        End Set
    End Property

    ''' <summary>
    ''' BannerBusqueda_Imagen is a standalone image string with no Mensaje partner, unlike the page
    ''' sections that follow.
    ''' </summary>
    Public Property BannerBusqueda_Imagen() As String
        Get
            Return _BannerBusqueda_Imagen
        End Get
        Set(ByVal value As String)
            _BannerBusqueda_Imagen = value
        End Set
    End Property

    ''' <summary>
    ''' Each page section below comes as a Mensaje and Imagen pair of independent strings. Setting
    ''' one never fills or clears the other.
    ''' </summary>
    Public Property Metodo_Pago_Mensaje() As String
        Get
            Return _Metodo_Pago_Mensaje
        End Get
        Set(ByVal value As String)
            _Metodo_Pago_Mensaje = value
        End Set
    End Property

    Public Property Metodo_Pago_Imagen() As String
        Get
            Return _Metodo_Pago_Imagen
        End Get
        Set(ByVal value As String)
            _Metodo_Pago_Imagen = value
        End Set
    End Property

    Public Property EntregaYDevoluciones_Mensaje() As String
        Get
            Return _EntregaYDevoluciones_Mensaje
        End Get
        Set(ByVal value As String)
            _EntregaYDevoluciones_Mensaje = value
        End Set
    End Property

    Public Property EntregaYDevoluciones_Imagen() As String
        Get
            Return _EntregaYDevoluciones_Imagen
        End Get
        Set(ByVal value As String)
            _EntregaYDevoluciones_Imagen = value
        End Set
    End Property

    Public Property PoliticasDePrivacidad_Mensaje() As String
        Get
            Return _PoliticasDePrivacidad_Mensaje
        End Get
        Set(ByVal value As String)
            _PoliticasDePrivacidad_Mensaje = value
        End Set
    End Property

    Public Property PoliticasDePrivacidad_Imagen() As String
        Get
            Return _PoliticasDePrivacidad_Imagen
        End Get
        Set(ByVal value As String)
            _PoliticasDePrivacidad_Imagen = value
        End Set
    End Property

    Public Property TerminosYCondiciones_Mensaje() As String
        Get
            Return _TerminosYCondiciones_Mensaje
        End Get
        Set(ByVal value As String)
            _TerminosYCondiciones_Mensaje = value
        End Set
    End Property

    Public Property TerminosYCondiciones_Imagen() As String
        Get
            Return _TerminosYCondiciones_Imagen
        End Get
        Set(ByVal value As String)
            _TerminosYCondiciones_Imagen = value
        End Set
    End Property

    Public Property PoliticasCookies_Mensaje() As String
        Get
            Return _PoliticasCookies_Mensaje
        End Get
        Set(ByVal value As String)
            _PoliticasCookies_Mensaje = value
        End Set
    End Property

    Public Property PoliticasCookies_Imagen() As String
        Get
            Return _PoliticasCookies_Imagen
        End Get
        Set(ByVal value As String)
            _PoliticasCookies_Imagen = value
        End Set
    End Property

    Public Property PoliticasFAQ_Mensaje() As String
        Get
            Return _PoliticasFAQ_Mensaje
        End Get
        Set(ByVal value As String)
            _PoliticasFAQ_Mensaje = value
        End Set
    End Property

    Public Property PoliticasFAQ_Imagen() As String
        Get
            Return _PoliticasFAQ_Imagen
        End Get
        Set(ByVal value As String)
            _PoliticasFAQ_Imagen = value
        End Set
    End Property

    ''' <summary>
    ''' FormasDe_Pago is one String, and the class does not split it into separate values.
    ''' </summary>
    Public Property FormasDe_Pago() As String
        Get
            Return _FormasDe_Pago
        End Get
        Set(ByVal value As String)
            _FormasDe_Pago = value
        End Set
    End Property

    ''' <summary>
    ''' Cliente_Id and Zona_Id are auto-implemented, with no Protected field declared here. Unlike
    ''' the other values, a derived class must go through these properties to reach them.
    ''' </summary>
    Public Property Cliente_Id As Integer
    Public Property Zona_Id As Integer

    ''' <summary>
    ''' Call_Center is a String here, while TRegEcoGastoEnvioXNivel holds CallCenter_Id as an
    ''' Integer. Converting between the two is up to the caller.
    ''' </summary>
    Public Property Call_Center() As String
        Get
            Return _Call_Center
        End Get
        Set(ByVal value As String)
            _Call_Center = value
        End Set
    End Property

    Public Property Autorizador_Tarjeta() As String
        Get
            Return _Autorizador_Tarjeta
        End Get
        Set(ByVal value As String)
            _Autorizador_Tarjeta = value
        End Set
    End Property

    ''' <summary>
    ''' Suc_Id and Emp_id are set independently, and neither property checks the other.
    ''' </summary>
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as set. No URL format check or trailing-slash handling happens here, so
    ''' callers that append paths must handle the separator themselves.
    ''' </summary>
    Public Property URL_Site_Portal_Ecommerce() As String
        Get
            Return _URL_Site_Portal_Ecommerce
        End Get
        Set(ByVal value As String)
            _URL_Site_Portal_Ecommerce = value
        End Set
    End Property

    Public Property Logo_Sucursal_Imagen() As String
        Get
            Return _Logo_Sucursal_Imagen
        End Get
        Set(ByVal value As String)
            _Logo_Sucursal_Imagen = value
        End Set
    End Property

    ''' <summary>
    ''' The Email strings and Direccion_Email_Contactenos are separate values. EmailContactenos and
    ''' Direccion_Email_Contactenos are not linked, so setting one leaves the other unchanged.
    ''' </summary>
    Public Property EmailContactenos() As String
        Get
            Return _EmailContactenos
        End Get
        Set(ByVal value As String)
            _EmailContactenos = value
        End Set
    End Property

    Public Property EmailRegistro() As String
        Get
            Return _EmailRegistro
        End Get
        Set(ByVal value As String)
            _EmailRegistro = value
        End Set
    End Property

    Public Property EmailReinicioContrasena() As String
        Get
            Return _EmailReinicioContrasena
        End Get
        Set(ByVal value As String)
            _EmailReinicioContrasena = value
        End Set
    End Property

    Public Property EmailConfirmacionOrden() As String
        Get
            Return _EmailConfirmacionOrden
        End Get
        Set(ByVal value As String)
            _EmailConfirmacionOrden = value
        End Set
    End Property

    ''' <summary>
    ''' The three Mostrar values are Strings rather than Booleans, so the caller must compare
    ''' whatever text marks on or off. An unassigned one is Nothing, not an empty string.
    ''' </summary>
    Public Property MostrarCategoria() As String
        Get
            Return _MostrarCategoria
        End Get
        Set(ByVal value As String)
            _MostrarCategoria = value
        End Set
    End Property

    Public Property MostrarDepartamento() As String
        Get
            Return _MostrarDepartamento
        End Get
        Set(ByVal value As String)
            _MostrarDepartamento = value
        End Set
    End Property

    Public Property MostrarMarca() As String
        Get
            Return _MostrarMarca
        End Get
        Set(ByVal value As String)
            _MostrarMarca = value
        End Set
    End Property

    ''' <summary>
    ''' Both TopVentas values are held as Strings, so numeric use needs a conversion by the caller.
    ''' Integer.Parse("30") yields 30, while Nothing makes it throw ArgumentNullException and text
    ''' such as "abc" throws FormatException.
    ''' </summary>
    Public Property CantidadDiasCalculoTopVentas() As String
        Get
            Return _CantidadDiasCalculoTopVentas
        End Get
        Set(ByVal value As String)
            _CantidadDiasCalculoTopVentas = value
        End Set
    End Property

    Public Property CantidadArticulosTopVentas() As String
        Get
            Return _CantidadArticulosTopVentas
        End Get
        Set(ByVal value As String)
            _CantidadArticulosTopVentas = value
        End Set
    End Property

    ''' <summary>
    ''' Nombre_Site and the three Meta_Descripcion values are plain text stored as given; nothing
    ''' here escapes or trims them.
    ''' </summary>
    Public Property Nombre_Site() As String
        Get
            Return _Nombre_Site
        End Get
        Set(ByVal value As String)
            _Nombre_Site = value
        End Set
    End Property

    Public Property Meta_Descripcion_Site() As String
        Get
            Return _Meta_Descripcion_Site
        End Get
        Set(ByVal value As String)
            _Meta_Descripcion_Site = value
        End Set
    End Property

    Public Property Meta_Descripcion_Contactenos() As String
        Get
            Return _Meta_Descripcion_Contactenos
        End Get
        Set(ByVal value As String)
            _Meta_Descripcion_Contactenos = value
        End Set
    End Property

    Public Property Meta_Descripcion_Preguntas_Frecuentes() As String
        Get
            Return _Meta_Descripcion_Preguntas_Frecuentes
        End Get
        Set(ByVal value As String)
            _Meta_Descripcion_Preguntas_Frecuentes = value
        End Set
    End Property

    ''' <summary>
    ''' UsaFacturaElectronica is a String, not a Boolean. The class does not tie it to
    ''' SubDocumento_TE_Id or SubDocumento_FE_Id, which are also stored as Strings.
    ''' </summary>
    Public Property UsaFacturaElectronica() As String
        Get
            Return _UsaFacturaElectronica
        End Get
        Set(ByVal value As String)
            _UsaFacturaElectronica = value
        End Set
    End Property

    Public Property SubDocumento_TE_Id() As String
        Get
            Return _SubDocumento_TE_Id
        End Get
        Set(ByVal value As String)
            _SubDocumento_TE_Id = value
        End Set
    End Property

    Public Property SubDocumento_FE_Id() As String
        Get
            Return _SubDocumento_FE_Id
        End Get
        Set(ByVal value As String)
            _SubDocumento_FE_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Login_Con_Facebook is a String like the Mostrar values, and
    ''' Identificador_Aplicacion_Facebook is kept separately. The class never checks that one is set
    ''' when the other is.
    ''' </summary>
    Public Property Login_Con_Facebook() As String
        Get
            Return _Login_Con_Facebook
        End Get
        Set(ByVal value As String)
            _Login_Con_Facebook = value
        End Set
    End Property

    Public Property Identificador_Aplicacion_Facebook() As String
        Get
            Return _Identificador_Aplicacion_Facebook
        End Get
        Set(ByVal value As String)
            _Identificador_Aplicacion_Facebook = value
        End Set
    End Property

    Public Property Direccion_Email_Contactenos() As String
        Get
            Return _Direccion_Email_Contactenos
        End Get
        Set(ByVal value As String)
            _Direccion_Email_Contactenos = value
        End Set
    End Property

    Public Property Etiqueta_Seccion_Links() As String
        Get
            Return _Etiqueta_Seccion_Links
        End Get
        Set(ByVal value As String)
            _Etiqueta_Seccion_Links = value
        End Set
    End Property

    Public Property Simbolo_Moneda() As String
        Get
            Return _Simbolo_Moneda
        End Get
        Set(ByVal value As String)
            _Simbolo_Moneda = value
        End Set
    End Property

    ''' <summary>
    ''' Recaptcha_Google and Clave_Sitio_Recaptcha_Google are two independent strings, and the class
    ''' stores them without inspecting their content.
    ''' </summary>
    Public Property Recaptcha_Google() As String
        Get
            Return _Recaptcha_Google
        End Get
        Set(ByVal value As String)
            _Recaptcha_Google = value
        End Set
    End Property

    Public Property Clave_Sitio_Recaptcha_Google() As String
        Get
            Return _Clave_Sitio_Recaptcha_Google
        End Get
        Set(ByVal value As String)
            _Clave_Sitio_Recaptcha_Google = value
        End Set
    End Property

    ''' <summary>
    ''' Script_Widget_Chat holds script text as a plain String. The class does not change or check
    ''' it, so callers receive exactly what was stored.
    ''' </summary>
    Public Property Script_Widget_Chat() As String
        Get
            Return _Script_Widget_Chat
        End Get
        Set(ByVal value As String)
            _Script_Widget_Chat = value
        End Set
    End Property

End Class
End Namespace
