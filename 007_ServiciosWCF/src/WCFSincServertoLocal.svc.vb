' Exposes server-to-local synchronization as a WCF service. Through it the local side pulls tables
' or table data as DataSets and sends dates or consecutive numbers back through the ActualizaFecha
' and ActualizaConsecutivo operations. Each of these calls forwards its arguments to a new
' TSincronizacion. Two operations answer directly, without the business layer: the echo and the
' clock query. No state is held here, so this class imposes no order between fetching and
' updating.
Imports System.ServiceModel.Activation

''' <summary>
''' Same hosting requirement as the local-to-server service: ASP.NET compatibility must be enabled,
''' or activation fails.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)> _
Public Class WCFSincServertoLocal
    Implements IWCFSincServertoLocal

    Public Sub DoWork() Implements IWCFSincServertoLocal.DoWork

    End Sub

    ''' <summary>
    ''' pPrioridad is a String passed through untouched; what it means is decided entirely inside
    ''' TSincronizacion.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas_Prioridad(pConexion As String, pPrioridad As String) As DataSet Implements IWCFSincServertoLocal.Sinc_ServerToLocal_Tablas_Prioridad
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sinc_ServerToLocal_Tablas_Prioridad(pConexion, pPrioridad)
    End Function
    Public Function Sinc_ServerToLocal_Tablas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As DataSet Implements IWCFSincServertoLocal.Sinc_ServerToLocal_Tablas
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sinc_ServerToLocal_Tablas(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function
    Public Function Sinc_ServerToLocal_ActualizaFecha(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFecha As Date) As Boolean Implements IWCFSincServertoLocal.Sinc_ServerToLocal_ActualizaFecha
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sinc_ServerToLocal_ActualizaFecha(pConexion, pTabla, pEmp_id, pSuc_id, pCaja_id, pFecha)
    End Function
    ''' <summary>
    ''' Answers from the hosting machine's clock via Now, which is local time rather than UTC,
    ''' without calling the business layer.
    ''' </summary>
    Public Function Sinc_ServerToLocal_GetDate(pConexion As String) As DateTime Implements IWCFSincServertoLocal.Sinc_ServerToLocal_GetDate
        Return Now
    End Function
    ''' <summary>
    ''' pObtenerCantidad is the only argument separating this from
    ''' SincronizacionInicial_ServerToLocal_Data, which takes the same arguments without it; both
    ''' return whatever DataSet the business layer builds.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_Data(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pBodega_id As Integer, pIntento As Integer, pTablaCampos As String, pObtenerCantidad As Boolean) As DataSet Implements IWCFSincServertoLocal.Sincronizacion_ServerToLocal_Data
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sincronizacion_ServerToLocal_Data(pConexion, pTabla, pEmp_id, pSuc_id, pCaja_id, pBodega_id, pIntento, pTablaCampos, pObtenerCantidad)
    End Function
    Public Function SincronizacionInicial_ServerToLocal_Data(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pBodega_id As Integer, pIntento As Integer, pTablaCampos As String) As DataSet Implements IWCFSincServertoLocal.SincronizacionInicial_ServerToLocal_Data
        Return (New WELVAVEX.ControlBussness.TSincronizacion).SincronizacionInicial_ServerToLocal_Data(pConexion, pTabla, pEmp_id, pSuc_id, pCaja_id, pBodega_id, pIntento, pTablaCampos)
    End Function
    ''' <summary>
    ''' Differs from Sinc_ServerToLocal_ActualizaFecha by also carrying a Long consecutive, which is
    ''' forwarded with the date and ids.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_ActualizaFecha(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFecha As Date, pConsecutivo As Long) As Boolean Implements IWCFSincServertoLocal.Sincronizacion_ServerToLocal_ActualizaFecha
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sincronizacion_ServerToLocal_ActualizaFecha(pConexion, pTabla, pEmp_id, pSuc_id, pCaja_id, pFecha, pConsecutivo)
    End Function
    Public Function Sincronizacion_ServerToLocal_ActualizaConsecutivo(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pConsecutivo As Long) As Boolean Implements IWCFSincServertoLocal.Sincronizacion_ServerToLocal_ActualizaConsecutivo
        Return (New WELVAVEX.ControlBussness.TSincronizacion).Sincronizacion_ServerToLocal_ActualizaConsecutivo(pConexion, pTabla, pEmp_id, pSuc_id, pCaja_id, pConsecutivo)
    End Function

    ''' <summary>
    ''' Returns True without touching any data, so a reply confirms only that this endpoint
    ''' responds.
    ''' </summary>
    Public Function Sinc_ServertoLocal_Eco() As Boolean Implements IWCFSincServertoLocal.Sinc_ServertoLocal_Eco
        Return True
    End Function

    ''' <summary>
    ''' Declared as a Sub, so the caller gets no result back and hears of failure only if the
    ''' business call throws. pSucursales_Id is a String here, unlike the Integer ids used
    ''' elsewhere.
    ''' </summary>
    Public Sub Sincronizar_ServerToChatBot_Data(pConexion As String, pTabla As String, pEmp_Id As Integer, pSucursales_Id As String, pFecha As Date) Implements IWCFSincServertoLocal.Sincronizar_ServerToChatBot_Data
        Call (New WELVAVEX.ControlBussness.TSincronizacion).Sincronizar_ServerToChatBot_Data(pConexion, pTabla, pEmp_Id, pSucursales_Id, pFecha)
    End Sub
End Class
