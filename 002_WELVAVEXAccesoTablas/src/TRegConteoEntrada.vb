Namespace WELVAVEX.AccesoTablas
Public Class TRegConteoEntrada

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    ''' <summary>
    ''' Emp_id, Suc_id, Conteo_Tipo, Conteo_Documento and Conteo_id are the same five values
    ''' TRegConteoEntradaDetalle repeats on each line. Keep them equal when pairing a header with
    ''' its lines.
    ''' </summary>
    Private _Conteo_Tipo As Integer
    Private _Conteo_Documento As Integer
    Private _Conteo_id As Integer
    Private _Conteo_Fecha As Date
    ''' <summary>
    ''' _Conteo_Estado is free text with no restriction on its values; it is blank after Initialize.
    ''' </summary>
    Private _Conteo_Estado As String
    Private _Conteo_Fecha_Aplica As Date
    Private _Conteo_Usuario_Aplica As Integer
    Private _Conteo_Usuario_Crea As Integer

    ''' <summary>
    ''' _Detalle stores a reference, not a copy, of whatever DataSet is assigned.
    ''' </summary>
    Private _Detalle As DataSet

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

    Public Property Conteo_Fecha() As Date
        Get
            Return Me._Conteo_Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Conteo_Fecha = Value
        End Set
    End Property

    Public Property Conteo_Estado() As String
        Get
            Return Me._Conteo_Estado
        End Get
        Set(ByVal Value As String)
            Me._Conteo_Estado = Value
        End Set
    End Property

    Public Property Conteo_Fecha_Aplica() As Date
        Get
            Return Me._Conteo_Fecha_Aplica
        End Get
        Set(ByVal Value As Date)
            Me._Conteo_Fecha_Aplica = Value
        End Set
    End Property


    Public Property Conteo_Usuario_Aplica() As Integer
        Get
            Return Me._Conteo_Usuario_Aplica
        End Get
        Set(ByVal Value As Integer)
            Me._Conteo_Usuario_Aplica = Value
        End Set
    End Property

    Public Property Conteo_Usuario_Crea() As Integer
        Get
            Return Me._Conteo_Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            Me._Conteo_Usuario_Crea = Value
        End Set
    End Property
    ''' <summary>
    ''' Getter and setter share one instance with the caller, so changes made through either side
    ''' are visible to both.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As DataSet)
            Me._Detalle = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize resets the header in place so one instance can serve successive counts.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_id = 0
        Me._Conteo_Tipo = 0
        Me._Conteo_Documento = 0
        Me._Conteo_id = 0
        ' The "1900/01/01" literal becomes 1 January 1900 through run-time string conversion.
        Me._Conteo_Fecha = "1900/01/01"
        Me._Conteo_Estado = ""
        Me._Conteo_Fecha_Aplica = "1900/01/01"
        Me._Conteo_Usuario_Aplica = 0
        Me._Conteo_Usuario_Crea = 0
        ' Detalle is Nothing after Initialize; test for Nothing before reading its tables.
        Me._Detalle = Nothing

    End Sub

End Class
End Namespace
