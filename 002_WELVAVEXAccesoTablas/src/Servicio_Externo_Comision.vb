' Holds one commission row for a service, keyed by Emp_Id, Servicio_Id, Autorizador_Id and
' Comision_Id, with minimum, maximum, percentage, fixed-amount and name values.
' TRegServicioExternoComision keeps the values in private fields behind read-write properties. Its
' Initialize method resets an instance so it can be reused. ClsComisionServExterno carries the
' same eleven values as public fields. Nothing in this file copies values between the two shapes
' or works out a commission from them, so callers both fill and read every value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicioExternoComision
    Private _Emp_Id As Integer
    Private _Servicio_Id                As Integer
    Private _Autorizador_Id             As Integer
    Private _Comision_Id                As Integer
    ''' <summary>
    ''' Stored as Double, although the Comision_Tipo property below reads and writes Integer.
    ''' </summary>
    Private _Comision_Tipo              As Double
    Private _Comision_Monto_Minimo      As Double
    Private _Comision_Monto_Maximo      As Double
    Private _Comision_Porcentaje        As Double
    Private _Comision_Monto_Fijo        As Double
    Private _Comision_Nombre            As String
    Private _Comision_Porcentaje_Monto_Minimo As Double

    Public Sub New()

    End Sub

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property
    Public Property Comision_Id() As Integer
        Get
            Return _Comision_Id
        End Get
        Set(ByVal value As Integer)
            _Comision_Id = value
        End Set
    End Property
    ''' <summary>
    ''' The Integer property sits over a Double field. Only this setter and Initialize write the
    ''' field, so it always holds a whole number and reads back unchanged through the getter's
    ''' implicit conversion.
    ''' </summary>
    Public Property Comision_Tipo() As Integer
        Get
            Return _Comision_Tipo
        End Get
        Set(ByVal value As Integer)
            _Comision_Tipo = value
        End Set
    End Property
    Public Property Comision_Monto_Minimo() As Double
        Get
            Return _Comision_Monto_Minimo
        End Get
        Set(ByVal value As Double)
            _Comision_Monto_Minimo = value
        End Set
    End Property
    Public Property Comision_Monto_Maximo() As Double
        Get
            Return _Comision_Monto_Maximo
        End Get
        Set(ByVal value As Double)
            _Comision_Monto_Maximo = value
        End Set
    End Property
    Public Property Comision_Porcentaje() As Double
        Get
            Return _Comision_Porcentaje
        End Get
        Set(ByVal value As Double)
            _Comision_Porcentaje = value
        End Set
    End Property
    Public Property Comision_Monto_Fijo() As Double
        Get
            Return _Comision_Monto_Fijo
        End Get
        Set(ByVal value As Double)
            _Comision_Monto_Fijo = value
        End Set
    End Property
    Public Property Comision_Nombre() As String
        Get
            Return _Comision_Nombre
        End Get
        Set(ByVal value As String)
            _Comision_Nombre = value
        End Set
    End Property
    Public Property Comision_Porcentaje_Monto_Minimo() As Double
        Get
            Return _Comision_Porcentaje_Monto_Minimo
        End Get
        Set(ByVal value As Double)
            _Comision_Porcentaje_Monto_Minimo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the instance for reuse. Assigning Nothing to the numeric fields gives them their
    ''' default of 0, and the name becomes an empty string rather than null, so code reading
    ''' Comision_Nombre after this call gets text it can use directly.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = Nothing
        _Servicio_Id = Nothing
        _Autorizador_Id = Nothing
        _Comision_Id = Nothing
        _Comision_Tipo = Nothing
        _Comision_Monto_Minimo = Nothing
        _Comision_Monto_Maximo = Nothing
        _Comision_Porcentaje = Nothing
        _Comision_Monto_Fijo = Nothing
        _Comision_Nombre = String.Empty
        _Comision_Porcentaje_Monto_Minimo = Nothing
    End Sub

End Class

''' <summary>
''' Field-only counterpart with the same member names and no reset method: a new instance starts
''' with zeros and a null Comision_Nombre. Here Comision_Tipo is Double throughout, so assigning it
''' to the other class's Integer property goes through VB's numeric conversion, which rounds halves
''' to the nearest even number (2.5 becomes 2, 3.5 becomes 4).
''' </summary>
Public Class ClsComisionServExterno
    Public Emp_Id As Integer
    Public Servicio_Id As Integer
    Public Autorizador_Id As Integer
    Public Comision_Id As Integer
    Public Comision_Tipo As Double
    Public Comision_Monto_Minimo As Double
    Public Comision_Monto_Maximo As Double
    Public Comision_Porcentaje As Double
    Public Comision_Monto_Fijo As Double
    Public Comision_Nombre As String
    Public Comision_Porcentaje_Monto_Minimo As Double

End Class
End Namespace
