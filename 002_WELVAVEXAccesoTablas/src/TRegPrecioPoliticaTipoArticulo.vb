' Pairs a company and a Long policy id with a Long article type id, and Initialize resets all
' three auto-properties to zero.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegPrecioPoliticaTipoArticulo
        Public Property Emp_Id As Integer
        Public Property Politica_Id As Long
        Public Property Tipo_Articulo_Id As Long

        Public Sub New()
        End Sub

        Public Sub Initialize()
            Me.Emp_Id = 0
            Me.Politica_Id = 0
            Me.Tipo_Articulo_Id = 0
        End Sub
    End Class
End Namespace
