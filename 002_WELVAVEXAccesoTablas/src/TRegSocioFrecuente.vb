' Four plain data records live here, each a set of backing fields behind public properties that
' store and return values unchanged, and no method reads one field to compute another.
' TRegParamGeneralesPL keeps its values in Protected fields and has no reset method.
' TRegSocioFrecuente keeps Private fields and resets itself in its constructor through Initialize.
' TRegSocioFrecuenteFavoritos and TRegSocioFrecuentePasswordHistorico also have an Initialize
' method but no constructor, so their defaults apply only after a caller invokes it. No class here
' calls another, so the only order that matters is calling Initialize on those two records before
' relying on their reset values.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Company-wide settings record. It has no constructor and no Initialize, so a fresh instance has
''' Nothing in every string, 0 in every number and False in every flag until a caller fills the
''' properties.
''' </summary>
Public Class TRegParamGeneralesPL

    ''' <summary>
    ''' Fields are Protected, so a derived class can write them directly and bypass the property
    ''' setters.
    ''' </summary>
    Protected _Ayuda_Mensaje As String
    ''' <summary>
    ''' Each Protected field in this class has exactly one public property with the same name minus
    ''' the leading underscore. A derived class and an outside caller therefore reach the same
    ''' storage by two routes, and a write through either is visible through the other at once.
    ''' </summary>
    Protected _ComoFunciona_Mensaje As String
    ''' <summary>
    ''' No Initialize exists here to turn Nothing into "", so an unassigned text field and one set
    ''' to Nothing read the same, while one set to "" reads differently.
    ''' </summary>
    Protected _Contacteno_Siglas As String
    Protected _Contacteno_Soporte_Contacto As String
    Protected _Contacteno_Sujeto_Mensaje As String
    ''' <summary>
    ''' The two Correo_Ref fields and ReincioClave_Correo are separate strings. Assigning one never
    ''' copies into the others, so each must be set on its own when the record is filled.
    ''' </summary>
    Protected _Cambio_Clave_Correo_Ref As String
    Protected _Soporte_Correo_Ref As String
    ''' <summary>
    ''' The three image fields hold text only, and the class never checks that a value is non-empty
    ''' or refers to anything.
    ''' </summary>
    Protected _Ayuda_Imagen As String
    Protected _ComoFunciona_Imagen As String
    Protected _PoliticaPrivacidad_Imagen As String
    ''' <summary>
    ''' Default map position as Doubles. Both read 0.0 if never assigned.
    ''' </summary>
    Protected _Latitud_Defecto As Double
    ''' <summary>
    ''' Neither coordinate setter checks range, so latitude 95.0, longitude -400.0 or Double.NaN are
    ''' stored as given. A record that was never filled reads 0.0, 0.0, which is itself a valid
    ''' coordinate pair, so the value alone cannot show whether the fields were filled.
    ''' </summary>
    Protected _Longitud_Defecto As Double
    ''' <summary>
    ''' None of the mail setters checks its value. MailPort stays 0 and MailServerAddress stays
    ''' Nothing unless a caller assigns them.
    ''' </summary>
    Protected _MailDomain As String
    ''' <summary>
    ''' MailPassword, MailUsername and MailDomain are three independent strings. Setting
    ''' MailUsername does not derive or clear the domain, so a caller that needs both must assign
    ''' both.
    ''' </summary>
    Protected _MailPassword As String
    Protected _MailPort As Integer
    ''' <summary>
    ''' Being a Boolean, MailRequiereSSL has no third value for "unknown". A record that was never
    ''' filled reports False here, the same as one explicitly set to not require SSL.
    ''' </summary>
    Protected _MailRequiereSSL As Boolean
    Protected _MailServerAddress As String
    Protected _MailUsername As String
    Protected _MailTo As String
    Protected _ReincioClave_Correo As String
    Protected _ReincioClave_Sujeto_Mensaje As String
    Protected _TerminosYCondiciones_Mensaje As String
    ''' <summary>
    ''' The five title fields are numbered 1 to 5 but kept as separate fields. The class has no
    ''' array or indexer, so a caller that walks over them must name each property in turn.
    ''' </summary>
    Protected _SocioFrecuente_TituloFiltro1 As String
    Protected _SocioFrecuente_TituloFiltro2 As String
    Protected _SocioFrecuente_TituloFiltro3 As String
    Protected _SocioFrecuente_TituloFiltro4 As String
    Protected _SocioFrecuente_TituloFiltro5 As String
    ''' <summary>
    ''' Sucursal, Cliente and Bodega are Integers with no check, so the 0 of a new instance is the
    ''' same value a caller would get by assigning 0 on purpose.
    ''' </summary>
    Protected _ConsultaArticulo_Sucursal As Integer
    Protected _ConsultaArticulo_Cliente As Integer
    Protected _ConsultaArticulo_Bodega As Integer
    ''' <summary>
    ''' The Formato_ strings are kept as raw text. This class never applies, parses or validates
    ''' them, so an invalid pattern is stored here without any error.
    ''' </summary>
    Protected _Formato_Moneda As String
    Protected _Formato_Cantidad As String
    Protected _Formato_Fecha As String
    Protected _Formato_Hora As String
    Protected _Formato_Porcentaje As String
    Protected _Fiscal_Nombre_Etiqueta As String
    Protected _Formato_Direccion As String
    Protected _Formato_Telefono As String
    Protected _Formato_Codigo_Postal As String
    ''' <summary>
    ''' Limits and counters are plain Integers with no range check, so the setters accept zero and
    ''' negative values.
    ''' </summary>
    Protected _Historial_Maximo_Registro As Integer
    ''' <summary>
    ''' Historial_Maximo_Registro and Historial_Maximo_Dia are separate limits. Nothing here
    ''' compares them or checks one against the other.
    ''' </summary>
    Protected _Historial_Maximo_Dia As Integer
    Protected _Casa_Nombre_Etiqueta As String
    Protected _Tiempo_Aire_Sucursal As Integer
    Protected _Tiempo_Aire_Caja As Integer
    Protected _Tiempo_Aire_Documento As Integer
    Protected _Tiempo_Aire_Autorizador As Integer
    ''' <summary>
    ''' The three Ganar_Punto integers are independent. For example, Ganar_Punto_Maximo_Dia = 3 with
    ''' Ganar_Punto_Intervalo_Hora = 0 is accepted as is.
    ''' </summary>
    Protected _Ganar_Punto_Tiempo_Escaneo As Integer
    Protected _Ganar_Punto_Maximo_Dia As Integer
    Protected _Ganar_Punto_Intervalo_Hora As Integer
    ''' <summary>
    ''' Feature switches. Each reads False on a new instance, so a feature appears off until the
    ''' record is loaded.
    ''' </summary>
    Protected _GiftCard_Activo As Boolean
    ''' <summary>
    ''' Cupon_Activo and Cupones_Socio_Activo are distinct fields, so switching one on leaves the
    ''' other False.
    ''' </summary>
    Protected _Cupon_Activo As Boolean
    Protected _Ofertas_Activo As Boolean
    Protected _Cupones_Socio_Activo As Boolean
    ''' <summary>
    ''' Tiempo_Aire_Activo is a single flag, separate from the seven Integer fields whose names also
    ''' contain Tiempo_Aire. Setting it to False does not clear them.
    ''' </summary>
    Protected _Tiempo_Aire_Activo As Boolean
    Protected _Venta_Servicios_Activo As Boolean
    Protected _Servicio_Domicilio_Activo As Boolean
    ''' <summary>
    ''' These three fields repeat the words of _Tiempo_Aire_Autorizador, _Tiempo_Aire_Sucursal and
    ''' _Tiempo_Aire_Caja in the other order, but they are separate storage with separate
    ''' properties. Assigning Tiempo_Aire_Caja = 5 leaves Caja_Tiempo_Aire at its old value, so a
    ''' change must name the exact property.
    ''' </summary>
    Protected _Autorizador_Tiempo_Aire As Integer
    Protected _Sucursal_Tiempo_Aire As Integer
    Protected _Caja_Tiempo_Aire As Integer
    ''' <summary>
    ''' Monedero_Nombre is text and Monedero_Maximo_Tarjeta is an Integer limit with no check, so 0
    ''' or -1 is stored as given.
    ''' </summary>
    Protected _Monedero_Nombre As String
    Protected _Monedero_Maximo_Tarjeta As Integer
    ''' <summary>
    ''' Until the record is loaded, all three Articulo_Muestra flags read False.
    ''' </summary>
    Protected _Articulo_Muestra_Codigo As Boolean
    Protected _Articulo_Muestra_Existencia As Boolean
    Protected _Articulo_Muestra_Precio As Boolean
    ''' <summary>
    ''' Acumula_ and Descuenta_Precio_Articulo_Impuesto are independent flags. Both can be True at
    ''' once, and nothing here makes them exclude each other.
    ''' </summary>
    Protected _Acumula_Precio_Articulo_Impuesto As Boolean
    Protected _Descuenta_Precio_Articulo_Impuesto As Boolean
    ''' <summary>
    ''' Transacciones_X_Cliente and Sucursal_Express are Integers that read 0 on a new instance and
    ''' take any value, including negatives.
    ''' </summary>
    Protected _Transacciones_X_Cliente As Integer
    Protected _Sucursal_Express As Integer
    Protected _Genera_Qr As Boolean

