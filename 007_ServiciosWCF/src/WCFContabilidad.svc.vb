' Accounting facade for the WCF host. Chart-of-accounts and cost-centre calls go to a new
' TContabilidad per call, and bank calls go to a new TBancos. Arguments and results pass through
' unchanged, and the class has no fields, so no state links one call to the next. Results come
' back in two shapes: typed records (TRegCatalogoConta, TRegCentroCosto, List(Of TRegBanco)) or
' DataSets.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports System.ServiceModel.Activation

''' <summary>
''' ASP.NET compatibility mode must be switched on in the host, or WCF will not open the service.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFContabilidad
    Implements IWCFContabilidad

    Public Sub DoWork() Implements IWCFContabilidad.DoWork
        ' Add your operation implementation here
    End Sub

#Region "CONTABILIDAD"

#Region "CATALOGO CONTABLE"
    Public Function CatalogoConta_Insert(pConexion As String, pDatos As TRegCatalogoConta) As String Implements IWCFContabilidad.CatalogoConta_Insert
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_Insert(pConexion, pDatos)
    End Function

    Public Function CatalogoConta_Update(pConexion As String, pDatos As TRegCatalogoConta) As String Implements IWCFContabilidad.CatalogoConta_Update
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The account id is a Long here, as in CatalogoConta_ListKey. CatalogoConta_ListKey_Cuenta
    ''' instead looks up by a String account code plus pEmpresa and pCadena.
    ''' </summary>
    Public Function CatalogoConta_Delete(pConexion As String, pID As Long) As String Implements IWCFContabilidad.CatalogoConta_Delete
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_Delete(pConexion, pID)
    End Function

    Public Function CatalogoConta_ListKey(pConexion As String, pID As Long) As TRegCatalogoConta Implements IWCFContabilidad.CatalogoConta_ListKey
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_ListKey(pConexion, pID)
    End Function

    Public Function CatalogoConta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFContabilidad.CatalogoConta_List
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_List(pConexion, pParam)
    End Function

    Public Function CatalogoConta_List_Niveles(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFContabilidad.CatalogoConta_List_Niveles
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_List_Niveles(pConexion, pParam)
    End Function

    Public Function CatalogoConta_ListKey_Cuenta(pConexion As String, pCuenta As String, pEmpresa As Integer, pCadena As Integer) As TRegCatalogoConta Implements IWCFContabilidad.CatalogoConta_ListKey_Cuenta
        Dim tConta As New TContabilidad
        Return tConta.CatalogoConta_ListKey_Cuenta(pConexion, pCuenta, pEmpresa, pCadena)
    End Function

    ''' <summary>
    ''' Forwards to TContabilidad.Lista_Tipos_Ajuste, whose name differs from the contract's. The
    ''' order is pCadena_Id then pEmp_id; both are Integers, so a swap would still compile.
    ''' </summary>
    Public Function CatalogoConta_Lista_Asientos(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As DataSet Implements IWCFContabilidad.CatalogoConta_Lista_Asientos
        Dim tConta As New TContabilidad
        Return tConta.Lista_Tipos_Ajuste(pConexion, pCadena_Id, pEmp_id)
    End Function

#End Region

#Region "CENTRO DE COSTOS"
    ''' <summary>
    ''' Cost centres are keyed by a String code plus company, pCadena and a dimension number,
    ''' forwarded in that order.
    ''' </summary>
    Public Function CentroCostoConta_ListKey(pConexion As String, pCentro As String, pEmpresa As Integer, pCadena As Integer, pDimension As Integer) As TRegCentroCosto Implements IWCFContabilidad.CentroCostoConta_ListKey
        Dim tConta As New TContabilidad
        Return tConta.CentroCostoConta_ListKey(pConexion, pCentro, pEmpresa, pCadena, pDimension)
    End Function

    Public Function CentroCostoConta_List_Niveles(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFContabilidad.CentroCostoConta_List_Niveles
        Dim tComp As New TContabilidad
        Return tComp.CentroCostoConta_List_Niveles(pConexion, pParam)
    End Function
#End Region

#Region "BANCOS"
    ''' <summary>
    ''' Served by TBancos rather than TContabilidad, and returned as a typed list rather than a
    ''' DataSet.
    ''' </summary>
    Public Function Bancos_Lista(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As List(Of TRegBanco) Implements IWCFContabilidad.Bancos_Lista
        Dim TB As New TBancos
        Return TB.Bancos_Lista(pConexion, pCadena_Id, pEmp_id)
    End Function

    ''' <summary>
    ''' Categories are scoped by pCadena_Id alone, with no company id.
    ''' </summary>
    Public Function Bancos_Lista_Categorias(pConexion As String, pCadena_Id As Integer) As DataSet Implements IWCFContabilidad.Bancos_Lista_Categorias
        Dim TB As New TBancos
        Return TB.Bancos_Lista_Categorias(pConexion, pCadena_Id)
    End Function
#End Region

#End Region

End Class
