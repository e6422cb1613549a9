' Holds one detail line of a commission: the part string, branch, article id and name, and a
' Decimal amount. TRegComision_Encabezado gathers instances of this class in its Detalles list,
' next to the header dates and state.
Namespace WELVAVEX.AccesoTablas
Public Class TRegComision_Detalle

    Dim _Emp_Id As Integer
    Dim _Comision_Id As Integer
    Dim _Comision_Parte As String
    Dim _Suc_Id As Integer
    Dim _Articulo_Id As String
    ''' <summary>
    ''' Decimal keeps amounts exact in base ten; for example, adding 0.1 and 0.2 gives exactly 0.3.
    ''' </summary>
    Dim _Comision_Monto As Decimal
    Dim _Articulo_Nombre As String

    Public Property Comision_Parte() As String
        Get
            Comision_Parte = _Comision_Parte
        End Get
        Set(ByVal Value As String)
            _Comision_Parte = Value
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

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Articulo_Id = _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property
    Public Property Comision_Monto() As Decimal
        Get
            Comision_Monto = _Comision_Monto
        End Get
        Set(ByVal Value As Decimal)
            _Comision_Monto = Value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Articulo_Nombre = _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Emp_Id is not reset here, so a reused detail keeps its company number. Every other field
    ''' returns to 0 or an empty string.
    ''' </summary>
    Public Sub Initialize()

        _Comision_Id = 0
        _Comision_Parte = ""
        _Suc_Id = 0
        _Articulo_Id = ""
        _Comision_Monto = 0
        _Articulo_Nombre = ""

    End Sub

End Class
End Namespace
