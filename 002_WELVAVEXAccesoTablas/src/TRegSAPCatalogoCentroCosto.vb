' Describes one cost centre in a company's SAP catalogue, with its parents, level and status.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPCatalogoCentroCosto
    Public Property Emp_id As Integer
    Public Property ID As String
    Public Property Centro_Costo As String
    Public Property Nombre As String
    Public Property Padres As String
    Public Property Nivel As Integer
    Public Property Estado As String
End Class
End Namespace
