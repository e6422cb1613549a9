' Declares four plain record classes that hold discount, tax and price-list values per company or
' article as public fields with no behaviour, each field starting at zero or an empty string so
' that a new instance never holds a Nothing string.
Imports WELVAVEX.AccesoDatos.Datos
Imports WELVAVEX.AccesoDatos.Transacciones
Imports System.Data.SqlClient
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad.Reglas
Imports WELVAVEX.Precio


#Region "Entidad"

Public Class TDescuentoActivo
    Public Emp_Id As Integer = 0
    Public Descuento_Id As Integer = 0
    Public Descuento_Nombre As String = String.Empty
    Public Descuento_Monto As Double = 0.00
    Public Descuento_Tipo As Integer = 0
End Class

''' <summary>
''' Repeats the fields of TDescuentoActivo plus Articulo_Id, which ties each discount to a single
''' article.
''' </summary>
Public Class TDescuentoArticulo
    Public Emp_Id As Integer = 0
    Public Articulo_Id As String = String.Empty
    Public Descuento_Id As Integer = 0
    Public Descuento_Nombre As String = String.Empty
    Public Descuento_Monto As Double = 0.00
    Public Descuento_Tipo As Integer = 0
End Class

Public Class TImpArt
    Public Articulo_Id As String = String.Empty
    Public Impuesto_Monto As Double = 0.00
End Class

Public Class TListaPrecio
    Public Articulo_Id As String = String.Empty
    Public Detalle_Precio As Double = 0.00
    Public ListaPrecio_Id As Integer = 0
End Class

#End Region
