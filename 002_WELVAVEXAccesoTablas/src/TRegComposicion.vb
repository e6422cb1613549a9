' Holds one composition row that links an item (Articulo_Id) to a primary item (Primario_Id) with
' a Double quantity and an update timestamp. All properties store and return their fields
' unchanged.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegComposicion

    'Declaraciones tabla tbComposicion
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Primario_Id As String
    Private _Cantidad As Double
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return (_Articulo_Id)
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property
    Public Property Primario_Id() As String
        Get
            Return (_Primario_Id)
        End Get
        Set(value As String)
            _Primario_Id = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return (_Cantidad)
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return (_Fec_Actualizacion)
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the sibling record classes, this reset stamps _Fec_Actualizacion with the current
    ''' local date and time from Now instead of the 1900 marker. Two resets at different moments
    ''' therefore yield different timestamps.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _Articulo_Id = ""
        _Primario_Id = ""
        _Cantidad = Nothing
        _Fec_Actualizacion = Now
    End Sub
End Class
End Namespace
