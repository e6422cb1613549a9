' Describes one account in a company's SAP chart of accounts, with its parents and level.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPCatalogo
    Property Emp_id As Integer
    Property ID As String
    Property Cuenta As String
    Property Nombre As String
    Property Padres As String
    Property Nivel As Integer
    Property Estado As String
End Class
End Namespace
