' Holds one claim line: the document it belongs to, the origin and destination branch and
' warehouse, the item with its cost, price and quantities, the reason, and the resolution fields.
' Initialize resets all of them so the instance can be reused for another line.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Claim line on a transfer or delivery (table Inv_Reclamo), written from its user, 025 TReclamo.
''' </summary>
Public Class TRegReclamo
    Public Property Emp_Id As Integer
    Public Property Reclamo_Id As Integer
    Public Property Detalle_Id As Integer
    Public Property Fecha As DateTime
    Public Property Usuario_Crea As Integer
    Public Property Estado As String
    ''' <summary>
    ''' Origin and destination each come as a branch and warehouse pair, filled independently.
    ''' </summary>
    Public Property Suc_Id_Origen As Integer
    Public Property Suc_Id_Destino As Integer
    Public Property Bodega_Id_Origen As Integer
    Public Property Bodega_Id_Destino As Integer
    Public Property Tipo As String
    Public Property No_Documento As Integer
    Public Property Articulo_Id As String
    ''' <summary>
    ''' Money amounts and quantities are Double, which is binary floating point, so sums of them can
    ''' differ slightly from exact decimal arithmetic.
    ''' </summary>
    Public Property Costo_Unitario As Double
    Public Property Precio_Unitario As Double
    Public Property Cantidad_Enviada As Double
    Public Property Cantidad_Recibida As Double
    ''' <summary>
    ''' Cantidad_Reclamo is stored on its own; nothing here computes it from Cantidad_Enviada and
    ''' Cantidad_Recibida.
    ''' </summary>
    Public Property Cantidad_Reclamo As Double
    Public Property Motivo_Id As Integer
    Public Property Fecha_Vencimiento As DateTime
    Public Property Observaciones As String
    Public Property Solucion As String
    Public Property Fecha_Solucion As DateTime
    Public Property Usuario_Soluciona As Integer
    Public Property Comentarios As String
    Public Property Condicion_Danio As String

    Public Sub Initialize()
        Emp_Id = 0
        Reclamo_Id = 0
        Detalle_Id = 0
        ' The dates go back to the DateTime default of year 1, so an unresolved claim carries that
        ' value in Fecha_Solucion.
        Fecha = Nothing
        Usuario_Crea = 0
        Estado = ""
        Suc_Id_Origen = 0
        Suc_Id_Destino = 0
        Bodega_Id_Origen = 0
        Bodega_Id_Destino = 0
        Tipo = ""
        No_Documento = 0
        Articulo_Id = ""
        Costo_Unitario = 0
        Precio_Unitario = 0
        Cantidad_Enviada = 0
        Cantidad_Recibida = 0
        Cantidad_Reclamo = 0
        Motivo_Id = 0
        Fecha_Vencimiento = Nothing
        Observaciones = ""
        Solucion = ""
        Fecha_Solucion = Nothing
        Usuario_Soluciona = 0
        Comentarios = ""
        Condicion_Danio = ""
    End Sub
End Class
End Namespace
