' Stores one issuer's data as independent get/set properties, with Initialize as the only method
' and the only code that touches several fields at once. Each property just copies a value into or
' out of its private backing field, with no validation and no effect on other fields, so callers
' may set them in any order. A new instance holds Nothing in its String fields, 0 in its numeric
' fields and Date.MinValue in Fec_Actualizacion. Initialize replaces only some of those defaults,
' so code that reuses an instance must set the rest itself.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' Electronic invoice issuer record. The location ids here are Strings, while the province,
    ''' canton, district and neighbourhood records hold them as Integer, so values must be converted
    ''' when matching them.
    ''' </summary>
    Public Class TRegEmisor
        ''' <summary>
        ''' IdEmisor is Long here but Integer in the invoice record. An issuer id above
        ''' 2,147,483,647 cannot be copied onto an invoice.
        ''' </summary>
        Private _IdEmisor As Long
        ''' <summary>
        ''' The value passes through unchecked, so 0 and negative ids are stored as given. Because 0
        ''' is also what Initialize writes, this property alone cannot tell an unset issuer from one
        ''' whose id really is 0.
        ''' </summary>
        Public Property IdEmisor() As Long
            Get
                Return _IdEmisor
            End Get
            Set(value As Long)
                _IdEmisor = value
            End Set
        End Property

        Private _Nombre As String
        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(value As String)
                _Nombre = value
            End Set
        End Property

        ''' <summary>
        ''' The identification type is free text. Nothing here checks it against NumIdentificacion.
        ''' </summary>
        Private _TipoIdentificacion As String
        Public Property TipoIdentificacion() As String
            Get
                Return _TipoIdentificacion
            End Get
            Set(value As String)
                _TipoIdentificacion = value
            End Set
        End Property

        ''' <summary>
        ''' The identification number is a Long. Leading zeros are lost, and any identification
        ''' containing non-digit characters cannot be stored.
        ''' </summary>
        Private _NumIdentificacion As Long
        ''' <summary>
        ''' A Long holds up to 9,223,372,036,854,775,807, so an all-digit identification of 18
        ''' digits or fewer always fits. As with IdEmisor, 0 is both the reset value and a storable
        ''' number.
        ''' </summary>
        Public Property NumIdentificacion() As Long
            Get
                Return _NumIdentificacion
            End Get
            Set(value As Long)
                _NumIdentificacion = value
            End Set
        End Property

        Private _NombreComercial As String
        Public Property NombreComercial() As String
            Get
                Return _NombreComercial
            End Get
            Set(value As String)
                _NombreComercial = value
            End Set
        End Property

        ''' <summary>
        ''' IdProvincia, IdCanton, IdDistrito and IdBarrio are four unrelated strings here: setting
        ''' one neither checks nor clears the others. A caller that changes the province must also
        ''' update the canton, district and barrio ids if they are to stay consistent.
        ''' </summary>
        Private _IdProvincia As String
        Public Property IdProvincia() As String
            Get
                Return _IdProvincia
            End Get
            Set(value As String)
                _IdProvincia = value
            End Set
        End Property

        Private _IdCanton As String
        Public Property IdCanton() As String
            Get
                Return _IdCanton
            End Get
            Set(value As String)
                _IdCanton = value
            End Set
        End Property

        Private _IdDistrito As String
        Public Property IdDistrito() As String
            Get
                Return _IdDistrito
            End Get
            Set(value As String)
                _IdDistrito = value
            End Set
        End Property

        Private _IdBarrio As String
        Public Property IdBarrio() As String
            Get
                Return _IdBarrio
            End Get
            Set(value As String)
                _IdBarrio = value
            End Set
        End Property

        Private _OtrasSenas As String
        Public Property OtrasSenas() As String
            Get
                Return _OtrasSenas
            End Get
            Set(value As String)
                _OtrasSenas = value
            End Set
        End Property

        ''' <summary>
        ''' Initialize empties this field but leaves NombreCertificado as it was, so after a reset
        ''' the PIN is blank while the certificate name is still set.
        ''' </summary>
        Private _PinCertificado As String
        Public Property PinCertificado() As String
            Get
                Return _PinCertificado
            End Get
            Set(value As String)
                _PinCertificado = value
            End Set
        End Property

        ''' <summary>
        ''' Phone, fax and their area codes are Integer. Leading zeros are dropped, and numbers
        ''' above 2,147,483,647 do not fit.
        ''' </summary>
        Private _NumeroTel As Integer
        Public Property NumeroTel() As Integer
            Get
                Return _NumeroTel
            End Get
            Set(value As Integer)
                _NumeroTel = value
            End Set
        End Property

        Private _NumeroFax As Integer
        Public Property NumeroFax() As Integer
            Get
                Return _NumeroFax
            End Get
            Set(value As Integer)
                _NumeroFax = value
            End Set
        End Property

        Private _CorreoElectronico As String
        Public Property CorreoElectronico() As String
            Get
                Return _CorreoElectronico
            End Get
            Set(value As String)
                _CorreoElectronico = value
            End Set
        End Property

        ''' <summary>
        ''' Area codes are stored apart from NumeroTel and NumeroFax, so the caller has to join them
        ''' into a full number. For example, area 12 and number 3456789 stay two separate values.
        ''' Initialize resets only the numbers and leaves both area codes in place.
        ''' </summary>
        Private _NumeroAreaTel As Integer
        Public Property NumeroAreaTel() As Integer
            Get
                Return _NumeroAreaTel
            End Get
            Set(value As Integer)
                _NumeroAreaTel = value
            End Set
        End Property

        Private _NumeroAreaFax As Integer
        Public Property NumeroAreaFax() As Integer
            Get
                Return _NumeroAreaFax
            End Get
            Set(value As Integer)
                _NumeroAreaFax = value
            End Set
        End Property

        Private _NombreCertificado As String
        Public Property NombreCertificado() As String
            Get
                Return _NombreCertificado
            End Get
            Set(value As String)
                _NombreCertificado = value
            End Set
        End Property

        ''' <summary>
        ''' This is an Integer rather than a Boolean, so any value from -2,147,483,648 to
        ''' 2,147,483,647 can be stored. Initialize does not reset it.
        ''' </summary>
        Private _IndActivo As Integer
        Public Property IndActivo() As Integer
            Get
                Return _IndActivo
            End Get
            Set(value As Integer)
                _IndActivo = value
            End Set
        End Property

        Private _UsuarioATV As String
        Public Property UsuarioATV() As String
            Get
                Return _UsuarioATV
            End Get
            Set(value As String)
                _UsuarioATV = value
            End Set
        End Property

        ''' <summary>
        ''' Initialize clears neither this field nor UsuarioATV, so a reset instance still carries
        ''' both.
        ''' </summary>
        Private _ClaveATV As String

        Public Property ClaveATV() As String
            Get
                Return _ClaveATV
            End Get
            Set(value As String)
                _ClaveATV = value
            End Set
        End Property
        Private _Logo As String
        Public Property Logo() As String
            Get
                Return _Logo
            End Get
            Set(value As String)
                _Logo = value
            End Set
        End Property

        Private _Pais As String
        Public Property Pais() As String
            Get
                Return _Pais
            End Get
            Set(value As String)
                _Pais = value
            End Set
        End Property

        Private _PaginaWeb As String
        Public Property PaginaWeb() As String
            Get
                Return _PaginaWeb
            End Get
            Set(value As String)
                _PaginaWeb = value
            End Set
        End Property

        ''' <summary>
        ''' This starts at Date.MinValue on a new instance and Initialize never touches it, so it
        ''' keeps the last date assigned.
        ''' </summary>
        Private _Fec_Actualizacion As Date
        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property


        ''' <summary>
        ''' Clears the identity, address, certificate PIN, phone, fax and e-mail fields. Numeric
        ''' fields go to 0 and text fields to an empty string.
        ''' </summary>
        Public Sub Initialize()
            ' The fields not assigned below keep their values: NumeroAreaTel, NumeroAreaFax,
            ' NombreCertificado, IndActivo, UsuarioATV, ClaveATV, Logo, Pais, PaginaWeb and
            ' Fec_Actualizacion. An instance reused for another issuer still carries those ten
            ' from the previous one unless they are set again.
            _IdEmisor = 0
            ' These become empty strings rather than Nothing, so after Initialize calls such as
            ' Nombre.Trim() work without a null check. On an instance never initialized, the same
            ' call throws NullReferenceException.
            _Nombre = ""
            _TipoIdentificacion = ""
            _NumIdentificacion = 0
            _NombreComercial = ""
            _IdProvincia = ""
            _IdCanton = ""
            _IdDistrito = ""
            _IdBarrio = ""
            _OtrasSenas = ""
            _PinCertificado = ""
            _NumeroTel = 0
            _NumeroFax = 0
            _CorreoElectronico = ""

        End Sub
    End Class
End Namespace
