' Holds a large set of general configuration values as typed read-write properties: texts,
' integers, longs, doubles, booleans and one TTipoInterfaz. Each property is a plain getter and
' setter over a Protected field. Nothing here validates, converts, raises change events or relates
' one value to another, so whatever fills an instance must set every value it needs. Until a value
' is assigned it keeps the language default (Nothing for String, 0, 0.0 or False). The only
' exceptions are the four fields with initializers, which hold their stated values from
' construction on.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The class can be inherited and every field is Protected, so a derived class can assign the
''' fields directly without the setters. Because the setters only assign, both routes give the same
''' result.
''' </summary>
Public Class TRegParamGenerales

    ''' <summary>
    ''' These three values are Strings, not numbers, so any numeric meaning depends on how callers
    ''' parse them. Before assignment they are Nothing.
    ''' </summary>
    Protected _PosicionX As String
    Protected _PosicionY As String
    Protected _PosicionZ As String

    ''' <summary>
    ''' Four separate name texts. Setting one never changes another, and each stays Nothing until
    ''' assigned.
    ''' </summary>
    Protected _Nivel1_name As String
    Protected _Nivel2_name As String
    Protected _Nivel3_name As String
    Protected _Nivel4_name As String

    ''' <summary>
    ''' Five independent texts, exposed as Factura_Tipo1 to Factura_Tipo5.
    ''' </summary>
    Protected _Factura_Tipo1 As String
    Protected _Factura_Tipo2 As String
    Protected _Factura_Tipo3 As String
    Protected _Factura_Tipo4 As String
    Protected _Factura_Tipo5 As String

    ''' <summary>
    ''' Six independent name texts. The field names use lowercase "_name", and the property names
    ''' match them, since Visual Basic ignores case in identifiers.
    ''' </summary>
    Protected _Precio1_name As String
    Protected _Precio2_name As String
    Protected _Precio3_name As String
    Protected _Precio4_name As String
    Protected _Precio5_name As String
    Protected _Precio6_name As String

    ''' <summary>
    ''' Integer values, so any value set from a wider type must fit the Integer range at the
    ''' caller's conversion. Each reads 0 until assigned.
    ''' </summary>
    Protected _Tiempo_Despacho As Integer
    Protected _Tiempo_EnRuta As Integer
    Protected _Tiempo_Factura As Integer
    Protected _Tiempo_Refrescar_Monitoreo_CC As Integer
    Protected _Tiempo_Refrescar_Monitoreo_Suc As Integer

    ''' <summary>
    ''' Mail connection values kept as separate fields, with no check that they form a usable
    ''' combination. Unset, _MailPort reads 0 and _MailRequiereSSL reads False.
    ''' </summary>
    Protected _MailServerAddress As String
    Protected _MailUsername As String
    Protected _MailTo As String
    Protected _MailPassword As String
    Protected _MailDomain As String
    Protected _MailRequiereSSL As Boolean
    Protected _MailPort As Integer

    ''' <summary>
    ''' Two independent intervals. The three priority intervals further down are separate fields
    ''' again, and none of these five reads or changes the others.
    ''' </summary>
    Protected _Intervalo_Sinc_LocalToServer As Integer
    Protected _Intervalo_Sinc_ServerToLocal As Integer

    Protected _Dias_Bitacora_Ingreso_Validacion As Integer
    Protected _Pasar_Fact_Automaticamente As Boolean

    ''' <summary>
    ''' Three Long values. Nothing here keeps max at least med or med at least min, and the setters
    ''' accept any Long, including zero or a negative value.
    ''' </summary>
    Protected _WS_Timeout_max As Long
    Protected _WS_Timeout_med As Long
    Protected _WS_Timeout_min As Long

    ''' <summary>
    ''' Doubles, so fractions are kept. A value of 2.5 stays 2.5 here, whereas assigning 2.5 to one
    ''' of the Integer properties would round it to 2 under Visual Basic's banker's rounding.
    ''' </summary>
    Protected _Tiempo_Consulta_Articulos As Double
    Protected _Tiempo_Paso_Imagenes As Double
    Protected _Tiempo_Paso_Noticias As Double

    ''' <summary>
    ''' Servidor and BD come in four pairs, each held as two independent strings. Setting the server
    ''' of a pair leaves its database value untouched, and the reverse holds too.
    ''' </summary>
    Protected _Servidor_Catalogo As String
    Protected _BD_Catalogo As String

    Protected _Servidor_Contabilidad As String
    Protected _BD_Contabilidad As String

    Protected _Servidor_CXC As String
    Protected _BD_CXC As String

    Protected _Servidor_CXP As String
    Protected _BD_CXP As String

    ''' <summary>
    ''' A run of unrelated settings. The booleans read False and the integers 0 until assigned.
    ''' </summary>
    Protected _Mantenimientos_Basicos_FAS As Boolean
    Protected _Mantenimientos_Basicos_FAS_CXP As Boolean
    Protected _Maximo_Decimales_Articulo_Cantidad As Integer
    Protected _Prefijo_Codigo_Precio As String
    Protected _Cantidad_Decimal_Precio As Integer
    ''' <summary>
    ''' Start and length integers kept as two pairs. The setters do not check that a start or length
    ''' is non-negative, or that a pair fits any text. For example, a start of 3 and a length of 5
    ''' are stored exactly as given.
    ''' </summary>
    Protected _Etiqueta_Inicio_Codigo As Integer
    Protected _Etiqueta_Largo_Codigo As Integer
    Protected _Etiqueta_Inicio_Precio As Integer
    Protected _Etiqueta_Largo_Precio As Integer
    Protected _Mostrar_Saldos_Recibo As Boolean
    Protected _Aplicar_Documentos_Automaticamente As Boolean
    Protected _Afectar_Costo_Prov_Agencia As Boolean
    Protected _Etiqueta_Deposito As String
    Protected _Etiqueta_Descuento As String
    Protected _CompletarCodigoCliente As Boolean
    Protected _CompletarCodigoVendedor As Boolean
    Protected _CompletarCodigoProveedor As Boolean
    Protected _Llenar_Campo_Identificacion As Boolean

    Protected _LongitudMinimaComentarios As Integer

    Protected _InformacionJuridica_Sucursal As Boolean

    Protected _UtilizaInterfazDepositos As Boolean


    Protected _LlenaCampoIdentificacion As Boolean

    ''' <summary>
    ''' Two Doubles that both read 0.0 until assigned.
    ''' </summary>
    Protected _Latitud_Defecto As Double
    Protected _Longitud_Defecto As Double

    Protected _Tiempo_Consultar_Agente_Web As Integer
    Protected _Tiempo_Aplicar_Agente_Web As Integer

    Protected _Interfaz_Financiera As TTipoInterfaz

    Protected _DepositosNeteadosSAP As Boolean

    Protected _URL_SITE_DASHBOARD As String

    Protected _Identificacion_Tributaria As String


    Protected _Transmitir_CXC_Auto As Boolean
    Protected _Transmitir_CXP_Auto As Boolean
    Protected _Transmitir_Conta_Auto As Boolean
    Protected _Transmitir_Bancos_Auto As Boolean

    Protected _SubNivelesCategoria As Integer

    Protected _URL_SITE_DASHBOARD_TIENDA As String

    ''' <summary>
    ''' The initializer gives 120000 from construction. The getter returns that number until the
    ''' setter replaces it.
    ''' </summary>
    Protected _WS_Timeout_Desconexion As Long = 120000

    ''' <summary>
    ''' Explicitly False, which matches the Boolean default, so the initializer does not change the
    ''' starting value.
    ''' </summary>
    Protected _Activar_Bitacora_OnLine As Boolean = False

    ''' <summary>
    ''' Starts at 60000 through its initializer, separately from the three WS timeouts above, which
    ''' start at 0.
    ''' </summary>
    Protected _WS_Timeout_ImpulsoPV As Long = 60000


    ''' <summary>
    ''' Declared as Integer, not Boolean, and starts at 1. Any Integer can be stored, so values
    ''' other than 0 and 1 are possible.
    ''' </summary>
    Protected _VisualizaDashboard As Integer = 1


    ''' <summary>
    ''' The HealthCheck values are three independent fields: a flag, a text and an integer, with
    ''' defaults False, Nothing and 0.
    ''' </summary>
    Protected _HealthCheck_Activo As Boolean


    Protected _HealthCheck_URL_API As String

    Protected _HealthCheck_Consulta_API As Integer

    ''' <summary>
    ''' Three more sync intervals, distinct from _Intervalo_Sinc_ServerToLocal. The names differ
    ''' only by their suffix, which matters because Visual Basic ignores case.
    ''' </summary>
    Protected _Intervalo_Sinc_ServertoLocal_Prioridad_A As Integer
    Protected _Intervalo_Sinc_ServertoLocal_Prioridad_B As Integer
    Protected _Intervalo_Sinc_ServertoLocal_Prioridad_C As Integer
    ''' <summary>
    ''' Each property below returns or replaces its field with no side effect, so the order in which
    ''' values are set does not matter.
    ''' </summary>
    Public Property Intervalo_Sinc_ServertoLocal_Prioridad_A() As Integer
        Get
            Return _Intervalo_Sinc_ServertoLocal_Prioridad_A
        End Get
        Set(ByVal value As Integer)
            _Intervalo_Sinc_ServertoLocal_Prioridad_A = value
        End Set
    End Property

    Public Property Intervalo_Sinc_ServertoLocal_Prioridad_B() As Integer
        Get
            Return _Intervalo_Sinc_ServertoLocal_Prioridad_B
        End Get
        Set(ByVal value As Integer)
            _Intervalo_Sinc_ServertoLocal_Prioridad_B = value
        End Set
    End Property

    Public Property Intervalo_Sinc_ServertoLocal_Prioridad_C() As Integer
        Get
            Return _Intervalo_Sinc_ServertoLocal_Prioridad_C
        End Get
        Set(ByVal value As Integer)
            _Intervalo_Sinc_ServertoLocal_Prioridad_C = value
        End Set
    End Property


    ''' <summary>
    ''' Returns 1 on a new instance because of the field initializer, not 0 like the other Integer
    ''' properties.
    ''' </summary>
    Public Property VisualizaDashboard() As Integer
        Get
            Return _VisualizaDashboard
        End Get
        Set(ByVal value As Integer)
            _VisualizaDashboard = value
        End Set
    End Property
    Public Property Identificacion_Tributaria() As String
        Get
            Return _Identificacion_Tributaria
        End Get
        Set(ByVal value As String)
            _Identificacion_Tributaria = value
        End Set
    End Property

    Public Property PosicionX() As String
        Get
            Return _PosicionX
        End Get
        Set(ByVal value As String)
            _PosicionX = value
        End Set
    End Property

    Public Property PosicionY() As String
        Get
            Return _PosicionY
        End Get
        Set(ByVal value As String)
            _PosicionY = value
        End Set
    End Property

    Public Property PosicionZ() As String
        Get
            Return _PosicionZ
        End Get
        Set(ByVal value As String)
            _PosicionZ = value
        End Set
    End Property

    Public Property Nivel1_Name() As String
        Get
            Return _Nivel1_name
        End Get
        Set(ByVal value As String)
            _Nivel1_name = value
        End Set
    End Property

    Public Property Nivel2_Name() As String
        Get
            Return _Nivel2_name
        End Get
        Set(ByVal value As String)
            _Nivel2_name = value
        End Set
    End Property

    Public Property Nivel3_Name() As String
        Get
            Return _Nivel3_name
        End Get
        Set(ByVal value As String)
            _Nivel3_name = value
        End Set
    End Property

    Public Property Nivel4_Name() As String
        Get
            Return _Nivel4_name
        End Get
        Set(ByVal value As String)
            _Nivel4_name = value
        End Set
    End Property

    Public Property Factura_Tipo1() As String
        Get
            Return _Factura_Tipo1
        End Get
        Set(ByVal value As String)
            _Factura_Tipo1 = value
        End Set
    End Property

    Public Property Factura_Tipo2() As String
        Get
            Return _Factura_Tipo2
        End Get
        Set(ByVal value As String)
            _Factura_Tipo2 = value
        End Set
    End Property

    Public Property Factura_Tipo3() As String
        Get
            Return _Factura_Tipo3
        End Get
        Set(ByVal value As String)
            _Factura_Tipo3 = value
        End Set
    End Property

    Public Property Factura_Tipo4() As String
        Get
            Return _Factura_Tipo4
        End Get
        Set(ByVal value As String)
            _Factura_Tipo4 = value
        End Set
    End Property

    Public Property Factura_Tipo5() As String
        Get
            Return _Factura_Tipo5
        End Get
        Set(ByVal value As String)
            _Factura_Tipo5 = value
        End Set
    End Property

    Public Property Precio1_name() As String
        Get
            Return _Precio1_name
        End Get
        Set(ByVal value As String)
            _Precio1_name = value
        End Set
    End Property

    Public Property Precio2_name() As String
        Get
            Return _Precio2_name
        End Get
        Set(ByVal value As String)
            _Precio2_name = value
        End Set
    End Property

    Public Property Precio3_name() As String
        Get
            Return _Precio3_name
        End Get
        Set(ByVal value As String)
            _Precio3_name = value
        End Set
    End Property

    Public Property Precio4_name() As String
        Get
            Return _Precio4_name
        End Get
        Set(ByVal value As String)
            _Precio4_name = value
        End Set
    End Property

    Public Property Precio5_name() As String
        Get
            Return _Precio5_name
        End Get
        Set(ByVal value As String)
            _Precio5_name = value
        End Set
    End Property

    Public Property Precio6_name() As String
        Get
            Return _Precio6_name
        End Get
        Set(ByVal value As String)
            _Precio6_name = value
        End Set
    End Property

    Public Property Tiempo_Despacho() As Integer
        Get
            Return _Tiempo_Despacho
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Despacho = value
        End Set
    End Property

    Public Property Tiempo_EnRuta() As Integer
        Get
            Return _Tiempo_EnRuta
        End Get
        Set(ByVal value As Integer)
            _Tiempo_EnRuta = value
        End Set
    End Property

    Public Property Tiempo_Factura() As Integer
        Get
            Return _Tiempo_Factura
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Factura = value
        End Set
    End Property

    Public Property Tiempo_Refrescar_Monitoreo_CC() As Integer
        Get
            Return _Tiempo_Refrescar_Monitoreo_CC
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Refrescar_Monitoreo_CC = value
        End Set
    End Property

    Public Property Tiempo_Refrescar_Monitoreo_Suc() As Integer
        Get
            Return _Tiempo_Refrescar_Monitoreo_Suc
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Refrescar_Monitoreo_Suc = value
        End Set
    End Property


    Public Property MailServerAddress() As String
        Get
            Return _MailServerAddress
        End Get
        Set(ByVal value As String)
            _MailServerAddress = value
        End Set
    End Property
    Public Property MailUsername() As String
        Get
            Return _MailUsername
        End Get
        Set(ByVal value As String)
            _MailUsername = value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return _MailTo
        End Get
        Set(ByVal value As String)
            _MailTo = value
        End Set
    End Property

    Public Property MailPassword() As String
        Get
            Return _MailPassword
        End Get
        Set(ByVal value As String)
            _MailPassword = value
        End Set
    End Property

    Public Property MailDomain() As String
        Get
            Return _MailDomain
        End Get
        Set(ByVal value As String)
            _MailDomain = value
        End Set
    End Property

    Public Property MailRequiereSSL() As Boolean
        Get
            Return _MailRequiereSSL
        End Get
        Set(ByVal value As Boolean)
            _MailRequiereSSL = value
        End Set
    End Property

    Public Property MailPort() As Integer
        Get
            Return _MailPort
        End Get
        Set(ByVal value As Integer)
            _MailPort = value
        End Set
    End Property


    Public Property Intervalo_Sinc_LocalToServer() As Integer
        Get
            Return _Intervalo_Sinc_LocalToServer
        End Get
        Set(ByVal value As Integer)
            _Intervalo_Sinc_LocalToServer = value
        End Set
    End Property

    Public Property Intervalo_Sinc_ServerToLocal() As Integer
        Get
            Return _Intervalo_Sinc_ServerToLocal
        End Get
        Set(ByVal value As Integer)
            _Intervalo_Sinc_ServerToLocal = value
        End Set
    End Property


    ''' <summary>
    ''' The parameter is written as Value with a capital letter. In Visual Basic it is the same
    ''' identifier as value.
    ''' </summary>
    Public Property Dias_Bitacora_Ingreso_Validacion() As Integer
        Get
            Return _Dias_Bitacora_Ingreso_Validacion
        End Get
        Set(ByVal Value As Integer)
            _Dias_Bitacora_Ingreso_Validacion = Value
        End Set
    End Property


    Public Property Pasar_Fact_Automaticamente() As Boolean
        Get
            Return _Pasar_Fact_Automaticamente
        End Get
        Set(ByVal value As Boolean)
            _Pasar_Fact_Automaticamente = value
        End Set
    End Property


    Public Property WS_Timeout_max() As Long
        Get
            Return _WS_Timeout_max
        End Get
        Set(ByVal Value As Long)
            _WS_Timeout_max = Value
        End Set
    End Property

    Public Property WS_Timeout_med() As Long
        Get
            Return _WS_Timeout_med
        End Get
        Set(ByVal Value As Long)
            _WS_Timeout_med = Value
        End Set
    End Property

    Public Property WS_Timeout_min() As Long
        Get
            Return _WS_Timeout_min
        End Get
        Set(ByVal Value As Long)
            _WS_Timeout_min = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name is shorter than its field, _Tiempo_Consulta_Articulos. Renaming either one
    ''' does not rename the other.
    ''' </summary>
    Public Property Tiempo_Consulta_Art() As Double
        Get
            Return _Tiempo_Consulta_Articulos
        End Get
        Set(ByVal Value As Double)
            _Tiempo_Consulta_Articulos = Value
        End Set
    End Property


    ''' <summary>
    ''' Double, like Tiempo_Consulta_Art, so fractional values pass through unchanged.
    ''' </summary>
    Public Property Tiempo_Paso_Imagenes() As Double
        Get
            Return _Tiempo_Paso_Imagenes
        End Get
        Set(ByVal Value As Double)
            _Tiempo_Paso_Imagenes = Value
        End Set
    End Property

    Public Property Tiempo_Paso_Noticias() As Double
        Get
            Return _Tiempo_Paso_Noticias
        End Get
        Set(ByVal Value As Double)
            _Tiempo_Paso_Noticias = Value
        End Set
    End Property


    Public Property Servidor_Catalogo() As String
        Get
            Return _Servidor_Catalogo
        End Get
        Set(ByVal Value As String)
            _Servidor_Catalogo = Value
        End Set
    End Property

    Public Property BD_Catalogo() As String
        Get
            Return _BD_Catalogo
        End Get
        Set(ByVal Value As String)
            _BD_Catalogo = Value
        End Set
    End Property


    Public Property Servidor_Contabilidad() As String
        Get
            Return _Servidor_Contabilidad
        End Get
        Set(ByVal Value As String)
            _Servidor_Contabilidad = Value
        End Set
    End Property

    Public Property BD_Contabilidad() As String
        Get
            Return _BD_Contabilidad
        End Get
        Set(ByVal Value As String)
            _BD_Contabilidad = Value
        End Set
    End Property


    Public Property Servidor_CXC() As String
        Get
            Return _Servidor_CXC
        End Get
        Set(ByVal Value As String)
            _Servidor_CXC = Value
        End Set
    End Property

    Public Property BD_CXC() As String
        Get
            Return _BD_CXC
        End Get
        Set(ByVal Value As String)
            _BD_CXC = Value
        End Set
    End Property


    Public Property Servidor_CXP() As String
        Get
            Return _Servidor_CXP
        End Get
        Set(ByVal Value As String)
            _Servidor_CXP = Value
        End Set
    End Property

    Public Property BD_CXP() As String
        Get
            Return _BD_CXP
        End Get
        Set(ByVal Value As String)
            _BD_CXP = Value
        End Set
    End Property

    Public Property Mantenimientos_Basicos_FAS() As Boolean
        Get
            Return _Mantenimientos_Basicos_FAS
        End Get
        Set(ByVal Value As Boolean)
            _Mantenimientos_Basicos_FAS = Value
        End Set
    End Property

    Public Property Mantenimientos_Basicos_FAS_CXP() As Boolean
        Get
            Return _Mantenimientos_Basicos_FAS_CXP
        End Get
        Set(ByVal Value As Boolean)
            _Mantenimientos_Basicos_FAS_CXP = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer with no bounds, so a negative count of decimals is stored as given.
    ''' </summary>
    Public Property Maximo_Decimales_Articulo_Cantidad() As Integer
        Get
            Return _Maximo_Decimales_Articulo_Cantidad
        End Get
        Set(ByVal Value As Integer)
            _Maximo_Decimales_Articulo_Cantidad = Value
        End Set
    End Property

    Public Property Prefijo_Codigo_Precio() As String
        Get
            Return _Prefijo_Codigo_Precio
        End Get
        Set(ByVal Value As String)
            _Prefijo_Codigo_Precio = Value
        End Set
    End Property


    Public Property Etiqueta_Inicio_Codigo() As Integer
        Get
            Return _Etiqueta_Inicio_Codigo
        End Get
        Set(ByVal Value As Integer)
            _Etiqueta_Inicio_Codigo = Value
        End Set
    End Property

    Public Property Etiqueta_Largo_Codigo() As Integer
        Get
            Return _Etiqueta_Largo_Codigo
        End Get
        Set(ByVal Value As Integer)
            _Etiqueta_Largo_Codigo = Value
        End Set
    End Property

    Public Property Etiqueta_Inicio_Precio() As Integer
        Get
            Return _Etiqueta_Inicio_Precio
        End Get
        Set(ByVal Value As Integer)
            _Etiqueta_Inicio_Precio = Value
        End Set
    End Property

    Public Property Etiqueta_Largo_Precio() As Integer
        Get
            Return _Etiqueta_Largo_Precio
        End Get
        Set(ByVal Value As Integer)
            _Etiqueta_Largo_Precio = Value
        End Set
    End Property

    Public Property Cantidad_Decimal_Precio() As Integer
        Get
            Return _Cantidad_Decimal_Precio
        End Get
        Set(ByVal Value As Integer)
            _Cantidad_Decimal_Precio = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name is singular (Saldo), while the field is plural (_Mostrar_Saldos_Recibo).
    ''' Searching for one spelling will miss the other.
    ''' </summary>
    Public Property Mostrar_Saldo_Recibo() As Boolean
        Get
            Return _Mostrar_Saldos_Recibo
        End Get
        Set(ByVal Value As Boolean)
            _Mostrar_Saldos_Recibo = Value
        End Set
    End Property

    Public Property Aplicar_Documentos_Automaticamente() As Boolean
        Get
            Return _Aplicar_Documentos_Automaticamente
        End Get
        Set(ByVal Value As Boolean)
            _Aplicar_Documentos_Automaticamente = Value
        End Set
    End Property

    Public Property Afectar_Costo_Prov_Agencia() As Boolean
        Get
            Return _Afectar_Costo_Prov_Agencia
        End Get
        Set(ByVal Value As Boolean)
            _Afectar_Costo_Prov_Agencia = Value
        End Set
    End Property
    Public Property Etiqueta_Deposito() As String
        Get
            Return _Etiqueta_Deposito
        End Get
        Set(ByVal Value As String)
            _Etiqueta_Deposito = Value
        End Set
    End Property
    Public Property Etiqueta_Descuento() As String
        Get
            Return _Etiqueta_Descuento
        End Get
        Set(ByVal Value As String)
            _Etiqueta_Descuento = Value
        End Set
    End Property

    ''' <summary>
    ''' The three Completar_ properties are backed by fields named _CompletarCodigo plus a suffix,
    ''' not by fields that match the property names.
    ''' </summary>
    Public Property Completar_Cliente() As Boolean
        Get
            Return _CompletarCodigoCliente
        End Get
        Set(ByVal Value As Boolean)
            _CompletarCodigoCliente = Value
        End Set
    End Property

    Public Property Completar_Vendedor() As Boolean
        Get
            Return _CompletarCodigoVendedor
        End Get
        Set(ByVal Value As Boolean)
            _CompletarCodigoVendedor = Value
        End Set
    End Property

    Public Property Completar_Proveedor() As Boolean
        Get
            Return _CompletarCodigoProveedor
        End Get
        Set(ByVal Value As Boolean)
            _CompletarCodigoProveedor = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _Llenar_Campo_Identificacion. The similarly named _LlenaCampoIdentificacion is a
    ''' separate field that this property never reads or writes.
    ''' </summary>
    Public Property Llenar_Campo_Identificacion() As Boolean
        Get
            Return _Llenar_Campo_Identificacion
        End Get
        Set(ByVal Value As Boolean)
            _Llenar_Campo_Identificacion = Value
        End Set
    End Property
    ''' <summary>
    ''' Backed by _UtilizaInterfazDepositos, without the underscore that the property name has after
    ''' Utiliza.
    ''' </summary>
    Public Property Utiliza_InterfazDepositos() As Boolean
        Get
            Return _UtilizaInterfazDepositos
        End Get
        Set(ByVal Value As Boolean)
            _UtilizaInterfazDepositos = Value
        End Set
    End Property


    Public Property LongitudMinimaComentarios() As Integer
        Get
            Return _LongitudMinimaComentarios
        End Get
        Set(ByVal Value As Integer)
            _LongitudMinimaComentarios = Value
        End Set
    End Property


    ''' <summary>
    ''' Backed by _InformacionJuridica_Sucursal. The property drops the underscore that the field
    ''' keeps.
    ''' </summary>
    Public Property InformacionJuridicaSucursal() As Boolean
        Get
            Return _InformacionJuridica_Sucursal
        End Get
        Set(ByVal Value As Boolean)
            _InformacionJuridica_Sucursal = Value
        End Set
    End Property


    Public Property Latitud_Defecto() As Double
        Get
            Return _Latitud_Defecto
        End Get
        Set(ByVal Value As Double)
            _Latitud_Defecto = Value
        End Set
    End Property

    Public Property Longitud_Defecto() As Double
        Get
            Return _Longitud_Defecto
        End Get
        Set(ByVal Value As Double)
            _Longitud_Defecto = Value
        End Set
    End Property

    Public Property Tiempo_Consultar_Agente_Web As Integer
        Get
            Return _Tiempo_Consultar_Agente_Web
        End Get
        Set(ByVal Value As Integer)
            _Tiempo_Consultar_Agente_Web = Value
        End Set
    End Property

    Public Property Tiempo_Aplicar_Agente_Web As Integer
        Get
            Return _Tiempo_Aplicar_Agente_Web
        End Get
        Set(ByVal Value As Integer)
            _Tiempo_Aplicar_Agente_Web = Value
        End Set
    End Property


    ''' <summary>
    ''' The value is stored and returned unchanged, and the initial value is the default of
    ''' TTipoInterfaz.
    ''' </summary>
    Public Property Interfaz_Financiera As TTipoInterfaz
        Get
            Return _Interfaz_Financiera
        End Get
        Set(value As TTipoInterfaz)
            _Interfaz_Financiera = value
        End Set
    End Property

    Public Property DepositosNeteadosSAP As Boolean
        Get
            Return _DepositosNeteadosSAP
        End Get
        Set(value As Boolean)
            _DepositosNeteadosSAP = value
        End Set
    End Property


    Public Property URL_SITE_DASHBOARD As String
        Get
            Return _URL_SITE_DASHBOARD
        End Get
        Set(value As String)
            _URL_SITE_DASHBOARD = value
        End Set
    End Property

    Public Property Transmitir_CXC_Auto As Boolean
        Get
            Return _Transmitir_CXC_Auto
        End Get
        Set(value As Boolean)
            _Transmitir_CXC_Auto = value
        End Set
    End Property

    Public Property Transmitir_CXP_Auto As Boolean
        Get
            Return _Transmitir_CXP_Auto
        End Get
        Set(value As Boolean)
            _Transmitir_CXP_Auto = value
        End Set
    End Property
    Public Property Transmitir_Conta_Auto As Boolean
        Get
            Return _Transmitir_Conta_Auto
        End Get
        Set(value As Boolean)
            _Transmitir_Conta_Auto = value
        End Set
    End Property
    Public Property Transmitir_Bancos_Auto As Boolean
        Get
            Return _Transmitir_Bancos_Auto
        End Get
        Set(value As Boolean)
            _Transmitir_Bancos_Auto = value
        End Set
    End Property

    Public Property SubNivelesCategoria As Integer
        Get
            Return _SubNivelesCategoria
        End Get
        Set(value As Integer)
            _SubNivelesCategoria = value
        End Set
    End Property
    Public Property URL_SITE_DASHBOARD_TIENDA As String
        Get
            Return _URL_SITE_DASHBOARD_TIENDA
        End Get
        Set(value As String)
            _URL_SITE_DASHBOARD_TIENDA = value
        End Set
    End Property

    Public Property Activar_Bitacora_OnLine As Boolean
        Get
            Return _Activar_Bitacora_OnLine
        End Get
        Set(value As Boolean)
            _Activar_Bitacora_OnLine = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the initializer value 60000 until assigned.
    ''' </summary>
    Public Property WS_Timeout_ImpulsoPV As Long
        Get
            Return _WS_Timeout_ImpulsoPV
        End Get
        Set(value As Long)
            _WS_Timeout_ImpulsoPV = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the initializer value 120000 until assigned. It is independent of WS_Timeout_max,
    ''' WS_Timeout_med and WS_Timeout_min.
    ''' </summary>
    Public Property WS_Timeout_Desconexion As Long
        Get
            Return _WS_Timeout_Desconexion
        End Get
        Set(value As Long)
            _WS_Timeout_Desconexion = value
        End Set
    End Property

    Public Property HealthCheck_Activo As Boolean
        Get
            Return _HealthCheck_Activo
        End Get
        Set(value As Boolean)
            _HealthCheck_Activo = value
        End Set
    End Property


    Public Property HealthCheck_URL_API As String
        Get
            Return _HealthCheck_URL_API
        End Get
        Set(value As String)
            _HealthCheck_URL_API = value
        End Set
    End Property

    Public Property HealthCheck_Consulta_API As Integer
        Get
            Return _HealthCheck_Consulta_API
        End Get
        Set(value As Integer)
            _HealthCheck_Consulta_API = value
        End Set
    End Property

    ''' <summary>
    ''' These three fields are declared next to their properties but follow the same rule:
    ''' Protected, and Nothing until assigned.
    ''' </summary>
    Protected _Url_Api_Padron As String
    Public Property Url_Api_Padron() As String
        Get
            Return _Url_Api_Padron
        End Get
        Set(ByVal Value As String)
            _Url_Api_Padron = Value
        End Set
    End Property

    Protected _Cliente_Padron As String
    Public Property Cliente_Padron() As String
        Get
            Return _Cliente_Padron
        End Get
        Set(ByVal Value As String)
            _Cliente_Padron = Value
        End Set
    End Property

    Protected _Etq_FP_Otra As String
    Public Property Etq_FP_Otra() As String
        Get
            Return _Etq_FP_Otra
        End Get
        Set(ByVal Value As String)
            _Etq_FP_Otra = Value
        End Set
    End Property


    ''' <summary>
    ''' The body is empty, but the four field initializers still run as part of construction. A new
    ''' instance therefore starts with those four values and language defaults everywhere else.
    ''' </summary>
    Public Sub New()


    End Sub

End Class
End Namespace
