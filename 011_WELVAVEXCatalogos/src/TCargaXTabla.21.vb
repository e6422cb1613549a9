Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TCargaXTabla
    Inherits TManagerTable

End Class
