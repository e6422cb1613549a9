Namespace WELVAVEX.AccesoTablas
Public Enum TArticuloVisibilidad
    ''' <summary>
    ''' Implicit values from 0; inserting a member shifts the rest.
    ''' </summary>
    CB      'Se usa en caja  'anteriormente existencia_bodega salia del campo Articulo.Visibilidad = 0
    BU      'Bodega UNica    'anteriormente existencia_bodega salia del campo Articulo.Visibilidad = 1
    CA      'Caja y Bodega
    OC      'Oculto con cerradura
End Enum
End Namespace
