' Holds a company's commission definition: the integer values Contado, Credito and Credito_Tipo
' and the last update date, behind pass-through properties.
Namespace WELVAVEX.AccesoTablas
Public Class TRegComisionDefinicion

    Private _Emp_Id As Integer
    Private _Contado As Integer
    Private _Credito As Integer
    Private _Credito_Tipo As Integer
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Contado As Integer
        Get
            Return _Contado
        End Get
        Set(value As Integer)
            _Contado = value
        End Set
    End Property

    Public Property Credito As Integer
        Get
            Return _Credito
        End Get
        Set(value As Integer)
            _Credito = value
        End Set
    End Property

    Public Property Credito_Tipo As Integer
        Get
            Return _Credito_Tipo
        End Get
        Set(value As Integer)
            _Credito_Tipo = value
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
        _Contado = 0
        _Credito = 0
        _Credito_Tipo = 0
        ' VB's implicit string conversion turns the literal into a Date at run time, which needs
        ' Option Strict Off and follows the current culture's date parsing. Initialize thus sets a
        ' fixed early date instead of Date.MinValue, which a newly constructed object holds until
        ' this runs.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
