Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Returnable-packaging shipment from a branch to a CEDI (tables Inv_Envio_Empaque_Encabezado and
''' Inv_Envio_Empaque_Detalle), written from its user, 025 TInvEnvioEmpaque. DtDetalle holds the
''' items (a "Codigo" column); the *_Anterior fields hold the destination the stored rows have.
''' </summary>
Public Class TRegInvEnvioEmpaque
    Public Property Emp_Id As Integer
    Public Property Suc_Id As Integer
    Public Property CEDI_Destino_Id As Integer
    Public Property Bodega_Destino_Id As Integer
    Public Property CEDI_Destino_Anterior As Integer
    Public Property Bodega_Destino_Anterior As Integer
    Public Property Envio_Id As Integer
    Public Property Estado As String
    Public Property Usuario_Id As Integer
    Public Property DtDetalle As DataTable

    Public Sub Initialize()
        Emp_Id = 0
        Suc_Id = 0
        CEDI_Destino_Id = 0
        Bodega_Destino_Id = 0
        CEDI_Destino_Anterior = 0
        Bodega_Destino_Anterior = 0
        Envio_Id = 0
        Estado = ""
        Usuario_Id = 0
        DtDetalle = Nothing
    End Sub
End Class
End Namespace
