' Stores one redemption entry as six private fields behind pass-through properties: an article
' identifier with Canje_Puntos, Canje_Monto and Canje_Disponible, tied to Emp_Id and CF_Id.
' Initialize zeroes the numbers, empties the article text and clears the flag.
Namespace WELVAVEX.AccesoTablas
Public Class TRegClienteFrecuenteCanje
    Private _Emp_Id As Integer
    Private _CF_Id As Integer
    Private _Articulo_Canje_Id As String
    Private _Canje_Puntos As Integer
    ''' <summary>
    ''' Canje_Monto is a Double, so amounts are binary floating point. Adding 0.1 and 0.2, for
    ''' example, does not give exactly 0.3.
    ''' </summary>
    Private _Canje_Monto As Double
    Private _Canje_Disponible As Boolean

    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property CF_Id As Integer
        Set(value As Integer)
            _CF_Id = value
        End Set

        Get
            Return _CF_Id
        End Get
    End Property
    Public Property Articulo_Canje_Id As String
        Set(value As String)
            _Articulo_Canje_Id = value
        End Set

        Get
            Return _Articulo_Canje_Id
        End Get
    End Property
    Public Property Canje_Puntos As Integer
        Set(value As Integer)
            _Canje_Puntos = value
        End Set

        Get
            Return _Canje_Puntos
        End Get
    End Property
    Public Property Canje_Monto As Double
        Set(value As Double)
            _Canje_Monto = value
        End Set

        Get
            Return _Canje_Monto
        End Get
    End Property
    Public Property Canje_Disponible As Boolean
        Set(value As Boolean)
            _Canje_Disponible = value
        End Set

        Get
            Return _Canje_Disponible
        End Get
    End Property
    Public Sub Initialize()
        _Emp_Id = 0
        _CF_Id = 0
        _Articulo_Canje_Id = ""
        _Canje_Puntos = 0
        _Canje_Monto = 0
        ' After Initialize the entry reads as not available until a caller sets Canje_Disponible.
        _Canje_Disponible = False
    End Sub

End Class
End Namespace
