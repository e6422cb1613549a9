''' <summary>
''' Two states, stored as 0 for Pendiente and 1 for Facturada.
''' </summary>
Public Enum EstadoColaDesp_Fact
    Pendiente = 0
    Facturada = 1
End Enum
