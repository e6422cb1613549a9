' Holds one order line as an article id, a Double unit price and a Double quantity, with no
' computed total. A caller multiplying them gets binary floating-point results; for example, 0.1 *
' 3 gives 0.30000000000000004.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpOrdenDetalle
    Private _Articulo_Id As String
    Private _Precio_Unitario As Double
    Private _Cantidad As Double

    Public Property Articulo_Id As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(value As String)
            Me._Articulo_Id = value
        End Set
    End Property

    Public Property Precio_Unitario As Double
        Get
            Return Me._Precio_Unitario
        End Get
        Set(value As Double)
            Me._Precio_Unitario = value
        End Set
    End Property

    Public Property Cantidad As Double
        Get
            Return Me._Cantidad
        End Get
        Set(value As Double)
            Me._Cantidad = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing sets both Double fields to 0.0.
    ''' </summary>
    Sub Initialize()
        Me._Articulo_Id = ""
        Me._Precio_Unitario = Nothing
        Me._Cantidad = Nothing
    End Sub
End Class
End Namespace
