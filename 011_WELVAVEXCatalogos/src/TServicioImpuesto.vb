' Declares an empty class that only imports the table-access namespace.
Imports WELVAVEX.AccesoTablas
Public Class TServicioImpuesto
End Class
