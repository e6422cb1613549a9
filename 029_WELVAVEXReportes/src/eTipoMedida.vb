''' <summary>
''' TParamRep.TipoMedida in TRepFact_EquivalenciaMedidas: which unit of the article the quantities
''' are counted in. Peso and Volumen are 3 and 4, the values its Select Case scales by weight and
''' cubic size; the other three add no unit filter.
''' </summary>
Public Enum eTipoMedida
    Factura = 1
    Inventario = 2
    Peso = 3
    Volumen = 4
    Ventas = 5
End Enum

''' <summary>
''' TParamRep.UnidadMedida holds a Unidad_Id; Ninguna (0, its default) means no unit was chosen.
''' </summary>
Public Enum eUnidadMedida
    Ninguna = 0
End Enum
