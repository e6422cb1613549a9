Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The rest of TRegDescripciones: Replica is Report_Consulta_BD_Replica, which part 029
''' TDescripciones reads (whether the report runs on the replica database).
''' </summary>
Partial Public Class TRegDescripciones
    Public Property Replica As Boolean
End Class
End Namespace
