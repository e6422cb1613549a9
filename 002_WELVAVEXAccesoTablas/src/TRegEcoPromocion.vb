' Holds one promotion record: ids for Emp_Id, Suc_Id and the promotion itself, a start and end
' date, message, image, state, link data, section, terms text with a terms type, and the id and
' time of the last update. Properties are plain pass-throughs to private fields and do no
' validation, so the order of Fecha_Inicio and Fecha_Final is not enforced here. Initialize is the
' only member with logic, and it supplies non-zero starting values for the dates, Estado and
' Terminos_Condiciones_Tipo.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoPromocion
    Private _Emp_Id As Integer
    Private _Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Fecha_Inicio and Fecha_Final are stored independently; nothing in this class checks that the
    ''' start comes before the end.
    ''' </summary>
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    Private _Mensaje As String
    Private _Imagen As String
    Private _Estado As String
    Private _Usuario_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Before Initialize runs, this and the other two Date fields hold Date.MinValue by language
    ''' default, not the current time.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _Terminos_Condiciones As String
    ''' <summary>
    ''' The terms type is an Integer, while the related terms text is kept in a separate String
    ''' field.
    ''' </summary>
    Private _Terminos_Condiciones_Tipo As Integer
    Private _LinkRuta As String
    Private _LinkTipo As Integer
    Private _Seccion As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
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

    Public Property Terminos_Condiciones() As String
        Get
            Return _Terminos_Condiciones
        End Get
        Set(ByVal value As String)
            _Terminos_Condiciones = value
        End Set
    End Property

    Public Property Terminos_Condiciones_Tipo() As Integer
        Get
            Return _Terminos_Condiciones_Tipo
        End Get
        Set(ByVal value As Integer)
            _Terminos_Condiciones_Tipo = value
        End Set
    End Property

    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As Date)
            _Fecha_Inicio = value
        End Set
    End Property

    Public Property Fecha_Final() As Date
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal value As Date)
            _Fecha_Final = value
        End Set
    End Property

    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(ByVal value As String)
            _Mensaje = value
        End Set
    End Property

    Public Property Imagen() As String
        Get
            Return _Imagen
        End Get
        Set(ByVal value As String)
            _Imagen = value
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

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property LinkRuta() As String
        Get
            Return _LinkRuta
        End Get
        Set(ByVal value As String)
            _LinkRuta = value
        End Set
    End Property

    Public Property LinkTipo() As Integer
        Get
            Return _LinkTipo
        End Get
        Set(ByVal value As Integer)
            _LinkTipo = value
        End Set
    End Property

    Public Property Seccion() As Integer
        Get
            Return _Seccion
        End Get
        Set(ByVal value As Integer)
            _Seccion = value
        End Set
    End Property

    ''' <summary>
    ''' Sets ids, LinkTipo and Seccion to 0 and text fields to "", but gives three fields non-empty
    ''' starting values: all three dates, Estado and the terms type.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Id = 0
        _Suc_Id = 0
        _Nombre = ""
        ' Each of the three dates reads Now separately, so Fecha_Inicio, Fecha_Final and
        ' Fec_Actualizacion can differ by a few ticks rather than being exactly equal.
        _Fecha_Inicio = Now
        _Fecha_Final = Now
        _Mensaje = ""
        _Imagen = ""
        ' A freshly initialized promotion has Estado "P" rather than an empty string.
        _Estado = "P"
        _Usuario_Id = 0
        _Fec_Actualizacion = Now
        _Terminos_Condiciones = ""
        ' The text "1" is converted on assignment, so Terminos_Condiciones_Tipo starts at the
        ' integer 1, not 0.
        _Terminos_Condiciones_Tipo = "1"
        _LinkRuta = ""
        _LinkTipo = 0
        _Seccion = 0
    End Sub
End Class
End Namespace
