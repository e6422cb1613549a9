Namespace WELVAVEX.AccesoTablas
''' <summary>
''' A stock movement type allowed in a branch's warehouse (table Tipo_Mov_Sucursal_Bodega), written
''' from its user, 011 TTipoMovimientoSucursalBodega.
''' </summary>
Public Class TRegTipoMovimientoSucursalBodega
    Public Property Emp_Id As Integer
    Public Property Tipo_Id As Integer
    Public Property Suc_Id As Integer
    Public Property Bodega_Id As Integer
    Public Property Usuario_Id As Integer

    Public Sub Initialize()
        Emp_Id = 0
        Tipo_Id = 0
        Suc_Id = 0
        Bodega_Id = 0
        Usuario_Id = 0
    End Sub
End Class
End Namespace
