Namespace WELVAVEX.AccesoTablas
Public Enum TArticuloVisibilidad
    ''' <summary>
    ''' Implicit values from 0; inserting a member shifts the rest.
    ''' </summary>
    CB      'Se usa en caja  'anteriormente existencia_bodega salia del campo Articulo.Visibilidad = 0
    BU      'Bodega UNica    'anteriormente existencia_bodega salia del campo Articulo.Visibilidad = 1
    CA      'Caja y Bodega
    OC      'Oculto con cerradura
    ' Other names part 020 uses: both register and warehouse, or the register only.
    Ambas = CA
    VentasYcompras = CA
    Solo_Punto_Venta = CB
    SoloVentas = CB
End Enum
End Namespace
