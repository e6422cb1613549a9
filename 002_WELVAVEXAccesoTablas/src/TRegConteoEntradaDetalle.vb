Namespace WELVAVEX.AccesoTablas
Public Class TRegConteoEntradaDetalle

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Conteo_Tipo As Integer
    Private _Conteo_Documento As Integer
    Private _Conteo_id As Integer
    Private _Articulo_id As String
    ''' <summary>
    ''' The counted quantity is a Double, so fractional counts such as 2.5 can be stored.
    ''' </summary>
    Private _Detalle_Cantidad_Conteo As Double
    Private _Detalle_Estado As String
    ''' <summary>
    ''' Two separate name fields, _Detalle_Art_Nombre and _Articulo_Nombre, are each set on their
    ''' own; nothing here copies one into the other.
    ''' </summary>
    Private _Detalle_Art_Nombre As String
    Private _Articulo_Nombre As String
    Private _Articulo_Decimales As Boolean


    ''' <summary>
    ''' The property is typed String over a Boolean field. Reads give the Boolean's string form,
    ''' "True" or "False", and writes go through Visual Basic's run-time String-to-Boolean
    ''' conversion.
    ''' </summary>
    Public Property Articulo_Decimales() As String
        Get
            Return _Articulo_Decimales
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Decimales = Value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_id = Value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_id = Value
        End Set
    End Property

    Public Property Conteo_Tipo() As Integer
        Get
            Return Me._Conteo_Tipo
        End Get
        Set(ByVal Value As Integer)
            Me._Conteo_Tipo = Value
        End Set
    End Property
    Public Property Conteo_Documento() As Integer
        Get
            Return Me._Conteo_Documento
        End Get
        Set(ByVal Value As Integer)
            Me._Conteo_Documento = Value
        End Set
    End Property

    Public Property Conteo_id() As Integer
        Get
            Return Me._Conteo_id
        End Get
        Set(ByVal Value As Integer)
            Me._Conteo_id = Value
        End Set
    End Property

    Public Property Articulo_id() As String
        Get
            Return Me._Articulo_id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_id = Value
        End Set
    End Property

    Public Property Detalle_Cantidad_Conteo() As Double
        Get
            Return Me._Detalle_Cantidad_Conteo
        End Get
        Set(ByVal Value As Double)
            Me._Detalle_Cantidad_Conteo = Value
        End Set
    End Property

    Public Property Detalle_Estado() As String
        Get
            Return Me._Detalle_Estado
        End Get
        Set(ByVal Value As String)
            Me._Detalle_Estado = Value
        End Set
    End Property

    Public Property Detalle_Art_Nombre() As String
        Get
            Return Me._Detalle_Art_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Detalle_Art_Nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Initialize gives every field a defined value, so strings read as "" instead of Nothing on a
    ''' reused or fresh line.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_id = 0
        Me._Conteo_Tipo = 0
        Me._Conteo_Documento = 0
        Me._Conteo_id = 0
        Me._Articulo_id = ""
        Me._Detalle_Cantidad_Conteo = 0
        Me._Detalle_Estado = ""
        Me._Detalle_Art_Nombre = ""
        Me._Articulo_Nombre = ""
        Me._Articulo_Decimales = False
    End Sub

End Class
End Namespace
