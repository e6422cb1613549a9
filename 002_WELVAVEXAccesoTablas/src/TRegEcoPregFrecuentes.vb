' Holds one frequently-asked-question row tied to an Emp_Id and an Articulo_Id, with its text
' (PregFrec_Descripcion), a Nombre and a PregFrec_Orden. Each property only reads or writes its
' own backing field, with no checks, so any value a caller sets is kept as given.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoPregFrecuentes
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _PregFrec_Id As Integer
    Private _Nombre As String
    Private _PregFrec_Descripcion As String
    Private _PregFrec_Orden As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property PregFrec_Id() As Integer
        Get
            Return _PregFrec_Id
        End Get
        Set(ByVal value As Integer)
            _PregFrec_Id = value
        End Set
    End Property

    Public Property PregFrec_Descripcion() As String
        Get
            Return _PregFrec_Descripcion
        End Get
        Set(ByVal value As String)
            _PregFrec_Descripcion = value
        End Set
    End Property

    Public Property PregFrec_Orden() As Integer
        Get
            Return _PregFrec_Orden
        End Get
        Set(ByVal value As Integer)
            _PregFrec_Orden = value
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

    ''' <summary>
    ''' Resets every field: numbers go to 0 and strings to "". Before this runs, the string fields
    ''' are Nothing by language default, so callers that read text before Initialize can get Nothing
    ''' rather than "".
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Id = ""
        _PregFrec_Id = 0
        _PregFrec_Descripcion = ""
        _PregFrec_Orden = 0
        _Nombre = ""
    End Sub

End Class
End Namespace
