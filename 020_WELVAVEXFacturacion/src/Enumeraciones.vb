''' <summary>
''' Format of a text line of the receipt XML that TEnvioCorreo renders to HTML (the third
''' attribute of each line): Normal and Encabezado print bold, Cabezote plain.
''' </summary>
Public Enum TFormatoTextoFactura
    Normal = 0
    Encabezado = 1
    Cabezote = 2
End Enum

''' <summary>
''' Alignment of a text line of the receipt XML (the second attribute of each line).
''' </summary>
Public Enum TAlineacion
    Izquierda = 0
    Centrado = 1
    Derecha = 2
End Enum

''' <summary>
''' Tipo_Id of the inventory movements the layaway and return documents build: a receipt into
''' a warehouse, or a transfer between warehouses.
''' </summary>
Public Enum TTipoMovInv
    Recibo = 1
    Bodega_Traslado = 2
End Enum
