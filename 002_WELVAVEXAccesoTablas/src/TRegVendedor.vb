' Holds one seller record: keys, name parts, a full-name string, an active flag and an interface
' code. It also records the related cadena twice, as the Cadena_Id and Cadena_Nombre values and as
' a TRegCadena object. The properties only store values, and none of them updates another.
' Initialize resets the fields, marks the seller active and creates a new TRegCadena, so Cadena is
' Nothing until Initialize runs or a caller assigns it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegVendedor
    Private _Emp_Id As Integer
    Private _Vendedor_Id As Integer
    Private _Nombre As String
    Private _Apellido1 As String
    Private _Apellido2 As String
    ''' <summary>
    ''' _Nombre_Completo is stored, not built from _Nombre, _Apellido1 and _Apellido2. Changing a
    ''' name part leaves it as it was.
    ''' </summary>
    Private _Nombre_Completo As String
    Private _Activo As Boolean
    ''' <summary>
    ''' _Cadena_Id and _Cadena_Nombre are kept apart from _Cadena. Assigning the Cadena property
    ''' does not set either of them.
    ''' </summary>
    Private _Cadena_Id As Integer
    Private _Cadena_Nombre As String
    Private _Codigo_Interfaz As String
    Private _Cadena As TRegCadena

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Vendedor_Id As Integer
        Get
            Return _Vendedor_Id
        End Get
        Set(ByVal Value As Integer)
            _Vendedor_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Apellido1 As String
        Get
            Return _Apellido1
        End Get
        Set(ByVal Value As String)
            _Apellido1 = Value
        End Set
    End Property


    Public Property Apellido2 As String
        Get
            Return _Apellido2
        End Get
        Set(ByVal Value As String)
            _Apellido2 = Value
        End Set
    End Property


    Public Property Nombre_Completo As String
        Get
            Return _Nombre_Completo
        End Get
        Set(ByVal Value As String)
            _Nombre_Completo = Value
        End Set
    End Property


    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Public Property Cadena_Id As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property

    Public Property Codigo_Interfaz As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(ByVal Value As String)
            _Codigo_Interfaz = Value
        End Set
    End Property

    Public Property Cadena As TRegCadena
        Get
            Return _Cadena
        End Get
        Set(ByVal Value As TRegCadena)
            _Cadena = Value
        End Set
    End Property

    Public Property Cadena_Nombre As String
        Get
            Return _Cadena_Nombre
        End Get
        Set(ByVal value As String)
            _Cadena_Nombre = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Vendedor_Id = 0
        _Nombre = ""
        _Apellido1 = ""
        _Apellido2 = ""
        _Nombre_Completo = ""
        ' _Activo starts as True, so a reset seller counts as active while the other fields are
        ' zero or empty.
        _Activo = True
        _Cadena_Id = 0
        _Codigo_Interfaz = ""
        _Cadena_Nombre = ""
        ' Each call creates a new TRegCadena, so any earlier Cadena object is replaced rather than
        ' reset in place.
        _Cadena = New TRegCadena
    End Sub

End Class
End Namespace
