' Holds one card type record as plain data. Each property reads and writes its own private field,
' and no setter checks or converts what it is given. A caller can fill a new instance through the
' setters or call Initialize first. Until Initialize runs, the String fields are Nothing rather
' than empty, because .NET leaves reference fields unset.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Card type record. Tipo_Id and Tarjeta_Id are separate integer fields, and Initialize resets both
''' to 0.
''' </summary>
Public Class TRegEcoTipoTarjeta

    Private _Emp_Id As Integer
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Tarjeta_Id As Integer
    ''' <summary>
    ''' Free String with no check in the setter. Initialize leaves it empty.
    ''' </summary>
    Private _Estado As String
    ''' <summary>
    ''' The security code description and image are kept as plain Strings. Nothing in this class
    ''' loads, parses or checks either of them.
    ''' </summary>
    Private _CodigoSeguridad_Descripcion As String
    Private _CodigoSeguridad_Imagen As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Tarjeta_Id() As Integer
        Get
            Return _Tarjeta_Id
        End Get
        Set(ByVal value As Integer)
            _Tarjeta_Id = value
        End Set
    End Property

    Public Property CodigoSeguridad_Descripcion() As String
        Get
            Return _CodigoSeguridad_Descripcion
        End Get
        Set(ByVal value As String)
            _CodigoSeguridad_Descripcion = value
        End Set
    End Property

    Public Property CodigoSeguridad_Imagen() As String
        Get
            Return _CodigoSeguridad_Imagen
        End Get
        Set(ByVal value As String)
            _CodigoSeguridad_Imagen = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all seven fields. Strings become empty, never Nothing.
    ''' </summary>
    Public Sub Initialize()
        ' Integers go back to 0, which is also their value in a new instance. After Initialize, a
        ' zero id looks the same as one that was never set.
        _Emp_Id = 0
        _Tipo_Id = 0
        ' Strings become "" here, while in a new instance they are Nothing. A test such as Is
        ' Nothing gives a different answer depending on whether Initialize has run, although
        ' String.IsNullOrEmpty treats both cases alike.
        _Nombre = ""
        _Tarjeta_Id = 0
        _Estado = ""
        _CodigoSeguridad_Descripcion = ""
        _CodigoSeguridad_Imagen = ""
    End Sub

End Class
End Namespace
