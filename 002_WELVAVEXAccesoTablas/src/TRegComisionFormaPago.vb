' Holds the commission percentage for one payment form of a company, keyed by Emp_Id and FP_Id,
' plus its update date. Porcentaje is a Double with no range check, so negative values or values
' above 100 are stored as given.
Namespace WELVAVEX.AccesoTablas
Public Class TRegComisionFormaPago

    Private _Emp_Id As Integer
    Private _FP_Id As Integer
    Private _Porcentaje As Double
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property FP_Id As Integer
        Get
            Return _FP_Id
        End Get
        Set(value As Integer)
            _FP_Id = value
        End Set
    End Property
    Public Property Porcentaje As Double
        Get
            Return _Porcentaje
        End Get
        Set(value As Double)
            _Porcentaje = value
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
        _FP_Id = 0
        _Porcentaje = 0.0
        ' Converted from a string at run time, as in the other commission records, so all of them
        ' reset to the same date.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
