' Holds one customs-office record as plain read/write properties, each backed by a private field
' that the getter returns and the setter overwrites with no checks. Callers fill the properties
' one by one. Initialize is the only logic: it resets every field to a neutral value so the object
' can be reused or can start from known defaults.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAduana

#Region "Propiedades/Campos"

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Private _Aduana_Id As Integer
    Public Property Aduana_Id() As Integer
        Get
            Return _Aduana_Id
        End Get
        Set(ByVal value As Integer)
            _Aduana_Id = value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Private _Direccion As String
    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal value As String)
            _Direccion = value
        End Set
    End Property
    Private _Telefono As String
    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal value As String)
            _Telefono = value
        End Set
    End Property
    Private _Fax As String
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal value As String)
            _Fax = value
        End Set
    End Property
    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property
    ''' <summary>
    ''' Fec_Actualizacion is a value-type Date, so it can never be Nothing; Initialize marks the
    ''' unset state with a fixed sentinel date instead.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Private _CodHacienda As String
    Public Property CodHacienda() As String
        Get
            Return _CodHacienda
        End Get
        Set(ByVal value As String)
            _CodHacienda = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Resets the record. Both ids become 0, every string becomes an empty string rather than
    ''' Nothing, and the update date takes the sentinel, so later code that concatenates or compares
    ''' the strings does not meet Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Aduana_Id = 0
        _Nombre = ""
        _Direccion = ""
        _Telefono = ""
        _Fax = ""
        _Email = ""
        _Fec_Actualizacion = CDate("1900/01/01")
        _CodHacienda = ""
    End Sub

#End Region

End Class
End Namespace
