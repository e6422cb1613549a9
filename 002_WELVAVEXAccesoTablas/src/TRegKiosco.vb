' Describes one kiosk row: company id, kiosk id, name, type id and type name, plus a last-update
' timestamp, all as plain get/set properties. Initialize resets five of the six fields.
Namespace WELVAVEX.AccesoTablas

Public Class TRegKiosco
#Region "Variables"
    Private _Emp_id As Integer
    Private _Id As Integer
    Private _Nombre As String
    Private _Tipo_Id As Integer
    Private _Tipo_Nombre As String
    ''' <summary>
    ''' Declared as DateTime rather than the Date used in the other classes. In Visual Basic both
    ''' keywords name the same System.DateTime type, so values move between them without conversion.
    ''' </summary>
    Private _Fec_Ult_Actualizacion As DateTime
#End Region

#Region "Propiedades"
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Tipo_Nombre() As String
        Get
            Return _Tipo_Nombre
        End Get
        Set(ByVal Value As String)
            _Tipo_Nombre = Value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Fec_Ult_Actualizacion() As DateTime
        Get
            Return _Fec_Ult_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Ult_Actualizacion = Value
        End Set
    End Property

#End Region

#Region "Inicializar"
    ''' <summary>
    ''' The timestamp is not touched here. It keeps whatever it held before, or DateTime.MinValue on
    ''' a fresh instance, so assign it explicitly if a reset record must carry a date.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Id = 0
        _Nombre = ""
        _Tipo_Id = 0
        _Tipo_Nombre = ""
    End Sub
#End Region
End Class
End Namespace
