' Declares an empty record class with no fields, properties or methods.
Namespace WELVAVEX.AccesoTablas
Public Class TRegGuiaDevolucion

End Class
End Namespace
