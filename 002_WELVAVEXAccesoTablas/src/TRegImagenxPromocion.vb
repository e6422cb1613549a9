' Pairs a promotion id with an image path as two public fields; with no reset, the path starts as
' Nothing.
Imports System.Data.SqlClient


Namespace WELVAVEX.AccesoTablas
Public Class TRegImagenxPromocion
    Public Promocion_Id     As Integer
    Public Cupon_Imagen_Path As String
End Class
End Namespace
