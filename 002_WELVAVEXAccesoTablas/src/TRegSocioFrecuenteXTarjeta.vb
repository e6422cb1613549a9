' Links a member id to a card identified by the string Id, together with the last update date, a
' user id, a balance and a default flag. The properties store values unchanged. Initialize clears
' the record and stamps the update date with the current local time.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSocioFrecuenteXTarjeta
#Region "Variables Locales"
    Private _Socio_Id As Long
    Private _Id As String
    Private _Fec_Actualizacion As Date
    Private _Usuario As Integer
    Private _Saldo As Double
    ''' <summary>
    ''' Default flag. Nothing here stops several cards of the same member from all being True.
    ''' </summary>
    Private _Defecto As Boolean
#End Region

#Region "Propiedades"
    Property Socio_Id() As Long
        Get
            Return _Socio_Id
        End Get
        Set(ByVal value As Long)
            _Socio_Id = value
        End Set
    End Property

    Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Property Usuario() As Integer
        Get
            Return _Usuario
        End Get
        Set(ByVal value As Integer)
            _Usuario = value
        End Set
    End Property

    Property Saldo() As Decimal
        Get
            Return _Saldo
        End Get
        Set(ByVal value As Decimal)
            _Saldo = value
        End Set
    End Property

    Property Defecto() As Boolean
        Get
            Return _Defecto
        End Get
        Set(ByVal value As Boolean)
            _Defecto = value
        End Set
    End Property

#End Region

    Public Sub Initialize()
        _Socio_Id = 0
        _Id = ""
        ' Now() reads the local clock at the moment of the call, so two records reset a second
        ' apart get different dates.
        _Fec_Actualizacion = Now()
        _Usuario = 0
        _Saldo = 0
        _Defecto = False
    End Sub
End Class
End Namespace
