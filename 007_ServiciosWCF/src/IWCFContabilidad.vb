' WCF contract for accounting lookups and chart-of-accounts maintenance, grouped by region into
' the account catalog, cost centers and banks. Every operation except DoWork takes the connection
' argument first. Lookups of accounts and cost centers by code also take pEmpresa and pCadena, and
' cost centers take a pDimension as well.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

<ServiceContract()>
Public Interface IWCFContabilidad


    <OperationContract()>
    Sub DoWork()

#Region "CatalogoConta"
    ''' <summary>
    ''' No OperationContract here sets Name, so each operation name must stay unique within the
    ''' contract. WCF rejects two operations with the same name, which rules out overloads.
    ''' </summary>
    <OperationContract()>
    Function CatalogoConta_Insert(ByVal pConexion As String, ByVal pDatos As TRegCatalogoConta) As String


    <OperationContract()>
    Function CatalogoConta_Update(ByVal pConexion As String, ByVal pDatos As TRegCatalogoConta) As String


    ''' <summary>
    ''' Delete and ListKey address an account by numeric id, while CatalogoConta_ListKey_Cuenta
    ''' finds it by account code.
    ''' </summary>
    <OperationContract()>
    Function CatalogoConta_Delete(ByVal pConexion As String, ByVal pID As Long) As String


    <OperationContract()>
    Function CatalogoConta_ListKey(ByVal pConexion As String, ByVal pID As Long) As TRegCatalogoConta


    <OperationContract()>
    Function CatalogoConta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function CatalogoConta_List_Niveles(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function CatalogoConta_ListKey_Cuenta(ByVal pConexion As String, ByVal pCuenta As String,
                                    ByVal pEmpresa As Integer, ByVal pCadena As Integer) As TRegCatalogoConta

    <OperationContract()>
    Function CatalogoConta_Lista_Asientos(pConexion As String, ByVal pCadena_Id As Integer, ByVal pEmp_id As Integer) As System.Data.DataSet

#End Region

#Region "Centro de Costo Contable"

    <OperationContract()>
    Function CentroCostoConta_ListKey(ByVal pConexion As String, ByVal pCentro As String,
                                 ByVal pEmpresa As Integer, ByVal pCadena As Integer, ByVal pDimension As Integer) As TRegCentroCosto

    <OperationContract()>
    Function CentroCostoConta_List_Niveles(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region "Bancos"

    ''' <summary>
    ''' Banks come back as typed TRegBanco records. Categories need only pCadena_Id and come back as
    ''' a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Bancos_Lista(ByVal pConexion As String, ByVal pCadena_Id As Integer, ByVal pEmp_id As Integer) As List(Of TRegBanco)

    <OperationContract()>
    Function Bancos_Lista_Categorias(pConexion As String, pCadena_Id As Integer) As DataSet

#End Region

End Interface
