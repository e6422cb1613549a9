' Exposes the local-to-server synchronization operations as a WCF service, where each operation
' hands its arguments unchanged to a freshly created business-layer object and returns that
' object's result as is. Every forwarding operation except the client one goes to TSincronizacion.
' Sincr_Cliente goes to TCatalogo instead. The class holds no fields, so no state carries from one
' call to the next, and any ordering between sending and verifying data rests with the caller.
Imports System.ServiceModel.Activation
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required means the host must enable ASP.NET compatibility mode; if it does not, WCF refuses to
''' activate the service.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)> _
Public Class WCFSincLocalToServer
    Implements IWCFSincLocalToServer

    Public Sub DoWork() Implements IWCFSincLocalToServer.DoWork

    End Sub

    ''' <summary>
    ''' A new TSincronizacion is built for every request, so nothing is cached or shared between
    ''' calls and concurrent requests share no instance state in this class.
    ''' </summary>
    Public Function Sincr_OperacionCaja(pConexion As String, pCajaCierre As TRegCajaCierre) As String Implements IWCFSincLocalToServer.Sincr_OperacionCaja
        Return (New TSincronizacion).Sincr_OperacionCaja(pConexion, pCajaCierre)
    End Function

    ''' <summary>
    ''' Takes the same TRegCajaCierre record as Sincr_OperacionCaja but routes it to the
    ''' state-update variant; the string returned is exactly what the business layer produced.
    ''' </summary>
    Public Function Sincr_OperacionCajaAct_Estado(pConexion As String, pCajaCierre As TRegCajaCierre) As String Implements IWCFSincLocalToServer.Sincr_OperacionCajaAct_Estado
        Return (New TSincronizacion).Sincr_OperacionCajaAct_Estado(pConexion, pCajaCierre)
    End Function

    ''' <summary>
    ''' Invoices arrive as a whole DataSet. pUrlApiPlanLealtad travels with them only so the
    ''' business layer receives it; this class never uses the URL itself.
    ''' </summary>
    Public Function Sincr_Factura(pConexion As String, pDatos As DataSet, pUrlApiPlanLealtad As String) As String Implements IWCFSincLocalToServer.Sincr_Factura
        Return (New TSincronizacion).Sincr_Factura(pConexion, pDatos, pUrlApiPlanLealtad)
    End Function

    Public Function Sincr_BitacoraConteos(pConexion As String, pDatos As TRegBitacoraConteoTablas) As String Implements IWCFSincLocalToServer.Sincr_BitacoraConteos
        Return (New TSincronizacion).Sincr_BitacoraConteos(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Invoice verification returns a String, while the matching return check
    ''' Sincr_Verifica_Sincr_Devolucion returns Boolean, so callers must read the two verification
    ''' results differently.
    ''' </summary>
    Public Function Sincr_Verifica_Sincr_Factura(pConexion As String, pDatos As DataSet) As String Implements IWCFSincLocalToServer.Sincr_Verifica_Sincr_Factura
        Return (New TSincronizacion).Sincr_Verifica_Sincr_Factura(pConexion, pDatos)
    End Function

    Public Function Sincr_Apartado(pConexion As String, pDatos As DataSet) As String Implements IWCFSincLocalToServer.Sincr_Apartado
        Return (New TSincronizacion).Sincr_Apartado(pConexion, pDatos)
    End Function

    Public Function Sincr_Recibo(pConexion As String, pDatos As DataSet) As String Implements IWCFSincLocalToServer.Sincr_Recibo
        Return (New TSincronizacion).Sincr_Recibo(pConexion, pDatos)
    End Function

    Public Function Sincr_Caja_Retiro(pConexion As String, pDatos As TRegCajaRetiro) As String Implements IWCFSincLocalToServer.Sincr_Caja_Retiro
        Return (New TSincronizacion).Sincr_Caja_Retiro(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Same URL pass-through as Sincr_Factura: the DataSet and pUrlApiPlanLealtad go to the
    ''' business layer together, untouched.
    ''' </summary>
    Public Function Sincr_Devoluciones(pConexion As String, pDatos As DataSet, pUrlApiPlanLealtad As String) As String Implements IWCFSincLocalToServer.Sincr_Devoluciones
        Return (New TSincronizacion).Sincr_Devoluciones(pConexion, pDatos, pUrlApiPlanLealtad)
    End Function

    Public Function Sincr_Verifica_Sincr_Devolucion(pConexion As String, pDatos As DataSet) As Boolean Implements IWCFSincLocalToServer.Sincr_Verifica_Sincr_Devolucion
        Return (New TSincronizacion).Sincr_Verifica_Sincr_Devolucion(pConexion, pDatos)
    End Function

    Public Function Sincr_Devoluciones_Apartado(pConexion As String, pDatos As DataSet) As String Implements IWCFSincLocalToServer.Sincr_Devoluciones_Apartado
        Return (New TSincronizacion).Sincr_Devoluciones_Apartado(pConexion, pDatos)
    End Function

    Public Function Sincr_Incidencia(pConexion As String, pDatos As TRegIncidencia) As String Implements IWCFSincLocalToServer.Sincr_Incidencia
        Return (New TSincronizacion).Sincr_Incidencia(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Unlike its neighbours, this calls TCatalogo.Cliente_Insert_ID and returns the Integer that
    ''' method yields for the inserted client, not a status string.
    ''' </summary>
    Public Function Sincr_Cliente(pConexion As String, pDatos As TRegCliente) As Integer Implements IWCFSincLocalToServer.Sincr_Cliente
        Return (New TCatalogo).Cliente_Insert_ID(pConexion, pDatos)
    End Function

    Public Function Sincr_Mensajes(pConexion As String, pDatos As DataSet) As String Implements IWCFSincLocalToServer.Sincr_Mensajes
        Return (New TSincronizacion).Sincr_Mensajes(pConexion, pDatos)
    End Function

    Public Function Sincr_sckTarjeta(pConexion As String, pDatos As TRegsckTarjeta_Autorizada) As String Implements IWCFSincLocalToServer.Sincr_sckTarjeta
        Return (New TSincronizacion).Sincr_sckTarjeta(pConexion, pDatos)
    End Function

    Public Function Sincr_CajaResolucion(pConexion As String, pCajaResolucion As TRegCajaResolucion) As String Implements IWCFSincLocalToServer.Sincr_CajaResolucion
        Return (New TSincronizacion).Sincr_CajaResolucion(pConexion, pCajaResolucion)
    End Function

    Public Function Sincr_CajaCierre_AutorizadorCierre(pConexion As String, pDatos As TRegCajaCierreAutorizadorCierre) As String Implements IWCFSincLocalToServer.Sincr_CajaCierre_AutorizadorCierre
        Return (New TSincronizacion).Sincr_CajaCierre_AutorizadorCierre(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Returns True without creating any business object or touching a connection, so a successful
    ''' reply shows only that the service is reachable and answering.
    ''' </summary>
    Public Function Sinc_LocalToServer_Eco() As Boolean Implements IWCFSincLocalToServer.Sinc_LocalToServer_Eco
        Return True
    End Function

    ''' <summary>
    ''' The pLista argument is a single TRegBitacoraGeneral record, handed through as is like the
    ''' other typed records.
    ''' </summary>
    Public Function Sincr_BitacoraGeneral(pConexion As String, pLista As TRegBitacoraGeneral) As String Implements IWCFSincLocalToServer.Sincr_BitacoraGeneral
        Return (New TSincronizacion).Sincr_BitacoraGeneral(pConexion, pLista)
    End Function

End Class
