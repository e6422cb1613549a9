' Derives TDashboardFacturacion from TManagerTable and supplies, at construction, the data-access
' connection the base class works through.
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.CuentasXCobrar
Partial Public Class TDashboardFacturacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        ' The connection goes straight to the TManagerTable constructor, so the base class is
        ' initialised with it before anything else in this constructor runs.
        MyBase.New(pConexion)
    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Protected Overrides Sub Record_Load()

    End Sub
    Public Overrides Function Remove() As Boolean

    End Function

End Class
