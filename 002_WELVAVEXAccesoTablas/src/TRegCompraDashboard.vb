' Holds one dashboard row as a plain mutable record: company id, a period string and a date, the
' branch with its type and zone, three level names, the measures Monto and Cantidad, and a
' generation timestamp. Every property reads and writes its own private field directly, with no
' validation and no link between fields. The class has no Initialize method, so a new instance
' keeps the .NET defaults until a caller assigns each property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCompraDashboard
    ''' <summary>
    ''' _Emp_Id, _Suc_Id, _Tipo_Sucursal_Id and _Zona_Id default to 0 when never set, so a 0 read
    ''' back cannot be told apart from an id that was never assigned.
    ''' </summary>
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Periodo is free text kept beside the Date in _Fecha; nothing derives one from the other or
    ''' checks that they agree.
    ''' </summary>
    Private _Periodo As String
    Private _Fecha As Date
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Suc_Direccion As String
    Private _Tipo_Sucursal_Id As Integer
    Private _Tipo_Sucursal_Nombre As String
    Private _Zona_Id As Integer
    Private _Zona_Nombre As String
    ''' <summary>
    ''' Only names are kept for the three levels, with no ids, so grouping rows by level has to
    ''' compare these strings; each one is Nothing until set.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    ''' <summary>
    ''' Monto and Cantidad are Double, so fractional quantities are accepted and sums carry binary
    ''' rounding; for example, adding 0.1 and 0.2 gives 0.30000000000000004, not 0.3.
    ''' </summary>
    Private _Monto As Double
    Private _Cantidad As Double
    ''' <summary>
    ''' Unset Date fields, this one and _Fecha, hold Date.MinValue (1 January 0001) rather than
    ''' Nothing.
    ''' </summary>
    Private _FechaGeneracion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Periodo As String
        Get
            Return _Periodo
        End Get
        Set(ByVal Value As String)
            _Periodo = Value
        End Set
    End Property

    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal Value As String)
            _Suc_Nombre = Value
        End Set
    End Property

    Public Property Suc_Direccion As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal Value As String)
            _Suc_Direccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Tipo_Sucursal_Id does not change Tipo_Sucursal_Nombre, or the reverse, and the same
    ''' holds for Zona_Id and Zona_Nombre, so callers must assign each pair together to keep it
    ''' consistent.
    ''' </summary>
    Public Property Tipo_Sucursal_Id As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Sucursal_Id = Value
        End Set
    End Property

    Public Property Tipo_Sucursal_Nombre As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal Value As String)
            _Tipo_Sucursal_Nombre = Value
        End Set
    End Property

    Public Property Zona_Id As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal Value As Integer)
            _Zona_Id = Value
        End Set
    End Property

    Public Property Zona_Nombre As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal Value As String)
            _Zona_Nombre = Value
        End Set
    End Property

    Public Property Nivel1_Nombre As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel1_Nombre = Value
        End Set
    End Property

    Public Property Nivel2_Nombre As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel2_Nombre = Value
        End Set
    End Property

    Public Property Nivel3_Nombre As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel3_Nombre = Value
        End Set
    End Property

    Public Property Monto As Double
        Get
            Return _Monto
        End Get
        Set(ByVal Value As Double)
            _Monto = Value
        End Set
    End Property

    Public Property Cantidad As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal Value As Double)
            _Cantidad = Value
        End Set
    End Property

    Public Property FechaGeneracion As Date
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal Value As Date)
            _FechaGeneracion = Value
        End Set
    End Property
End Class
End Namespace
