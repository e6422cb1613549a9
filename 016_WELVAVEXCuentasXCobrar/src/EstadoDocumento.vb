''' <summary>
''' Status of a receivable note or document. Notes take 3 when partly applied and 4 when fully
''' applied (the same numbers InsertarDocumentos writes for documents other than credit invoices).
''' </summary>
Public Enum EstadoDocumento
    Aplicado = 4
End Enum
