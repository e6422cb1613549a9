' Holds one affiliate of an insurance policy, tied to it through Aseguradora_Poliza_Id and
' identified by Numero_Certificado and Identificacion. Each property passes its value straight to
' and from the private field. Initialize sets strings to empty, numbers to 0, the date to
' 1900-01-01 and Activo to False. Without that call the strings stay Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradoraPolizaAfiliado
    Private _Id As Int32
    Private _Aseguradora_Poliza_Id As Int32
    Private _Nombre As String
    Private _Numero_Certificado As String
    Private _Identificacion As String
    ''' <summary>
    ''' Stored as an Integer code. This class gives its values no meaning, and Initialize sets it to
    ''' 0.
    ''' </summary>
    Private _Parentesco As Integer
    ''' <summary>
    ''' Spelled UsuarioId, without the underscore that the other record classes here use in
    ''' Usuario_Id.
    ''' </summary>
    Private _UsuarioId As Integer
    Private _Fec_Actualizacion As DateTime
    Private _Activo As Boolean
 
    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal Value As Int32)
            _Id = Value
        End Set
    End Property
    Public Property UsuarioId() As Int32
        Get
            Return _UsuarioId
        End Get
        Set(ByVal Value As Int32)
            _UsuarioId = Value
        End Set
    End Property
    Public Property Aseguradora_Poliza_Id() As Int32
        Get
            Return _Aseguradora_Poliza_Id
        End Get
        Set(ByVal Value As Int32)
            _Aseguradora_Poliza_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Numero_Certificado() As String
        Get
            Return _Numero_Certificado
        End Get
        Set(ByVal Value As String)
            _Numero_Certificado = Value
        End Set
    End Property
    Public Property Identificacion() As String
        Get
            Return _Identificacion
        End Get
        Set(ByVal Value As String)
            _Identificacion = Value
        End Set
    End Property

    Public Property Parentesco As Integer
        Get
            Return _Parentesco
        End Get
        Set(ByVal value As Integer)
            _Parentesco = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property 

    ''' <summary>
    ''' Resets the record in place so the same instance can be filled with another affiliate. It
    ''' must be called explicitly because the class has no constructor that runs it.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Aseguradora_Poliza_Id = 0
        Me._Nombre = ""
        Me._Numero_Certificado = ""
        Me._Identificacion = ""
        Me._Parentesco = 0
        Me._UsuarioId = 0
        Me._Fec_Actualizacion = "1900/01/01"
        ' The value 0 converts to False, so a reset affiliate is inactive. By contrast, Initialize
        ' sets Estado to True in the insurer and policy records.
        Me._Activo = 0
    End Sub
   
End Class
End Namespace
