' Pairs an article id with a Decimal quantity; each setter writes only when the new value differs
' from the stored one.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDespacho_Articulo
    Private _Articulo_Id As String
    Private _Cantidad As Decimal

    Public Property Articulo_Id As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._Articulo_Id, value) Then
                Me._Articulo_Id = value
            End If
        End Set
    End Property

    Public Property Cantidad As Decimal
        Get
            Return Me._Cantidad
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale. If 1.0 is stored and 1.00 is assigned, the check
            ' finds them equal, so the field keeps 1.0 and still formats as "1.0".
            If Not Me._Cantidad = value Then
                Me._Cantidad = value
            End If
        End Set
    End Property

    Sub Initialize()
        Me._Articulo_Id = String.Empty
        Me._Cantidad = Nothing
    End Sub
End Class
End Namespace
