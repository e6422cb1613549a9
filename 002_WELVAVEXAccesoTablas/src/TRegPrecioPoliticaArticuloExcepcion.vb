' Pairs a company and a Long policy id with a text article id, using auto-properties that
' Initialize resets to zero and an empty string.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegPrecioPoliticaArticuloExcepcion
        Public Property Emp_Id As Integer
        Public Property Politica_Id As Long
        Public Property Articulo_Id As String

        Public Sub New()
        End Sub

        Public Sub Initialize()
            Me.Emp_Id = 0
            Me.Politica_Id = 0
            Me.Articulo_Id = ""
        End Sub
    End Class
End Namespace
