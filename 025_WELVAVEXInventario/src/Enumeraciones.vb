''' <summary>
''' Mov_Tipo_Ajuste of an inventory movement: 1 stock adjustment, 2 cost adjustment, 3 transfer
''' (the numbers TMovimiento tests), 4 production.
''' </summary>
Public Enum TTipoAjusteInventario
    Inventario = 1
    Costo = 2
    Traslado = 3
    Produccion = 4
End Enum

''' <summary>
''' Conteo_Tipo_TF of a product count: 1 physical count, 2 distributed physical count (the numbers
''' TConteoProducto filters on for "DISTRIBUIDA" and the rest).
''' </summary>
Public Enum TFTipo
    Fisico = 1
    Fisico_Distribuido = 2
End Enum

''' <summary>
''' The Conteo_Tipo_TF that TConteoProducto.Imprimir_Valoracion_Diferencia_Precio answers with the user's sub-count header
''' (INV_SubConteo_Encabezado) instead of the lines: the distributed physical count.
''' </summary>
Public Enum TipoTF_Conteo
    CONTEO_TF_A_FISICO = TFTipo.Fisico_Distribuido
End Enum

''' <summary>
''' Conteo_Tipo of an entry count: the document it counts. 1 a purchase order (the type the façade
''' sets when a local order resolves to a purchase order).
''' </summary>
Public Enum OrigenDocumento
    OrdenCompra = 1
End Enum
