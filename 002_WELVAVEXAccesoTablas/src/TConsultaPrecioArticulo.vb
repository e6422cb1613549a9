' Holds one row of price-lookup data for an article as public fields: identifiers, price, margin,
' tax and discount percentages, grouping ids and an image name. The constructor gives every field
' a value, so string fields start empty rather than Nothing and numeric fields start at zero.
Namespace WELVAVEX.AccesoTablas
Public Class TConsultaPrecioArticulo
    Public Emp_Id As Integer
    Public Articulo_Id As String
    Public Articulo_Nombre As String
    Public Articulo_Orden As Integer
    Public AxS_Precio As Double
    Public AxS_Margen As Double
    Public Impuesto_Porcentaje As Double
    Public Cliente_Lista_Precio_Id As Integer
    Public Descuento_Id As Integer
    Public Descuento_Nombre As String
    Public Descuento_Porcentaje As Double
    Public Descuento_Tipo As Integer
    Public Depto_Id As Integer
    Public Categoria_Id As Integer
    Public SubCategoria_Id As Integer
    Public Imagen_Principal As String

    ''' <summary>
    ''' Imagen_Principal gets the literal "", which equals String.Empty, so all four string fields
    ''' compare equal to empty after construction.
    ''' </summary>
    Public Sub New()
        Emp_Id = 0
        Articulo_Id = String.Empty
        Articulo_Nombre = String.Empty
        Articulo_Orden = 0
        AxS_Precio = 0
        AxS_Margen = 0
        Impuesto_Porcentaje = 0
        Cliente_Lista_Precio_Id = 0
        Descuento_Id = 0
        Descuento_Nombre = String.Empty
        Descuento_Porcentaje = 0
        Descuento_Tipo = 0
        Depto_Id = 0
        Categoria_Id = 0
        SubCategoria_Id = 0
        Imagen_Principal = ""
    End Sub

End Class
End Namespace
