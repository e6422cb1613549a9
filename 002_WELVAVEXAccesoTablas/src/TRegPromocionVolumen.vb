' Holds one volume promotion as plain data. Six values sit in private fields behind get/set pairs,
' and fifteen auto-implemented properties carry the eligibility flags, the weekday flags and the
' date and time window. No member validates a value or links it to another, so callers fill the
' record and read it back as they choose. Initialize resets only the six backed fields.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for a promotion tied to a quantity. Cantidad is a Double so fractional quantities fit,
''' while Precio stays a whole Integer.
''' </summary>
Public Class TRegPromocionVolumen
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Nombre As String
    Private _Cantidad As Double
    Private _Precio As Integer
    Private _Activa As Boolean


    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(value As Integer)
            _Promocion_Id = value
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

    Public Property Cantidad As Double
        Get
            Return _Cantidad
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property

    Public Property Precio As Integer
        Get
            Return _Precio
        End Get
        Set(value As Integer)
            _Precio = value
        End Set
    End Property

    Public Property Activa As Boolean
        Get
            Return _Activa
        End Get
        Set(value As Boolean)
            _Activa = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns the six backing fields directly. The auto-implemented properties below are left
    ''' alone, so on a reused record Dia1 to Dia7, the four Aplica flags and the four Date values
    ''' keep whatever they held before.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Promocion_Id = 0
        Me._Nombre = ""
        Me._Cantidad = 0.0
        Me._Precio = 0
        ' A reset volume promotion is inactive, so Activa has to be set explicitly.
        Me._Activa = False
    End Sub
    ' Members part 011 (TPromocionVolumen) reads and writes.
    Public Property Aplica_Cliente As Boolean
    Public Property Aplica_Express As Boolean
    Public Property Aplica_Monedero As Boolean
    Public Property Aplica_Tipo_Cliente As Boolean
    Public Property Dia1 As Boolean
    Public Property Dia2 As Boolean
    Public Property Dia3 As Boolean
    Public Property Dia4 As Boolean
    Public Property Dia5 As Boolean
    Public Property Dia6 As Boolean
    Public Property Dia7 As Boolean
    ''' <summary>
    ''' Initialize never sets these, so on a new record they read as Date.MinValue until a caller
    ''' assigns them.
    ''' </summary>
    Public Property Fecha_Final As Date
    Public Property Fecha_Inicio As Date
    Public Property Hora_Final As Date
    Public Property Hora_Inicio As Date
End Class
End Namespace
