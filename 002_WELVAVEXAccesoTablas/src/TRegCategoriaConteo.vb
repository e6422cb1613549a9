' Header of a count for one Categoria_Conteo_id in a warehouse. It holds the ids, the
' Bodega_Nombre and Usuario_Nombre text, a comment and estado, the creation and application dates
' and users, and the lines in a DataSet. Categoria_Conteo_id is Int64, while the other ids are
' Int32. A new instance has Nothing in its strings until Initialize runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCategoriaConteo

    Private _Emp_id As Int32
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property

    Private _Suc_id As Int32
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Int32)
            _Suc_id = value
        End Set
    End Property

    Private _Bodega_id As Int32
    Public Property Bodega_id() As Int32
        Get
            Return _Bodega_id
        End Get
        Set(ByVal value As Int32)
            _Bodega_id = value
        End Set
    End Property
    Private _Bodega_Nombre As String
    Public Property Bodega_Nombre() As String
        Get
            Return _Bodega_Nombre
        End Get
        Set(ByVal value As String)
            _Bodega_Nombre = value
        End Set
    End Property

    Private _Categoria_Conteo_id As Int64
    Public Property Categoria_Conteo_id() As Int64
        Get
            Return _Categoria_Conteo_id
        End Get
        Set(ByVal value As Int64)
            _Categoria_Conteo_id = value
        End Set
    End Property

    Private _Conteo_Comentario As String
    Public Property Conteo_Comentario() As String
        Get
            Return _Conteo_Comentario
        End Get
        Set(ByVal value As String)
            _Conteo_Comentario = value
        End Set
    End Property

    Private _Conteo_Fecha As Date
    Public Property Conteo_Fecha() As Date
        Get
            Return _Conteo_Fecha
        End Get
        Set(ByVal value As Date)
            _Conteo_Fecha = value
        End Set
    End Property

    Private _Conteo_Estado As String
    Public Property Conteo_Estado() As String
        Get
            Return _Conteo_Estado
        End Get
        Set(ByVal value As String)
            _Conteo_Estado = value
        End Set
    End Property

    Private _Conteo_Fecha_Aplica As Date
    Public Property Conteo_Fecha_Aplica() As Date
        Get
            Return _Conteo_Fecha_Aplica
        End Get
        Set(ByVal value As Date)
            _Conteo_Fecha_Aplica = value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Private _Conteo_Usuario_Aplica As Integer
    Public Property Conteo_Usuario_Aplica() As Integer
        Get
            Return _Conteo_Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Conteo_Usuario_Aplica = value
        End Set
    End Property

    Private _Usuario_Nombre As String
    Public Property Usuario_Nombre() As String
        Get
            Return _Usuario_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Lines travel as a DataSet rather than as TRegCategoriaConteoDetalle objects. The setter
    ''' stores the reference only, so later changes the caller makes to that DataSet also appear
    ''' here.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Categoria_Conteo_id = 0
        _Conteo_Comentario = ""
        ' Takes the local clock at the moment Initialize runs, so calling it again moves this date
        ' forward.
        _Conteo_Fecha = Now()
        _Conteo_Estado = ""
        ' The application date starts at January 1, 1900, so it differs from Conteo_Fecha, which
        ' takes the current time.
        _Conteo_Fecha_Aplica = CDate("1900/01/01")
        _Usuario_Id = 0
        _Conteo_Usuario_Aplica = 0
        _Usuario_Nombre = ""
        _Bodega_Nombre = ""
        ' Detalle is left as Nothing, so code that reads it after Initialize must check for that
        ' before using its tables.
        _Detalle = Nothing

    End Sub
End Class
End Namespace
