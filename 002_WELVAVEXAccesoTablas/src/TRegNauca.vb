' Keeps an identifier, a name, eleven Double rate or amount values and an update date, each behind
' a plain read/write property. No property computes or validates anything, so the numeric fields
' are independent of each other and the object returns whatever value was last assigned.
' Initialize resets every field. Until it runs, both strings are Nothing and the date is
' 0001-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNauca
    Private _Emp_Id As Integer
    ''' <summary>
    ''' The identifier is a String, not a number, so leading zeros and non-digit characters survive
    ''' as given. Initialize resets it to "" rather than 0.
    ''' </summary>
    Private _Nauca_Id As String
    Private _Nombre As String
    ''' <summary>
    ''' Advalorem through Venta here, together with DAI through Ganancia_Estimada below, make up
    ''' eleven Double values. This class attaches no unit to them, so whether a value is a
    ''' percentage or an amount is up to the code that reads it.
    ''' </summary>
    Private _Advalorem As Double
    Private _Ley As Double
    Private _Otro As Double
    Private _Selectivo As Double
    Private _Sobretasa As Double
    Private _Venta As Double
    Private _Fec_Actualizacion As Date
    Private _DAI As Double
    Private _IDA As Double
    Private _IFAM As Double
    Private _Especifico As Double
    Private _Ganancia_Estimada As Double
    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Nauca_Id As String
        Get
            Return _Nauca_Id
        End Get
        Set(value As String)
            _Nauca_Id = value
        End Set
    End Property
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Advalorem As Double
        Get
            Return _Advalorem
        End Get
        Set(value As Double)
            _Advalorem = value
        End Set
    End Property
    Public Property Ley As Double
        Get
            Return _Ley
        End Get
        Set(value As Double)
            _Ley = value
        End Set
    End Property
    Public Property Otro As Double
        Get
            Return _Otro
        End Get
        Set(value As Double)
            _Otro = value
        End Set
    End Property
    Public Property Selectivo As Double
        Get
            Return _Selectivo
        End Get
        Set(value As Double)
            _Selectivo = value
        End Set
    End Property
    Public Property Sobretasa As Double
        Get
            Return _Sobretasa
        End Get
        Set(value As Double)
            _Sobretasa = value
        End Set
    End Property
    Public Property Venta As Double
        Get
            Return _Venta
        End Get
        Set(value As Double)
            _Venta = value
        End Set
    End Property
    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property DAI As Double
        Get
            Return _DAI
        End Get
        Set(value As Double)
            _DAI = value
        End Set
    End Property
    Public Property IDA As Double
        Get
            Return _IDA
        End Get
        Set(value As Double)
            _IDA = value
        End Set
    End Property
    Public Property IFAM As Double
        Get
            Return _IFAM
        End Get
        Set(value As Double)
            _IFAM = value
        End Set
    End Property
    Public Property Especifico As Double
        Get
            Return _Especifico
        End Get
        Set(value As Double)
            _Especifico = value
        End Set
    End Property
    Public Property Ganancia_Estimada As Double
        Get
            Return _Ganancia_Estimada
        End Get
        Set(value As Double)
            _Ganancia_Estimada = value
        End Set
    End Property

    ''' <summary>
    ''' Restores numbers to 0, strings to "" and the date to 1900-01-01, whatever the object held
    ''' before the call.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Nauca_Id = ""
        _Nombre = ""
        _Advalorem = 0
        _Ley = 0
        _Otro = 0
        _Selectivo = 0
        _Sobretasa = 0
        _Venta = 0
        ' The literal is converted implicitly to a Date at midnight on 1 January 1900, which
        ' differs from the Date.MinValue of an object that was never initialized.
        _Fec_Actualizacion = "1900/01/01"
        _DAI = 0
        _IDA = 0
        _IFAM = 0
        ' These last two go through the properties rather than the fields. Both setters only
        ' assign, so the result is the same as the direct field writes above.
        Especifico = 0
        Ganancia_Estimada = 0
    End Sub
End Class
End Namespace
