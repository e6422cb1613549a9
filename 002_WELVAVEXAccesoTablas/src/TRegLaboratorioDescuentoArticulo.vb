' Holds one article discount row keyed by its own Id. It has a DescuentoVenta number, the article
' id as text, a Double percentage and an update timestamp. The properties are unchecked get/set
' wrappers, and Initialize resets all five fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLaboratorioDescuentoArticulo
    Private _Id As Integer
    Private _DescuentoVenta as integer
    Private _Articulo_Id As String
    Private _Porcentaje As Double
    Private _Fec_Actualizacion As DateTime

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Public Property DescuentoVenta As Integer
        Get
            Return _DescuentoVenta
        End Get
        Set(value As Integer)
            _DescuentoVenta = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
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

    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Id = 0
        _DescuentoVenta = 0
        ' Assigning the Integer 0 to a String field converts it implicitly, so after Initialize
        ' Articulo_Id holds "0", not an empty string.
        _Articulo_Id = 0
        _Porcentaje = 0
        ' The string literal is converted implicitly to DateTime, which requires Option Strict
        ' off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
