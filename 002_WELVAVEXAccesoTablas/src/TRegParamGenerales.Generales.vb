Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The rest of TRegParamGenerales: one row of Parametro_Generales (name and value), as part 014
''' (TGenerales, TContabilidad) reads and writes it.
''' </summary>
Partial Public Class TRegParamGenerales
    Public Property Parametro_Nombre As String
    Public Property Parametro_Valor As String
    Public Property Usuario_Modifica As String
    Public Property MsgError As String
End Class
End Namespace
