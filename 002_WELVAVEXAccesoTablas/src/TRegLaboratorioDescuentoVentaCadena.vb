' Carries one row that links a sale-discount id to a chain id and a client id, with an update
' timestamp. Initialize resets these through the auto properties' hidden backing fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLaboratorioDescuentoVentaCadena

    Public Property Id As Integer
    Public Property DescuentoVenta As Integer
    Public Property Cadena As Integer
    Public Property Cliente As Integer
    Public Property Fec_Actualizacion As DateTime

    Public Sub Initialize()
        _Id = 0
        _DescuentoVenta = 0
        _Cadena = 0
        _Cliente = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
