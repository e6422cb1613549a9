' Holds one record's values as private fields behind public read/write properties. Each getter
' returns its field and each setter stores the value unchanged, with no check between fields such
' as Fecha_Inicial against Fecha_Final. Initialize puts every field back to a known empty state.
' Callers that rely on those empty values must call it, because a new instance otherwise starts
' with Nothing strings and Date.MinValue dates.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegClienteFrecuente

    'Declaraciones Locales
    Private _Emp_Id As Integer
    Private _CF_Id As Integer
    Private _Nombre As String
    Private _Monto_Minimo As Double
    Private _Punto_Costo As Double
    Private _Punto_Minimo As Integer
    Private _Punto_Valor As Double
    Private _Rebajar As Boolean
    Private _Fecha_Inicial As Date
    Private _Fecha_Final As Date

    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property CF_Id() As Integer
        Get
            Return (_CF_Id)
        End Get
        Set(value As Integer)
            _CF_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return (_Nombre)
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Monto_Minimo() As Double
        Get
            Return (_Monto_Minimo)
        End Get
        Set(value As Double)
            _Monto_Minimo = value
        End Set
    End Property
    Public Property Punto_Costo() As Double
        Get
            Return (_Punto_Costo)
        End Get
        Set(value As Double)
            _Punto_Costo = value
        End Set
    End Property
    Public Property Punto_Minimo() As Integer
        Get
            Return (_Punto_Minimo)
        End Get
        Set(value As Integer)
            _Punto_Minimo = value
        End Set
    End Property
    Public Property Punto_Valor() As Double
        Get
            Return (_Punto_Valor)
        End Get
        Set(value As Double)
            _Punto_Valor = value
        End Set
    End Property
    Public Property Rebajar() As Boolean
        Get
            Return (_Rebajar)
        End Get
        Set(value As Boolean)
            _Rebajar = value
        End Set
    End Property
    Public Property Fecha_Inicial() As Date
        Get
            Return (_Fecha_Inicial)
        End Get
        Set(value As Date)
            _Fecha_Inicial = value
        End Set
    End Property
    Public Property Fecha_Final() As Date
        Get
            Return (_Fecha_Final)
        End Get
        Set(value As Date)
            _Fecha_Final = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing to an Integer, Double or Boolean field stores that type's default, so the
    ''' numbers become 0 and _Rebajar becomes False. _Nombre gets an empty string instead of
    ''' Nothing, so after a reset _Nombre Is Nothing is False.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _CF_Id = Nothing
        _Nombre = ""
        _Monto_Minimo = Nothing
        _Punto_Costo = Nothing
        _Punto_Minimo = Nothing
        _Punto_Valor = Nothing
        _Rebajar = Nothing
        ' Both dates get the fixed value 1 January 1900 as their empty marker, not Date.MinValue,
        ' which Nothing would have given. Code testing for an unset date has to compare against
        ' this value.
        _Fecha_Inicial = CDate("1900/01/01")
        _Fecha_Final = CDate("1900/01/01")
    End Sub
End Class
End Namespace
