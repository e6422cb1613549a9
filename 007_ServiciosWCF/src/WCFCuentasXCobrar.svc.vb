' WCF operations for receipts, external-service receipts, agents, currencies, customers, invoices,
' notes and screen colours. Each operation except CxC_Eco creates a new TCuentasXCobrar, forwards
' its arguments and returns that object's result as is; CxC_Eco answers True without touching it.
' The class has no fields, so calls share nothing here. Every call carries its own connection
' string except Recibo_Obtener_Cuenta_id, which takes none. Records are keyed in two ways:
' company, type and String number for receipts, invoices and notes; or pEmp_Id, pSuc_Id, pCaja_Id
' and pRecibo_Id for the Recibo_CxC and external-service calls.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports System.ServiceModel.Activation

''' <summary>
''' ASP.NET compatibility mode must be switched on in the host, or WCF will not open the service.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCuentasXCobrar
    Implements IWCFCuentasXCobrar

    Public Sub DoWork() Implements IWCFCuentasXCobrar.DoWork
        ' Add your operation implementation here
    End Sub

#Region "CUENTAS POR COBRAR"

#Region "RECIBOS"

    ''' <summary>
    ''' Insert and Update take the whole TRegRecibo. Delete and ListKey use the three-part key
    ''' (pEmpresa, pTipo, pNumero), with the number held as a String.
    ''' </summary>
    Public Function cxc_Recibos_Insert(pConexion As String, pDatos As TRegRecibo) As String Implements IWCFCuentasXCobrar.cxc_Recibos_Insert
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_Insert(pConexion, pDatos)
    End Function

    Public Function cxc_Recibos_Update(pConexion As String, pDatos As TRegRecibo) As String Implements IWCFCuentasXCobrar.cxc_Recibos_Update
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_Update(pConexion, pDatos)
    End Function

    Public Function cxc_Recibos_Delete(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As String Implements IWCFCuentasXCobrar.cxc_Recibos_Delete
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_Delete(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function cxc_Recibos_ListKey(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As TRegRecibo Implements IWCFCuentasXCobrar.cxc_Recibos_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_ListKey(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function cxc_Recibos_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.cxc_Recibos_List
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The reprint lookup adds pSucursal and pCaja_id to the three-part key and returns the same
    ''' TRegRecibo type as cxc_Recibos_ListKey.
    ''' </summary>
    Public Function cxc_Recibos_Reimpresion(pConexion As String, pEmpresa As Long, pSucursal As Long, pCaja_id As Long, pTipo As Long, pNumero As String) As TRegRecibo Implements IWCFCuentasXCobrar.cxc_Recibos_Reimpresion
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_Reimpresion(pConexion, pEmpresa, pSucursal, pCaja_id, pTipo, pNumero)
    End Function

    Public Function cxc_Recibos_ListFacturas(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.cxc_Recibos_ListFacturas
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_ListFacturas(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The three Siguiente calls differ only in which TCuentasXCobrar method they reach. VB name
    ''' lookup ignores case, so siguienteReciboId resolves to the same member however it is cased.
    ''' </summary>
    Public Function SiguienteReciboId(pConexion As String, pEmp_id As Integer) As Integer Implements IWCFCuentasXCobrar.SiguienteReciboId
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.siguienteReciboId(pConexion, pEmp_id)
    End Function

    Public Function SiguienteNotaId(pConexion As String, pEmp_id As Integer) As Integer Implements IWCFCuentasXCobrar.SiguienteNotaId
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.siguienteNotaId(pConexion, pEmp_id)
    End Function

    Public Function SiguienteNotaDebitoId(pConexion As String, pEmp_id As Integer) As Integer Implements IWCFCuentasXCobrar.SiguienteNotaDebitoId
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.siguienteNotaDebitoId(pConexion, pEmp_id)
    End Function

    ''' <summary>
    ''' Eight arguments are forwarded in order: the receipt, a String account and description, then
    ''' two note/account pairs (pRegNotas with pCuenta_Nota, and pRegNotaMora with
    ''' pCuenta_NotaMora). The two pairs share types, so swapping them would still compile.
    ''' </summary>
    Public Function AplicarRecibo(pConexion As String, pDatos As TRegRecibo, pRegNotas As TRegCxCNotas, pCuenta As String, pDescripcion As String, pCuenta_Nota As Integer, pRegNotaMora As TRegCxCNotas, pCuenta_NotaMora As Integer) As String Implements IWCFCuentasXCobrar.AplicarRecibo
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.AplicarRecibo(pConexion, pDatos, pRegNotas, pCuenta, pDescripcion, pCuenta_Nota, pRegNotaMora, pCuenta_NotaMora)
    End Function

    ''' <summary>
    ''' A variant that takes only the receipt record and no notes or accounts.
    ''' </summary>
    Public Function AplicarReciboLDCOM(pConexion As String, pDatos As TRegRecibo) As String Implements IWCFCuentasXCobrar.AplicarReciboLDCOM
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.AplicarReciboLDCOM(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Lists notes for one document key: company, document type and String number.
    ''' </summary>
    Public Function cxc_Recibos_Obtener_Lista_Notas_Credito(pConexion As String, pEmp_Id As Integer, pTipoDoc As Integer, pNumero As String) As DataSet Implements IWCFCuentasXCobrar.cxc_Recibos_Obtener_Lista_Notas_Credito
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Recibos_Obtener_Lista_Notas_Credito(pConexion, pEmp_Id, pTipoDoc, pNumero)
    End Function

    ''' <summary>
    ''' The only method here without a connection string; TCuentasXCobrar.Recibo_Obtener_Cuenta_Id
    ''' receives just the cadena id and the account text.
    ''' </summary>
    Public Function Recibo_Obtener_Cuenta_id(pCadena_Id As Integer, pCuenta As String) As String Implements IWCFCuentasXCobrar.Recibo_Obtener_Cuenta_id
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Recibo_Obtener_Cuenta_Id(pCadena_Id, pCuenta)
    End Function

    ''' <summary>
    ''' pEmp_Id is a String here and in the Impresion calls, while the Recibo_CxC calls take it as
    ''' an Integer. pRecibo_Id is a Long, and the pAnulacion_Recibo flag is forwarded last.
    ''' </summary>
    Public Function Obtiene_ReciboServicioExterno(pConexion As String, pEmp_Id As String, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long, pAutorizador_Id As Integer, pServicio_Id As Integer, pAnulacion_Recibo As Boolean) As DataSet Implements IWCFCuentasXCobrar.Obtiene_ReciboServicioExterno
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Obtiene_ReciboServicioExterno(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id, pAutorizador_Id, pServicio_Id, pAnulacion_Recibo)
    End Function

    ''' <summary>
    ''' All four printing calls share the company, branch, caja and receipt key. Alo, TeleDolar and
    ''' Local add a reprint flag; BN has none.
    ''' </summary>
    Public Function Impresion_ServicioExterno_Alo(pConexion As String, pEmp_Id As String, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet Implements IWCFCuentasXCobrar.Impresion_ServicioExterno_Alo
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Impresion_ServicioExterno_Alo(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id, pReimpresion)
    End Function

    Public Function Impresion_ServicioExterno_BN(pConexion As String, pEmp_Id As String, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long) As DataSet Implements IWCFCuentasXCobrar.Impresion_ServicioExterno_BN
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Impresion_ServicioExterno_BN(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id)
    End Function

    Public Function Impresion_ServicioExterno_TeleDolar(pConexion As String, pEmp_Id As String, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet Implements IWCFCuentasXCobrar.Impresion_ServicioExterno_TeleDolar
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Impresion_ServicioExterno_TeleDolar(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id, pReimpresion)
    End Function

    Public Function Impresion_ServicioExterno_Local(pConexion As String, pEmp_Id As String, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet Implements IWCFCuentasXCobrar.Impresion_ServicioExterno_Local
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Impresion_ServicioExterno_Local(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id, pReimpresion)
    End Function

    ''' <summary>
    ''' The whole external-service receipt arrives as one DataTable, whose columns are read by
    ''' TCuentasXCobrar rather than here.
    ''' </summary>
    Public Function Recibo_ServExterno_Insert(pConexion As String, pReciboServExterno As DataTable) As String Implements IWCFCuentasXCobrar.Recibo_ServExterno_Insert
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Recibo_ServExterno_Insert(pConexion, pReciboServExterno)
    End Function

    ''' <summary>
    ''' Ten arguments are forwarded in order. The original pair (pCaja_Id, pCierre_Id) and the
    ''' annulment pair (pCaja_Id_Anula, pCierre_Id_Anula) have identical types, so their order must
    ''' match TCuentasXCobrar's signature exactly.
    ''' </summary>
    Public Function Recibo_CxC_UpdateEstado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long, pEstado As String, pUsuario_Id As Integer, pCierre_Id As Long, pCaja_Id_Anula As Integer, pCierre_Id_Anula As Long) As String Implements IWCFCuentasXCobrar.Recibo_CxC_UpdateEstado
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Recibo_CxC_UpdateEstado(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id, pEstado, pUsuario_Id, pCierre_Id, pCaja_Id_Anula, pCierre_Id_Anula)
    End Function

    Public Function Recibo_CxC_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long) As DataSet Implements IWCFCuentasXCobrar.Recibo_CxC_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Recibo_CxC_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id)
    End Function

    ''' <summary>
    ''' pRecibo_Id is an Integer here and in Actualiza_Recibo_ServExterno, but a Long in
    ''' Recibo_CxC_ListKey. A receipt id above 2,147,483,647 can only be passed to the Long
    ''' versions.
    ''' </summary>
    Public Function CxCRecibo_ServExterno_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Integer) As DataSet Implements IWCFCuentasXCobrar.CxCRecibo_ServExterno_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxCRecibo_ServExterno_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id)
    End Function

    ''' <summary>
    ''' Returns a Boolean instead of the String result that most write calls in this class return.
    ''' </summary>
    Public Function Actualiza_Recibo_ServExterno(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Integer) As Boolean Implements IWCFCuentasXCobrar.Actualiza_Recibo_ServExterno
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Actualiza_Recibo_ServExterno(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id)
    End Function

    ''' <summary>
    ''' Takes the same key and returns the same DataSet type as Recibo_CxC_ListKey, but reaches
    ''' TCuentasXCobrar.Recibo_CxC_ListKey_Anulacion.
    ''' </summary>
    Public Function Recibo_CxC_ListKey_Anulacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRecibo_Id As Long) As DataSet Implements IWCFCuentasXCobrar.Recibo_CxC_ListKey_Anulacion
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.Recibo_CxC_ListKey_Anulacion(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRecibo_Id)
    End Function

#End Region

#Region "AGENTES"
    ''' <summary>
    ''' Agent lookup by company and agent id, both Long.
    ''' </summary>
    Public Function cxc_Agentes_ListKey(pConexion As String, pEmpresa As Long, pID As Long) As TRegAgente Implements IWCFCuentasXCobrar.cxc_Agentes_ListKey
        Dim tCXC As New TCuentasXCobrar
        Return tCXC.cxc_Agentes_ListKey(pConexion, pEmpresa, pID)
    End Function

    Public Function cxc_Agentes_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.cxc_Agentes_List
        Dim tCXC As New TCuentasXCobrar
        Return tCXC.cxc_Agentes_List(pConexion, pParam)
    End Function
#End Region

#Region "MONEDAS"
    ''' <summary>
    ''' The currency calls are also served by TCuentasXCobrar.
    ''' </summary>
    Public Function Monedas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.Monedas_List
        Dim TM As New TCuentasXCobrar
        Return TM.Monedas_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to obtenerTipoCambio, whose name differs from the contract's. The rate for the
    ''' given currency id, date and company comes back as a Double.
    ''' </summary>
    Public Function obtieneTipoCambio(pConexion As String, pMoneda As Integer, pFecha As Date, pEmp_id As Integer) As Double Implements IWCFCuentasXCobrar.obtieneTipoCambio
        Dim TM As New TCuentasXCobrar
        Return TM.obtenerTipoCambio(pConexion, pMoneda, pFecha, pEmp_id)
    End Function

    ''' <summary>
    ''' Takes only the connection string, so no company id narrows this lookup here.
    ''' </summary>
    Public Function obtenerMonedaBaseID(pConexion As String) As Integer Implements IWCFCuentasXCobrar.obtenerMonedaBaseID
        Dim TMC As New TCuentasXCobrar
        Return TMC.obtenerMonedaBaseID(pConexion)
    End Function

#End Region

#Region "CLIENTES"

    ''' <summary>
    ''' Insert and update take a TRegCliente, but cxc_Clientes_ListKey returns a TRegCxCCliente, so
    ''' a fetched record is not the type that is written back.
    ''' </summary>
    Public Function cxc_Clientes_Insert(pConexion As String, pDatos As TRegCliente) As String Implements IWCFCuentasXCobrar.cxc_Clientes_Insert
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Clientes_Insert(pConexion, pDatos)
    End Function

    Public Function cxc_Clientes_Update(pConexion As String, pDatos As TRegCliente) As String Implements IWCFCuentasXCobrar.cxc_Clientes_Update
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Clientes_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The String customer number comes before the Long company id, the reverse of the
    ''' company-first order used by the other ListKey calls here.
    ''' </summary>
    Public Function cxc_Clientes_ListKey(pConexion As String, pNumero As String, pEmpresa As Long) As TRegCxCCliente Implements IWCFCuentasXCobrar.cxc_Clientes_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Clientes_ListKey(pConexion, pNumero, pEmpresa)
    End Function

    Public Function cxc_Clientes_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.cxc_Clientes_List
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.cxc_Clientes_List(pConexion, pParam)
    End Function

#End Region

#Region "FACTURAS"
    ''' <summary>
    ''' Invoices follow the receipt pattern: the whole record for insert and update, and (company,
    ''' type, number) for delete and lookup.
    ''' </summary>
    Public Function CxC_Facturas_Insert(pConexion As String, pDatos As TRegCxCFacturas) As String Implements IWCFCuentasXCobrar.CxC_Facturas_Insert
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Facturas_Insert(pConexion, pDatos)
    End Function

    Public Function CxC_Facturas_Update(pConexion As String, pDatos As TRegCxCFacturas) As String Implements IWCFCuentasXCobrar.CxC_Facturas_Update
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Facturas_Update(pConexion, pDatos)
    End Function

    Public Function CxC_Facturas_Delete(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As String Implements IWCFCuentasXCobrar.CxC_Facturas_Delete
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Facturas_Delete(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function CxC_Facturas_ListKey(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As TRegCxCFacturas Implements IWCFCuentasXCobrar.CxC_Facturas_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Facturas_ListKey(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function CxC_Facturas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.CxC_Facturas_List
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Facturas_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to CxC_Insertar_Factura with the invoice plus a DataSet of account rows, whereas
    ''' CxC_Facturas_Insert sends only the record.
    ''' </summary>
    Public Function CxC_Facturas_Insertar_Factura(pConexion As String, pDatosFact As TRegCxCFacturas, pDatosCuentas As DataSet) As String Implements IWCFCuentasXCobrar.CxC_Facturas_Insertar_Factura
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Insertar_Factura(pConexion, pDatosFact, pDatosCuentas)
    End Function
#End Region

#Region "NOTAS"
    ''' <summary>
    ''' Notes use the same insert, update, delete and lookup shape as invoices.
    ''' </summary>
    Public Function CxC_Notas_Insert(pConexion As String, pDatos As TRegCxCNotas) As String Implements IWCFCuentasXCobrar.CxC_Notas_Insert
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Notas_Insert(pConexion, pDatos)
    End Function

    Public Function CxC_Notas_Update(pConexion As String, pDatos As TRegCxCNotas) As String Implements IWCFCuentasXCobrar.CxC_Notas_Update
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Notas_Update(pConexion, pDatos)
    End Function

    Public Function CxC_Notas_Delete(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As String Implements IWCFCuentasXCobrar.CxC_Notas_Delete
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Notas_Delete(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function CxC_Notas_ListKey(pConexion As String, pEmpresa As Long, pTipo As Long, pNumero As String) As TRegCxCNotas Implements IWCFCuentasXCobrar.CxC_Notas_ListKey
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Notas_ListKey(pConexion, pEmpresa, pTipo, pNumero)
    End Function

    Public Function CxC_Notas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCuentasXCobrar.CxC_Notas_List
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Notas_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Like CxC_Facturas_Insertar_Factura it adds an accounts DataSet, and it also passes the
    ''' originating invoice number as a String.
    ''' </summary>
    Public Function CxC_Notas_Insertar_Notas(pConexion As String, pDatosNota As TRegCxCNotas, pDatosCuentas As DataSet, pFactura_Origen As String) As String Implements IWCFCuentasXCobrar.CxC_Notas_Insertar_Notas
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Insertar_Notas(pConexion, pDatosNota, pDatosCuentas, pFactura_Origen)
    End Function
#End Region

#Region "PARAMETROS PANTALLA"
    ''' <summary>
    ''' Colours are fetched per company using an Integer id, not the Long company id used by the
    ''' CRUD keys.
    ''' </summary>
    Public Function CxC_Parametros_Pantalla_ListColores(pConexion As String, pEmpresa As Integer) As DataSet Implements IWCFCuentasXCobrar.CxC_Parametros_Pantalla_ListColores
        Dim tCxC As New TCuentasXCobrar
        Return tCxC.CxC_Parametros_Pantalla_ListColores(pConexion, pEmpresa)
    End Function
#End Region

#Region "CXCOBRAR"
    ''' <summary>
    ''' Answers True without creating TCuentasXCobrar or using a connection, so a True reply only
    ''' shows that the service itself responded.
    ''' </summary>
    Public Function CxC_Eco() As Boolean Implements IWCFCuentasXCobrar.CxC_Eco
        Return True
    End Function

#End Region
#End Region

End Class
