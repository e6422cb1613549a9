' Adds the payroll entry fields to the shared TRegAsiento class. A new instance starts with 0 in
' its numbers, an empty string in its texts and 1 January 1900 in its dates.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' The payroll accounting entry header (part 026): its pay run, period and accounting entry number.
    ''' </summary>
    Partial Public Class TRegAsiento
        Public Property Ano As Integer
        Public Property AsientoConta As Integer
        ''' <summary>
        ''' Keeps the entry number as text beside the integer AsientoConta; nothing here keeps the
        ''' two in step.
        ''' </summary>
        Public Property AsientoContaStr As String = ""
        Public Property ConsecutivoUnico As Integer
        Public Property Desde As Date = New Date(1900, 1, 1)
        Public Property Empresa As Integer
        Public Property FechaCreacion As Date = New Date(1900, 1, 1)
        Public Property Hasta As Date = New Date(1900, 1, 1)
        Public Property Mes As Integer
        Public Property NumNomina As Integer
        Public Property StrEstado As String = ""
        Public Property MsgError As String = ""
        Public Property TipoPlanilla As Integer
    End Class
End Namespace
