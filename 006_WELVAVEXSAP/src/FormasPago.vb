''' <summary>
''' Assigns fixed values one through eight to eight named members; an unset variable holds zero,
''' which matches none of them.
''' </summary>
Public Enum FormasPago
    Efectivo = 1
    Tarjeta = 2
    Cupones = 3
    Cheque = 4
    MonedaExtranjera = 5
    NotaCredito = 6
    Monedero = 7
    Puntos = 8
End Enum
