' Keeps an integer id, a Double value and a date in fields behind plain properties; Initialize
' sets them to 0, 0 and 1 January 1900.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDenominacion
    Private _Denominacion_Id As Integer
    Private _Valor As Double
    Private _Fec_Actualizacion As Date

    Public Property Denominacion_Id As Integer
        Get
            Return _Denominacion_Id
        End Get
        Set(value As Integer)
            _Denominacion_Id = value
        End Set
    End Property

    Public Property Valor As Double
        Get
            Return _Valor
        End Get
        Set(value As Double)
            _Valor = value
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

    ''' <summary>
    ''' After this runs, Fec_Actualizacion reads 1900-01-01 rather than the Date default of
    ''' 0001-01-01, and Valor reads 0.
    ''' </summary>
    Sub Initialize()
        _Denominacion_Id = 0
        _Valor = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
