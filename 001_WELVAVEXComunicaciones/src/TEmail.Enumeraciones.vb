Namespace WELVAVEX.Comunicacion
''' <summary>
''' Template of a message: the Email_Tipo key of its EsquemaEmail rows. 6 and 7 are the
''' pre-invoice and invoice templates that part 012 names by number.
''' </summary>
Public Enum TTipo_Email
    OrdenCompra = 1
    Orden_Especial = 2
    Orden_Local_1 = 3
    DirecctoProveedor = 4
    OTM = 5
    PEDIDO_COTIZACION = 8
    LOCALIZACION_CLIENTE = 9
End Enum

''' <summary>
''' Email_Seccion of an EsquemaEmail row: 1 header, 2 detail (repeated per line), 3 footer.
''' </summary>
Public Enum TSeccion_Email
    Encabezado = 1
    Titulo = Encabezado
    Detalle = 2
    Cuerpo = Detalle
    Pie = 3
End Enum

''' <summary>
''' Email_Posicion of a detail-section row, in the order the rows are written: instructions,
''' column labels, lines.
''' </summary>
Public Enum TPosicionEmail
    Inst_Inicio = 1
    Inicio = 2
    Detalle = 3
End Enum
End Namespace
