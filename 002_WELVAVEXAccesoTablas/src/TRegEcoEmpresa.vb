' Holds a company profile: identification, legal and trade names, contact data, website, mission
' statement and social-media references. Every value except the two integer ids is free text,
' stored exactly as given with no format check on email, phone or web fields. There is no
' constructor, so all seventeen fields stay at their type defaults, Nothing for text, until
' Initialize runs. Callers that fill only some fields should call Initialize first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoEmpresa
    ''' <summary>
    ''' The company key is named Empresa_Id here, while other records in this namespace refer to a
    ''' company through Emp_Id or Empresa.
    ''' </summary>
    Private _Empresa_Id As Integer
    ''' <summary>
    ''' An integer reference kept alongside the company key. Nothing in this class uses or checks
    ''' it.
    ''' </summary>
    Private _Calendario_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Held as text, so leading zeros and separators are kept exactly as entered.
    ''' </summary>
    Private _Cedula As String
    Private _Direccion As String
    ''' <summary>
    ''' Contact fields are unchecked strings. An empty string after Initialize means no value.
    ''' </summary>
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    Private _Site As String
    Private _Mision As String
    Private _Razon_Social As String
    Private _Nombre_Comercial As String
    ''' <summary>
    ''' The social-media fields are independent strings. Each may be empty, and none depends on
    ''' another.
    ''' </summary>
    Private _Facebook As String
    Private _Youtube As String
    Private _Instagram As String
    Private _Twitter As String
    Private _Pinterest As String
    Public Property Empresa_Id() As Integer
        Get
            Return Me._Empresa_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Empresa_Id = Value
        End Set
    End Property
    Public Property Calendario_Id() As Integer
        Get
            Return Me._Calendario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Calendario_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property
    Public Property Cedula() As String
        Get
            Return Me._Cedula
        End Get
        Set(ByVal Value As String)
            Me._Cedula = Value
        End Set
    End Property
    Public Property Direccion() As String
        Get
            Return Me._Direccion
        End Get
        Set(ByVal Value As String)
            Me._Direccion = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return Me._Email
        End Get
        Set(ByVal Value As String)
            Me._Email = Value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return Me._Fax
        End Get
        Set(ByVal Value As String)
            Me._Fax = Value
        End Set
    End Property
    Public Property Telefono() As String
        Get
            Return Me._Telefono
        End Get
        Set(ByVal Value As String)
            Me._Telefono = Value
        End Set
    End Property
    Public Property Site() As String
        Get
            Return Me._Site
        End Get
        Set(ByVal Value As String)
            Me._Site = Value
        End Set
    End Property
    Public Property Mision() As String
        Get
            Return Me._Mision
        End Get
        Set(ByVal Value As String)
            Me._Mision = Value
        End Set
    End Property
    Public Property Razon_Social() As String
        Get
            Return Me._Razon_Social
        End Get
        Set(ByVal Value As String)
            Me._Razon_Social = Value
        End Set
    End Property

    Public Property Nombre_Comercial() As String
        Get
            Return Me._Nombre_Comercial
        End Get
        Set(ByVal Value As String)
            Me._Nombre_Comercial = Value
        End Set
    End Property
    Public Property Facebook() As String
        Get
            Return Me._Facebook
        End Get
        Set(ByVal Value As String)
            Me._Facebook = Value
        End Set
    End Property
    Public Property Youtube() As String
        Get
            Return Me._Youtube
        End Get
        Set(ByVal Value As String)
            Me._Youtube = Value
        End Set
    End Property
    Public Property Instagram() As String
        Get
            Return Me._Instagram
        End Get
        Set(ByVal Value As String)
            Me._Instagram = Value
        End Set
    End Property
    Public Property Twitter() As String
        Get
            Return Me._Twitter
        End Get
        Set(ByVal Value As String)
            Me._Twitter = Value
        End Set
    End Property
    Public Property Pinterest() As String
        Get
            Return Me._Pinterest
        End Get
        Set(ByVal Value As String)
            Me._Pinterest = Value
        End Set
    End Property
    ''' <summary>
    ''' Zeroes both ids and empties all fifteen text fields. The order of assignment does not
    ''' matter, since no field depends on another.
    ''' </summary>
    Public Sub Initialize()
        Me._Empresa_Id = 0
        Me._Calendario_Id = 0
        Me._Nombre = ""
        Me._Cedula = ""
        Me._Direccion = ""
        Me._Email = ""
        Me._Fax = ""
        Me._Telefono = ""
        Me._Site = ""
        Me._Mision = ""
        Me._Razon_Social = ""
        Me._Nombre_Comercial = ""
        Me._Facebook = ""
        Me._Youtube = ""
        Me._Instagram = ""
        Me._Pinterest = ""
        Me._Twitter = ""
    End Sub
End Class
End Namespace
