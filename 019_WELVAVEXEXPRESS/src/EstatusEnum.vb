''' <summary>
''' Groups single-letter status codes as string constants, so code can compare or store a
''' one-character value such as "F" or "T" without repeating literals.
''' </summary>
Public Structure EstatusEnum

    Public Const BORRADO As String = "B"
    Public Const DESPACHO As String = "D"
    Public Const EN_ESPERA As String = "E"
    Public Const FACTURA As String = "F"
    Public Const IMPRESA As String = "I"
    Public Const MODIFICANDO As String = "M"
    Public Const ORDEN As String = "O"
    Public Const POSPUESTA As String = "P"
    Public Const RUTA As String = "R"
    Public Const ENTREGADO As String = "T"
    Public Const VENTA As String = "V"
End Structure
