' Gathers the settings of one Cadena under one Empresa in a single object. These cover the
' SAP-prefixed connection values, two parallel color sets, the consultation and send endpoints
' with proxy settings, address codes, the _FE values, mail and SMS settings, the service URLs, the
' PlanLealtad settings and the Fact_Autonoma branding. It is a passive container: every exposed
' member is a backing field with a get/set property, and no method validates, converts or resets
' anything. The class has no Initialize, so string members begin as Nothing, numbers at zero,
' Booleans as False and the date at DateTime.MinValue, and readers must guard against Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegParamCadena

#Region "Variables"
    ''' <summary>
    ''' Most fields are Protected, so a derived class can set them directly without going through
    ''' the properties. The address and _FE group further down is Private and reachable only through
    ''' its properties.
    ''' </summary>
    Protected _Empresa As Integer
    Protected _Empresa_Nombre As String
    Protected _Cadena As Integer
    Protected _Cadena_Nombre As String
    ''' <summary>
    ''' The four SAP-prefixed fields here and _SAPTipoBD further down are all plain strings. This
    ''' class enforces no format on any of them.
    ''' </summary>
    Protected _SAPCompany As String
    Protected _SAPPassword As String
    Protected _SAPServer As String
    Protected _SAPUserName As String
    ''' <summary>
    ''' ImpuestoExento and CentroCostoCero are strings, not numbers or Booleans, so whoever fills
    ''' them decides their format and nothing here checks it.
    ''' </summary>
    Protected _ImpuestoExento As String
    Protected _CentroCostoCero As String
    Protected _IDCadena As String
    ''' <summary>
    ''' Puerto is a String while MailPort is an Integer, so convert explicitly when one is used
    ''' where the other is expected.
    ''' </summary>
    Protected _Puerto As String
    Protected _Esquema As String
    ''' <summary>
    ''' Two parallel color sets follow, prefixed PV and Prev, with the same eight suffixes in each.
    ''' When adding a color, add it to both lists so the two sets stay symmetric. Every color is
    ''' held as text, and its encoding is whatever the writer stored.
    ''' </summary>
    Protected _PVColorFondoOscuro As String
    Protected _PVColorLetraFondoOscuro As String
    Protected _PVColorLetraFondoClaro As String
    Protected _PVColorBotonRegular As String
    Protected _PVColorBotonGrupo As String
    Protected _PVColorBotonMenu As String
    Protected _PVColorListaLineaPar As String
    Protected _PVColorOtrasFormas As String
    Protected _PrevColorFondoOscuro As String
    Protected _PrevColorLetraFondoOscuro As String
    Protected _PrevColorLetraFondoClaro As String
    Protected _PrevColorBotonRegular As String
    Protected _PrevColorBotonGrupo As String
    Protected _PrevColorBotonMenu As String
    Protected _PrevColorListaLineaPar As String
    Protected _PrevColorOtrasFormas As String
    Protected _Consulta_Existencia_Relacion As String
    Protected _Consulta_Existencia_Ubicacion As String
    ''' <summary>
    ''' From _Archivo to _Utiliza_Proxy sit a file text, the consultation and send URLs, a domain, a
    ''' user and password, and a proxy name, user and password. _Utiliza_Proxy is a String rather
    ''' than a Boolean, so callers must compare text instead of testing True or False.
    ''' </summary>
    Protected _Archivo As String
    Protected _Direccion_URL_Consulta As String
    Protected _Direccion_URL_Envio As String
    Protected _Dominio As String
    Protected _Nombre_Proxy As String
    Protected _Password As String
    Protected _Password_Proxy As String
    Protected _Tipo As String
    Protected _Usuario As String
    Protected _Usuario_Proxy As String
    Protected _Utiliza_Proxy As String
    ''' <summary>
    ''' Modifica_Orden is text, not a Boolean. CantidadDiasPrimeraCompra is an Integer that reads 0
    ''' when it was never set.
    ''' </summary>
    Protected _Modifica_Orden As String
    Protected _CantidadDiasPrimeraCompra As Integer
    ''' <summary>
    ''' Four Integer codes plus two free-text address fields. No property combines them, so
    ''' Direccion_Completa holds only what a caller stores, not a value built from the others.
    ''' </summary>
    Private _Provincia As Integer
    Private _Canton As Integer
    Private _Distrito As Integer
    Private _Barrio As Integer
    Private _Direccion As String
    Private _Entrada_Confirmacion_Electronica As Boolean
    ''' <summary>
    ''' In the _FE group, the version and approval number are strings. The approval date is a
    ''' DateTime that reads DateTime.MinValue until assigned, so test for that value rather than for
    ''' Nothing.
    ''' </summary>
    Private _Version_Comprobante_FE As String
    Private _Numero_Aprobacion_Comprobante_FE As String
    Private _Fecha_Aprobacion_Comprobante_FE As DateTime
    Private _Direccion_Completa As String
    ''' <summary>
    ''' MailPort is numeric, and MailRequiereSSL is a Boolean that is False by default, so an unset
    ''' record reads as not requiring SSL to any code that checks it.
    ''' </summary>
    Protected _MailDomain As String
    Protected _MailPassword As String
    Protected _MailPort As Integer
    Protected _MailRequiereSSL As Boolean
    Protected _MailServerAddress As String
    Protected _MailUsername As String
    ''' <summary>
    ''' The three SMS values are plain strings, stored and returned as given with no property logic.
    ''' </summary>
    Protected _SMSsid As String
    Protected _SMSToken As String
    Protected _SMSFrom As String
    ''' <summary>
    ''' _Habilitar_Lealtad_LD is a String, not a Boolean, so any enable check depends on the exact
    ''' text stored by the caller.
    ''' </summary>
    Protected _Url_Servicio_eCommerce As String
    Protected _SAPTipoBD As String
    Protected _Habilitar_Lealtad_LD As String
    Protected _Url_Servicio_PlanLealtad As String
    Protected _PlanLealtad_Empresa As String
    Protected _PlanLealtad_Usuario As String
    Protected _PlanLealtad_Password As String
    ''' <summary>
    ''' The PlanLealtad key is only held here. No code in this class encrypts or decrypts anything
    ''' with it.
    ''' </summary>
    Protected _PlanLealtad_Llave_Encriptacion As String
    ''' <summary>
    ''' Fact_Autonoma_Logo and Fact_Autonoma_Color are strings. The class does not load, check or
    ''' convert an image or a color from them.
    ''' </summary>
    Protected _Fact_Autonoma_Logo As String
    Protected _Fact_Autonoma_Color As String

#End Region


#Region "Propiedades"
    ''' <summary>
    ''' Empresa and Cadena are numeric ids paired with the names in Empresa_Nombre and
    ''' Cadena_Nombre. Setting an id does not change its name, or the reverse.
    ''' </summary>
    Public Property Empresa() As Integer
        Get
            Return _Empresa
        End Get
        Set(ByVal Value As Integer)
            _Empresa = Value
        End Set
    End Property
    Public Property Empresa_Nombre() As String
        Get
            Return _Empresa_Nombre
        End Get
        Set(ByVal Value As String)
            _Empresa_Nombre = Value
        End Set
    End Property
    Public Property Cadena() As Integer
        Get
            Return _Cadena
        End Get
        Set(ByVal Value As Integer)
            _Cadena = Value
        End Set
    End Property
    Public Property Cadena_Nombre() As String
        Get
            Return _Cadena_Nombre
        End Get
        Set(ByVal Value As String)
            _Cadena_Nombre = Value
        End Set
    End Property
    Public Property SAPCompany() As String
        Get
            Return _SAPCompany
        End Get
        Set(ByVal Value As String)
            _SAPCompany = Value
        End Set
    End Property
    Public Property SAPPassword() As String
        Get
            Return _SAPPassword
        End Get
        Set(ByVal Value As String)
            _SAPPassword = Value
        End Set
    End Property
    Public Property SAPServer() As String
        Get
            Return _SAPServer
        End Get
        Set(ByVal Value As String)
            _SAPServer = Value
        End Set
    End Property
    Public Property SAPUserName() As String
        Get
            Return _SAPUserName
        End Get
        Set(ByVal Value As String)
            _SAPUserName = Value
        End Set
    End Property
    Public Property ImpuestoExento() As String
        Get
            Return _ImpuestoExento
        End Get
        Set(ByVal Value As String)
            _ImpuestoExento = Value
        End Set
    End Property
    Public Property CentroCostoCero() As String
        Get
            Return _CentroCostoCero
        End Get
        Set(ByVal Value As String)
            _CentroCostoCero = Value
        End Set
    End Property
    ''' <summary>
    ''' IDCadena is a String that is independent of the Integer Cadena, so setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property IDCadena() As String
        Get
            Return _IDCadena
        End Get
        Set(ByVal Value As String)
            _IDCadena = Value
        End Set
    End Property
    Public Property Puerto() As String
        Get
            Return _Puerto
        End Get
        Set(ByVal Value As String)
            _Puerto = Value
        End Set
    End Property
    Public Property Esquema() As String
        Get
            Return _Esquema
        End Get
        Set(ByVal Value As String)
            _Esquema = Value
        End Set
    End Property
    ''' <summary>
    ''' Each PV color property reads and writes the field with the same suffix. The Prev properties
    ''' further down mirror them one to one.
    ''' </summary>
    Public Property PVColorFondoOscuro() As String
        Get
            Return _PVColorFondoOscuro
        End Get
        Set(ByVal Value As String)
            _PVColorFondoOscuro = Value
        End Set
    End Property
    Public Property PVColorBotonGrupo() As String
        Get
            Return _PVColorBotonGrupo
        End Get
        Set(ByVal Value As String)
            _PVColorBotonGrupo = Value
        End Set
    End Property
    Public Property PVColorBotonMenu() As String
        Get
            Return _PVColorBotonMenu
        End Get
        Set(ByVal Value As String)
            _PVColorBotonMenu = Value
        End Set
    End Property
    Public Property PVColorBotonRegular() As String
        Get
            Return _PVColorBotonRegular
        End Get
        Set(ByVal Value As String)
            _PVColorBotonRegular = Value
        End Set
    End Property
    Public Property PVColorLetraFondoClaro() As String
        Get
            Return _PVColorLetraFondoClaro
        End Get
        Set(ByVal Value As String)
            _PVColorLetraFondoClaro = Value
        End Set
    End Property
    Public Property PVColorLetraFondoOscuro() As String
        Get
            Return _PVColorLetraFondoOscuro
        End Get
        Set(ByVal Value As String)
            _PVColorLetraFondoOscuro = Value
        End Set
    End Property
    Public Property PVColorListaLineaPar() As String
        Get
            Return _PVColorListaLineaPar
        End Get
        Set(ByVal Value As String)
            _PVColorListaLineaPar = Value
        End Set
    End Property
    Public Property PVColorOtrasFormas() As String
        Get
            Return _PVColorOtrasFormas
        End Get
        Set(ByVal Value As String)
            _PVColorOtrasFormas = Value
        End Set
    End Property
    Public Property PrevColorFondoOscuro() As String
        Get
            Return _PrevColorFondoOscuro
        End Get
        Set(ByVal Value As String)
            _PrevColorFondoOscuro = Value
        End Set
    End Property
    Public Property PrevColorBotonGrupo() As String
        Get
            Return _PrevColorBotonGrupo
        End Get
        Set(ByVal Value As String)
            _PrevColorBotonGrupo = Value
        End Set
    End Property
    Public Property PrevColorBotonMenu() As String
        Get
            Return _PrevColorBotonMenu
        End Get
        Set(ByVal Value As String)
            _PrevColorBotonMenu = Value
        End Set
    End Property
    Public Property PrevColorBotonRegular() As String
        Get
            Return _PrevColorBotonRegular
        End Get
        Set(ByVal Value As String)
            _PrevColorBotonRegular = Value
        End Set
    End Property
    Public Property PrevColorLetraFondoClaro() As String
        Get
            Return _PrevColorLetraFondoClaro
        End Get
        Set(ByVal Value As String)
            _PrevColorLetraFondoClaro = Value
        End Set
    End Property
    Public Property PrevColorLetraFondoOscuro() As String
        Get
            Return _PrevColorLetraFondoOscuro
        End Get
        Set(ByVal Value As String)
            _PrevColorLetraFondoOscuro = Value
        End Set
    End Property
    Public Property PrevColorListaLineaPar() As String
        Get
            Return _PrevColorListaLineaPar
        End Get
        Set(ByVal Value As String)
            _PrevColorListaLineaPar = Value
        End Set
    End Property
    Public Property PrevColorOtrasFormas() As String
        Get
            Return _PrevColorOtrasFormas
        End Get
        Set(ByVal Value As String)
            _PrevColorOtrasFormas = Value
        End Set
    End Property
    Public Property Consulta_Existencia_Relacion() As String
        Get
            Return _Consulta_Existencia_Relacion
        End Get
        Set(ByVal Value As String)
            _Consulta_Existencia_Relacion = Value
        End Set
    End Property
    Public Property Consulta_Existencia_Ubicacion() As String
        Get
            Return _Consulta_Existencia_Ubicacion
        End Get
        Set(ByVal Value As String)
            _Consulta_Existencia_Ubicacion = Value
        End Set
    End Property
    Public Property Archivo() As String
        Get
            Return _Archivo
        End Get
        Set(ByVal Value As String)
            _Archivo = Value
        End Set
    End Property
    Public Property Direccion_URL_Consulta() As String
        Get
            Return _Direccion_URL_Consulta
        End Get
        Set(ByVal Value As String)
            _Direccion_URL_Consulta = Value
        End Set
    End Property
    Public Property Direccion_URL_Envio() As String
        Get
            Return _Direccion_URL_Envio
        End Get
        Set(ByVal Value As String)
            _Direccion_URL_Envio = Value
        End Set
    End Property
    Public Property Dominio() As String
        Get
            Return _Dominio
        End Get
        Set(ByVal Value As String)
            _Dominio = Value
        End Set
    End Property
    Public Property Nombre_Proxy() As String
        Get
            Return _Nombre_Proxy
        End Get
        Set(ByVal Value As String)
            _Nombre_Proxy = Value
        End Set
    End Property
    ''' <summary>
    ''' Password and Password_Proxy are returned exactly as stored, with no masking or conversion in
    ''' the getter or setter.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property
    Public Property Password_Proxy() As String
        Get
            Return _Password_Proxy
        End Get
        Set(ByVal Value As String)
            _Password_Proxy = Value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As String)
            _Tipo = Value
        End Set
    End Property
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As String)
            _Usuario = Value
        End Set
    End Property
    Public Property Usuario_Proxy() As String
        Get
            Return _Usuario_Proxy
        End Get
        Set(ByVal Value As String)
            _Usuario_Proxy = Value
        End Set
    End Property
    Public Property Utiliza_Proxy() As String
        Get
            Return _Utiliza_Proxy
        End Get
        Set(ByVal Value As String)
            _Utiliza_Proxy = Value
        End Set
    End Property
    Public Property Modifica_Orden() As String
        Get
            Return _Modifica_Orden
        End Get
        Set(ByVal Value As String)
            _Modifica_Orden = Value
        End Set
    End Property

    ''' <summary>
    ''' Like every Integer member here, this reads 0 rather than Nothing when unset, so a stored 0
    ''' cannot be told apart from a value that was never assigned.
    ''' </summary>
    Public Property CantidadDiasPrimeraCompra() As Integer
        Get
            Return _CantidadDiasPrimeraCompra
        End Get
        Set(ByVal Value As Integer)
            _CantidadDiasPrimeraCompra = Value
        End Set
    End Property
    Public Property Provincia() As Integer
        Get
            Return _Provincia
        End Get
        Set(ByVal Value As Integer)
            _Provincia = Value
        End Set
    End Property
    Public Property Canton() As Integer
        Get
            Return _Canton
        End Get
        Set(ByVal Value As Integer)
            _Canton = Value
        End Set
    End Property

    Public Property Distrito() As Integer
        Get
            Return _Distrito
        End Get
        Set(ByVal Value As Integer)
            _Distrito = Value
        End Set
    End Property

    Public Property Barrio() As Integer
        Get
            Return _Barrio
        End Get
        Set(ByVal Value As Integer)
            _Barrio = Value
        End Set
    End Property

    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal Value As String)
            _Direccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Direccion or the four codes above does not update this value, so assign it
    ''' separately whenever the parts change.
    ''' </summary>
    Public Property Direccion_Completa() As String
        Get
            Return _Direccion_Completa
        End Get
        Set(ByVal Value As String)
            _Direccion_Completa = Value
        End Set
    End Property

    Public Property Version_Comprobante_FE() As String
        Get
            Return _Version_Comprobante_FE
        End Get
        Set(ByVal Value As String)
            _Version_Comprobante_FE = Value
        End Set
    End Property

    Public Property Numero_Aprobacion_Comprobante_FE() As String
        Get
            Return _Numero_Aprobacion_Comprobante_FE
        End Get
        Set(ByVal Value As String)
            _Numero_Aprobacion_Comprobante_FE = Value
        End Set
    End Property

    Public Property Fecha_Aprobacion_Comprobante_FE() As DateTime
        Get
            Return _Fecha_Aprobacion_Comprobante_FE
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Aprobacion_Comprobante_FE = Value
        End Set
    End Property

    Public Property MailDomain() As String
        Get
            Return _MailDomain
        End Get
        Set(ByVal Value As String)
            _MailDomain = Value
        End Set
    End Property

    Public Property MailPassword() As String
        Get
            Return _MailPassword
        End Get
        Set(ByVal Value As String)
            _MailPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' No default port is applied, so a value of zero means the port was never assigned.
    ''' </summary>
    Public Property MailPort() As Integer
        Get
            Return _MailPort
        End Get
        Set(ByVal Value As Integer)
            _MailPort = Value
        End Set
    End Property

    Public Property MailRequiereSSL() As Boolean
        Get
            Return _MailRequiereSSL
        End Get
        Set(ByVal Value As Boolean)
            _MailRequiereSSL = Value
        End Set
    End Property

    Public Property MailServerAddress() As String
        Get
            Return _MailServerAddress
        End Get
        Set(ByVal Value As String)
            _MailServerAddress = Value
        End Set
    End Property

    Public Property MailUsername() As String
        Get
            Return _MailUsername
        End Get
        Set(ByVal Value As String)
            _MailUsername = Value
        End Set
    End Property

    Public Property SMSsid() As String
        Get
            Return _SMSsid
        End Get
        Set(ByVal Value As String)
            _SMSsid = Value
        End Set
    End Property

    Public Property SMSToken() As String
        Get
            Return _SMSToken
        End Get
        Set(ByVal Value As String)
            _SMSToken = Value
        End Set
    End Property

    Public Property SMSFrom() As String
        Get
            Return _SMSFrom
        End Get
        Set(ByVal Value As String)
            _SMSFrom = Value
        End Set
    End Property

    Public Property Habilitar_Lealtad_LD() As String
        Get
            Return _Habilitar_Lealtad_LD
        End Get
        Set(ByVal Value As String)
            _Habilitar_Lealtad_LD = Value
        End Set
    End Property

    Public Property Url_Servicio_PlanLealtad() As String
        Get
            Return _Url_Servicio_PlanLealtad
        End Get
        Set(ByVal Value As String)
            _Url_Servicio_PlanLealtad = Value
        End Set
    End Property

    Public Property Url_Servicio_eCommerce() As String
        Get
            Return _Url_Servicio_eCommerce
        End Get
        Set(ByVal Value As String)
            _Url_Servicio_eCommerce = Value
        End Set
    End Property

    Public Property SAPTipoBD() As String
        Get
            Return _SAPTipoBD
        End Get
        Set(ByVal Value As String)
            _SAPTipoBD = Value
        End Set
    End Property

    Public Property PlanLealtad_Empresa() As String
        Get
            Return _PlanLealtad_Empresa
        End Get
        Set(ByVal Value As String)
            _PlanLealtad_Empresa = Value
        End Set
    End Property

    Public Property PlanLealtad_Usuario() As String
        Get
            Return _PlanLealtad_Usuario
        End Get
        Set(ByVal Value As String)
            _PlanLealtad_Usuario = Value
        End Set
    End Property

    Public Property PlanLealtad_Password() As String
        Get
            Return _PlanLealtad_Password
        End Get
        Set(ByVal Value As String)
            _PlanLealtad_Password = Value
        End Set
    End Property

    Public Property PlanLealtad_Llave_Encriptacion() As String
        Get
            Return _PlanLealtad_Llave_Encriptacion
        End Get
        Set(ByVal Value As String)
            _PlanLealtad_Llave_Encriptacion = Value
        End Set
    End Property

    Public Property Fact_Autonoma_Logo() As String
        Get
            Return _Fact_Autonoma_Logo
        End Get
        Set(ByVal Value As String)
            _Fact_Autonoma_Logo = Value
        End Set
    End Property

    Public Property Fact_Autonoma_Color() As String
        Get
            Return _Fact_Autonoma_Color
        End Get
        Set(ByVal Value As String)
            _Fact_Autonoma_Color = Value
        End Set
    End Property

#End Region


End Class
End Namespace
