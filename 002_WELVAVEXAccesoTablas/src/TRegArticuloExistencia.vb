' Holds stock figures for one article: the available amount and a quantity limit, both Decimal.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloExistencia
    Private _Articulo_Id As String
    Private _Disponible As Decimal
    Private _Limite_Cantidad As Decimal

#Region "PROPIEDADES PUBLICAS"

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Disponible() As Decimal
        Get
            Return _Disponible
        End Get
        Set(value As Decimal)
            _Disponible = value
        End Set
    End Property
    Public Property Limite_Cantidad() As Decimal
        Get
            Return _Limite_Cantidad
        End Get
        Set(value As Decimal)
            _Limite_Cantidad = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Assigning Nothing to a Decimal gives its default value. Both amounts therefore become 0
    ''' here, not an absent value, and a reset record looks the same as one whose stock really is
    ''' zero.
    ''' </summary>
    Public Sub Initialize()
        _Articulo_Id = ""
        _Disponible = Nothing
        _Limite_Cantidad = Nothing
    End Sub

End Class
End Namespace
