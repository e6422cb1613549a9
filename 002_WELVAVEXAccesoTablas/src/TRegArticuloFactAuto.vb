' Carries one article's id, name, main image, price, and tax and discount percentages as
' auto-properties. The constructor starts the strings empty and the numbers at zero, so no field
' is Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloFactAuto

    Public Property Articulo_Id As String

    Public Property Articulo_Nombre As String

    Public Property Imagen_Principal As String

    Public Property Precio As Double

    Public Property Impuesto_Porcentaje As Double

    Public Property Descuento_Porcentaje As Double


    Public Sub New()
        Articulo_Id = ""
        Articulo_Nombre = ""
        Imagen_Principal = ""
        Precio = 0.0
        Impuesto_Porcentaje = 0.0
        Descuento_Porcentaje = 0.0
    End Sub
End Class
End Namespace
