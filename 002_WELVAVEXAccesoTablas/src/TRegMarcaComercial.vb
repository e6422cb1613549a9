' Holds the identity of one commercial brand as a mutable record: company, name, legal name,
' identification, address, phone, e-mail, a permit text, two logo paths and a footer flag. Every
' property stores exactly what it is given, with no format checks on the e-mail, phone or paths.
' Initialize clears the twelve fields; unlike most records in this folder, it has no date field to
' reset.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegMarcaComercial

    ''' <summary>
    ''' The brand Id is a Long, matching the Long brand keys in the discount and branch link
    ''' records.
    ''' </summary>
    Private _Id As Long
    Private _Emp_Id As Integer
    Private _Nombre As String
    Private _Razon_Social As String
    Private _Identificacion As String
    Private _Direccion As String
    Private _Telefono As String
    Private _Email As String
    ''' <summary>
    ''' Logo_Path and Logo_Pie_Path are plain strings. Nothing here checks that a file exists there
    ''' or that the path is absolute.
    ''' </summary>
    Private _Logo_Path As String
    Private _Permiso_DGI As String
    Private _Logo_Pie_Path As String
    ''' <summary>
    ''' Es_Pie is stored beside Logo_Pie_Path, but nothing here ties the flag to whether that path
    ''' is filled in.
    ''' </summary>
    Private _Es_Pie As Boolean

    Public Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal Value As Long)
            _Id = Value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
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

    Public Property Razon_Social() As String
        Get
            Return _Razon_Social
        End Get
        Set(ByVal Value As String)
            _Razon_Social = Value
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

    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal Value As String)
            _Direccion = Value
        End Set
    End Property

    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal Value As String)
            _Telefono = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property

    Public Property Logo_Path() As String
        Get
            Return _Logo_Path
        End Get
        Set(ByVal Value As String)
            _Logo_Path = Value
        End Set
    End Property

    Public Property Permiso_DGI() As String
        Get
            Return _Permiso_DGI
        End Get
        Set(ByVal Value As String)
            _Permiso_DGI = Value
        End Set
    End Property

    Public Property Logo_Pie_Path() As String
        Get
            Return _Logo_Pie_Path
        End Get
        Set(ByVal Value As String)
            _Logo_Pie_Path = Value
        End Set
    End Property

    Public Property Es_Pie() As Boolean
        Get
            Return _Es_Pie
        End Get
        Set(ByVal Value As Boolean)
            _Es_Pie = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears every text field to "" rather than leaving it as Nothing, so string methods can be
    ''' called on it right after a reset without a null check.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Emp_Id = 0
        _Nombre = ""
        _Razon_Social = ""
        _Identificacion = ""
        _Direccion = ""
        _Telefono = ""
        _Email = ""
        _Logo_Path = ""
        _Permiso_DGI = ""
        _Logo_Pie_Path = ""
        ' Es_Pie resets to False, the same value a never-initialized instance holds.
        _Es_Pie = False

    End Sub

End Class
End Namespace
