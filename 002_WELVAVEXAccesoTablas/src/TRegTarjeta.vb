' Holds one tarjeta record, made up of company and tarjeta keys, a name, an active flag, a
' percentage and an interface code, each read and written directly through its property.
' Initialize clears all six fields, leaving the record inactive with a zero percentage.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTarjeta
    Private _Emp_Id As Integer
    Private _Tarjeta_Id As Integer
    Private _Nombre As String
    Private _Activa As Boolean
    ''' <summary>
    ''' _Porcentaje is a Double with no range check, so any value is stored exactly as given.
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _Porcentaje As Double
    ''' <summary>
    ''' _Codigo_Interfaz is free text that Initialize sets to the empty string rather than Nothing.
    ''' </summary>
    Private _Codigo_Interfaz As String

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Tarjeta_Id As Integer
        Get
            Return _Tarjeta_Id
        End Get
        Set(ByVal Value As Integer)
            _Tarjeta_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Activa As Boolean
        Get
            Return _Activa
        End Get
        Set(ByVal Value As Boolean)
            _Activa = Value
        End Set
    End Property


    Public Property Porcentaje As Double
        Get
            Return _Porcentaje
        End Get
        Set(ByVal Value As Double)
            _Porcentaje = Value
        End Set
    End Property
    Public Property Codigo_Interfaz As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(ByVal Value As String)
            _Codigo_Interfaz = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Tarjeta_Id = 0
        _Nombre = ""
        _Activa = False
        _Porcentaje = 0
        _Codigo_Interfaz = ""
    End Sub

End Class
End Namespace
