' Declares the preventa service contract that WCFPreventa implements. Every operation but DoWork
' and Preventa_Eco takes the client's connection string first, and the implementation uses it to
' build its business-layer WorkClass. Listings take a ParamFilter and return a DataSet.
' Single-record operations identify the record by an Emp id, a TipoDoc id, a Suc id and a Preventa
' id, in an order that differs between operations.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas


<ServiceContract()>
Public Interface IWCFPreventa

    <OperationContract()>
    Sub DoWork()

#Region "Listado_Preventas"
    <OperationContract()>
    Function List_Preventas(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
#End Region

#Region "Listado_PreventasXTipo"
    <OperationContract()>
    Function List_PreventasXTipo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
#End Region

#Region "Listado_Tipificadas"
    <OperationContract()>
    Function List_Preventas_Tipificadas(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
#End Region

#Region "Insertar_Preventa"
    <OperationContract()>
    Function Preventa_Insert(pConexion As String, pDatos As System.Data.DataSet) As String
#End Region

#Region "Anular_Preventa"
    ''' <summary>
    ''' Anula, Desbloquear, Cambiar_Estado and Consultar_Estado all take the key as Emp, TipoDoc,
    ''' Suc, Preventa. Keep that order when calling: all three ids before the Long one are Integers,
    ''' so a swap would still compile.
    ''' </summary>
    <OperationContract()>
    Function Preventa_Anula(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String
#End Region

#Region "Desbloquear_Preventa"
    <OperationContract()>
    Function Preventa_Desbloquear(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String
#End Region

#Region "Cambiar_Estado_Preventa"
    <OperationContract()>
    Function Preventa_Cambiar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long, pEstado As Integer) As String
#End Region

#Region "Retornar_Preventa_Id"
    <OperationContract()>
    Function Obtener_Preventa_Id(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, LLave As String) As Integer
#End Region

#Region "Listado_Detalles_Preventas"
    ''' <summary>
    ''' The detail operations put Suc before TipoDoc, the reverse of the state operations above. A
    ''' positional caller reusing one argument list for both would silently swap the two values.
    ''' </summary>
    <OperationContract()>
    Function Preventas_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet
#End Region

#Region "Cargar_Detalles_Facturar"
    <OperationContract()>
    Function Preventas_Cargar_Detalle_Facturar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet
#End Region

#Region "Actualizar_Estado_Preventa"
    <OperationContract()>
    Function Actualizar_Estado_Preventa(pConexion As String, pEncabezado As System.Data.DataSet, pPreven As TRegFactura) As Boolean
#End Region

#Region "Llave_Encabezado"
    <OperationContract()>
    Function Preventa_ListKey_Monitor(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet
#End Region

#Region "Llave_Encabezado_Monitor_Preventa"
    <OperationContract()>
    Function Preventa_ListKey_Monitor_Preventa(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet
#End Region

#Region "Listado_Monitor_Preventa"
    <OperationContract()>
    Function Preventa_List_Monitor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
#End Region

#Region "Llave_Encabezado_Numero"
    <OperationContract()>
    Function Preventa_ListKey_Numero_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pNumero As String) As DataSet
#End Region

#Region "Preventa_Consultar_Estado"
    <OperationContract()>
    Function Preventa_Consultar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As Integer
#End Region

#Region "Preventa_Imprimir"
    ''' <summary>
    ''' The id is named pProforma_Id here but pPreventa_Id in the implementation; the contract's
    ''' name is the one that appears in the message. The document type is fixed by the
    ''' implementation rather than passed in.
    ''' </summary>
    <OperationContract>
    Function PrevenProforma_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProforma_Id As Integer, pInformacionJuridicaSucursal As Boolean) As DataSet
#End Region

#Region "PV_Preventa_Barra_Opcion_List"
    <OperationContract>
    Function PV_Preventa_Barra_Opcion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
#End Region

#Region "Reimprimir_Preventa"
    ''' <summary>
    ''' Unlike the other keyed operations, this takes the document type as the TTipoDoc enum. The
    ''' credit variant below takes no type at all, because the implementation fixes it to
    ''' TTipoDoc.CreditoPreventa.
    ''' </summary>
    <OperationContract>
    Function Preventa_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As TTipoDoc, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa

    <OperationContract>
    Function Preventa_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa
#End Region

#Region "Preventa_Eco"
    ''' <summary>
    ''' Takes no arguments and touches no data, so a client can use it only to check that the
    ''' service answers.
    ''' </summary>
    <OperationContract>
    Function Preventa_Eco() As Boolean
#End Region


End Interface
