' Plain holder that pairs a month number with its display name. TMes.Lista_Meses creates one for
' each enum value and fills both properties through an object initializer.
Namespace WELVAVEX.AccesoTablas
Public Class Mes

    Private _Numero As Integer
    Public Property Numero As Integer
        Get
            Return _Numero
        End Get
        Set(value As Integer)
            _Numero = value
        End Set
    End Property


    Private _Nombre As String
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property


End Class
End Namespace
