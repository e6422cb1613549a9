' Holds a commission header with a name, a date, start and end dates and a state string, plus a
' list of TRegComision_Detalle lines. Detalles stores and returns the list reference itself. Code
' that reads it therefore works on the same list object as the header, not on a copy.
Namespace WELVAVEX.AccesoTablas
Public Class TRegComision_Encabezado

    Dim _Emp_Id As Integer
    Dim _Comision_Id As Integer
    Dim _Comision_Nombre As String
    Dim _Comision_Fecha As Date
    Dim _Comision_Fecha_Inicial As Date
    Dim _Comision_Fecha_Final As Date
    Dim _Comision_Estado As String
    Dim _Detalles As List(Of TRegComision_Detalle)

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Comision_Id() As Integer
        Get
            Comision_Id = _Comision_Id
        End Get
        Set(ByVal Value As Integer)
            _Comision_Id = Value
        End Set
    End Property
    Public Property Comision_Nombre() As String
        Get
            Comision_Nombre = _Comision_Nombre
        End Get
        Set(ByVal Value As String)
            _Comision_Nombre = Value
        End Set
    End Property
    Public Property Comision_Fecha() As Date
        Get
            Comision_Fecha = _Comision_Fecha
        End Get
        Set(ByVal Value As Date)
            _Comision_Fecha = Value
        End Set
    End Property
    Public Property Comision_Fecha_Inicial() As Date
        Get
            Comision_Fecha_Inicial = _Comision_Fecha_Inicial
        End Get
        Set(ByVal Value As Date)
            _Comision_Fecha_Inicial = Value
        End Set
    End Property
    Public Property Comision_Fecha_Final() As Date
        Get
            Comision_Fecha_Final = _Comision_Fecha_Final
        End Get
        Set(ByVal Value As Date)
            _Comision_Fecha_Final = Value
        End Set
    End Property
    Public Property Comision_Estado() As String
        Get
            Comision_Estado = _Comision_Estado
        End Get
        Set(ByVal Value As String)
            _Comision_Estado = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands back the stored list, so adding to or removing from the returned list
    ''' changes this header's details directly.
    ''' </summary>
    Public Property Detalles() As List(Of TRegComision_Detalle)
        Get
            Detalles = _Detalles
        End Get
        Set(ByVal Value As List(Of TRegComision_Detalle))
            _Detalles = Value
        End Set
    End Property

    ''' <summary>
    ''' Each date gets its own call to Now, so the three values can differ by a few ticks. Emp_Id
    ''' keeps its old value. Detalles becomes Nothing, so a new list must be assigned before any
    ''' lines are added.
    ''' </summary>
    Public Sub Initialize()

        _Comision_Nombre = ""
        _Comision_Id = 0
        _Comision_Fecha = Now
        _Comision_Fecha_Inicial = Now
        _Comision_Fecha_Final = Now
        _Comision_Estado = ""
        _Detalles = Nothing

    End Sub

End Class
End Namespace
