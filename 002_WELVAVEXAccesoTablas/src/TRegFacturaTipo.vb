' Wraps five values in fields grouped under regions; each property stores and returns its value
' unchanged, and Initialize resets them all.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaTipo
#Region "Variables"
    Private _Emp_id As Integer
    Private _Factura_Tipo_id As Integer
    Private _Tipo_Nombre As String
    ''' <summary>
    ''' Boolean, so it has no third unknown state; it starts as False, and Initialize sets it to
    ''' False again.
    ''' </summary>
    Private _Es_Local As Boolean
    Private _Fec_Actualizacion As Date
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
    Public Property Factura_Tipo_id() As Integer
        Get
            Return _Factura_Tipo_id
        End Get
        Set(ByVal Value As Integer)
            _Factura_Tipo_id = Value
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
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Es_Local As Boolean
        Get
            Return _Es_Local
        End Get
        Set(value As Boolean)
            _Es_Local = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Resets all five fields. Tipo_Nombre becomes empty text instead of Nothing, and the date
    ''' becomes 1900-01-01, so those values mark a record that has not been filled.
    ''' </summary>
    Sub Initialize()
        _Emp_id = 0
        _Factura_Tipo_id = 0
        _Tipo_Nombre = ""
        _Es_Local = False
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
