''' <summary>
''' Lists content kinds as fixed integers 0 to 4, from plain text to image.
''' </summary>
Public Enum ETipoContenido
    TextoPlano = 0
    HTML = 1
    XML = 2
    PDF = 3
    Imagen = 4

End Enum
