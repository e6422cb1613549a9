' Links one discount to one commercial brand within a company as a mutable record with its own
' sequence number and update time. Initialize resets all five fields.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuentoVentaMarcaComercial

    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    ''' <summary>
    ''' Marca_Comercial_Id is a Long, the same width as TRegMarcaComercial.Id, so any brand id
    ''' stored there fits here without narrowing.
    ''' </summary>
    Private _Marca_Comercial_Id As Long
    Private _Fec_Actualizacion As DateTime
    ''' <summary>
    ''' Consecutivo is held apart from Descuento_Id. Nothing in this class assigns or increments it;
    ''' it is reset to 0 like the other fields.
    ''' </summary>
    Private _Consecutivo As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Descuento_Id() As Integer
        Get
            Return _Descuento_Id
        End Get
        Set(ByVal Value As Integer)
            _Descuento_Id = Value
        End Set
    End Property

    Public Property Marca_Comercial_Id() As Long
        Get
            Return _Marca_Comercial_Id
        End Get
        Set(ByVal Value As Long)
            _Marca_Comercial_Id = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property


    Public Sub Initialize()

        _Emp_Id = 0
        _Descuento_Id = 0
        _Marca_Comercial_Id = 0
        ' The reset date becomes 1 January 1900 through string conversion, not the Date default of
        ' 1 January 0001.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0

    End Sub

End Class
End Namespace
