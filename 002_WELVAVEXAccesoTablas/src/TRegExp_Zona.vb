' Holds one zone record: company, CC_id and zone ids, a description and a detail text, a start and
' an end time, and a last-update date. Properties read and write their fields without checks, so
' nothing orders HoraInicio before HoraFinal. Initialize sets ids to 0, text to empty and all
' three Date fields to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Zona
    Private _Emp_Id As Integer
    Private _CC_id As Integer
    Private _Zona_id As Integer
    Private _Descripcion As String
    Private _Detalle As String
    ''' <summary>
    ''' HoraInicio and HoraFinal are full Date values, not TimeSpan. After Initialize both are
    ''' midnight of 1 January 1900, so start and end are equal until a caller sets them.
    ''' </summary>
    Private _HoraInicio As Date
    Private _HoraFinal As Date
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property CC_id() As Integer
        Get
            Return _CC_id
        End Get
        Set(value As Integer)
            _CC_id = value
        End Set
    End Property

    Public Property Zona_id() As Integer
        Get
            Return _Zona_id
        End Get
        Set(value As Integer)
            _Zona_id = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property
    Public Property Detalle() As String
        Get
            Return _Detalle
        End Get
        Set(value As String)
            _Detalle = value
        End Set
    End Property
    Public Property HoraInicio() As Date
        Get
            Return _HoraInicio
        End Get
        Set(value As Date)
            _HoraInicio = value
        End Set
    End Property
    Public Property HoraFinal() As Date
        Get
            Return _HoraFinal
        End Get
        Set(value As Date)
            _HoraFinal = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Sub Initialize()
        _Emp_Id = 0
        _CC_id = 0
        _Zona_id = 0
        _Descripcion = ""
        _Detalle = ""
        ' Strings become Dates here through implicit conversion, which requires Option Strict Off.
        _HoraInicio = ("1900/01/01")
        _HoraFinal = ("1900/01/01")
        _Fec_Actualizacion = ("1900/01/01")
    End Sub
End Class
End Namespace
