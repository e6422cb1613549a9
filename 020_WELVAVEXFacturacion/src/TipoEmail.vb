''' <summary>
''' Numbers e-mail kinds 1 to 6, including body and subject pairs for invoices and Hacienda replies.
''' </summary>
Public Enum TipoEmail
    FacturaElectronica = 1
    CuerpoFacturaElectronica = 2
    SubjectFacturaElectronica = 3
    CuerpoRespuestaHacienda = 4
    SubjectRespuestaHacienda = 5
    FacturaElectronica43 = 6
End Enum