#Region "Accessors"

    ''' <summary>
    ''' Every accessor in this region is a plain pass-through, with no trimming, no defaulting and
    ''' no Nothing check.
    ''' </summary>
    Public Property MailServerAddress() As String
        Get
            ' The getter hands back the same string reference that was last assigned, and Nothing
            ' comes back as Nothing.
            Return Me._MailServerAddress
        End Get
        Set(ByVal Value As String)
            Me._MailServerAddress = Value
        End Set
    End Property
    Public Property MailUsername() As String
        Get
            Return Me._MailUsername
        End Get
        Set(ByVal Value As String)
            Me._MailUsername = Value
        End Set
    End Property
    Public Property MailTo() As String
        Get
            Return Me._MailTo
        End Get
        Set(ByVal Value As String)
            Me._MailTo = Value
        End Set
    End Property
    Public Property MailPassword() As String
        Get
            Return Me._MailPassword
        End Get
        Set(ByVal Value As String)
            Me._MailPassword = Value
        End Set
    End Property
    Public Property MailDomain() As String
        Get
            Return Me._MailDomain
        End Get
        Set(ByVal Value As String)
            Me._MailDomain = Value
        End Set
    End Property
    Public Property MailRequiereSSL() As Boolean
        Get
            Return Me._MailRequiereSSL
        End Get
        Set(ByVal Value As Boolean)
            Me._MailRequiereSSL = Value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted, including negatives and values above 65535, and it is stored
    ''' without narrowing.
    ''' </summary>
    Public Property MailPort() As Integer
        Get
            Return Me._MailPort
        End Get
        Set(ByVal Value As Integer)
            Me._MailPort = Value
        End Set
    End Property
    ''' <summary>
    ''' The Double is stored and returned exactly as assigned, with no rounding, so the value read
    ''' back equals the value set.
    ''' </summary>
    Public Property Latitud_Defecto() As Double
        Get
            Return Me._Latitud_Defecto
        End Get
        Set(ByVal Value As Double)
            Me._Latitud_Defecto = Value
        End Set
    End Property
    Public Property Longitud_Defecto() As Double
        Get
            Return Me._Longitud_Defecto
        End Get
        Set(ByVal Value As Double)
            Me._Longitud_Defecto = Value
        End Set
    End Property
    Public Property Contacteno_Soporte_Contacto() As String
        Get
            Return Me._Contacteno_Soporte_Contacto
        End Get
        Set(ByVal Value As String)
            Me._Contacteno_Soporte_Contacto = Value
        End Set
    End Property

    Public Property Contacteno_Siglas() As String
        Get
            Return Me._Contacteno_Siglas
        End Get
        Set(ByVal Value As String)
            Me._Contacteno_Siglas = Value
        End Set
    End Property
    Public Property Contacteno_Sujeto_Mensaje() As String
        Get
            Return Me._Contacteno_Sujeto_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._Contacteno_Sujeto_Mensaje = Value
        End Set
    End Property
    Public Property ReincioClave_Correo() As String
        Get
            Return Me._ReincioClave_Correo
        End Get
        Set(ByVal Value As String)
            Me._ReincioClave_Correo = Value
        End Set
    End Property
    Public Property ReincioClave_Sujeto_Mensaje() As String
        Get
            Return Me._ReincioClave_Sujeto_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._ReincioClave_Sujeto_Mensaje = Value
        End Set
    End Property
    Public Property ComoFunciona_Mensaje() As String
        Get
            Return Me._ComoFunciona_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._ComoFunciona_Mensaje = Value
        End Set
    End Property
    Public Property TerminosYCondiciones_Mensaje() As String
        Get
            Return Me._TerminosYCondiciones_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._TerminosYCondiciones_Mensaje = Value
        End Set
    End Property
    Public Property Ayuda_Mensaje() As String
        Get
            Return Me._Ayuda_Mensaje
        End Get
        Set(ByVal Value As String)
            Me._Ayuda_Mensaje = Value
        End Set
    End Property
    Public Property Soporte_Correo_Ref() As String
        Get
            Return Me._Soporte_Correo_Ref
        End Get
        Set(ByVal Value As String)
            Me._Soporte_Correo_Ref = Value
        End Set
    End Property
    Public Property Cambio_Clave_Correo_Ref() As String
        Get
            Return Me._Cambio_Clave_Correo_Ref
        End Get
        Set(ByVal Value As String)
            Me._Cambio_Clave_Correo_Ref = Value
        End Set
    End Property
    Public Property PoliticaPrivacidad_Imagen() As String
        Get
            Return Me._PoliticaPrivacidad_Imagen
        End Get
        Set(ByVal Value As String)
            Me._PoliticaPrivacidad_Imagen = Value
        End Set
    End Property
    Public Property Ayuda_Imagen() As String
        Get
            Return Me._Ayuda_Imagen
        End Get
        Set(ByVal Value As String)
            Me._Ayuda_Imagen = Value
        End Set
    End Property
    Public Property ComoFunciona_Imagen() As String
        Get
            Return Me._ComoFunciona_Imagen
        End Get
        Set(ByVal Value As String)
            Me._ComoFunciona_Imagen = Value
        End Set
    End Property
    ''' <summary>
    ''' An empty pattern is kept as empty and is not replaced by any default.
    ''' </summary>
    Public Property Formato_Fecha() As String
        Get
            Return Me._Formato_Fecha
        End Get
        Set(ByVal Value As String)
            Me._Formato_Fecha = Value
        End Set
    End Property
    Public Property Formato_Moneda() As String
        Get
            Return Me._Formato_Moneda
        End Get
        Set(ByVal Value As String)
            Me._Formato_Moneda = Value
        End Set
    End Property
    Public Property Formato_Cantidad() As String
        Get
            Return Me._Formato_Cantidad
        End Get
        Set(ByVal Value As String)
            Me._Formato_Cantidad = Value
        End Set
    End Property
    Public Property Formato_Hora() As String
        Get
            Return Me._Formato_Hora
        End Get
        Set(ByVal Value As String)
            Me._Formato_Hora = Value
        End Set
    End Property

    Public Property Formato_Porcentaje() As String
        Get
            Return Me._Formato_Porcentaje
        End Get
        Set(ByVal Value As String)
            Me._Formato_Porcentaje = Value
        End Set
    End Property
    Public Property SocioFrecuente_TituloFiltro1() As String
        Get
            Return Me._SocioFrecuente_TituloFiltro1
        End Get
        Set(ByVal Value As String)
            Me._SocioFrecuente_TituloFiltro1 = Value
        End Set
    End Property
    Public Property SocioFrecuente_TituloFiltro2() As String
        Get
            Return Me._SocioFrecuente_TituloFiltro2
        End Get
        Set(ByVal Value As String)
            Me._SocioFrecuente_TituloFiltro2 = Value
        End Set
    End Property
    Public Property SocioFrecuente_TituloFiltro3() As String
        Get
            Return Me._SocioFrecuente_TituloFiltro3
        End Get
        Set(ByVal Value As String)
            Me._SocioFrecuente_TituloFiltro3 = Value
        End Set
    End Property
    Public Property SocioFrecuente_TituloFiltro4() As String
        Get
            Return Me._SocioFrecuente_TituloFiltro4
        End Get
        Set(ByVal Value As String)
            Me._SocioFrecuente_TituloFiltro4 = Value
        End Set
    End Property
    Public Property SocioFrecuente_TituloFiltro5() As String
        Get
            Return Me._SocioFrecuente_TituloFiltro5
        End Get
        Set(ByVal Value As String)
            Me._SocioFrecuente_TituloFiltro5 = Value
        End Set
    End Property
    Public Property ConsultaArticulo_Sucursal() As Integer
        Get
            Return Me._ConsultaArticulo_Sucursal
        End Get
        Set(ByVal Value As Integer)
            Me._ConsultaArticulo_Sucursal = Value
        End Set
    End Property
    Public Property ConsultaArticulo_Cliente() As Integer
        Get
            Return Me._ConsultaArticulo_Cliente
        End Get
        Set(ByVal Value As Integer)
            Me._ConsultaArticulo_Cliente = Value
        End Set
    End Property
    Public Property ConsultaArticulo_Bodega() As Integer
        Get
            Return Me._ConsultaArticulo_Bodega
        End Get
        Set(ByVal Value As Integer)
            Me._ConsultaArticulo_Bodega = Value
        End Set
    End Property

    Public Property Fiscal_Nombre_Etiqueta() As String
        Get
            Return Me._Fiscal_Nombre_Etiqueta
        End Get
        Set(ByVal Value As String)
            Me._Fiscal_Nombre_Etiqueta = Value
        End Set
    End Property
    Public Property Formato_Direccion() As String
        Get
            Return Me._Formato_Direccion
        End Get
        Set(ByVal Value As String)
            Me._Formato_Direccion = Value
        End Set
    End Property
    Public Property Formato_Telefono() As String
        Get
            Return Me._Formato_Telefono
        End Get
        Set(ByVal Value As String)
            Me._Formato_Telefono = Value
        End Set
    End Property
    Public Property Formato_Codigo_Postal() As String
        Get
            Return Me._Formato_Codigo_Postal
        End Get
        Set(ByVal Value As String)
            Me._Formato_Codigo_Postal = Value
        End Set
    End Property
    Public Property Historial_Maximo_Registro() As Integer
        Get
            Return Me._Historial_Maximo_Registro
        End Get
        Set(ByVal Value As Integer)
            Me._Historial_Maximo_Registro = Value
        End Set
    End Property
    Public Property Historial_Maximo_Dia() As Integer
        Get
            Return Me._Historial_Maximo_Dia
        End Get
        Set(ByVal Value As Integer)
            Me._Historial_Maximo_Dia = Value
        End Set
    End Property
    Public Property Casa_Nombre_Etiqueta() As String
        Get
            Return Me._Casa_Nombre_Etiqueta
        End Get
        Set(ByVal Value As String)
            Me._Casa_Nombre_Etiqueta = Value
        End Set
    End Property

    Public Property Tiempo_Aire_Sucursal() As Integer
        Get
            Return Me._Tiempo_Aire_Sucursal
        End Get
        Set(ByVal Value As Integer)
            Me._Tiempo_Aire_Sucursal = Value
        End Set
    End Property

    Public Property Tiempo_Aire_Caja() As Integer
        Get
            Return Me._Tiempo_Aire_Caja
        End Get
        Set(ByVal Value As Integer)
            Me._Tiempo_Aire_Caja = Value
        End Set
    End Property

    Public Property Tiempo_Aire_Documento() As Integer
        Get
            Return Me._Tiempo_Aire_Documento
        End Get
        Set(ByVal Value As Integer)
            Me._Tiempo_Aire_Documento = Value
        End Set
    End Property
    Public Property Tiempo_Aire_Autorizador() As Integer
        Get
            Return Me._Tiempo_Aire_Autorizador
        End Get
        Set(ByVal Value As Integer)
            Me._Tiempo_Aire_Autorizador = Value
        End Set
    End Property
    Public Property Ganar_Punto_Tiempo_Escaneo() As Integer
        Get
            Return Me._Ganar_Punto_Tiempo_Escaneo
        End Get
        Set(ByVal Value As Integer)
            Me._Ganar_Punto_Tiempo_Escaneo = Value
        End Set
    End Property

    Public Property Ganar_Punto_Maximo_Dia() As Integer
        Get
            Return Me._Ganar_Punto_Maximo_Dia
        End Get
        Set(ByVal Value As Integer)
            Me._Ganar_Punto_Maximo_Dia = Value
        End Set
    End Property
    Public Property Ganar_Punto_Intervalo_Hora() As Integer
        Get
            Return Me._Ganar_Punto_Intervalo_Hora
        End Get
        Set(ByVal Value As Integer)
            Me._Ganar_Punto_Intervalo_Hora = Value
        End Set
    End Property
    Public Property GiftCard_Activo() As Boolean
        Get
            Return Me._GiftCard_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._GiftCard_Activo = Value
        End Set
    End Property
    Public Property Cupon_Activo() As Boolean
        Get
            Return Me._Cupon_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Cupon_Activo = Value
        End Set
    End Property
    Public Property Ofertas_Activo() As Boolean
        Get
            Return Me._Ofertas_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Ofertas_Activo = Value
        End Set
    End Property
    Public Property Tiempo_Aire_Activo() As Boolean
        Get
            Return Me._Tiempo_Aire_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Tiempo_Aire_Activo = Value
        End Set
    End Property
    Public Property Venta_Servicios_Activo() As Boolean
        Get
            Return Me._Venta_Servicios_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Venta_Servicios_Activo = Value
        End Set
    End Property
    Public Property Servicio_Domicilio_Activo() As Boolean
        Get
            Return Me._Servicio_Domicilio_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Servicio_Domicilio_Activo = Value
        End Set
    End Property
    Public Property Cupones_Socio_Activo() As Boolean
        Get
            Return Me._Cupones_Socio_Activo
        End Get
        Set(ByVal Value As Boolean)
            Me._Cupones_Socio_Activo = Value
        End Set
    End Property
    Public Property Monedero_Nombre() As String
        Get
            Return Me._Monedero_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Monedero_Nombre = Value
        End Set
    End Property
    Public Property Monedero_Maximo_Tarjeta() As Integer
        Get
            Return Me._Monedero_Maximo_Tarjeta
        End Get
        Set(ByVal Value As Integer)
            Me._Monedero_Maximo_Tarjeta = Value
        End Set
    End Property

    ''' <summary>
    ''' This property reads and writes _Autorizador_Tiempo_Aire, not _Tiempo_Aire_Autorizador. The
    ''' two properties look alike but never share a value.
    ''' </summary>
    Public Property Autorizador_Tiempo_Aire() As Integer
        Get
            Return Me._Autorizador_Tiempo_Aire
        End Get
        Set(ByVal Value As Integer)
            Me._Autorizador_Tiempo_Aire = Value
        End Set
    End Property

    ''' <summary>
    ''' The same split applies here: Sucursal_Tiempo_Aire and Tiempo_Aire_Sucursal keep separate
    ''' values.
    ''' </summary>
    Public Property Sucursal_Tiempo_Aire() As Integer
        Get
            Return Me._Sucursal_Tiempo_Aire
        End Get
        Set(ByVal Value As Integer)
            Me._Sucursal_Tiempo_Aire = Value
        End Set
    End Property

    ''' <summary>
    ''' Caja_Tiempo_Aire and Tiempo_Aire_Caja are likewise separate, so updating one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property Caja_Tiempo_Aire() As Integer
        Get
            Return Me._Caja_Tiempo_Aire
        End Get
        Set(ByVal Value As Integer)
            Me._Caja_Tiempo_Aire = Value
        End Set
    End Property

    Public Property Articulo_Muestra_Codigo() As Boolean
        Get
            Return Me._Articulo_Muestra_Codigo
        End Get
        Set(ByVal Value As Boolean)
            Me._Articulo_Muestra_Codigo = Value
        End Set
    End Property

    Public Property Articulo_Muestra_Existencia() As Boolean
        Get
            Return Me._Articulo_Muestra_Existencia
        End Get
        Set(ByVal Value As Boolean)
            Me._Articulo_Muestra_Existencia = Value
        End Set
    End Property

    Public Property Articulo_Muestra_Precio() As Boolean
        Get
            Return Me._Articulo_Muestra_Precio
        End Get
        Set(ByVal Value As Boolean)
            Me._Articulo_Muestra_Precio = Value
        End Set
    End Property

    Public Property Acumula_Precio_Articulo_Impuesto() As Boolean
        Get
            Return Me._Acumula_Precio_Articulo_Impuesto
        End Get
        Set(ByVal Value As Boolean)
            Me._Acumula_Precio_Articulo_Impuesto = Value
        End Set
    End Property

    Public Property Descuenta_Precio_Articulo_Impuesto() As Boolean
        Get
            Return Me._Descuenta_Precio_Articulo_Impuesto
        End Get
        Set(ByVal Value As Boolean)
            Me._Descuenta_Precio_Articulo_Impuesto = Value
        End Set
    End Property

    Public Property Transacciones_X_Cliente() As Integer
        Get
            Return Me._Transacciones_X_Cliente
        End Get
        Set(ByVal Value As Integer)
            Me._Transacciones_X_Cliente = Value
        End Set
    End Property

    Public Property Sucursal_Express() As Integer
        Get
            Return Me._Sucursal_Express
        End Get
        Set(ByVal Value As Integer)
            Me._Sucursal_Express = Value
        End Set
    End Property

    ''' <summary>
    ''' Like every accessor in the region, this has no side effect, so properties can be read or
    ''' written in any order.
    ''' </summary>
    Public Property Genera_Qr() As Boolean
        Get
            Return Me._Genera_Qr
        End Get
        Set(ByVal Value As Boolean)
            Me._Genera_Qr = Value
        End Set
    End Property
    
#End Region

End Class

''' <summary>
''' Member account record. New calls Initialize, so unlike the other records in this file every
''' instance starts with empty strings, zero numbers and filled-in dates.
''' </summary>
Public Class TRegSocioFrecuente

    ''' <summary>
    ''' Id is Long, while Socio_Id in TRegSocioFrecuenteFavoritos and
    ''' TRegSocioFrecuentePasswordHistorico is Integer. Assigning an Id above 2,147,483,647 to
    ''' either of those throws an OverflowException.
    ''' </summary>
    Private _Id As Long
    ''' <summary>
    ''' Fields here are Private, unlike the Protected fields of TRegParamGeneralesPL, so a derived
    ''' class must go through the properties or Initialize to change them.
    ''' </summary>
    Private _Correo As String
    Private _Nombre As String
    ''' <summary>
    ''' Password and Hash are separate strings. Assigning Password does not compute or clear Hash,
    ''' so each keeps whatever was last assigned to it.
    ''' </summary>
    Private _Password As String
    Private _Hash As String
    ''' <summary>
    ''' Saldo is text, not a number, so any arithmetic on it needs an explicit conversion first.
    ''' </summary>
    Private _Saldo As String
    ''' <summary>
    ''' No setter in this class touches Fec_Actualizacion. Changing Correo or Saldo leaves this
    ''' value where it was until a caller assigns it.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _Llave As String
    Private _Mensaje As String
    ''' <summary>
    ''' Telefono is text, so leading zeros and separators are kept exactly as assigned.
    ''' </summary>
    Private _Telefono As String
    ''' <summary>
    ''' Five independent integer filters, all 0 after Initialize.
    ''' </summary>
    Private _Filtro_1 As Integer
    Private _Filtro_2 As Integer
    Private _Filtro_3 As Integer
    Private _Filtro_4 As Integer
    Private _Filtro_5 As Integer
    ''' <summary>
    ''' The four Socio_Fecha_ fields start at 1 January 1900, but this date starts at the
    ''' construction time. A check for the 1900 value therefore cannot tell an unfilled birth date
    ''' from a filled one.
    ''' </summary>
    Private _Fecha_Nacimiento As Date
    ''' <summary>
    ''' Socio_Ult_Suc_Compra and the two Dia_Estado_Cuenta integers accept any Integer, so a day
    ''' value such as 0 or 40 is stored with no calendar check.
    ''' </summary>
    Private _Socio_Ult_Suc_Compra As Integer
    Private _Socio_Dia_Estado_Cuenta As Integer
    ''' <summary>
    ''' Edad1, Edad2 and Dias_No_Compra hold Date values, not counts of years or days.
    ''' </summary>
    Private _Edad1 As Date
    Private _Edad2 As Date
    ''' <summary>
    ''' Dias_No_Compra starts at the construction time, so subtracting it from Now right after
    ''' construction gives a span of about zero.
    ''' </summary>
    Private _Dias_No_Compra As Date
    Private _Socio_Dia_Estado_Cuenta_Cash_Back As Integer
    ''' <summary>
    ''' Socio_Estado is free text and is not checked against any list of values.
    ''' </summary>
    Private _Socio_Estado As String
    ''' <summary>
    ''' The activation code is not generated here; it stays "" until a caller assigns it.
    ''' </summary>
    Private _Socio_Codigo_Activacion As String
    Private _Socio_Fecha_Creacion As Date
    Private _Socio_Fecha_Activacion As Date
    Private _Socio_Fecha_Ult_Cambio_Clave As Date
    Private _Socio_Fecha_Ult_Orden_Compra As Date
    ''' <summary>
    ''' Socio_RedSocial and Socio_RedSocial_Id are independent. The flag can be True with an empty
    ''' Id, or False with an Id present.
    ''' </summary>
    Private _Socio_RedSocial_Id As String
    Private _Socio_RedSocial As Boolean
    ''' <summary>
    ''' Identificacion_Id is a String, unlike the numeric Id, so leading zeros and letters are kept.
    ''' </summary>
    Private _Identificacion_Id As String
    Private _Socio_Acepto_Terminos As Boolean

#Region "Accessors"
    ''' <summary>
    ''' The setter accepts 0 and negative values.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return Me._Id
        End Get

        Set(value As Long)
            Me._Id = value
        End Set
    End Property

    Public Property Correo() As String
        Get
            Return Me._Correo
        End Get

        Set(value As String)
            Me._Correo = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(value As String)
            Me._Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns exactly the stored text, and this record never transforms it.
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me._Password
        End Get

        Set(value As String)
            Me._Password = value
        End Set
    End Property

    Public Property Hash() As String
        Get
            Return Me._Hash
        End Get

        Set(value As String)
            Me._Hash = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores text as given, so "12.50" and "12,50" are both accepted and no number
    ''' format is enforced.
    ''' </summary>
    Public Property Saldo() As String
        Get
            Return Me._Saldo
        End Get

        Set(value As String)
            Me._Saldo = value
        End Set
    End Property

    Public Property Mensaje() As String
        Get
            Return Me._Mensaje
        End Get

        Set(value As String)
            Me._Mensaje = value
        End Set
    End Property

    Public Property Llave() As String
        Get
            Return Me._Llave
        End Get

        Set(value As String)
            Me._Llave = value
        End Set
    End Property

    Public Property Telefono() As String
        Get
            Return Me._Telefono
        End Get

        Set(value As String)
            Me._Telefono = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    Public Property Socio_Dia_Estado_Cuenta() As Integer
        Get
            Return Me._Socio_Dia_Estado_Cuenta
        End Get

        Set(value As Integer)
            Me._Socio_Dia_Estado_Cuenta = value
        End Set
    End Property

    Public Property Fecha_Nacimiento() As Date
        Get
            Return Me._Fecha_Nacimiento
        End Get

        Set(value As Date)
            Me._Fecha_Nacimiento = value
        End Set
    End Property

    Public Property Filtro_1() As Integer
        Get
            Return Me._Filtro_1
        End Get

        Set(value As Integer)
            Me._Filtro_1 = value
        End Set
    End Property

    Public Property Filtro_2() As Integer
        Get
            Return Me._Filtro_2
        End Get

        Set(value As Integer)
            Me._Filtro_2 = value
        End Set
    End Property

    Public Property Filtro_3() As Integer
        Get
            Return Me._Filtro_3
        End Get

        Set(value As Integer)
            Me._Filtro_3 = value
        End Set
    End Property

    Public Property Filtro_4() As Integer
        Get
            Return Me._Filtro_4
        End Get

        Set(value As Integer)
            Me._Filtro_4 = value
        End Set
    End Property

    Public Property Filtro_5() As Integer
        Get
            Return Me._Filtro_5
        End Get

        Set(value As Integer)
            Me._Filtro_5 = value
        End Set
    End Property

    Public Property Socio_Ult_Suc_Compra() As Integer
        Get
            Return Me._Socio_Ult_Suc_Compra
        End Get

        Set(value As Integer)
            Me._Socio_Ult_Suc_Compra = value
        End Set
    End Property

    ''' <summary>
    ''' Edad1 and Edad2 are separate Date properties, and nothing keeps Edad1 earlier or later than
    ''' Edad2.
    ''' </summary>
    Public Property Edad1() As Date
        Get
            Return Me._Edad1
        End Get

        Set(value As Date)
            Me._Edad1 = value
        End Set
    End Property

    Public Property Edad2() As Date
        Get
            Return Me._Edad2
        End Get

        Set(value As Date)
            Me._Edad2 = value
        End Set
    End Property

    Public Property Dias_No_Compra() As Date
        Get
            Return Me._Dias_No_Compra
        End Get

        Set(value As Date)
            Me._Dias_No_Compra = value
        End Set
    End Property

    Public Property Socio_Dia_Estado_Cuenta_Cash_Back() As Integer
        Get
            Return Me._Socio_Dia_Estado_Cuenta_Cash_Back
        End Get

        Set(value As Integer)
            Me._Socio_Dia_Estado_Cuenta_Cash_Back = value
        End Set
    End Property

    Public Property Socio_Estado() As String
        Get
            Return Me._Socio_Estado
        End Get

        Set(value As String)
            Me._Socio_Estado = value
        End Set
    End Property

    Public Property Socio_Codigo_Activacion() As String
        Get
            Return Me._Socio_Codigo_Activacion
        End Get

        Set(value As String)
            Me._Socio_Codigo_Activacion = value
        End Set
    End Property

    Public Property Socio_Fecha_Creacion() As Date
        Get
            Return Me._Socio_Fecha_Creacion
        End Get

        Set(value As Date)
            Me._Socio_Fecha_Creacion = value
        End Set
    End Property

    Public Property Socio_Fecha_Activacion() As Date
        Get
            Return Me._Socio_Fecha_Activacion
        End Get

        Set(value As Date)
            Me._Socio_Fecha_Activacion = value
        End Set
    End Property

    Public Property Socio_Fecha_Ult_Cambio_Clave() As Date
        Get
            Return Me._Socio_Fecha_Ult_Cambio_Clave
        End Get

        Set(value As Date)
            Me._Socio_Fecha_Ult_Cambio_Clave = value
        End Set
    End Property

    Public Property Socio_Fecha_Ult_Orden_Compra() As Date
        Get
            Return Me._Socio_Fecha_Ult_Orden_Compra
        End Get

        Set(value As Date)
            Me._Socio_Fecha_Ult_Orden_Compra = value
        End Set
    End Property

    ''' <summary>
    ''' The Boolean is stored as given; the integer-to-Boolean conversion happens only inside
    ''' Initialize.
    ''' </summary>
    Public Property Socio_RedSocial() As Boolean
        Get
            Return Me._Socio_RedSocial
        End Get

        Set(value As Boolean)
            Me._Socio_RedSocial = value
        End Set
    End Property
    Public Property Socio_RedSocial_Id() As String
        Get
            Return Me._Socio_RedSocial_Id
        End Get

        Set(value As String)
            Me._Socio_RedSocial_Id = value
        End Set
    End Property

    Public Property Identificacion_Id() As String
        Get
            Return Me._Identificacion_Id
        End Get

        Set(value As String)
            Me._Identificacion_Id = value
        End Set
    End Property

    Public Property Socio_Acepto_Terminos() As Boolean
        Get
            Return Me._Socio_Acepto_Terminos
        End Get

        Set(value As Boolean)
            Me._Socio_Acepto_Terminos = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Assigns every field, so calling it again fully resets a reused instance.
    ''' </summary>
    Public Sub Initialize()
        ' No assignment in Initialize reads another field, so the order of these lines has no
        ' effect on the result.
        Me._Id = 0
        ' Strings get "" rather than Nothing, so members such as Length can be called on them
        ' right after construction without a Nothing check.
        Me._Correo = ""
        Me._Nombre = ""
        Me._Password = ""
        Me._Hash = ""
        Me._Saldo = ""
        ' These Date fields take the current local time. Two instances built a second apart differ
        ' by one second in Fec_Actualizacion, Fecha_Nacimiento, Edad1, Edad2 and Dias_No_Compra,
        ' so equality checks between fresh instances fail.
        Me._Fec_Actualizacion = Now
        Me._Llave = ""
        Me._Mensaje = ""
        ' Now includes the time of day, so a fresh Fecha_Nacimiento carries hours, minutes and
        ' seconds. Comparing it with a date-only value needs .Date on both sides.
        Me._Fecha_Nacimiento = Now
        Me._Filtro_1 = 0
        Me._Filtro_2 = 0
        Me._Filtro_3 = 0
        Me._Filtro_4 = 0
        Me._Filtro_5 = 0
        Me._Socio_Ult_Suc_Compra = 0
        Me._Telefono = ""
        ' Each Now call reads the clock separately, so the five Now fields of one instance may
        ' differ by a few ticks, and Edad1 and Edad2 are not guaranteed to be equal.
        Me._Edad1 = Now
        Me._Edad2 = Now
        Me._Dias_No_Compra = Now
        Me._Socio_Dia_Estado_Cuenta = 0
        Me._Socio_Dia_Estado_Cuenta_Cash_Back = 0
        ' An empty status and an empty activation code mean a new record carries no text in either
        ' until one is assigned.
        Me._Socio_Estado = ""
        Me._Socio_Codigo_Activacion = ""
        ' A string assigned to a Date relies on implicit conversion, which compiles only with
        ' Option Strict Off. The text is converted at run time to 1 January 1900. Unlike the Now
        ' fields above, these four give the same value on every construction.
        Me._Socio_Fecha_Creacion = "1900-01-01"
        ' All four Socio_Fecha_ fields get the same fixed value, so after Initialize,
        ' Socio_Fecha_Activacion = Socio_Fecha_Creacion is True.
        Me._Socio_Fecha_Activacion = "1900-01-01"
        Me._Socio_Fecha_Ult_Cambio_Clave = "1900-01-01"
        Me._Socio_Fecha_Ult_Orden_Compra = "1900-01-01"
        ' The integer 0 converts to False here, under the same implicit-conversion rule.
        Me._Socio_RedSocial = 0
        ' Both Id strings become "" alongside the RedSocial flag reset, so a reset record has
        ' neither Id text.
        Me._Socio_RedSocial_Id = ""
        Me._Identificacion_Id = ""
        ' Socio_Acepto_Terminos therefore reads False until a caller sets it to True.
        Me._Socio_Acepto_Terminos = 0

    End Sub

    ''' <summary>
    ''' Running Initialize here means no string property of a new member record is ever Nothing
    ''' unless a caller later assigns Nothing.
    ''' </summary>
    Public Sub New()
        ' Initialize is not Overridable, so this call always runs the body above, even when New
        ' runs as part of constructing a derived class.
        Me.Initialize()
    End Sub

