' Holds one commission range of a company: Rango_Id with its Valor_Incial and Valor_Final bounds
' as Doubles, plus an update date. TRegComisionUtilidad also has a Rango_Id integer field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegComisionRango

    Private _Emp_Id As Integer
    Private _Rango_Id As Integer
    Private _Valor_Incial As Double
    Private _Valor_Final As Double
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Rango_Id As Integer
        Get
            Return _Rango_Id
        End Get
        Set(value As Integer)
            _Rango_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing orders the two bounds. A record with Valor_Incial 500 and Valor_Final 100 is stored
    ''' unchanged, so code that tests a value against the range must not assume Valor_Incial is the
    ''' smaller.
    ''' </summary>
    Public Property Valor_Incial As Double
        Get
            Return _Valor_Incial
        End Get
        Set(value As Double)
            _Valor_Incial = value
        End Set
    End Property
    Public Property Valor_Final As Double
        Get
            Return _Valor_Final
        End Get
        Set(value As Double)
            _Valor_Final = value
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

    Public Sub Initialize()
        _Emp_Id = 0
        _Rango_Id = 0
        _Valor_Incial = 0.0
        _Valor_Final = 0.0
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
