' Holds the rates attached to one Nauca_Id for one country within a company as Double fields: DAI,
' Selectivo, Ley6946, IDA, IFAM, Especifico, Otro, Sobretasa, Ganancia_Estimada and Venta. The
' record also keeps the country name and a user id. Every property reads and writes its field with
' no computation, so no rate is derived from another inside this class.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNauca_x_Pais



    Private _Emp_Id As Integer
    Private _Nauca_Id As String
    Private _Pais_Id As String
    Private _DAI As Double
    Private _Selectivo As Double
    Private _Ley6946 As Double
    Private _IDA As Double
    Private _IFAM As Double
    Private _Especifico As Double
    Private _Otro As Double
    Private _Ganancia_Estimada As Double
    Private _Sobretasa As Double
    Private _Venta As Double
    ''' <summary>
    ''' This field has no property, so code outside the class can neither read nor set it.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Private _Usuario_id As Integer
    Private _Pais_Nombre As String


    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Nauca_Id() As String
        Get
            Return Me._Nauca_Id
        End Get
        Set(ByVal value As String)
            Me._Nauca_Id = value
        End Set
    End Property

    Public Property Pais_Id() As String
        Get
            Return Me._Pais_Id
        End Get
        Set(ByVal value As String)
            Me._Pais_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Each property name matches its field without the underscore, so Ley6946 maps to _Ley6946.
    ''' Properties are declared in a different order from the fields, which has no effect on
    ''' behavior.
    ''' </summary>
    Public Property Ley6946() As Double
        Get
            Return Me._Ley6946
        End Get
        Set(ByVal value As Double)
            Me._Ley6946 = value
        End Set
    End Property

    Public Property Otro() As Double
        Get
            Return Me._Otro
        End Get
        Set(ByVal value As Double)
            Me._Otro = value
        End Set
    End Property

    Public Property Selectivo() As Double
        Get
            Return Me._Selectivo
        End Get
        Set(ByVal value As Double)
            Me._Selectivo = value
        End Set
    End Property

    Public Property Sobretasa() As Double
        Get
            Return Me._Sobretasa
        End Get
        Set(ByVal value As Double)
            Me._Sobretasa = value
        End Set
    End Property

    Public Property DAI() As Double
        Get
            Return Me._DAI
        End Get
        Set(ByVal value As Double)
            Me._DAI = value
        End Set
    End Property

    Public Property IDA() As Double
        Get
            Return Me._IDA
        End Get
        Set(ByVal value As Double)
            Me._IDA = value
        End Set
    End Property

    Public Property IFAM() As Double
        Get
            Return Me._IFAM
        End Get
        Set(ByVal value As Double)
            Me._IFAM = value
        End Set
    End Property

    Public Property Especifico() As Double
        Get
            Return Me._Especifico
        End Get
        Set(ByVal value As Double)
            Me._Especifico = value
        End Set
    End Property

    Public Property Ganancia_Estimada() As Double
        Get
            Return Me._Ganancia_Estimada
        End Get
        Set(ByVal value As Double)
            Me._Ganancia_Estimada = value
        End Set
    End Property

    Public Property Venta() As Double
        Get
            Return Me._Venta
        End Get
        Set(ByVal value As Double)
            Me._Venta = value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_id = value
        End Set
    End Property

    Public Property Pais_Nombre() As String
        Get
            Return Me._Pais_Nombre
        End Get
        Set(ByVal value As String)
            Me._Pais_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes every rate and clears the ids and names. New Date yields the default DateTime,
    ''' midnight of January 1 of year 1. That differs from the 1900 date that the other record
    ''' classes here assign in their reset methods.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Nauca_Id = ""
        _Pais_Id = ""
        _DAI = 0
        _Selectivo = 0
        _Ley6946 = 0
        _IDA = 0
        _IFAM = 0
        _Especifico = 0
        _Otro = 0
        _Ganancia_Estimada = 0
        _Sobretasa = 0
        _Venta = 0
        _Fec_Actualizacion = New Date
        _Usuario_id = 0
        _Pais_Nombre = ""
    End Sub

End Class
End Namespace
