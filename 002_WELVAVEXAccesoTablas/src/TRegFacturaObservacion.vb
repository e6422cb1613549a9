' Holds one TRegFacturaObservacion record in memory: an Observ_Id with descriptive text, an Orden,
' a Relacion number, several Boolean flags and two dates. Each property reads and writes one
' private field directly. Initialize sets every field to a fixed value, but one date is taken from
' the system clock rather than a constant.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaObservacion


    Private _Observ_Id As Integer
    Private _Nombre As String
    Private _Tipo As String
    Private _Tipo_Busqueda As String
    Private _Orden As Integer
    ''' <summary>
    ''' The Boolean flags are separate fields. Setting one never changes another, and no combination
    ''' is rejected here.
    ''' </summary>
    Private _Observ_Columna As Boolean
    ''' <summary>
    ''' _Imprime and _Imprimir are two independent fields. _Imprime is exposed as Observ_Imprime and
    ''' _Imprimir as Imprimir, so writing through one property leaves the other value unchanged.
    ''' </summary>
    Private _Imprime As Boolean
    Private _Observ_Activa As Boolean
    Private _Imprimir As Boolean
    Private _Relacion As Integer
    Private _Agregar As Boolean
    Private _ActivarMultiple As Boolean
    Private _Fec_Actualizacion As Date
    Private _Observ_Ultimo_Carga As Date
    Public Property Observ_Id() As Integer
        Get
            Return Me._Observ_Id
        End Get

        Set(ByVal value As Integer)
            Me._Observ_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get

        Set(ByVal value As String)
            Me._Tipo = value
        End Set
    End Property
    Public Property Tipo_Busqueda() As String
        Get
            Return Me._Tipo_Busqueda
        End Get

        Set(ByVal value As String)
            Me._Tipo_Busqueda = value
        End Set
    End Property
    Public Property Orden() As Integer
        Get
            Return Me._Orden
        End Get

        Set(ByVal value As Integer)
            Me._Orden = value
        End Set
    End Property
    Public Property Observ_Columna() As Boolean
        Get
            Return Me._Observ_Columna
        End Get

        Set(ByVal value As Boolean)
            Me._Observ_Columna = value
        End Set
    End Property
    ''' <summary>
    ''' The property name differs from its field: Observ_Imprime reads and writes _Imprime, not
    ''' _Imprimir.
    ''' </summary>
    Public Property Observ_Imprime() As Boolean
        Get
            Return Me._Imprime
        End Get

        Set(ByVal value As Boolean)
            Me._Imprime = value
        End Set
    End Property
    Public Property Observ_Activa() As Boolean
        Get
            Return Me._Observ_Activa
        End Get

        Set(ByVal value As Boolean)
            Me._Observ_Activa = value
        End Set
    End Property
    ''' <summary>
    ''' Imprimir reads and writes _Imprimir, which is separate from the value behind Observ_Imprime.
    ''' </summary>
    Public Property Imprimir() As Boolean
        Get
            Return Me._Imprimir
        End Get

        Set(ByVal value As Boolean)
            Me._Imprimir = value
        End Set
    End Property
    Public Property Relacion() As Integer
        Get
            Return Me._Relacion
        End Get

        Set(ByVal value As Integer)
            Me._Relacion = value
        End Set
    End Property
    Public Property Agregar() As Boolean
        Get
            Return Me._Agregar
        End Get

        Set(ByVal value As Boolean)
            Me._Agregar = value
        End Set
    End Property
    Public Property ActivarMultiple() As Boolean
        Get
            Return Me._ActivarMultiple
        End Get

        Set(ByVal value As Boolean)
            Me._ActivarMultiple = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get

        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    Public Property Observ_Ultimo_Carga() As Date
        Get
            Return Me._Observ_Ultimo_Carga
        End Get

        Set(ByVal value As Date)
            Me._Observ_Ultimo_Carga = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all fourteen fields. Strings become empty text, integers become zero, and
    ''' Fec_Actualizacion becomes 1 January 1900 through implicit conversion from text.
    ''' </summary>
    Public Sub Initialize()

        Me._Observ_Id = 0
        Me._Nombre = ""
        Me._Tipo = ""
        Me._Orden = 0
        Me._Fec_Actualizacion = "1900/01/01"

        ' Assigning the integer 0 to a Boolean converts it implicitly to False. Every flag in this
        ' block therefore starts as False.
        Me._Imprime = 0
        Me._Observ_Activa = 0
        Me._Tipo_Busqueda = ""
        Me._Observ_Columna = 0
        Me._Imprimir = 0
        Me._Relacion = 0
        Me._Agregar = 0
        Me._ActivarMultiple = 0

        ' This is the only field reset to a non-constant. It takes the current local date and
        ' time, so two records initialized at different moments hold different Observ_Ultimo_Carga
        ' values.
        Me._Observ_Ultimo_Carga = Now


    End Sub
End Class
End Namespace
