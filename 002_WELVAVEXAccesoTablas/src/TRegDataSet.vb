' Carries a DataSet result together with a message string for errors.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDataSet

    Public Datos As Data.DataSet = Nothing
    Public msgError As String = ""
End Class
End Namespace
