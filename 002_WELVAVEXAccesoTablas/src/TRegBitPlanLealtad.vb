' Holds one row of data in memory: a Long sequence number, a table name, a Long key, an XML text,
' a user id and an update timestamp, each exposed through a plain get/set property. Nothing is
' validated or computed. Callers fill the fields directly, or call Initialize first to replace the
' runtime defaults with known starting values.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitPlanLealtad

#Region "Variables"

    Private _Consecutivo As Long
    Private _Tabla_Nombre As String
    Private _Llave As Long
    Private _XMl As String
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date

#End Region

#Region "Propiedades"
    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Long)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Tabla_Nombre() As String
        Get
            Return _Tabla_Nombre
        End Get
        Set(ByVal Value As String)
            _Tabla_Nombre = Value
        End Set
    End Property
    Public Property Llave() As Long
        Get
            Return _Llave
        End Get
        Set(ByVal Value As Long)
            _Llave = Value
        End Set
    End Property
    Public Property XMl() As String
        Get
            Return _XMl
        End Get
        Set(ByVal Value As String)
            _XMl = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

#End Region

#Region "Inicializar"

    ''' <summary>
    ''' Resets every field. Strings become empty rather than Nothing, numbers become zero, and the
    ''' timestamp takes the local clock at the moment of the call, so two records initialized a
    ''' second apart carry different times.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Tabla_Nombre = ""
        _Llave = 0
        _XMl = ""
        _Usuario_Id = 0
        _Fec_Actualizacion = Now

    End Sub
#End Region

End Class
End Namespace