End Class

''' <summary>
''' A member's favourite service. There is no constructor, so before Initialize Favorito_Referencia
''' is Nothing and Favorito_Fec_Actualizacion is Date.MinValue (1 January 0001).
''' </summary>
Public Class TRegSocioFrecuenteFavoritos

    ''' <summary>
    ''' Emp_Id is an Integer with no check, and it reads 0 both before and after Initialize, since
    ''' Integer fields default to 0.
    ''' </summary>
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Integer, while TRegSocioFrecuente.Id is Long. See the overflow note there.
    ''' </summary>
    Private _Socio_Id As Integer
    ''' <summary>
    ''' Servicio_Id likewise reads 0 whether or not Initialize has run.
    ''' </summary>
    Private _Servicio_Id As Integer
    Private _Favorito_Referencia As String
    ''' <summary>
    ''' Month and day are separate integers with no range check. Initialize sets both to 0, which is
    ''' not a calendar month or day.
    ''' </summary>
    Private _Favorito_Mes As Integer
    Private _Favorito_Dia As Integer
    ''' <summary>
    ''' Before Initialize this reads Date.MinValue, and after it the reset time. A test for MinValue
    ''' gives a different answer depending on whether Initialize ran.
    ''' </summary>
    Private _Favorito_Fec_Actualizacion As Date

