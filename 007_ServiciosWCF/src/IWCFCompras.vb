' Declares a WCF service contract for Sugerido records: a header keyed by company and suggestion
' id, detail lines keyed further by a line id, and AXC operations for min/max values. Every
' operation except DoWork takes a connection string first, so the caller picks the database on
' each call. Filtered lists take a ParamFilter and return a DataSet whose columns the contract
' does not fix. Single reads return TReg records, and writes return a String. Header and detail
' operations take the same company and suggestion ids, which tie detail calls to one header.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Each OperationContract method is a public operation of this service. Renaming one, or changing
''' its parameters' names, order or types, breaks clients built from the published contract.
''' </summary>
<ServiceContract()>
Public Interface IWCFCompras

    ''' <summary>
    ''' A Sub without IsOneWay is still request-reply. The caller waits for it to finish and
    ''' receives any fault.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()
#Region "Sugerido de Pedido"
    ''' <summary>
    ''' Rows come back in an untyped DataSet, so a client must know the column layout the service
    ''' builds. A change to that layout is not caught by the contract.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    <OperationContract()>
    Function Sugerido_FiltrosPrimarios(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pXML As String) As DataSet

    ''' <summary>
    ''' The argument order differs from Sugerido_FiltrosPrimarios: here pXML comes before pEmpId, so
    ''' a caller passing arguments by position must swap them.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_Subcategorias(ByVal pConexion As String, ByVal pXML As String, ByVal pEmpId As Integer, ByVal pCatId As Integer) As DataSet

    ''' <summary>
    ''' Writes return a String rather than a typed result, so the client must parse whatever status
    ''' or id the service sends back.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_Insert(ByVal pConexion As String, ByVal pDatos As TRegSugeridoEncabezado) As String

    <OperationContract()>
    Function Sugerido_Calcular(ByVal pConexion As String, ByVal pDatos As TRegSugeridoEncabezado) As String

    ''' <summary>
    ''' The five values after pDatos travel beside the header rather than inside it, so each call
    ''' must supply all of them.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_Aplicar(ByVal pConexion As String, ByVal pDatos As TRegSugeridoEncabezado, ByVal pAduana_Id As Integer, ByVal pTrasporte_Id As Integer,
                              ByVal pIncoterm_Id As Integer, ByVal pFecha_Entrega As Date, ByVal pCEDI As Integer) As String

    ''' <summary>
    ''' Generated WCF clients may expose this List(Of ...) parameter as an array by default, so the
    ''' caller fills an array rather than a list.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_AplicarNegociacion(ByVal pConexion As String, ByVal pDatos As TRegSugeridoEncabezado, ByVal pNegociacion As List(Of TRegSugeridoNegociacionProveedor)) As String

    <OperationContract()>
    Function Sugerido_Delete(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pSugerido_ID As Integer) As String

    <OperationContract()>
    Function Sugerido_ListKey(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pSugerido_ID As Integer) As TRegSugeridoEncabezado

    <OperationContract()>
    Function Sugerido_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Sugerido_EnviarEmailProveedor(ByVal pConexion As String, ByVal pObservaciones As String, ByVal pEmp_Id As Integer,
                                           ByVal pSugerido_Id As Integer, ByVal pDatosDir As DataSet) As String

    ''' <summary>
    ''' Article ids are String here while the company, suggestion and provider ids are Integer, so a
    ''' numeric article code must be sent as text.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_Lista_Descuentos_Asociados(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                        ByVal pSugerido_Id As Integer, ByVal pArticulo_Id As String) As DataSet

    <OperationContract()>
    Function Sugerido_Actualizar_Costo_Descuento_Articulo(ByVal pconexion As String, ByVal pEmp_Id As Integer,
                                                          ByVal pSugerido_Id As Integer, ByVal pProv_Id As Integer, ByVal pArticulo_Id As String) As String
#End Region

#Region "Sugerido de Pedido Detalle"

    <OperationContract()>
    Function SugeridoDetalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegSugeridoDetalle) As String

    <OperationContract()>
    Function SugeridoDetalle_Update(ByVal pConexion As String, ByVal pDatos As TRegSugeridoDetalle) As String

    ''' <summary>
    ''' Detail rows are addressed by company, suggestion and line id together.
    ''' </summary>
    <OperationContract()>
    Function SugeridoDetalle_Delete(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pSugerido_ID As Integer, ByVal pLinea_ID As Integer) As String

    <OperationContract()>
    Function SugeridoDetalle_ListKey(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pSugerido_ID As Integer, ByVal pLinea_ID As Integer) As TRegSugeridoDetalle

    <OperationContract()>
    Function SugeridoDetalle_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function SugeridoDetalle_Estadisticas(ByVal pConexion As String, ByVal pDatos As TRegSugeridoDetalle, ByVal pTipoFiltro As String, ByVal pEsTipoCedi As Boolean) As DataSet

    <OperationContract()>
    Function SugeridoDetalle_ListResumida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' SugeridoDetalle_UpdateCantidadMasivo takes the same arguments except pArticulo_Id.
    ''' </summary>
    <OperationContract()>
    Function SugeridoDetalle_UpdateCantidad(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pArticulo_Id As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function SugeridoDetalle_UpdateCantidadMasivo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function SugeridoDetalle_ObtenerProveedoresPorLinea(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pArticulo_Id As String) As DataSet


    <OperationContract()>
    Function SugeridoDetalle_ObtenerProveedoresExterioresXSugerido(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer) As DataSet

    ''' <summary>
    ''' A bare Integer result carries no separate not-found flag.
    ''' </summary>
    <OperationContract()>
    Function SugeridoDetalle_ObtenerProveedorActual(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pArticulo_Id As String) As Integer

    <OperationContract()>
    Function SugeridoDetalle_ObtenerBonificaciones(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As DataSet

    ''' <summary>
    ''' Adds pSuc_Id and pProv_Id to the key. pProv_Id comes before pArticulo_Id, so positional
    ''' callers must keep that order.
    ''' </summary>
    <OperationContract()>
    Function SugeridoDetalle_CambiarProveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pSuc_Id As Integer, ByVal pProv_Id As Integer, ByVal pArticulo_Id As String) As String

    ''' <summary>
    ''' Unlike SugeridoDetalle_Delete, which names one line by three ids, this takes a ParamFilter,
    ''' so the filter contents decide which lines it acts on.
    ''' </summary>
    <OperationContract()>
    Function SugeridoDetalle_Eliminar(ByVal pConexion As String, ByVal pParam As ParamFilter) As String

#End Region

#Region "Asignación X Compra"

    <OperationContract()>
    Function AXC_Sucursal(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Service metadata does not carry VB Optional defaults, so generated clients see
    ''' pUsuarioModifica as required. A DataTable sent through WCF must have a TableName set, or
    ''' serialization throws.
    ''' </summary>
    <OperationContract()>
    Function AXC_ActualizarMinMax(ByVal pConexion As String, ByVal pDatos As DataTable, Optional ByVal pUsuarioModifica As Integer = 0) As String

    ''' <summary>
    ''' Takes articles in one DataSet and returns another DataSet, so results come back as rows
    ''' rather than as a single status string.
    ''' </summary>
    <OperationContract()>
    Function AXC_ValidacionCargaMasivaMinMax(ByVal pConexion As String, ByVal pDsArticulos As DataSet) As DataSet

#End Region

End Interface
