' Holds a stored web token for an Emp_id, Cadena_Id and Tipo, which the XML comments mark as the
' primary key, together with the token text and its generation and update dates. Nothing here
' creates, checks or expires the token; the object only carries values between the caller and
' storage. Initialize must be called to get empty strings and the 1900/01/01 dates; otherwise the
' strings are Nothing and the dates are Date.MinValue.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegInterfaz_Webtoken

    '''<summary>
    '''Emp_id Integer llave primaria
    ''' </summary>
    Private _Emp_Id As Integer
    Public Property Emp_id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    '''<summary>
    ''' Cadena_Id Integer llave primaria
    ''' </summary>
    Private _Cadena_Id As Integer
    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property
    '''<summary>
    ''' Tipo String llave primaria
    ''' </summary>
    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As String)
            _Tipo = Value
        End Set
    End Property
    '''<summary>
    ''' Token String
    ''' </summary>
    Private _Token As String
    Public Property Token() As String
        Get
            Return _Token
        End Get
        Set(ByVal Value As String)
            _Token = Value
        End Set
    End Property
    '''<summary>
    ''' Fec_Generacion Date
    ''' </summary>
    Private _Fec_Generacion As Date
    Public Property Fec_Generacion() As Date
        Get
            Return _Fec_Generacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Generacion = Value
        End Set
    End Property
    '''<summary>
    ''' Fec_Actualizacion Date
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' The reset clears the key parts as well as the token, so after it the record identifies no
    ''' particular row until Emp_id, Cadena_Id and Tipo are assigned again.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Cadena_Id = 0
        _Tipo = ""
        _Token = ""
        ' Both dates are set from a string literal through implicit conversion, which needs Option
        ' Strict Off.
        _Fec_Generacion = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
