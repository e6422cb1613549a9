' Carries per-supplier settings within a company: two cost-variation percentages and a text basis,
' keyed by the Emp_Id and Prov_Id pair. Fields are Protected, so derived classes can write them
' directly. There is no Initialize, so the percentages read 0 and the text reads Nothing until
' set.
Namespace WELVAVEX.AccesoTablas

Public Class TRegParamProveedor

#Region "Variables"
    Protected _Emp_Id As Integer
    Protected _Prov_Id As Integer
    ''' <summary>
    ''' Both percentages are Double, and the class neither fixes their scale nor checks their range,
    ''' so negative or very large values are stored as given.
    ''' </summary>
    Protected _Porcentaje_Variacion_Costo_Orden As Double
    Protected _Porcentaje_Variacion_Costo_Entrada As Double
    Protected _Base_CalculoIVA_Bonificacion As String
#End Region

#Region "Propiedades"
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Integer)
            _Prov_Id = Value
        End Set
    End Property
    Public Property Porcentaje_Variacion_Costo_Orden() As Double
        Get
            Return _Porcentaje_Variacion_Costo_Orden
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_Variacion_Costo_Orden = Value
        End Set
    End Property
    Public Property Porcentaje_Variacion_Costo_Entrada() As Double
        Get
            Return _Porcentaje_Variacion_Costo_Entrada
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_Variacion_Costo_Entrada = Value
        End Set
    End Property
    Public Property Base_CalculoIVA_Bonificacion() As String
        Get
            Return _Base_CalculoIVA_Bonificacion
        End Get
        Set(ByVal Value As String)
            _Base_CalculoIVA_Bonificacion = Value
        End Set
    End Property

#End Region

End Class
End Namespace
