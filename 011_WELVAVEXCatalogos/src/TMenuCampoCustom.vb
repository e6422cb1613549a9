''' <summary>
''' Integer codes for three entity values, each paired with five custom-field values. The field
''' values run without gaps from 1000 to 1014, five per entity in declaration order.
''' </summary>
Public Enum TMenuCampoCustom As Integer
    Articulo = 15
    ArticuloCampo1 = 1000
    ArticuloCampo2 = 1001
    ArticuloCampo3 = 1002
    ArticuloCampo4 = 1003
    ArticuloCampo5 = 1004
    Cliente = 13
    ClienteCampo1 = 1005
    ClienteCampo2 = 1006
    ClienteCampo3 = 1007
    ClienteCampo4 = 1008
    ClienteCampo5 = 1009
    Proveedor = 14
    ProveedorCampo1 = 1010
    ProveedorCampo2 = 1011
    ProveedorCampo3 = 1012
    ProveedorCampo4 = 1013
    ProveedorCampo5 = 1014
End Enum
