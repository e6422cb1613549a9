' Declares the WCF service contract for the e-commerce operations; it holds only signatures. The
' read operations at the top take a pConexion string from the caller, together with company,
' branch or order keys. Each *_InsertaLDCOM operation receives a company id plus a list of records
' and answers with a String. The interface keeps no state, so every call must carry all the keys
' it needs.
Imports WELVAVEX.AccesoTablas
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFEcommerce

    ''' <summary>
    ''' Each OperationContract takes its wire name from the method name, and its message element
    ''' names from the parameter names. Renaming either one breaks clients built against the current
    ''' contract.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

    <OperationContract()>
    Function Venta_Datos_Pago(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_id As Long) As TRegEcoVentaPago

    <OperationContract()>
    Function Obtener_Venta_Datos_Pago(ByVal pConexion As String, ByVal pVenta_id As Long) As TRegEcoVentaPago

    <OperationContract()>
    Function Sucursal_Lista_App(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As TRegEcoSucursal

    <OperationContract()>
    Function Consultar_Url_App(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String

    <OperationContract()>
    Function ListaArticuloxSucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)

    <OperationContract()>
    Function Ecommerce_Eco() As Boolean

    ''' <summary>
    ''' List(Of T) parameters go into the message as plain arrays, so a generated client proxy may
    ''' expose them as arrays unless it was built with collection-type mapping.
    ''' </summary>
    <OperationContract()>
    Function Articulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticulo As List(Of TRegArticulo)) As String

    ''' <summary>
    ''' Unlike the other *_InsertaLDCOM operations, this one takes no pEmp_Id; only the list of
    ''' TRegEmpresa records is sent.
    ''' </summary>
    <OperationContract()>
    Function Empresa_InsertaLDCOM(ByVal pListaEmpresa As List(Of TRegEmpresa)) As String

    <OperationContract()>
    Function Nivel1_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel1 As List(Of TRegNivel1)) As String

    <OperationContract()>
    Function Nivel2_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel2 As List(Of TRegNivel2)) As String

    <OperationContract()>
    Function Nivel3_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel3 As List(Of TRegNivel3)) As String

    <OperationContract()>
    Function Sucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSucursal As List(Of TRegSucursal)) As String

    <OperationContract()>
    Function Marca_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaMarca As List(Of TRegMarca)) As String

    <OperationContract()>
    Function Casa_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCasa As List(Of TRegCasa)) As String

    <OperationContract()>
    Function Depto_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaDepto As List(Of TRegDepartamento)) As String

    <OperationContract()>
    Function Categoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCategoriaArticulo As List(Of TRegCategoriaArticulo)) As String

    <OperationContract()>
    Function SubCategoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSubCategoriaArticulo As List(Of TRegSubCategoriaArt)) As String

    <OperationContract()>
    Function ArticuloCaracteristicas_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCaracterisitcasArticulo As List(Of TRegArticuloCaracteristicas)) As String

    <OperationContract()>
    Function ArticuloPregFrecuentes_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloPregFrecuentes As List(Of TRegArticuloPregFrecuentes)) As String

    <OperationContract()>
    Function ArticuloImagen_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloImagen As List(Of TRegArticuloImagen)) As String

    <OperationContract()>
    Function ArticuloSugerido_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloSugerido As List(Of TRegArticuloSugerido)) As String

    <OperationContract()>
    Function ArticuloXSucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaXSucursal As List(Of TRegArticuloXSucursal)) As String

    ''' <summary>
    ''' Unlike the read operations at the top of the contract, this listing takes no pConexion, only
    ''' the company id.
    ''' </summary>
    <OperationContract()>
    Function ArticuloSugerido_ListaAll(ByVal pEmp_Id As Integer) As List(Of TRegEcoArticuloSugerido)

End Interface
