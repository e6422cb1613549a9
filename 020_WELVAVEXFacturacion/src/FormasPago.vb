''' <summary>
''' Numbers payment methods 1 to 8, so the default value 0 matches no member.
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