#Region "Property Accessors"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Socio_Id() As Integer
        Get
            Return Me._Socio_Id
        End Get

        Set(value As Integer)
            Me._Socio_Id = value
        End Set
    End Property

    Public Property Servicio_Id() As Integer
        Get
            Return Me._Servicio_Id
        End Get

        Set(value As Integer)
            Me._Servicio_Id = value
        End Set
    End Property

    ''' <summary>
    ''' On an instance whose Initialize was never called, this returns Nothing, and calling a string
    ''' method on the result throws NullReferenceException.
    ''' </summary>
    Public Property Favorito_Referencia() As String
        Get
            Return Me._Favorito_Referencia
        End Get

        Set(value As String)
            Me._Favorito_Referencia = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, so 13 or -2 is stored. With the 0 left by Initialize, passing
    ''' Favorito_Mes and Favorito_Dia to the DateTime(year, month, day) constructor throws
    ''' ArgumentOutOfRangeException, so real values must be assigned before a date is built from
    ''' them.
    ''' </summary>
    Public Property Favorito_Mes() As Integer
        Get
            Return Me._Favorito_Mes
        End Get

        Set(value As Integer)
            Me._Favorito_Mes = value
        End Set
    End Property

    Public Property Favorito_Dia() As Integer
        Get
            Return Me._Favorito_Dia
        End Get

        Set(value As Integer)
            Me._Favorito_Dia = value
        End Set
    End Property

    Public Property Favorito_Fec_Actualizacion() As Date
        Get
            Return Me._Favorito_Fec_Actualizacion
        End Get

        Set(value As Date)
            Me._Favorito_Fec_Actualizacion = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Initialize assigns all seven fields, so calling it on a reused row also discards the earlier
    ''' Socio_Id and Servicio_Id. Nothing in the class calls it.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Socio_Id = 0
        Me._Servicio_Id = 0
        ' Referencia becomes "" here, replacing the Nothing a fresh instance holds.
        Me._Favorito_Referencia = ""
        Me._Favorito_Mes = 0
        Me._Favorito_Dia = 0
        ' The update date is stamped with the current time on every reset, not with a fixed value.
        Me._Favorito_Fec_Actualizacion = Now()

    End Sub

End Class

''' <summary>
''' A member's password history row. There is no constructor, so Initialize must be called to get an
''' empty Password and the fixed date instead of Nothing and Date.MinValue.
''' </summary>
Public Class TRegSocioFrecuentePasswordHistorico

    ''' <summary>
    ''' Historia_Id is an Integer that reads 0 both before and after Initialize.
    ''' </summary>
    Private _Historia_Id As Integer
    ''' <summary>
    ''' Integer, while TRegSocioFrecuente.Id is Long. Ids above 2,147,483,647 cannot be stored here.
    ''' </summary>
    Private _Socio_Id As Integer
    ''' <summary>
    ''' This Password is separate from TRegSocioFrecuente.Password, and no code in this class copies
    ''' between them.
    ''' </summary>
    Private _Password As String
    ''' <summary>
    ''' Fecha_Cambio reads Date.MinValue before Initialize and 1 January 1900 after it. A test for
    ''' an unset date must allow for both, depending on whether Initialize ran.
    ''' </summary>
    Private _Fecha_Cambio As Date

#Region "Accessors"
    Public Property Historia_Id() As Integer
        Get
            Return Me._Historia_Id
        End Get

        Set(value As Integer)
            Me._Historia_Id = value
        End Set
    End Property

    Public Property Socio_Id() As Integer
        Get
            Return Me._Socio_Id
        End Get

        Set(value As Integer)
            Me._Socio_Id = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me._Password
        End Get

        Set(value As String)
            Me._Password = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Date, including values earlier than the 1900 reset value or in the
    ''' future.
    ''' </summary>
    Public Property Fecha_Cambio() As Date
        Get
            Return Me._Fecha_Cambio
        End Get

        Set(value As Date)
            Me._Fecha_Cambio = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets all four fields. As with the favourites record, nothing in the class calls it, so the
    ''' caller decides when a row is cleared.
    ''' </summary>
    Public Sub Initialize()

        Me._Historia_Id = 0
        Me._Socio_Id = 0
        ' Password becomes "" rather than Nothing, so its Length is 0 after a reset.
        Me._Password = ""
        ' A string assigned to a Date, converted at run time under Option Strict Off. The slashes
        ' here and the dashes in TRegSocioFrecuente both denote 1 January 1900.
        Me._Fecha_Cambio = "1900/01/01"

    End Sub

End Class
End Namespace
