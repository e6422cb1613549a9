' Holds one mailing-list record: its identity and name, a generation id and date, a state, the
' user id, and a group of criteria made of four nullable dates, five integer Filtro slots and an
' article id. Properties store values unchanged, with no cross-checks between fields. Initialize
' gives the defaults, including the state code "P".
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMailingList
    '============================================
    ' MailingList Table Structure 
    ' ======================================================================
    Private _Emp_Id As Integer
    Private _Id As Integer
    Private _Nombre As String
    Private _Generar_Id As Integer
    Private _Fecha_Generacion As DateTime
    Private _Estado As String
    Private _Fec_Actualizacion As DateTime
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' These four criteria are Nullable(Of Date), so a criterion can be left unset with Nothing. A
    ''' fresh instance from New already has them as Nothing, because no constructor here runs
    ''' Initialize.
    ''' </summary>
    Private _Dias_No_Compra As Nullable(Of Date)
    Private _Edad1 As Nullable(Of Date)
    Private _Edad2 As Nullable(Of Date)
    Private _Filtro1 As Integer
    Private _Filtro2 As Integer
    Private _Filtro3 As Integer
    Private _Filtro4 As Integer
    Private _Filtro5 As Integer
    ''' <summary>
    ''' Articulo_Id is a Long, while TRegMonederoPlanArticulo keeps its article id as a String, so
    ''' moving a value between the two needs a conversion that only succeeds for numeric text.
    ''' </summary>
    Private _Articulo_Id As Long
    Private _DiasUltArtCompra As Nullable(Of Date)

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(Value As Integer)
            _Id = Value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Generar_Id() As Integer
        Get
            Return _Generar_Id
        End Get
        Set(Value As Integer)
            _Generar_Id = Value
        End Set
    End Property
    Public Property Fecha_Generacion() As DateTime
        Get
            Return _Fecha_Generacion
        End Get
        Set(Value As DateTime)
            _Fecha_Generacion = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(Value As String)
            _Estado = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Dias_No_Compra() As Nullable(Of Date)
        Get
            Return _Dias_No_Compra
        End Get
        Set(Value As Nullable(Of Date))
            _Dias_No_Compra = Value
        End Set
    End Property
    Public Property Edad1() As Nullable(Of Date)
        Get
            Return _Edad1
        End Get
        Set(Value As Nullable(Of Date))
            _Edad1 = Value
        End Set
    End Property
    Public Property Edad2() As Nullable(Of Date)
        Get
            Return _Edad2
        End Get
        Set(Value As Nullable(Of Date))
            _Edad2 = Value
        End Set
    End Property

    Public Property DiasUltArtCompra() As Nullable(Of Date)
        Get
            Return _DiasUltArtCompra
        End Get
        Set(Value As Nullable(Of Date))
            _DiasUltArtCompra = Value
        End Set
    End Property

    Public Property Filtro1() As Integer
        Get
            Return _Filtro1
        End Get
        Set(Value As Integer)
            _Filtro1 = Value
        End Set
    End Property
    Public Property Filtro2() As Integer
        Get
            Return _Filtro2
        End Get
        Set(Value As Integer)
            _Filtro2 = Value
        End Set
    End Property
    Public Property Filtro3() As Integer
        Get
            Return _Filtro3
        End Get
        Set(Value As Integer)
            _Filtro3 = Value
        End Set
    End Property
    Public Property Filtro4() As Integer
        Get
            Return _Filtro4
        End Get
        Set(Value As Integer)
            _Filtro4 = Value
        End Set
    End Property
    Public Property Filtro5() As Integer
        Get
            Return _Filtro5
        End Get
        Set(Value As Integer)
            _Filtro5 = Value
        End Set
    End Property
    Public Property Articulo_Id() As Long
        Get
            Return _Articulo_Id
        End Get
        Set(Value As Long)
            _Articulo_Id = Value
        End Set
    End Property
    '=======================
    Public Sub Initialize()
        ' Estado starts as "P" rather than empty, so a freshly initialized record already carries
        ' that state code.
        _Emp_Id = 0
        _Id = 0
        _Nombre = ""
        _Estado = "P"
        ' Fecha_Generacion and Fec_Actualizacion each take the current local time from a separate
        ' Now call, so they can differ by a few ticks.
        _Fecha_Generacion = Now
        _Fec_Actualizacion = Now
        _Generar_Id = 0
        _Usuario_Id = 0
        ' The nullable date criteria get Now, not Nothing, so after Initialize HasValue is True
        ' for all four. To leave a criterion unset, assign Nothing after this call.
        _Dias_No_Compra = Now
        _Edad1 = Now
        _Edad2 = Now
        _Filtro1 = 0
        _Filtro2 = 0
        _Filtro3 = 0
        _Filtro4 = 0
        _Filtro5 = 0
        _Articulo_Id = 0
        _DiasUltArtCompra = Now
    End Sub

End Class
End Namespace
