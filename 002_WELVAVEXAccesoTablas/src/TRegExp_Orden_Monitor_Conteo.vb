' Holds four order counts: A_Tiempo, Tiempo_Medio, Retrasadas and Total. There is no Initialize,
' so every count starts at 0 by language default, and nothing makes Total equal the sum of the
' other three.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Orden_Monitor_Conteo
    Private _A_Tiempo As Integer
    Private _Tiempo_Medio As Integer
    Private _Retrasadas As Integer
    ''' <summary>
    ''' Total is set independently; with 3, 2 and 1 in the other fields it still stays 0 unless
    ''' assigned.
    ''' </summary>
    Private _Total As Integer

    Public Property A_Tiempo() As Integer
        Get
            Return _A_Tiempo
        End Get
        Set(ByVal value As Integer)
            _A_Tiempo = value
        End Set
    End Property

    Public Property Tiempo_Medio() As Integer
        Get
            Return _Tiempo_Medio
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Medio = value
        End Set
    End Property

    Public Property Retrasadas() As Integer
        Get
            Return _Retrasadas
        End Get
        Set(ByVal value As Integer)
            _Retrasadas = value
        End Set
    End Property

    Public Property Total() As Integer
        Get
            Return _Total
        End Get
        Set(ByVal value As Integer)
            _Total = value
        End Set
    End Property

End Class
End Namespace
