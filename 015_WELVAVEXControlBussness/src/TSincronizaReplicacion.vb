' Business-layer class whose base constructor is given the Replicacion database value.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TSincronizaReplicacion
    Inherits TControlBusiness

    Public Sub New()
        MyBase.New(GalvoVel.Replicacion)
    End Sub

End Class
