' Holds a company, a Long policy id and three Double amounts as auto-properties. Initialize zeroes
' them all, and nothing here enforces any relation between CostoInicial and CostoFinal.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegPrecioPoliticaCosto
        Public Property Emp_Id As Integer
        Public Property Politica_Id As Long
        Public Property CostoInicial As Double
        Public Property CostoFinal As Double
        Public Property Monto_Aplicar As Double

        Public Sub New()
        End Sub

        Public Sub Initialize()
            Me.Emp_Id = 0
            Me.Politica_Id = 0
            Me.CostoInicial = 0
            Me.CostoFinal = 0
            Me.Monto_Aplicar = 0
        End Sub
    End Class
End Namespace
