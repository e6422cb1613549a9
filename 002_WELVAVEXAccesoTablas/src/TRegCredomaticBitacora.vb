' Holds one card-payment log entry: authorizer, operation and user numbers, caller address, a
' type, hash and time text, card number, amount, response fields, order and authorization codes,
' transaction identifiers, an approval flag, a sequence number and a status. There is no
' Initialize. Most text fields start as an empty string through field initializers, numbers start
' at 0 and the approval flag at False. A new instance is therefore ready to fill without a reset
' call, but reusing one instance means every field must be overwritten by hand.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCredomaticBitacora
    Private _Autorizador_Id As Integer
    Public Property Autorizador_Id() As Integer
        Get
            Return Me._Autorizador_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Autorizador_Id = Value
        End Set
    End Property

    Private _Operacion_Id As Integer
    Public Property Operacion_Id() As Integer
        Get
            Return _Operacion_Id
        End Get
        Set(ByVal value As Integer)
            _Operacion_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The field initializer makes IpAddress an empty string rather than Nothing on every new
    ''' instance. The same holds for the other text fields declared with = "".
    ''' </summary>
    Private _IpAddress As String = ""
    Public Property IpAddress() As String
        Get
            Return _IpAddress
        End Get
        Set(ByVal value As String)
            _IpAddress = value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Private _Type As String = ""
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

    Private _Hash As String = ""
    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(ByVal value As String)
            _Hash = value
        End Set
    End Property

    ''' <summary>
    ''' Time is kept as text, so no parsing, format check or time-zone handling happens here.
    ''' </summary>
    Private _Time As String = ""
    Public Property Time() As String
        Get
            Return _Time
        End Get
        Set(ByVal value As String)
            _Time = value
        End Set
    End Property

    ''' <summary>
    ''' NumberCard is stored as text, so leading zeros and any separators stay exactly as assigned.
    ''' </summary>
    Private _NumberCard As String = ""
    Public Property NumberCard() As String
        Get
            Return _NumberCard
        End Get
        Set(ByVal value As String)
            _NumberCard = value
        End Set
    End Property

    ''' <summary>
    ''' Amount is Decimal, so money values such as 10.10 are held exactly, without binary rounding.
    ''' </summary>
    Private _Amount As Decimal
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property

    ''' <summary>
    ''' Response, Response_Code and Response_Text are independent. Nothing here keeps the text
    ''' consistent with either number.
    ''' </summary>
    Private _Response As Integer
    Public Property Response() As Integer
        Get
            Return _Response
        End Get
        Set(ByVal value As Integer)
            _Response = value
        End Set
    End Property

    Private _Response_Text As String = ""
    Public Property Response_Text() As String
        Get
            Return _Response_Text
        End Get
        Set(ByVal value As String)
            _Response_Text = value
        End Set
    End Property

    Private _Response_Code As Integer
    Public Property Response_Code() As Integer
        Get
            Return _Response_Code
        End Get
        Set(ByVal value As Integer)
            _Response_Code = value
        End Set
    End Property

    Private _Order_Id As String = ""
    Public Property Order_Id() As String
        Get
            Return _Order_Id
        End Get
        Set(ByVal value As String)
            _Order_Id = value
        End Set
    End Property

    Private _Auth_Code As String = ""
    Public Property Auth_Code() As String
        Get
            Return _Auth_Code
        End Get
        Set(ByVal value As String)
            _Auth_Code = value
        End Set
    End Property

    ''' <summary>
    ''' Transaction_Id is a 64-bit number and Transaction_Identifier a separate string. Setting one
    ''' never updates the other.
    ''' </summary>
    Private _Transaction_Id As Long

    Public Property Transaction_Id() As Long
        Get
            Return _Transaction_Id
        End Get
        Set(ByVal value As Long)
            _Transaction_Id = value
        End Set
    End Property

    ''' <summary>
    ''' _Approved is declared here but exposed through the Approved property further down. Visual
    ''' Basic resolves members regardless of their order in the class.
    ''' </summary>
    Private _Approved As Boolean = False
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property
    ''' <summary>
    ''' Consecutivo's backing field follows its property, which is legal in Visual Basic. It starts
    ''' at 0.
    ''' </summary>
    Private _Consecutivo As Integer

    ''' <summary>
    ''' Estado has no initializer, so unlike the other text fields it reads Nothing until a caller
    ''' sets it.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    ''' <summary>
    ''' Approved starts False from its field initializer and becomes True only when a caller sets
    ''' it.
    ''' </summary>
    Public Property Approved() As Boolean
        Get
            Return _Approved
        End Get
        Set(ByVal value As Boolean)
            _Approved = value
        End Set
    End Property

    Private _Transaction_Identifier As String = ""
    Public Property Transaction_Identifier() As String
        Get
            Return _Transaction_Identifier
        End Get
        Set(ByVal value As String)
            _Transaction_Identifier = value
        End Set
    End Property
End Class
End Namespace
