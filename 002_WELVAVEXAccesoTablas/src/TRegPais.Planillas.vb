Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' The payroll country catalogue (Pl_Pais, part 026): code, name and who changed it last.
    ''' </summary>
    Partial Public Class TRegPais
        Public Property Usuario_Fecha_Actualiza As Date = New Date(1900, 1, 1)
        Public Property Usuario_Modifica As String = ""
        Public Property codigo As String = ""
        Public Property MsgError As String = ""
    End Class
End Namespace
