' Holds one company profile for the dashboard: two ids, name, legal and trade names,
' identification, address and contact fields, mission text and five social-network strings. Every
' property is a plain get/set over a private field. Initialize is the only method with logic and
' sets every field to 0 or an empty string. A freshly constructed instance leaves all its strings
' as Nothing, so callers that expect non-Nothing text need to call Initialize first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEmpresaDash
    ''' <summary>
    ''' The public property for this field is named Emp_Id, not Empresa_Id, so search for Emp_Id
    ''' when tracing where the company id is read or written.
    ''' </summary>
    Private _Empresa_Id As Integer
    ''' <summary>
    ''' _Calendario_Id is an independent integer; nothing in this class relates it to the company
    ''' id.
    ''' </summary>
    Private _Calendario_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Cedula, Email, Fax, Telefono and Site are free text with no format checks, so any string is
    ''' accepted, including an empty one or Nothing.
    ''' </summary>
    Private _Cedula As String
    Private _Direccion As String
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    Private _Site As String
    Private _Mision As String
    Private _Razon_Social As String
    Private _Nombre_Comercial As String
    ''' <summary>
    ''' The social-network fields are plain strings; the class does not check their form or whether
    ''' they are filled in.
    ''' </summary>
    Private _Facebook As String
    Private _Youtube As String
    Private _Instagram As String
    Private _Twitter As String
    Private _Pinterest As String

    Public Property Emp_Id As Integer
        Get
            Return _Empresa_Id
        End Get
        Set(value As Integer)
            _Empresa_Id = value
        End Set
    End Property

    Public Property Calendario_Id As Integer
        Get
            Return _Calendario_Id
        End Get
        Set(value As Integer)
            _Calendario_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Cedula As String
        Get
            Return _Cedula
        End Get
        Set(value As String)
            _Cedula = value
        End Set
    End Property

    Public Property Direccion As String
        Get
            Return _Direccion
        End Get
        Set(value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property

    Public Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set(value As String)
            _Telefono = value
        End Set
    End Property

    Public Property Site As String
        Get
            Return _Site
        End Get
        Set(value As String)
            _Site = value
        End Set
    End Property

    Public Property Mision As String
        Get
            Return _Mision
        End Get
        Set(value As String)
            _Mision = value
        End Set
    End Property

    Public Property Razon_Social As String
        Get
            Return _Razon_Social
        End Get
        Set(value As String)
            _Razon_Social = value
        End Set
    End Property

    Public Property Nombre_Comercial As String
        Get
            Return _Nombre_Comercial
        End Get
        Set(value As String)
            _Nombre_Comercial = value
        End Set
    End Property

    Public Property Facebook As String
        Get
            Return _Facebook
        End Get
        Set(value As String)
            _Facebook = value
        End Set
    End Property

    Public Property Youtube As String
        Get
            Return _Youtube
        End Get
        Set(value As String)
            _Youtube = value
        End Set
    End Property

    Public Property Instagram As String
        Get
            Return _Instagram
        End Get
        Set(value As String)
            _Instagram = value
        End Set
    End Property

    Public Property Twitter As String
        Get
            Return _Twitter
        End Get
        Set(value As String)
            _Twitter = value
        End Set
    End Property

    Public Property Pinterest As String
        Get
            Return _Pinterest
        End Get
        Set(value As String)
            _Pinterest = value
        End Set
    End Property

    ''' <summary>
    ''' Sets both ids to 0 and all fifteen string fields to empty strings, so string members can
    ''' afterwards be used without a Nothing check; for example, Nombre.Length returns 0 instead of
    ''' throwing. A field added to the class must also be reset here, or a reused instance keeps its
    ''' earlier value.
    ''' </summary>
    Public Sub Initialize()
        _Empresa_Id = 0
        _Calendario_Id = 0
        _Nombre = ""
        _Cedula = ""
        _Direccion = ""
        _Email = ""
        _Fax = ""
        _Telefono = ""
        _Site = ""
        _Mision = ""
        _Razon_Social = ""
        _Nombre_Comercial = ""
        _Facebook = ""
        _Youtube = ""
        _Instagram = ""
        ' Pinterest is reset before Twitter, which differs from the declaration order; this has no
        ' effect because each assignment is independent.
        _Pinterest = ""
        _Twitter = ""
    End Sub
End Class
End Namespace
