' Holds a decimal quantity paired with a document string.
Imports WELVAVEX.AccesoDatos

Public Class ResultLine
    Public Cantidad As Decimal
    Public Doc As String
End Class
