Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports System.Xml.Serialization

Partial Public Class TEcoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

End Class
