' Implements the IWCFCatalogo service contract as a thin WCF facade: nearly every operation builds
' a fresh TCatalogo, hands it the caller's arguments in the order received and returns its result
' untouched. Because a new business object is made per call, no state is kept between requests or
' shared between operations. A few operations go instead to TBancos, TFacturacion, TReceptorFE,
' TFacturaElectronica or TTipo_IdentificacionFE. A handful do their own small work: an empty
' DoWork, an echo that returns True, two that return new DataMatrix format records, and a handheld
' lookup that parses and builds pipe-delimited strings. Most operations receive the connection
' string from the caller as pConexion; others take a user record, a key string or only ids.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required mode makes WCF refuse to activate the service unless the hosting application has
''' ASP.NET compatibility turned on in its configuration. Moving the service to a host without that
''' setting therefore fails when the service starts, not on a single call. In return, the ASP.NET
''' request context is available to code running inside an operation.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCatalogo
    Implements IWCFCatalogo

    ''' <summary>
    ''' The body is empty. It reads nothing, creates no business object and returns at once, so a
    ''' successful call only shows that the endpoint was reached and the contract matched.
    ''' </summary>
    Public Sub DoWork() Implements IWCFCatalogo.DoWork

    End Sub

#Region "EMPRESA"
    ''' <summary>
    ''' Unlike the other company writes, the insert also receives the caller's user record and
    ''' passes it down next to the new company data. Any change to the TRegSegUsuario type therefore
    ''' changes this operation's wire contract too.
    ''' </summary>
    Public Function Empresa_Insert(pConexion As String, pDatos As TRegEmpresa, pUsuario As TRegSegUsuario) As String Implements IWCFCatalogo.Empresa_Insert
        ' The TCatalogo created here lives only for this call and is dropped after the return; the
        ' operations below repeat this pattern. Concurrent requests never share a business object
        ' in this class. Nothing is caught, so an exception raised in TCatalogo reaches WCF
        ' unhandled and goes back to the client as a fault.
        Return New TCatalogo().Empresa_Insert(pConexion, pDatos, pUsuario)
    End Function

    ''' <summary>
    ''' Update receives only the connection and the record. The company id is not a separate
    ''' argument, so it can reach the business layer only inside pDatos, and the caller has to fill
    ''' it there.
    ''' </summary>
    Public Function Empresa_Update(pConexion As String, pDatos As TRegEmpresa) As String Implements IWCFCatalogo.Empresa_Update
        Return New TCatalogo().Empresa_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete is addressed by the connection and the Integer company id alone. The String that
    ''' TCatalogo returns is sent back verbatim; what its content means is decided in TCatalogo, not
    ''' here.
    ''' </summary>
    Public Function Empresa_Delete(pConexion As String, pEmp_Id As Integer) As String Implements IWCFCatalogo.Empresa_Delete
        Return New TCatalogo().Empresa_Delete(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' The TRegEmpresa produced by TCatalogo is returned as it comes, with no null check or default
    ''' here. If the business method yields Nothing, the client receives Nothing.
    ''' </summary>
    Public Function Empresa_ListKey(pConexion As String, pEmp_Id As Integer) As TRegEmpresa Implements IWCFCatalogo.Empresa_ListKey
        Return New TCatalogo().Empresa_ListKey(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' No connection string is passed for this listing. The user record and the ParamFilter are the
    ''' only inputs the caller supplies, and both go down unchanged.
    ''' </summary>
    Public Function Empresa_Lista(pUsuario As TRegSegUsuario, pParam As ParamFilter) As List(Of TRegEmpresa) Implements IWCFCatalogo.Empresa_Lista
        Return New TCatalogo().Empresa_Lista(pUsuario, pParam)
    End Function

    ''' <summary>
    ''' Built from the user record alone and returned as a DataSet rather than a typed list. Its
    ''' tables and columns are whatever TCatalogo.Empresa_ListCombo puts into it.
    ''' </summary>
    Public Function Empresa_ListCombo(pUsuario As TRegSegUsuario) As DataSet Implements IWCFCatalogo.Empresa_ListCombo
        Return New TCatalogo().Empresa_ListCombo(pUsuario)
    End Function

#End Region

#Region "AXBXS"
    ''' <summary>
    ''' Addressed by five values: pConexion, pEmpId, pSucId, pBodegaId and a String pArticulo_Id.
    ''' They are forwarded in exactly the order they arrive, so callers must keep pSucId before
    ''' pBodegaId.
    ''' </summary>
    Public Function AXBXS_ListKey(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pArticulo_Id As String) As TRegAXBXS Implements IWCFCatalogo.AXBXS_ListKey
        Return New TCatalogo().AXBXS_ListKey(pConexion, pEmpId, pSucId, pBodegaId, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Declared without an access modifier, which in a VB class still makes a Function Public; WCF
    ''' reaches it through the Implements clause either way. Unlike AXBXS_ListKey, it takes no
    ''' pSucId and returns a DataSet instead of a record.
    ''' </summary>
    Function AxB_Existencia(pConexion As String, pEmpId As Integer, pBodegaId As Integer, pArticuloId As String) As DataSet Implements IWCFCatalogo.AxB_Existencia
        Return New TCatalogo().AxB_Existencia(pConexion, pEmpId, pBodegaId, pArticuloId)
    End Function

#End Region

#Region "PARAMETROS"
    ''' <summary>
    ''' A single Save call takes the whole TRegParamEmpresa plus the connection. There is no
    ''' separate insert and update pair in the contract, so any choice between creating and changing
    ''' a row happens inside TCatalogo.
    ''' </summary>
    Public Function Parametro_Empresa_Save(pConexion As String, pDatos As TRegParamEmpresa) As String Implements IWCFCatalogo.Parametro_Empresa_Save
        Return New TCatalogo().Parametro_Empresa_Save(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed only by pEmp_id, so this signature can address a single TRegParamEmpresa per company.
    ''' </summary>
    Public Function Parametro_Empresa_List(pConexion As String, pEmp_id As Integer) As TRegParamEmpresa Implements IWCFCatalogo.Parametro_Empresa_List
        Return New TCatalogo().Parametro_Empresa_List(pConexion, pEmp_id)
    End Function

    ''' <summary>
    ''' The general parameter record is saved with nothing but the connection. No company or branch
    ''' id appears in the signature.
    ''' </summary>
    Public Function ParametroGeneral_Save(pConexion As String, pDatos As TRegParamGenerales) As String Implements IWCFCatalogo.ParametroGeneral_Save
        Return New TCatalogo().ParametroGeneral_Save(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' With the connection as its only input, this read can address only one TRegParamGenerales per
    ''' connection string.
    ''' </summary>
    Public Function ParametroGeneral_List(pConexion As String) As TRegParamGenerales Implements IWCFCatalogo.ParametroGeneral_List
        Return New TCatalogo().ParametroGeneral_List(pConexion)
    End Function

    ''' <summary>
    ''' Same Save shape as the company parameters, applied to TRegParamSucursal. Any company and
    ''' branch ids travel inside pDatos.
    ''' </summary>
    Public Function ParametroSucursal_Save(pConexion As String, pDatos As TRegParamSucursal) As String Implements IWCFCatalogo.ParametroSucursal_Save
        Return New TCatalogo().ParametroSucursal_Save(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Both pEmp_id and pSuc_id are needed. A pSuc_id is paired with its company throughout this
    ''' contract, so the same branch number under two companies names two different records.
    ''' </summary>
    Public Function ParametroSucursal_List(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As TRegParamSucursal Implements IWCFCatalogo.ParametroSucursal_List
        Return New TCatalogo().ParametroSucursal_List(pConexion, pEmp_id, pSuc_id)
    End Function

    ''' <summary>
    ''' Read keyed by the pair pEmp_id and pProveedor_id, returned as a TRegParamProveedor.
    ''' </summary>
    Public Function ParametroProveedor_List(pConexion As String, pEmp_id As Integer, pProveedor_id As Integer) As TRegParamProveedor Implements IWCFCatalogo.ParametroProveedor_List
        Return New TCatalogo().ParametroProveedor_List(pConexion, pEmp_id, pProveedor_id)
    End Function

#End Region

#Region "NIVEL1"
    ''' <summary>
    ''' Insert and update for the Nivel1 to Nivel4 groups take just the record. The nested ids it
    ''' belongs to must be carried inside pDatos.
    ''' </summary>
    Public Function Nivel1_Insert(pConexion As String, pDatos As TRegNivel1) As String Implements IWCFCatalogo.Nivel1_Insert
        Return New TCatalogo().Nivel1_Insert(pConexion, pDatos)
    End Function

    Public Function Nivel1_Update(pConexion As String, pDatos As TRegNivel1) As String Implements IWCFCatalogo.Nivel1_Update
        Return New TCatalogo().Nivel1_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The key grows with the level. Nivel1 needs pEmp_id and pNivel1_id, Nivel2 adds pNivel2_id,
    ''' and Nivel4 needs five ids, so every parent level id has to be supplied in top-down order.
    ''' </summary>
    Public Function Nivel1_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer) As String Implements IWCFCatalogo.Nivel1_Delete
        Return New TCatalogo().Nivel1_Delete(pConexion, pEmp_id, pNivel1_id)
    End Function

    ''' <summary>
    ''' Same two-part key as the delete above, returning one TRegNivel1 or whatever TCatalogo yields
    ''' for an unknown pair.
    ''' </summary>
    Public Function Nivel1_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer) As TRegNivel1 Implements IWCFCatalogo.Nivel1_ListKey
        Return New TCatalogo().Nivel1_ListKey(pConexion, pEmp_id, pNivel1_id)
    End Function

    ''' <summary>
    ''' The contract name is Nivel1_List but the business call is Nivel1_Lista. When tracing from
    ''' contract to business layer, search for the Lista spelling; the same split recurs in many
    ''' List operations below.
    ''' </summary>
    Public Function Nivel1_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNivel1) Implements IWCFCatalogo.Nivel1_List
        Return New TCatalogo().Nivel1_Lista(pConexion, pParam)
    End Function

#End Region

#Region "NIVEL2"
    ''' <summary>
    ''' Nivel2 writes take the record only. Its pEmp_id and parent Nivel1 id have to be set in
    ''' pDatos.
    ''' </summary>
    Public Function Nivel2_Insert(pConexion As String, pDatos As TRegNivel2) As String Implements IWCFCatalogo.Nivel2_Insert
        Return New TCatalogo().Nivel2_Insert(pConexion, pDatos)
    End Function

    Public Function Nivel2_Update(pConexion As String, pDatos As TRegNivel2) As String Implements IWCFCatalogo.Nivel2_Update
        Return New TCatalogo().Nivel2_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Example of the key order: level-2 id 3 under level-1 id 7 of company 1 is addressed as
    ''' (pConexion, 1, 7, 3). The arguments are forwarded in the same positions.
    ''' </summary>
    Public Function Nivel2_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer) As String Implements IWCFCatalogo.Nivel2_Delete
        Return New TCatalogo().Nivel2_Delete(pConexion, pEmp_id, pNivel1_id, pNivel2_id)
    End Function

    ''' <summary>
    ''' Same three-id key as Nivel2_Delete, in the same order.
    ''' </summary>
    Public Function Nivel2_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer) As TRegNivel2 Implements IWCFCatalogo.Nivel2_ListKey
        Return New TCatalogo().Nivel2_ListKey(pConexion, pEmp_id, pNivel1_id, pNivel2_id)
    End Function

    ''' <summary>
    ''' Forwards to Nivel2_Lista. Unlike the key reads, the filter object decides which rows are
    ''' returned.
    ''' </summary>
    Public Function Nivel2_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNivel2) Implements IWCFCatalogo.Nivel2_List
        Return New TCatalogo().Nivel2_Lista(pConexion, pParam)
    End Function

#End Region

#Region "NIVEL3"
    ''' <summary>
    ''' Nivel3 record writes follow the Nivel2 pattern, one level deeper.
    ''' </summary>
    Public Function Nivel3_Insert(pConexion As String, pDatos As TRegNivel3) As String Implements IWCFCatalogo.Nivel3_Insert
        Return New TCatalogo().Nivel3_Insert(pConexion, pDatos)
    End Function

    Public Function Nivel3_Update(pConexion As String, pDatos As TRegNivel3) As String Implements IWCFCatalogo.Nivel3_Update
        Return New TCatalogo().Nivel3_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The signature wraps onto two lines. The four ids after the connection are company, level 1,
    ''' level 2 and level 3, and they are forwarded in that order.
    ''' </summary>
    Public Function Nivel3_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer,
                                  pNivel2_id As Integer, pNivel3_id As Integer) As String Implements IWCFCatalogo.Nivel3_Delete
        Return New TCatalogo().Nivel3_Delete(pConexion, pEmp_id, pNivel1_id, pNivel2_id, pNivel3_id)
    End Function

    ''' <summary>
    ''' Read by the same four-id key as Nivel3_Delete.
    ''' </summary>
    Public Function Nivel3_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer) As TRegNivel3 Implements IWCFCatalogo.Nivel3_ListKey
        Return New TCatalogo().Nivel3_ListKey(pConexion, pEmp_id, pNivel1_id, pNivel2_id, pNivel3_id)
    End Function

    ''' <summary>
    ''' Forwards to Nivel3_Lista with the caller's filter.
    ''' </summary>
    Public Function Nivel3_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNivel3) Implements IWCFCatalogo.Nivel3_List
        Return New TCatalogo().Nivel3_Lista(pConexion, pParam)
    End Function

    'Reinicia los clientes frecuentes el último día del mes y establece en una fecha muy atrás la última visita
    Function Cliente_Frecuente_Reiniciar(pConexion As String, pEmp_id As Integer, pPlanFrec As Integer) As String Implements IWCFCatalogo.Cliente_Frecuente_Reiniciar
        ' Nothing here checks the date or the day of the month. A call on any day reaches
        ' TCatalogo with pEmp_id and pPlanFrec unchanged, and any timing rule has to be kept by
        ' the caller or the business layer.
        Return New TCatalogo().Cliente_Frecuente_Reiniciar(pConexion, pEmp_id, pPlanFrec)
    End Function

#End Region

#Region "NIVEL4"
    ''' <summary>
    ''' Insert for the deepest level. Every parent id has to be inside pDatos.
    ''' </summary>
    Public Function Nivel4_Insert(pConexion As String, pDatos As TRegNivel4) As String Implements IWCFCatalogo.Nivel4_Insert
        Return New TCatalogo().Nivel4_Insert(pConexion, pDatos)
    End Function

    Public Function Nivel4_Update(pConexion As String, pDatos As TRegNivel4) As String Implements IWCFCatalogo.Nivel4_Update
        Return New TCatalogo().Nivel4_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The longest key in this group: pEmp_id, then levels 1 to 4, forwarded in that order. Each
    ''' parent id has to match the one the record was created under.
    ''' </summary>
    Public Function Nivel4_Delete(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer,
                                  pNivel2_id As Integer, pNivel3_id As Integer, pNivel4_id As Integer) As String Implements IWCFCatalogo.Nivel4_Delete
        Return New TCatalogo().Nivel4_Delete(pConexion, pEmp_id, pNivel1_id, pNivel2_id, pNivel3_id, pNivel4_id)
    End Function

    ''' <summary>
    ''' Same five-id key as Nivel4_Delete.
    ''' </summary>
    Public Function Nivel4_ListKey(pConexion As String, pEmp_id As Integer, pNivel1_id As Integer, pNivel2_id As Integer, pNivel3_id As Integer, pNivel4_id As Integer) As TRegNivel4 Implements IWCFCatalogo.Nivel4_ListKey
        Return New TCatalogo().Nivel4_ListKey(pConexion, pEmp_id, pNivel1_id, pNivel2_id, pNivel3_id, pNivel4_id)
    End Function

    ''' <summary>
    ''' Forwards to Nivel4_Lista.
    ''' </summary>
    Public Function Nivel4_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNivel4) Implements IWCFCatalogo.Nivel4_List
        Return New TCatalogo().Nivel4_Lista(pConexion, pParam)
    End Function

#End Region

#Region "SUCURSAL"
    ''' <summary>
    ''' The insert takes the user record first and no connection string, while update, delete and
    ''' the key reads take pConexion. A caller therefore switches inputs between creating and
    ''' editing a sucursal.
    ''' </summary>
    Public Function Sucursal_Insert(pUsuario As TRegSegUsuario, pDatos As TRegSucursal) As String Implements IWCFCatalogo.Sucursal_Insert
        Return New TCatalogo().Sucursal_Insert(pUsuario, pDatos)
    End Function

    ''' <summary>
    ''' The update goes through the connection string, with all identifying data inside pDatos.
    ''' </summary>
    Public Function Sucursal_Update(pConexion As String, pDatos As TRegSucursal) As String Implements IWCFCatalogo.Sucursal_Update
        Return New TCatalogo().Sucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pSuc_Id together.
    ''' </summary>
    Public Function Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As String Implements IWCFCatalogo.Sucursal_Delete
        Return New TCatalogo().Sucursal_Delete(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegSucursal for the pEmp_Id and pSuc_Id pair.
    ''' </summary>
    Public Function Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As TRegSucursal Implements IWCFCatalogo.Sucursal_ListKey
        Return New TCatalogo().Sucursal_ListKey(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Adds pCadena_Id as a third key part. The same branch pair can therefore be read in a cadena
    ''' context, separately from Sucursal_ListKey.
    ''' </summary>
    Public Function Sucursal_ListKey_Cadena(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCadena_Id As Integer) As TRegSucursal Implements IWCFCatalogo.Sucursal_ListKey_Cadena
        Return New TCatalogo().Sucursal_ListKey_Cadena(pConexion, pEmp_Id, pSuc_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' A DataSet of sucursales filtered only by pEmp_Id.
    ''' </summary>
    Public Function Sucursal_ListXEmpresa(pConexion As String, pEmp_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_ListXEmpresa
        Return New TCatalogo().Sucursal_ListXEmpresa(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' Narrows the company listing by pZona_Id.
    ''' </summary>
    Public Function Sucursal_ListXZona(pConexion As String, pEmp_Id As Integer, pZona_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_ListXZona
        Return New TCatalogo().Sucursal_ListXZona(pConexion, pEmp_Id, pZona_Id)
    End Function

    ''' <summary>
    ''' Uses the user record instead of a connection, with a ParamFilter, and returns a DataSet.
    ''' </summary>
    Public Function Sucursal_List(pUsuario As TRegSegUsuario, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_List
        Return New TCatalogo().Sucursal_List(pUsuario, pParam)
    End Function

    ''' <summary>
    ''' Same inputs as Sucursal_List, forwarded to the cadena-specific business method.
    ''' </summary>
    Public Function Sucursal_List_Cadena(pUsuario As TRegSegUsuario, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_List_Cadena
        Return New TCatalogo().Sucursal_List_Cadena(pUsuario, pParam)
    End Function

    ''' <summary>
    ''' DataSet form of a per-cadena listing. The operation at 224 gives the same inputs back as a
    ''' typed list.
    ''' </summary>
    Public Function Sucursal_List_General_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_List_General_Cadena
        Return New TCatalogo().Sucursal_List_General_Cadena(pConexion, pEmp_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' Takes the same three inputs as Sucursal_List_General_Cadena but returns a List of
    ''' TRegSucursal instead of a DataSet.
    ''' </summary>
    Public Function Sucursal_Lista_Todas_x_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As List(Of TRegSucursal) Implements IWCFCatalogo.Sucursal_Lista_Todas_x_Cadena
        Return New TCatalogo().Sucursal_Lista_Todas_x_Cadena(pConexion, pEmp_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' Takes only the connection and a filter. Any zone or type criteria must be inside pParam.
    ''' </summary>
    Public Function Sucursal_ListxTipoZona(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_ListxTipoZona
        Return New TCatalogo().Sucursal_ListxTipoZona(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Neither a connection nor a user record is passed here. Only pEmp_Id and pSuc_Id go down to
    ''' TCatalogo.
    ''' </summary>
    Public Function Sucursal_List_x_Tipo(pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_List_x_Tipo
        Return New TCatalogo().Sucursal_List_x_Tipo(pEmp_Id, pSuc_Id)
    End Function
    ''' <summary>
    ''' The business method is spelled Sucursal_ListaSucCEDI. The inputs are the user record and a
    ''' filter.
    ''' </summary>
    Function Sucursal_ListSucCEDI(pUsuario As TRegSegUsuario, pParam As ParamFilter) As List(Of TRegSucursal) Implements IWCFCatalogo.Sucursal_ListSucCEDI
        Return New TCatalogo().Sucursal_ListaSucCEDI(pUsuario, pParam)
    End Function

    ''' <summary>
    ''' The first argument is a String named pllave rather than a connection. It is forwarded as
    ''' given, without any check here.
    ''' </summary>
    Function Sucursal_Lista(pllave As String, pParam As ParamFilter) As List(Of TRegSucursal) Implements IWCFCatalogo.Sucursal_Lista
        Return New TCatalogo().Sucursal_Lista(pllave, pParam)
    End Function

    ''' <summary>
    ''' Same pllave and filter pair, returned as a DataSet from a different business method.
    ''' </summary>
    Function Sucursal_Lista_General_x_Cadena(pllave As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_Lista_General_x_Cadena
        Return New TCatalogo().Sucursal_Lista_General_x_Cadena(pllave, pParam)
    End Function

    ''' <summary>
    ''' Takes the connection and filter and returns a typed list, not a DataSet.
    ''' </summary>
    Function Sucursal_ListXUsuario(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursal) Implements IWCFCatalogo.Sucursal_ListXUsuario
        Return New TCatalogo().Sucursal_ListXUsuario(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Reads through a filter only. It is paired with SucursalXCEDI_Salvar_Localizacion further
    ''' down.
    ''' </summary>
    Public Function SucursalXCEDI_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.SucursalXCEDI_Obtener_Localizacion
        Return New TCatalogo().SucursalXCEDI_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Another pLlave-based listing, returning a DataSet.
    ''' </summary>
    Function Sucursal_ListXCadena(pLlave As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_ListXCadena
        Return New TCatalogo().Sucursal_ListXCadena(pLlave, pParam)
    End Function

    ''' <summary>
    ''' Same inputs as Sucursal_ListXCadena, forwarded to the Niveles variant.
    ''' </summary>
    Function Sucursal_ListXNiveles(pLlave As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_ListXNiveles
        Return New TCatalogo().Sucursal_ListXNiveles(pLlave, pParam)
    End Function

    ''' <summary>
    ''' Besides the pLlave and filter, pEmp_Id is passed as its own argument, so the company does
    ''' not have to be read from pParam.
    ''' </summary>
    Function Sucursal_ListXNivelesReporte(pLlave As String, pParam As ParamFilter, pEmp_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_ListXNivelesReporte
        Return New TCatalogo().Sucursal_ListXNivelesReporte(pLlave, pParam, pEmp_Id)
    End Function

    ''' <summary>
    ''' The DataSet arrives as a ByVal parameter deserialized from the request. Any change TCatalogo
    ''' makes to it is not sent back to the client; only the returned String is.
    ''' </summary>
    Function SucursalXCEDI_Salvar_Localizacion(pConexion As String, pData As DataSet) As String Implements IWCFCatalogo.SucursalXCEDI_Salvar_Localizacion
        Return New TCatalogo().SucursalXCEDI_Salvar_Localizacion(pConexion, pData)
    End Function

    ''' <summary>
    ''' Reads through a filter, to be edited and sent back through Sucursal_Guardar_Vendedores.
    ''' </summary>
    Public Function Sucursal_Obtener_Vendedores(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Sucursal_Obtener_Vendedores
        Return New TCatalogo().Sucursal_Obtener_Vendedores(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The sucursal is named by pEmp_Id and pSuc_Id outside the DataSet. The rows in pDatos are
    ''' forwarded as received.
    ''' </summary>
    Public Function Sucursal_Guardar_Vendedores(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogo.Sucursal_Guardar_Vendedores
        Return New TCatalogo().Sucursal_Guardar_Vendedores(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

    ''' <summary>
    ''' DataSet keyed by the pEmp_Id and pSuc_Id pair.
    ''' </summary>
    Function Sucursal_Obtener_Cedis_X_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_Obtener_Cedis_X_Sucursal
        Return New TCatalogo().Sucursal_Obtener_Cedis_X_Sucursal(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Eight arguments, forwarded in the same order. The origin sucursal and bodega pair comes
    ''' before the destination pair, so swapping them swaps source and target as TCatalogo sees
    ''' them. pCopiarEn and pRegBodega are passed untouched.
    ''' </summary>
    Function Sucursal_Copiar_Informacion(pConexion As String, pCopiarEn As Integer, pEmp_Id As Integer, pSucOrigen_Id As Integer, pBodegaOrigen_Id As Integer, pSucDestino_Id As Integer, pBodegaDestino_Id As Integer, pRegBodega As TRegBodega) As String Implements IWCFCatalogo.Sucursal_Copiar_Informacion
        Return New TCatalogo().Sucursal_Copiar_Informacion(pConexion, pCopiarEn, pEmp_Id, pSucOrigen_Id, pBodegaOrigen_Id, pSucDestino_Id, pBodegaDestino_Id, pRegBodega)
    End Function

    ''' <summary>
    ''' Same key as a single sucursal. What is left out of the list is decided in TCatalogo.
    ''' </summary>
    Function Sucursal_Lista_Excluyendo_Actual(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_Lista_Excluyendo_Actual
        Return New TCatalogo().Sucursal_Lista_Excluyendo_Actual(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' The business method drops the Sucursal_ prefix: it is
    ''' TCatalogo.Lista_Relacion_Cadena_Proveedor_CEDI.
    ''' </summary>
    Function Sucursal_Lista_Relacion_Cadena_Proveedor_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_Lista_Relacion_Cadena_Proveedor_CEDI
        Return New TCatalogo().Lista_Relacion_Cadena_Proveedor_CEDI(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Write counterpart of the listing above. pDatos is forwarded with the pEmp_Id and pSuc_Id
    ''' key.
    ''' </summary>
    Function Sucursal_Guardar_Relacion_Cadena_Proveedor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogo.Sucursal_Guardar_Relacion_Cadena_Proveedor
        Return New TCatalogo().Sucursal_Guardar_Relacion_Cadena_Proveedor(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

    ''' <summary>
    ''' Also forwarded without the Sucursal_ prefix, to Lista_Relacion_Sucursal_Cliente_CEDI.
    ''' </summary>
    Function Sucursal_Lista_Relacion_Sucursal_Cliente_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Sucursal_Lista_Relacion_Sucursal_Cliente_CEDI
        Return New TCatalogo().Lista_Relacion_Sucursal_Cliente_CEDI(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Stores the DataSet for the given pEmp_Id and pSuc_Id. As with other DataSet inputs, edits
    ''' made on the server are not returned.
    ''' </summary>
    Function Sucursal_Guardar_Relacion_Sucursal_Cliente(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogo.Sucursal_Guardar_Relacion_Sucursal_Cliente
        Return New TCatalogo().Sucursal_Guardar_Relacion_Sucursal_Cliente(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

    ''' <summary>
    ''' Returns an Integer derived by TCatalogo from the filter, rather than rows.
    ''' </summary>
    Public Function Sucursal_Consultar_Cliente_x_Cedi(pConexion As String, pParam As ParamFilter) As Integer Implements IWCFCatalogo.Sucursal_Consultar_Cliente_x_Cedi
        Return New TCatalogo().Sucursal_Consultar_Cliente_x_Cedi(pConexion, pParam)
    End Function

#End Region

#Region "BODEGA"

    ''' <summary>
    ''' Bodega writes take only the record and the connection.
    ''' </summary>
    Public Function Bodega_Insert(pConexion As String, pDatos As TRegBodega) As String Implements IWCFCatalogo.Bodega_Insert
        Return New TCatalogo().Bodega_Insert(pConexion, pDatos)
    End Function

    Public Function Bodega_Update(pConexion As String, pDatos As TRegBodega) As String Implements IWCFCatalogo.Bodega_Update
        Return New TCatalogo().Bodega_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A bodega is addressed by pEmp_Id, pSuc_Id and pBodega_Id together. The same bodega number
    ''' under two sucursales names two different records.
    ''' </summary>
    Public Function Bodega_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As String Implements IWCFCatalogo.Bodega_Delete
        Return New TCatalogo().Bodega_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function Bodega_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As TRegBodega Implements IWCFCatalogo.Bodega_ListKey
        Return New TCatalogo().Bodega_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id)
    End Function

    ''' <summary>
    ''' The business call is Bodega_Lista.
    ''' </summary>
    Public Function Bodega_List(pConexion As String, pParam As ParamFilter) As List(Of TRegBodega) Implements IWCFCatalogo.Bodega_List
        Return New TCatalogo().Bodega_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same filter input as Bodega_List but forwarded to Bodega_ListSucursal. Both return typed
    ''' lists.
    ''' </summary>
    Public Function Bodega_ListSucursal(pConexion As String, pParam As ParamFilter) As List(Of TRegBodega) Implements IWCFCatalogo.Bodega_ListSucursal
        Return New TCatalogo().Bodega_ListSucursal(pConexion, pParam)
    End Function

    ''' <summary>
    ''' A pLlave-based DataSet listing, parallel to Sucursal_ListXNiveles.
    ''' </summary>
    Function Bodega_ListXNiveles(pLlave As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Bodega_ListXNiveles
        Return New TCatalogo().Bodega_ListXNiveles(pLlave, pParam)
    End Function
#End Region

#Region "Cadena"

    ''' <summary>
    ''' The call is written cadena_Insert in lower case. VB names are case-insensitive, so it binds
    ''' to the same TCatalogo member whatever the casing.
    ''' </summary>
    Public Function Cadena_Insert(pConexion As String, pDatos As TRegCadena) As String Implements IWCFCatalogo.Cadena_Insert
        Return New TCatalogo().cadena_Insert(pConexion, pDatos)
    End Function

    Public Function Cadena_Update(pConexion As String, pDatos As TRegCadena) As String Implements IWCFCatalogo.Cadena_Update
        Return New TCatalogo().cadena_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pCadena_Id.
    ''' </summary>
    Public Function Cadena_Delete(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As String Implements IWCFCatalogo.Cadena_Delete
        Return New TCatalogo().cadena_Delete(pConexion, pEmp_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete, returning one TRegCadena.
    ''' </summary>
    Public Function Cadena_ListKey(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As TRegCadena Implements IWCFCatalogo.Cadena_ListKey
        Return New TCatalogo().cadena_ListKey(pConexion, pEmp_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' Returns a DataSet, not a typed list, unlike most other catalog List operations.
    ''' </summary>
    Public Function Cadena_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Cadena_List
        Return New TCatalogo().cadena_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The class method name starts in lower case to match the interface member it implements.
    ''' </summary>
    Public Function cadena_List_ImagenFondo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.cadena_List_ImagenFondo
        Return New TCatalogo().cadena_List_ImagenFondo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same inputs as cadena_List_ImagenFondo, forwarded to the Preventa variant.
    ''' </summary>
    Public Function cadena_List_ImagenFondoPreventa(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.cadena_List_ImagenFondoPreventa
        Return New TCatalogo().cadena_List_ImagenFondoPreventa(pConexion, pParam)
    End Function

    ''' <summary>
    ''' A third image listing with the same inputs, the Display variant.
    ''' </summary>
    Public Function Cadena_List_ImagenFondoDisplay(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Cadena_List_ImagenFondoDisplay
        Return New TCatalogo().Cadena_List_ImagenFondoDisplay(pConexion, pParam)
    End Function
#End Region

#Region "ZONA"

    ''' <summary>
    ''' Zona writes follow the connection-plus-record pattern.
    ''' </summary>
    Public Function Zona_Insert(pConexion As String, pDatos As TRegZona) As String Implements IWCFCatalogo.Zona_Insert
        Return New TCatalogo().Zona_Insert(pConexion, pDatos)
    End Function

    Public Function Zona_Update(pConexion As String, pDatos As TRegZona) As String Implements IWCFCatalogo.Zona_Update
        Return New TCatalogo().Zona_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pZona_Id.
    ''' </summary>
    Public Function Zona_Delete(pConexion As String, pEmp_Id As Integer, pZona_Id As Integer) As String Implements IWCFCatalogo.Zona_Delete
        Return New TCatalogo().Zona_Delete(pConexion, pEmp_Id, pZona_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Zona_ListKey(pConexion As String, pEmp_Id As Integer, pZona_Id As Integer) As TRegZona Implements IWCFCatalogo.Zona_ListKey
        Return New TCatalogo().Zona_ListKey(pConexion, pEmp_Id, pZona_Id)
    End Function

    ''' <summary>
    ''' The business call is Zona_Lista.
    ''' </summary>
    Public Function Zona_List(pConexion As String, pParam As ParamFilter) As List(Of TRegZona) Implements IWCFCatalogo.Zona_List
        Return New TCatalogo().Zona_Lista(pConexion, pParam)
    End Function

#End Region

#Region "COLORES"
    ''' <summary>
    ''' Returns a plain String for the pEmp_Id and pColor_Id pair rather than a color record.
    ''' </summary>
    Public Function Color_Nombre(pConexion As String, pEmp_Id As Integer, pColor_Id As Integer) As String Implements IWCFCatalogo.Color_Nombre
        Return New TCatalogo().Color_Nombre(pConexion, pEmp_Id, pColor_Id)
    End Function
#End Region

#Region "UNIDAD"

    ''' <summary>
    ''' Unidad writes take the record and the connection.
    ''' </summary>
    Public Function Unidad_Insert(pConexion As String, pDatos As TRegUnidad) As String Implements IWCFCatalogo.Unidad_Insert
        Return New TCatalogo().Unidad_Insert(pConexion, pDatos)
    End Function

    Public Function Unidad_Update(pConexion As String, pDatos As TRegUnidad) As String Implements IWCFCatalogo.Unidad_Update
        Return New TCatalogo().Unidad_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pUnidad_Id.
    ''' </summary>
    Public Function Unidad_Delete(pConexion As String, pEmp_Id As Integer, pUnidad_Id As Integer) As String Implements IWCFCatalogo.Unidad_Delete
        Return New TCatalogo().Unidad_Delete(pConexion, pEmp_Id, pUnidad_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Unidad_ListKey(pConexion As String, pEmp_Id As Integer, pUnidad_Id As Integer) As TRegUnidad Implements IWCFCatalogo.Unidad_ListKey
        Return New TCatalogo().Unidad_ListKey(pConexion, pEmp_Id, pUnidad_Id)
    End Function

    ''' <summary>
    ''' The business call is Unidad_Lista.
    ''' </summary>
    Public Function Unidad_List(pConexion As String, pParam As ParamFilter) As List(Of TRegUnidad) Implements IWCFCatalogo.Unidad_List
        Return New TCatalogo().Unidad_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a whole TRegUnidad chosen from the filter, whereas the operation below returns only
    ''' a name.
    ''' </summary>
    Public Function Unidad_Obtener_Default(pConexion As String, pParam As ParamFilter) As TRegUnidad Implements IWCFCatalogo.Unidad_Obtener_Default
        Return New TCatalogo().Unidad_Obtener_Default(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes the company and a TTipo_Unidad_Medida value and returns a String.
    ''' </summary>
    Public Function Unidad_Obtener_Nombre_Default(pConexion As String, pEmp_Id As Integer, pTipo As TTipo_Unidad_Medida) As String Implements IWCFCatalogo.Unidad_Obtener_Nombre_Default
        Return New TCatalogo().Unidad_Obtener_Nombre_Default(pConexion, pEmp_Id, pTipo)
    End Function

    ''' <summary>
    ''' pUnidad_Id is passed alongside the type, so the listing can depend on a specific unit as
    ''' well as on pTipo.
    ''' </summary>
    Public Function Unidad_Obtener_Lista_Unidades_x_Tipo(pConexion As String, pEmp_Id As Integer, pTipo As TTipo_Unidad_Medida, pUnidad_Id As Integer) As DataSet Implements IWCFCatalogo.Unidad_Obtener_Lista_Unidades_x_Tipo
        Return New TCatalogo().Unidad_Obtener_Lista_Unidades_x_Tipo(pConexion, pEmp_Id, pTipo, pUnidad_Id)
    End Function

    ''' <summary>
    ''' The conversion rows come in a DataSet keyed outside it by pEmp_Id and pUnidad_Id.
    ''' </summary>
    Public Function Unidad_Guardar_Conversion(pConexion As String, pEmp_Id As Integer, pUnidad_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogo.Unidad_Guardar_Conversion
        Return New TCatalogo().Unidad_Guardar_Conversion(pConexion, pEmp_Id, pUnidad_Id, pDatos)
    End Function

#End Region

#Region "ARTICULO"

    ''' <summary>
    ''' The full article record is used as lookup input here, together with a separate pSuc_Id, and
    ''' a DataSet comes back.
    ''' </summary>
    Public Function Articulo_ListKey_Categoria(pConexion As String, pDatos As TRegArticulo, pSuc_Id As Integer) As DataSet Implements IWCFCatalogo.Articulo_ListKey_Categoria
        Return New TCatalogo().Articulo_ListKey_Categoria(pConexion, pDatos, pSuc_Id)
    End Function

    ''' <summary>
    ''' Insert with the record only.
    ''' </summary>
    Public Function Articulo_Insert(pConexion As String, pDatos As TRegArticulo) As String Implements IWCFCatalogo.Articulo_Insert
        Return New TCatalogo().Articulo_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A separate insert entry point for Hijo articles, forwarding the same record type to a
    ''' different business method.
    ''' </summary>
    Public Function Articulo_InsertarHijo(pConexion As String, pDatos As TRegArticulo) As String Implements IWCFCatalogo.Articulo_InsertarHijo
        Return New TCatalogo().Articulo_InsertarHijo(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes a String article id and returns a String. The operation below reaches a differently
    ''' named business method with the same inputs.
    ''' </summary>
    Public Function Articulo_Equivalente(pConexion As String, pEmpId As Integer, pArticuloId As String) As String Implements IWCFCatalogo.Articulo_Equivalente
        Return New TCatalogo().Articulo_Equivalente(pConexion, pEmpId, pArticuloId)
    End Function

    ''' <summary>
    ''' Although the operation is named Articulo_Equivalente_Obtiene, it forwards to
    ''' TCatalogo.Get_Equivalente.
    ''' </summary>
    Public Function Articulo_Equivalente_Obtiene(pConexion As String, pEmpId As Integer, pArticuloId As String) As String Implements IWCFCatalogo.Articulo_Equivalente_Obtiene
        Return New TCatalogo().Get_Equivalente(pConexion, pEmpId, pArticuloId)
    End Function

    ''' <summary>
    ''' Plain update of the article record.
    ''' </summary>
    Public Function Articulo_Update(pConexion As String, pDatos As TRegArticulo) As String Implements IWCFCatalogo.Articulo_Update
        Return New TCatalogo().Articulo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update path for Hijo articles, parallel to Articulo_InsertarHijo.
    ''' </summary>
    Public Function Articulo_UpdateHijo(pConexion As String, pDatos As TRegArticulo) As String Implements IWCFCatalogo.Articulo_UpdateHijo
        Return New TCatalogo().Articulo_UpdateHijo(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes the whole record, not just ids, and forwards it to Articulo_DesligaHijo.
    ''' </summary>
    Public Function Articulo_DesligaHijo(pConexion As String, pDatos As TRegArticulo) As String Implements IWCFCatalogo.Articulo_DesligaHijo
        Return New TCatalogo().Articulo_DesligaHijo(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Returns a Boolean. The business method is spelled Articulo_AsingadoAMenudeo, which matters
    ''' when searching for it.
    ''' </summary>
    Public Function Articulo_AsignadoAMenudeo(pConexion As String, pEmp_id As Integer, pArticulo_id As String) As Boolean Implements IWCFCatalogo.Articulo_AsignadoAMenudeo
        Return New TCatalogo().Articulo_AsingadoAMenudeo(pConexion, pEmp_id, pArticulo_id)

    End Function

    ''' <summary>
    ''' Article ids are Strings throughout this contract, so the pEmp_Id and pArticulo_Id key mixes
    ''' an Integer with text.
    ''' </summary>
    Public Function Articulo_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogo.Articulo_Delete
        Return New TCatalogo().Articulo_Delete(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Same mixed key as the delete.
    ''' </summary>
    Public Function Articulo_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As TRegArticulo Implements IWCFCatalogo.Articulo_ListKey
        Return New TCatalogo().Articulo_ListKey(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet read for physical counts.
    ''' </summary>
    Public Function Articulo_ListKey_TomaFisica(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_ListKey_TomaFisica
        Return New TCatalogo().Articulo_ListKey_TomaFisica(pConexion, pParam)
    End Function

    ''' <summary>
    ''' General article listing as a DataSet.
    ''' </summary>
    Public Function Articulo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_List
        Return New TCatalogo().Articulo_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Names cross over: this operation calls TCatalogo.Articulo_ListaPrecio, while
    ''' Articulo_ListaPrecio below calls TCatalogo.Articulo_ListPrecio. Check the target before
    ''' changing either.
    ''' </summary>
    Public Function Articulo_ListaPrecios(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_ListaPrecios
        Return New TCatalogo().Articulo_ListaPrecio(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-based counterpart of Articulo_ListKey_TomaFisica.
    ''' </summary>
    Public Function Articulo_List_TomaFisica(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_List_TomaFisica
        Return New TCatalogo().Articulo_List_TomaFisica(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns an Integer despite the Lista in its name. The count or code comes from TCatalogo as
    ''' is.
    ''' </summary>
    Public Function Articulo_Obtener_Lista_Articulo_X_Temporada(pConexion As String, pParam As ParamFilter) As Integer Implements IWCFCatalogo.Articulo_Obtener_Lista_Articulo_X_Temporada
        Return New TCatalogo().Articulo_Obtener_Lista_Articulo_X_Temporada(pConexion, pParam)
    End Function

    ''' <summary>
    ''' A DataSet goes in with pEmp_Id and a DataSet comes back. The returned object is separate
    ''' from the input on the wire, so the client gets only what TCatalogo returns.
    ''' </summary>
    Public Function Articulo_Indica_Existencia(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As DataSet Implements IWCFCatalogo.Articulo_Indica_Existencia
        Return New TCatalogo().Articulo_Indica_Existencia(pConexion, pEmp_Id, pDatos)
    End Function

    ''' <summary>
    ''' Name search through the filter.
    ''' </summary>
    Public Function Articulo_BuscarXNombre(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_BuscarXNombre
        Return New TCatalogo().Articulo_BuscarXNombre(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-based listing of compuestos.
    ''' </summary>
    Public Function Articulo_ListCompuestos(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_ListCompuestos
        Return New TCatalogo().Articulo_ListCompuestos(pConexion, pParam)
    End Function

    ''' <summary>
    ''' pEmp_ID and pNombre are passed as separate arguments besides the filter, so they do not need
    ''' to be inside pParam.
    ''' </summary>
    Public Function Articulo_ListNombreEmpresa(pConexion As String, pParam As ParamFilter, pEmp_ID As Integer, pNombre As String) As DataSet Implements IWCFCatalogo.Articulo_ListNombreEmpresa
        Return New TCatalogo().Articulo_ListNombreEmpresa(pConexion, pParam, pEmp_ID, pNombre)
    End Function
    ''' <summary>
    ''' Same inputs as the previous operation, forwarded to the Proveedor variant.
    ''' </summary>
    Public Function Articulo_ListNombreEmpresaProveedor(pConexion As String, pParam As ParamFilter, pEmp_ID As Integer, pNombre As String) As DataSet Implements IWCFCatalogo.Articulo_ListNombreEmpresaProveedor
        Return New TCatalogo().Articulo_ListNombreEmpresaProveedor(pConexion, pParam, pEmp_ID, pNombre)
    End Function

    ''' <summary>
    ''' Returns a Boolean from the filter.
    ''' </summary>
    Public Function Articulo_EsCompuesto(pConexion As String, pParam As ParamFilter) As Boolean Implements IWCFCatalogo.Articulo_EsCompuesto
        Return New TCatalogo().Articulo_EsCompuesto(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Boolean check from the filter, parallel to Articulo_EsCompuesto.
    ''' </summary>
    Public Function Articulo_EsServicioExterno(pConexion As String, pParam As ParamFilter) As Boolean Implements IWCFCatalogo.Articulo_EsServicioExterno
        Return New TCatalogo().Articulo_EsServicioExterno(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Boolean check keyed by pEmp_Id and a String pArticulo_Id instead of a filter.
    ''' </summary>
    Public Function Articulo_EsHijoValido(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As Boolean Implements IWCFCatalogo.Articulo_EsHijoValido
        Return New TCatalogo().Articulo_EsHijoValido(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' After the connection come pCopiarDatos, the company, the source pArticulo_Id and then the
    ''' new pNuevoArt_Id. The source and target ids are both Strings, so swapping them compiles and
    ''' is forwarded as given.
    ''' </summary>
    Public Function Articulo_CopiarDatos(pConexion As String, pCopiarDatos As String, pEmp_Id As Integer, pArticulo_Id As String, pNuevoArt_Id As String) As String Implements IWCFCatalogo.Articulo_CopiarDatos
        Return New TCatalogo().Articulo_CopiarDatos(pConexion, pCopiarDatos, pEmp_Id, pArticulo_Id, pNuevoArt_Id)
    End Function

    ''' <summary>
    ''' Returns a DataSet for the pEmp_Id and pCadena_Id pair.
    ''' </summary>
    Public Function Articulo_Valores_Defecto_Ficha(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer) As DataSet Implements IWCFCatalogo.Articulo_Valores_Defecto_Ficha
        Return New TCatalogo().Articulo_Valores_Defecto_Ficha(pConexion, pEmp_Id, pCadena_Id)
    End Function

    'Ingresar información de la ficha de artículos
    Public Function Ficha_Articulo_Insertar(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFCatalogo.Ficha_Articulo_Insertar
        ' A DataSet goes in and a different DataSet comes back. Anything TCatalogo adds to the
        ' input object stays on the server.
        Return New TCatalogo().Ficha_Articulo_Insertar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Eight arguments, forwarded positionally. pArt1_Id and pArt2_id are both Strings and pDias is
    ''' the Integer value passed along with them.
    ''' </summary>
    Public Function Articulo_Actualizar_Dias_Garantia(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pCategoria_Id As Integer, pSubcategoria As Integer, pArt1_Id As String, pArt2_id As String, pDias As Integer) As String Implements IWCFCatalogo.Articulo_Actualizar_Dias_Garantia
        Return New TCatalogo().Articulo_Actualizar_Dias_Garantia(pConexion, pEmp_Id, pProv_Id, pCategoria_Id, pSubcategoria, pArt1_Id, pArt2_id, pDias)
    End Function

    'pTipo puede ser: ean13 ; upc ; ean8 ; tf14 ; s2of5 ; qr1 ; qr2 ; qr3 ; code11 ; code39 ; 
    'code39x; code128 ; codeabarr ; itf14 ; msi ; postnet ; planet ; usps ; upu ; auspost ; 
    'azteccode ; azteccoder ; pdf417 ; pdf417tr ; datamatrix ; datamatrixr ; meca2of5 ; mecg2of5 ; 
    'mecg25iata  ; mecg25logic ; ean128 ; meca2of5ext ; meca2of5sed ; meca2of5ilv ; meca2of5him
    Public Function Articulo_Validar_Codigo_Barra(pConexion As String, pCodigo As String, pTipo As String, pIncluyeDigitoValidador As Boolean) As String Implements IWCFCatalogo.Articulo_Validar_Codigo_Barra
        ' The type code is not checked here against the listed values. Any pTipo text, including
        ' an unlisted one, reaches TCatalogo unchanged together with pIncluyeDigitoValidador.
        Return New TCatalogo().Articulo_Validar_Codigo_Barra(pConexion, pCodigo, pTipo, pIncluyeDigitoValidador)
    End Function

    Public Function Articulo_Obtener_Siguiente_Codigo(pConexion As String, pEmp_Id As Integer, pNombre As String, pTipo As String) As String Implements IWCFCatalogo.Articulo_Obtener_Siguiente_Codigo
        ' Takes a name and a type String with the company and returns the next code as a String.
        Return New TCatalogo().Articulo_Obtener_Siguiente_Codigo(pConexion, pEmp_Id, pNombre, pTipo)
    End Function

    Public Function Articulo_ListaPrecio(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_ListaPrecio
        ' See the crossover note at Articulo_ListaPrecios: this one calls
        ' TCatalogo.Articulo_ListPrecio.
        Return New TCatalogo().Articulo_ListPrecio(pConexion, pParam)
    End Function

    Function Articulo_Lista_Cambio_Precio(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_Lista_Cambio_Precio
        ' Filter-based DataSet listing of price changes.
        Return New TCatalogo().Articulo_Lista_Cambio_Precio(pConexion, pParam)
    End Function

    Public Function Articulo_Insertar_Estadisticas_Venta_Diaria(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogo.Articulo_Insertar_Estadisticas_Venta_Diaria
        ' The whole DataSet is forwarded with the connection, and the String result is returned.
        Return New TCatalogo().Articulo_Insertar_Estadisticas_Venta_Diaria(pConexion, pDatos)
    End Function

    Public Function Articulo_Obtener_Lista_Articulos_Lista_Precios(pConexion As String, pEmp_Id As Integer, pCasas As String, pCategoria_Id As Integer, pSubcategorias As String, pProveedores As String, pNombre As String) As DataSet Implements IWCFCatalogo.Articulo_Obtener_Lista_Articulos_Lista_Precios
        ' pCasas, pSubcategorias and pProveedores are Strings while pCategoria_Id is an Integer.
        ' Several values for those three can only travel as text, and that text is forwarded
        ' without parsing here.
        Return New TCatalogo().Articulo_Obtener_Lista_Articulos_Lista_Precios(pConexion, pEmp_Id, pCasas, pCategoria_Id, pSubcategorias, pProveedores, pNombre)
    End Function

    ''' <summary>
    ''' Retorna los artículos configurados para courier con control de existencia activo. Se deben tomar en cuenta los ítems configurados con existencia en positivo. Los artículos configurados con existencia en cero no tienen que ser devueltos
    ''' </summary>
    Public Function Articulo_Consultar_Articulo_Venta_CEDI(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_Consultar_Articulo_Venta_CEDI
        ' The positive-stock filtering described above is not done in this method; the filter goes
        ' to TCatalogo and its DataSet comes back unchanged.
        Return New TCatalogo().Articulo_Consultar_Articulo_Venta_CEDI(pConexion, pParam)
    End Function

    ''' <summary>
    ''' función que devuelve la lista de articulos que cumplen con cualquier cantidad de caracteristicas definidas para el articulo según tablas invsegArticuloCaracteristicas y invsegArticuloCaractXValor
    ''' </summary>
    Public Function Articulo_Lista_Con_Especificacion_Uno(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pValor_Busqueda As String) As DataSet Implements IWCFCatalogo.Articulo_Lista_Con_Especificacion_Uno
        ' pValor_Busqueda is a single String passed as is. The matching across characteristic
        ' tables described above happens in TCatalogo.
        Return New TCatalogo().Articulo_Lista_Con_Especificacion_Uno(pConexion, pEmp_Id, pSuc_Id, pValor_Busqueda)
    End Function

    Public Function Articulo_Con_Especificacion_Uno(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pValor_Busqueda As String) As DataSet Implements IWCFCatalogo.Articulo_Con_Especificacion_Uno
        ' Same four inputs as the operation above but a different business method,
        ' Articulo_Con_Especificacion_Uno.
        Return New TCatalogo().Articulo_Con_Especificacion_Uno(pConexion, pEmp_Id, pSuc_Id, pValor_Busqueda)
    End Function

    Public Function Lista_Con_Especificacion_Uno_Proveedor_Agencia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pValor_Busqueda As String, pProv_Id As Integer, pAgen_Id As Integer, pBodega As Integer) As DataSet Implements IWCFCatalogo.Lista_Con_Especificacion_Uno_Proveedor_Agencia
        ' Extends the previous search with pProv_Id, pAgen_Id and pBodega, forwarded in that
        ' order.
        Return New TCatalogo().Lista_Con_Especificacion_Uno_Proveedor_Agencia(pConexion, pEmp_Id, pSuc_Id, pValor_Busqueda, pProv_Id, pAgen_Id, pBodega)
    End Function

    ''' <summary>
    ''' DataSet keyed by pEmp_Id and a String pArticulo_Id.
    ''' </summary>
    Function Articulo_Info_Etiqueta(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogo.Articulo_Info_Etiqueta
        Return New TCatalogo().Articulo_Info_Etiqueta(pConexion, pEmp_Id, pArticulo_Id)
    End Function

#End Region

#Region "ARTÍCULO IMAGENES"
    Public Function Articulo_Imagen_Insert(pConexion As String, pDatos As TRegArticuloImagen) As String Implements IWCFCatalogo.Articulo_Imagen_Insert
        ' The business methods for images are plural: Articulo_Imagenes_Insert and its siblings.
        Return New TCatalogo().Articulo_Imagenes_Insert(pConexion, pDatos)
    End Function

    Public Function Articulo_Imagen_Update(pConexion As String, pDatos As TRegArticuloImagen) As String Implements IWCFCatalogo.Articulo_Imagen_Update
        ' Update with the image record.
        Return New TCatalogo().Articulo_Imagenes_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Images are deleted by pImagen_Path, a String, while the key read below uses a Long
    ''' pImagen_Id. Callers need the path to delete and the id to read.
    ''' </summary>
    Public Function Articulo_Imagen_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pImagen_Path As String) As String Implements IWCFCatalogo.Articulo_Imagen_Delete
        Return New TCatalogo().Articulo_Imagenes_Delete(pConexion, pEmp_Id, pArticulo_Id, pImagen_Path)
    End Function

    ''' <summary>
    ''' Keyed by company, String article id and a Long image id.
    ''' </summary>
    Public Function Articulo_Imagen_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pImagen_Id As Long) As TRegArticuloImagen Implements IWCFCatalogo.Articulo_Imagen_ListKey
        Return New TCatalogo().Articulo_Imagenes_ListKey(pConexion, pEmp_Id, pArticulo_Id, pImagen_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet listing.
    ''' </summary>
    Public Function Articulo_Imagen_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Articulo_Imagen_List
        Return New TCatalogo().Articulo_Imagenes_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to Actualizar_Imagen_Principal. The image is identified by pNombreImagen, not by id
    ''' or path.
    ''' </summary>
    Public Function Articulo_Imagen_Actualizar_Principal(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pNombreImagen As String) As String Implements IWCFCatalogo.Articulo_Imagen_Actualizar_Principal
        Return New TCatalogo().Actualizar_Imagen_Principal(pConexion, pEmp_Id, pArticulo_Id, pNombreImagen)
    End Function

    ''' <summary>
    ''' Forwards to TCatalogo.Consultar_Articulo and returns a DataSet.
    ''' </summary>
    Public Function Articulo_Imagen_Consultar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogo.Articulo_Imagen_Consultar
        Return New TCatalogo().Consultar_Articulo(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Same four inputs as Articulo_Imagen_Consultar but forwards to Consultar_ArticuloImagenes and
    ''' returns a typed list.
    ''' </summary>
    Public Function Articulo_ConsultarImagen(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As List(Of TRegArticuloImagen) Implements IWCFCatalogo.Articulo_ConsultarImagen
        Return New TCatalogo().Consultar_ArticuloImagenes(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id)
    End Function
#End Region

#Region "TIPO MOVIMIENTO INVENTARIO"

    ''' <summary>
    ''' Writes for inventory movement types take the record and the connection.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Insert(pConexion As String, pDatos As TRegTipoMovimiento) As String Implements IWCFCatalogo.Tipo_Mov_Inventario_Insert
        Return New TCatalogo().Tipo_Mov_Inventario_Insert(pConexion, pDatos)
    End Function

    Public Function Tipo_Mov_Inventario_Update(pConexion As String, pDatos As TRegTipoMovimiento) As String Implements IWCFCatalogo.Tipo_Mov_Inventario_Update
        Return New TCatalogo().Tipo_Mov_Inventario_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pTipo_Id.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_Delete(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As String Implements IWCFCatalogo.Tipo_Mov_Inventario_Delete
        Return New TCatalogo().Tipo_Mov_Inventario_Delete(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegTipoMovimiento Implements IWCFCatalogo.Tipo_Mov_Inventario_ListKey
        Return New TCatalogo().Tipo_Mov_Inventario_ListKey(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' The business call is Tipo_Mov_Inventario_Lista.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoMovimiento) Implements IWCFCatalogo.Tipo_Mov_Inventario_List
        Return New TCatalogo().Tipo_Mov_Inventario_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet variant selected through the filter.
    ''' </summary>
    Public Function Tipo_Mov_Inventario_List_TipoSuma(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Tipo_Mov_Inventario_List_TipoSuma
        Return New TCatalogo().Tipo_Mov_Inventario_List_TipoSuma(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Another DataSet variant using the same filter input.
    ''' </summary>
    Function Tipo_Mov_Inventario_List_TipoSinCosto(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Tipo_Mov_Inventario_List_TipoSinCosto
        Return New TCatalogo().Tipo_Mov_Inventario_List_TipoSinCosto(pConexion, pParam)
    End Function
#End Region

#Region "Categoria Proveedor"

    ''' <summary>
    ''' Categoria_Proveedor writes follow the record-plus-connection pattern.
    ''' </summary>
    Public Function Categoria_Proveedor_Insert(pConexion As String, pDatos As TRegCategoriaProveedor) As String Implements IWCFCatalogo.Categoria_Proveedor_Insert
        Return New TCatalogo().Categoria_Proveedor_Insert(pConexion, pDatos)
    End Function
    Public Function Categoria_Proveedor_Update(pConexion As String, pDatos As TRegCategoriaProveedor) As String Implements IWCFCatalogo.Categoria_Proveedor_Update
        Return New TCatalogo().Categoria_Proveedor_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete keyed by pEmp_Id and pCategoria_Id.
    ''' </summary>
    Public Function Categoria_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String Implements IWCFCatalogo.Categoria_Proveedor_Delete
        Return New TCatalogo().Categoria_Proveedor_Delete(pConexion, pEmp_Id, pCategoria_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Categoria_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As TRegCategoriaProveedor Implements IWCFCatalogo.Categoria_Proveedor_ListKey
        Return New TCatalogo().Categoria_Proveedor_ListKey(pConexion, pEmp_Id, pCategoria_Id)
    End Function

    ''' <summary>
    ''' The business call is Categoria_Proveedor_Lista.
    ''' </summary>
    Public Function Categoria_Proveedor_List(pConexion As String, pParam As ParamFilter) As List(Of TRegCategoriaProveedor) Implements IWCFCatalogo.Categoria_Proveedor_List
        Return New TCatalogo().Categoria_Proveedor_Lista(pConexion, pParam)
    End Function

#End Region

#Region "SubCategoria Proveedor"

    ''' <summary>
    ''' Subcategory writes carry their category inside pDatos.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Insert(pConexion As String, pDatos As TRegSubCategoriaProv) As String Implements IWCFCatalogo.SubCategoria_Proveedor_Insert
        Return New TCatalogo().SubCategoria_Proveedor_Insert(pConexion, pDatos)
    End Function
    Public Function SubCategoria_Proveedor_Update(pConexion As String, pDatos As TRegSubCategoriaProv) As String Implements IWCFCatalogo.SubCategoria_Proveedor_Update
        Return New TCatalogo().SubCategoria_Proveedor_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' A subcategory is addressed by pEmp_Id, pCategoria_Id and pSubCategoria_Id. The subcategory
    ''' id alone does not name a record here.
    ''' </summary>
    Public Function SubCategoria_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As String Implements IWCFCatalogo.SubCategoria_Proveedor_Delete
        Return New TCatalogo().SubCategoria_Proveedor_Delete(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function SubCategoria_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As TRegSubCategoriaProv Implements IWCFCatalogo.SubCategoria_Proveedor_ListKey
        Return New TCatalogo().SubCategoria_Proveedor_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id)
    End Function

    ''' <summary>
    ''' The business call is SubCategoria_Proveedor_Lista.
    ''' </summary>
    Public Function SubCategoria_Proveedor_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaProv) Implements IWCFCatalogo.SubCategoria_Proveedor_List
        Return New TCatalogo().SubCategoria_Proveedor_Lista(pConexion, pParam)
    End Function

#End Region

#Region "Proveedor"

    ''' <summary>
    ''' Proveedor writes follow the same pattern.
    ''' </summary>
    Public Function Proveedor_Insert(pConexion As String, pDatos As TRegProveedor) As String Implements IWCFCatalogo.Proveedor_Insert
        Return New TCatalogo().Proveedor_Insert(pConexion, pDatos)
    End Function
    Public Function Proveedor_Update(pConexion As String, pDatos As TRegProveedor) As String Implements IWCFCatalogo.Proveedor_Update
        Return New TCatalogo().Proveedor_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete keyed by pEmp_Id and pProv_Id.
    ''' </summary>
    Public Function Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer) As String Implements IWCFCatalogo.Proveedor_Delete
        Return New TCatalogo().Proveedor_Delete(pConexion, pEmp_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer) As TRegProveedor Implements IWCFCatalogo.Proveedor_ListKey
        Return New TCatalogo().Proveedor_ListKey(pConexion, pEmp_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' Adds pCadena_Id between company and proveedor. The argument order differs from
    ''' Proveedor_ListKey, so positional calls must follow this signature.
    ''' </summary>
    Public Function Proveedor_Detalle_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pProv_Id As Integer) As TRegProveedor Implements IWCFCatalogo.Proveedor_Detalle_Cadena
        Return New TCatalogo().Proveedor_Detalle_Cadena(pConexion, pEmp_Id, pCadena_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function Proveedor_ListXEmpresa(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Proveedor_ListXEmpresa
        Return New TCatalogo().Proveedor_ListXEmpresa(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Implements clause sits on a continuation line; the operation forwards to
    ''' Proveedor_Lista.
    ''' </summary>
    Public Function Proveedor_List(pConexion As String, pParam As ParamFilter) As List(Of TRegProveedor) _
        Implements IWCFCatalogo.Proveedor_List
        Return New TCatalogo().Proveedor_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' pValor is one String passed as is. Whether it is matched as an id or a name is decided in
    ''' TCatalogo.
    ''' </summary>
    Public Function Proveedor_Lista_x_Id_Nombre(pConexion As String, pEmp_Id As Integer, pValor As String) As DataSet Implements IWCFCatalogo.Proveedor_Lista_x_Id_Nombre
        Return New TCatalogo().Proveedor_Lista_x_Id_Nombre(pConexion, pEmp_Id, pValor)
    End Function

#End Region

#Region "Proveedor_Contacto"

    ''' <summary>
    ''' Contact writes take the record, which carries its proveedor.
    ''' </summary>
    Public Function Proveedor_Contacto_Insert(pConexion As String, pDatos As TRegProveedorContacto) As String Implements IWCFCatalogo.Proveedor_Contacto_Insert
        Return New TCatalogo().Proveedor_Contacto_Insert(pConexion, pDatos)
    End Function
    Public Function Proveedor_Contacto_Update(pConexion As String, pDatos As TRegProveedorContacto) As String Implements IWCFCatalogo.Proveedor_Contacto_Update
        Return New TCatalogo().Proveedor_Contacto_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' A contact is addressed by pEmp_Id, pProv_Id and pContacto_Id together.
    ''' </summary>
    Public Function Proveedor_Contacto_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pContacto_Id As Integer) As String Implements IWCFCatalogo.Proveedor_Contacto_Delete
        Return New TCatalogo().Proveedor_Contacto_Delete(pConexion, pEmp_Id, pProv_Id, pContacto_Id)
    End Function
    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function Proveedor_Contacto_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pContacto_Id As Integer) As TRegProveedorContacto Implements IWCFCatalogo.Proveedor_Contacto_ListKey
        Return New TCatalogo().Proveedor_Contacto_ListKey(pConexion, pEmp_Id, pProv_Id, pContacto_Id)
    End Function

    ''' <summary>
    ''' Contact listing returned as a DataSet.
    ''' </summary>
    Public Function Proveedor_Contacto_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Proveedor_Contacto_List
        Return New TCatalogo().Proveedor_Contacto_List(pConexion, pParam)
    End Function

#End Region

#Region "Casa"

    ''' <summary>
    ''' Casa writes follow the same pattern.
    ''' </summary>
    Public Function Casa_Insert(pConexion As String, pDatos As TRegCasa) As String Implements IWCFCatalogo.Casa_Insert
        Return New TCatalogo().Casa_Insert(pConexion, pDatos)
    End Function
    Public Function Casa_Update(pConexion As String, pDatos As TRegCasa) As String Implements IWCFCatalogo.Casa_Update
        Return New TCatalogo().Casa_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete keyed by pEmp_Id and pCasa_Id.
    ''' </summary>
    Public Function Casa_Delete(pConexion As String, pEmp_Id As Integer, pCasa_Id As Integer) As String Implements IWCFCatalogo.Casa_Delete
        Return New TCatalogo().Casa_Delete(pConexion, pEmp_Id, pCasa_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Casa_ListKey(pConexion As String, pEmp_Id As Integer, pCasa_Id As Integer) As TRegCasa Implements IWCFCatalogo.Casa_ListKey
        Return New TCatalogo().Casa_ListKey(pConexion, pEmp_Id, pCasa_Id)
    End Function

    ''' <summary>
    ''' The business call is Casa_Lista.
    ''' </summary>
    Public Function Casa_List(pConexion As String, pParam As ParamFilter) As List(Of TRegCasa) Implements IWCFCatalogo.Casa_List
        Return New TCatalogo().Casa_Lista(pConexion, pParam)
    End Function

#End Region

#Region "CentroCompra"
    ''' <summary>
    ''' CentroCompra writes take the record and the connection.
    ''' </summary>
    Public Function CentroCompra_Insert(pConexion As String, pDatos As TRegCentroCompra) As String Implements IWCFCatalogo.CentroCompra_Insert
        Return New TCatalogo().CentroCompra_Insert(pConexion, pDatos)
    End Function

    Public Function CentroCompra_Update(pConexion As String, pDatos As TRegCentroCompra) As String Implements IWCFCatalogo.CentroCompra_Update
        Return New TCatalogo().CentroCompra_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_ID and pCC_ID.
    ''' </summary>
    Public Function CentroCompra_Delete(pConexion As String, pEmp_ID As Integer, pCC_ID As Integer) As String Implements IWCFCatalogo.CentroCompra_Delete
        Return New TCatalogo().CentroCompra_Delete(pConexion, pEmp_ID, pCC_ID)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function CentroCompra_ListKey(pConexion As String, pEmp_ID As Integer, pCC_ID As Integer) As TRegCentroCompra Implements IWCFCatalogo.CentroCompra_ListKey
        Return New TCatalogo().CentroCompra_ListKey(pConexion, pEmp_ID, pCC_ID)
    End Function

    ''' <summary>
    ''' Listing as a DataSet.
    ''' </summary>
    Public Function CentroCompra_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.CentroCompra_List
        Return New TCatalogo().CentroCompra_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Read half of the localization pair; the save is below.
    ''' </summary>
    Public Function CentroCompra_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.CentroCompra_Obtener_Localizacion
        Return New TCatalogo().CentroCompra_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Besides the DataSet, the save takes pEmp_Id and pCC_ID outside it and a Boolean pSucCEDI
    ''' last, all forwarded in order.
    ''' </summary>
    Public Function CentroCompra_Salvar_Localizacion(pConexion As String, pEmp_Id As Integer, pCC_ID As Integer,
                                                     pData As DataSet, pSucCEDI As Boolean) As String Implements IWCFCatalogo.CentroCompra_Salvar_Localizacion
        Return New TCatalogo().CentroCompra_Salvar_Localizacion(pConexion, pEmp_Id, pCC_ID, pData, pSucCEDI)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function CentroCompra_Obtener_CEDIsAsociados(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.CentroCompra_Obtener_CEDIsAsociados
        Return New TCatalogo().CentroCompra_Obtener_CEDIsAsociados(pConexion, pParam)
    End Function

#End Region

#Region "CategoriaArticulo"
    ''' <summary>
    ''' CategoriaArticulo writes follow the same pattern.
    ''' </summary>
    Public Function CategoriaArticulo_Insert(pConexion As String, pDatos As TRegCategoriaArticulo) As String Implements IWCFCatalogo.CategoriaArticulo_Insert
        Return New TCatalogo().CategoriaArticulo_Insert(pConexion, pDatos)
    End Function
    Public Function CategoriaArticulo_Update(pConexion As String, pDatos As TRegCategoriaArticulo) As String Implements IWCFCatalogo.CategoriaArticulo_Update
        Return New TCatalogo().CategoriaArticulo_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete keyed by pEmp_Id and pCategoria_Id.
    ''' </summary>
    Public Function CategoriaArticulo_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As String Implements IWCFCatalogo.CategoriaArticulo_Delete
        Return New TCatalogo().CategoriaArticulo_Delete(pConexion, pEmp_Id, pCategoria_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function CategoriaArticulo_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer) As TRegCategoriaArticulo Implements IWCFCatalogo.CategoriaArticulo_ListKey
        Return New TCatalogo().CategoriaArticulo_ListKey(pConexion, pEmp_Id, pCategoria_Id)
    End Function

    ''' <summary>
    ''' The business call is CategoriaArticulo_Lista.
    ''' </summary>
    Public Function CategoriaArticulo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegCategoriaArticulo) Implements IWCFCatalogo.CategoriaArticulo_List
        Return New TCatalogo().CategoriaArticulo_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns the same element type as CategoriaArticulo_List, but forwards to
    ''' CategoriaExistencias_List.
    ''' </summary>
    Public Function CategoriaExistencias_List(pConexion As String, pParam As ParamFilter) As List(Of TRegCategoriaArticulo) Implements IWCFCatalogo.CategoriaExistencias_List
        Return New TCatalogo().CategoriaExistencias_List(pConexion, pParam)
    End Function
#End Region

#Region "SubCategoriaArt"
    ''' <summary>
    ''' Subcategory writes for articles carry the category inside pDatos.
    ''' </summary>
    Public Function SubCategoriaArt_Insert(pConexion As String, pDatos As TRegSubCategoriaArt) As String Implements IWCFCatalogo.SubCategoriaArt_Insert
        Return New TCatalogo().SubCategoriaArt_Insert(pConexion, pDatos)
    End Function
    Public Function SubCategoriaArt_Update(pConexion As String, pDatos As TRegSubCategoriaArt) As String Implements IWCFCatalogo.SubCategoriaArt_Update
        Return New TCatalogo().SubCategoriaArt_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Three-part key of company, category and subcategory.
    ''' </summary>
    Public Function SubCategoriaArt_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As String Implements IWCFCatalogo.SubCategoriaArt_Delete
        Return New TCatalogo().SubCategoriaArt_Delete(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete, without a filter.
    ''' </summary>
    Public Function SubCategoriaArt_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer) As TRegSubCategoriaArt Implements IWCFCatalogo.SubCategoriaArt_ListKey
        Return New TCatalogo().SubCategoriaArt_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id)
    End Function

    ''' <summary>
    ''' The 2, 3 and 4 variants take the same three ids plus a ParamFilter, and each forwards to its
    ''' own numbered business method.
    ''' </summary>
    Public Function SubCategoriaArt2_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt Implements IWCFCatalogo.SubCategoriaArt2_ListKey
        Return New TCatalogo().SubCategoriaArt2_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id, pParam)
    End Function

    ''' <summary>
    ''' Numbered variant 3, same inputs as variant 2.
    ''' </summary>
    Public Function SubCategoriaArt3_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt Implements IWCFCatalogo.SubCategoriaArt3_ListKey
        Return New TCatalogo().SubCategoriaArt3_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id, pParam)
    End Function

    ''' <summary>
    ''' Numbered variant 4, same inputs as variant 2.
    ''' </summary>
    Public Function SubCategoriaArt4_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt Implements IWCFCatalogo.SubCategoriaArt4_ListKey
        Return New TCatalogo().SubCategoriaArt4_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubCategoria_Id, pParam)
    End Function

    ''' <summary>
    ''' The business call is SubCategoriaArt_Lista. The numbered list operations below follow the
    ''' same Lista naming.
    ''' </summary>
    Public Function SubCategoriaArt_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt) Implements IWCFCatalogo.SubCategoriaArt_List
        Return New TCatalogo().SubCategoriaArt_Lista(pConexion, pParam)
    End Function
    Public Function SubCategoria2Art_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt) Implements IWCFCatalogo.SubCategoria2Art_List
        Return New TCatalogo().SubCategoria2Art_Lista(pConexion, pParam)
    End Function
    Public Function SubCategoria3Art_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt) Implements IWCFCatalogo.SubCategoria3Art_List
        Return New TCatalogo().SubCategoria3Art_Lista(pConexion, pParam)
    End Function
    Public Function SubCategoria4Art_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSubCategoriaArt) Implements IWCFCatalogo.SubCategoria4Art_List
        Return New TCatalogo().SubCategoria4Art_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The company arrives as pEmpresa and is forwarded with the connection. The result is a
    ''' DataSet.
    ''' </summary>
    Function SubCategoriaArt_ListCategoriaSubCategoria(pConexion As String, pEmpresa As Integer) As DataSet Implements IWCFCatalogo.SubCategoriaArt_ListCategoriaSubCategoria
        Return New TCatalogo().SubCategoriaArt_ListCategoriaSubCategoria(pConexion, pEmpresa)
    End Function
#End Region

#Region "DEPARTAMENTO"
    ''' <summary>
    ''' Departamento writes follow the same pattern.
    ''' </summary>
    Public Function Departamento_Insert(pConexion As String, pDatos As TRegDepartamento) As String Implements IWCFCatalogo.Departamento_Insert
        Return New TCatalogo().Departamento_Insert(pConexion, pDatos)
    End Function

    Public Function Departamento_Update(pConexion As String, pDatos As TRegDepartamento) As String Implements IWCFCatalogo.Departamento_Update
        Return New TCatalogo().Departamento_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pDepto_Id.
    ''' </summary>
    Public Function Departamento_Delete(pConexion As String, pEmp_Id As Integer, pDepto_Id As Integer) As String Implements IWCFCatalogo.Departamento_Delete
        Return New TCatalogo().Departamento_Delete(pConexion, pEmp_Id, pDepto_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Departamento_ListKey(pConexion As String, pEmp_Id As Integer, pDepto_Id As Integer) As TRegDepartamento Implements IWCFCatalogo.Departamento_ListKey
        Return New TCatalogo().Departamento_ListKey(pConexion, pEmp_Id, pDepto_Id)
    End Function

    ''' <summary>
    ''' The business call is Departamento_Lista.
    ''' </summary>
    Public Function Departamento_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDepartamento) Implements IWCFCatalogo.Departamento_List
        Return New TCatalogo().Departamento_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes only pEmp_Id, no filter, and returns a typed list.
    ''' </summary>
    Public Function Departamento_Lista_General(pConexion As String, pEmp_Id As Integer) As List(Of TRegDepartamento) Implements IWCFCatalogo.Departamento_Lista_General
        Return New TCatalogo().Departamento_Lista_General(pConexion, pEmp_Id)
    End Function

#End Region

#Region "Vendedor"

    ''' <summary>
    ''' Vendedor writes take the record and the connection.
    ''' </summary>
    Public Function Vendedor_Insert(pConexion As String, pDatos As TRegVendedor) As String Implements IWCFCatalogo.Vendedor_Insert
        Return New TCatalogo().Vendedor_Insert(pConexion, pDatos)
    End Function

    Public Function Vendedor_Update(pConexion As String, pDatos As TRegVendedor) As String Implements IWCFCatalogo.Vendedor_Update
        Return New TCatalogo().Vendedor_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pVendedor_Id.
    ''' </summary>
    Public Function Vendedor_Delete(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As String Implements IWCFCatalogo.Vendedor_Delete
        Return New TCatalogo().Vendedor_Delete(pConexion, pEmp_Id, pVendedor_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Vendedor_ListKey(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As TRegVendedor Implements IWCFCatalogo.Vendedor_ListKey
        Return New TCatalogo().Vendedor_ListKey(pConexion, pEmp_Id, pVendedor_Id)
    End Function

    ''' <summary>
    ''' Forwards to Vendedor_ListKey_x_Cadena. pCadena_Id sits between the company and the vendedor
    ''' id.
    ''' </summary>
    Public Function Vendedor_ListKey_Cadena(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pVendedor_Id As Integer) As TRegVendedor Implements IWCFCatalogo.Vendedor_ListKey_Cadena
        Return New TCatalogo().Vendedor_ListKey_x_Cadena(pConexion, pEmp_Id, pCadena_Id, pVendedor_Id)
    End Function

    ''' <summary>
    ''' Same key as Vendedor_ListKey, forwarded to the Activo variant.
    ''' </summary>
    Public Function Vendedor_ListKeyActivo(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer) As TRegVendedor Implements IWCFCatalogo.Vendedor_ListKeyActivo
        Return New TCatalogo().Vendedor_ListKeyActivo(pConexion, pEmp_Id, pVendedor_Id)
    End Function

    ''' <summary>
    ''' Here pVendedor_Id comes before pSuc_Id, the reverse of the sucursal-first order used
    ''' elsewhere. The order is kept when forwarding.
    ''' </summary>
    Public Function Vendedor_ListKey_X_Sucursal(pConexion As String, pEmp_Id As Integer, pVendedor_Id As Integer, pSuc_Id As Integer) As TRegVendedor Implements IWCFCatalogo.Vendedor_ListKey_X_Sucursal
        Return New TCatalogo().Vendedor_ListKey_X_Sucursal(pConexion, pEmp_Id, pVendedor_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' The business call is Vendedor_Lista.
    ''' </summary>
    Public Function Vendedor_List(pConexion As String, pParam As ParamFilter) As List(Of TRegVendedor) Implements IWCFCatalogo.Vendedor_List
        Return New TCatalogo().Vendedor_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The business call is Vendedor_ListaActivos.
    ''' </summary>
    Public Function Vendedor_ListActivos(pConexion As String, pParam As ParamFilter) As List(Of TRegVendedor) Implements IWCFCatalogo.Vendedor_ListActivos
        Return New TCatalogo().Vendedor_ListaActivos(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to TCatalogo.Vendedor_ListSucursalActivo, which lacks the _Buscar suffix.
    ''' </summary>
    Public Function Vendedor_ListSucursalActivo_Buscar(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Vendedor_ListSucursalActivo_Buscar
        Return New TCatalogo().Vendedor_ListSucursalActivo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Calls the Vendedor_ListSucursal overload that takes two Integer ids and returns a typed
    ''' list.
    ''' </summary>
    Public Function Vendedor_ListSucursal(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer) As List(Of TRegVendedor) Implements IWCFCatalogo.Vendedor_ListSucursal
        Return New TCatalogo().Vendedor_ListSucursal(pConexion, pEmp_Id, pSuc_ID)
    End Function

    ''' <summary>
    ''' Calls a Vendedor_ListSucursal overload chosen by the ParamFilter argument and returns a
    ''' DataSet. Changing either overload's parameters can change which one binds here.
    ''' </summary>
    Function Vendedor_x_Sucursal_Buscar(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Vendedor_x_Sucursal_Buscar
        Return New TCatalogo().Vendedor_ListSucursal(pConexion, pParam)
    End Function

#End Region

#Region "TipoDocumento"

    ''' <summary>
    ''' TipoDocumento writes follow the same pattern.
    ''' </summary>
    Public Function TipoDocumento_Insert(pConexion As String, pDatos As TRegTipoDocumento) As String Implements IWCFCatalogo.TipoDocumento_Insert
        Return New TCatalogo().TipoDocumento_Insert(pConexion, pDatos)
    End Function
    Public Function TipoDocumento_Update(pConexion As String, pDatos As TRegTipoDocumento) As String Implements IWCFCatalogo.TipoDocumento_Update
        Return New TCatalogo().TipoDocumento_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete keyed by pEmp_Id and pTipo_Id.
    ''' </summary>
    Public Function TipoDocumento_Delete(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As String Implements IWCFCatalogo.TipoDocumento_Delete
        Return New TCatalogo().TipoDocumento_Delete(pConexion, pEmp_Id, pTipo_Id)
    End Function
    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function TipoDocumento_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegTipoDocumento Implements IWCFCatalogo.TipoDocumento_ListKey
        Return New TCatalogo().TipoDocumento_ListKey(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' The business call is TipoDocumento_Lista.
    ''' </summary>
    Public Function TipoDocumento_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoDocumento) Implements IWCFCatalogo.TipoDocumento_List
        Return New TCatalogo().TipoDocumento_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TIPOS DE ARTICULO"

    ''' <summary>
    ''' Tipo_Articulo writes take the record and the connection.
    ''' </summary>
    Public Function Tipo_Articulo_Insert(pConexion As String, pDatos As TRegTipo_Articulo) As String Implements IWCFCatalogo.Tipo_Articulo_Insert
        Return New TCatalogo().Tipo_Articulo_Insert(pConexion, pDatos)
    End Function

    Public Function Tipo_Articulo_Update(pConexion As String, pDatos As TRegTipo_Articulo) As String Implements IWCFCatalogo.Tipo_Articulo_Update
        Return New TCatalogo().Tipo_Articulo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pTipo_Articulo_Id.
    ''' </summary>
    Public Function Tipo_Articulo_Delete(pConexion As String, pEmp_Id As Integer, pTipo_Articulo_Id As Integer) As String Implements IWCFCatalogo.Tipo_Articulo_Delete
        Return New TCatalogo().Tipo_Articulo_Delete(pConexion, pEmp_Id, pTipo_Articulo_Id)
    End Function

    ''' <summary>
    ''' The signature wraps; the key is the same as the delete.
    ''' </summary>
    Public Function Tipo_Articulo_ListKey(pConexion As String, pEmp_Id As Integer,
                                          pTipo_Articulo_Id As Integer) As TRegTipo_Articulo Implements IWCFCatalogo.Tipo_Articulo_ListKey
        Return New TCatalogo().Tipo_Articulo_ListKey(pConexion, pEmp_Id, pTipo_Articulo_Id)
    End Function

    ''' <summary>
    ''' The business call is Tipo_Articulo_Lista.
    ''' </summary>
    Public Function Tipo_Articulo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipo_Articulo) Implements IWCFCatalogo.Tipo_Articulo_List
        Return New TCatalogo().Tipo_Articulo_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Despite the name, the operation returns a DataSet, not a file. pFecha is a Date and is
    ''' forwarded with company, sucursal and pTipoArticulo to Genera_Archivo_texto.
    ''' </summary>
    Function Genera_Archivo_Texto(pConexion As String, pEmpresa As Integer, pSucursal As Integer, pFecha As Date, pTipoArticulo As Integer) As DataSet Implements IWCFCatalogo.Genera_Archivo_Texto
        Return New TCatalogo().Genera_Archivo_texto(pConexion, pEmpresa, pSucursal, pFecha, pTipoArticulo)
    End Function

    ''' <summary>
    ''' Filter-based DataSet listing.
    ''' </summary>
    Function Tipo_Articulo_ListXEmpresa(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Tipo_Articulo_ListXEmpresa
        Return New TCatalogo().Tipo_Articulo_ListXEmpresa(pConexion, pParam)
    End Function
#End Region

#Region "BANCO"

    ''' <summary>
    ''' Banco writes follow the same pattern.
    ''' </summary>
    Public Function Banco_Insert(pConexion As String, pDatos As TRegBanco) As String Implements IWCFCatalogo.Banco_Insert
        Return New TCatalogo().Banco_Insert(pConexion, pDatos)
    End Function

    Public Function Banco_Update(pConexion As String, pDatos As TRegBanco) As String Implements IWCFCatalogo.Banco_Update
        Return New TCatalogo().Banco_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pBanco_Id.
    ''' </summary>
    Public Function Banco_Delete(pConexion As String, pEmp_Id As Integer, pBanco_Id As Integer) As String Implements IWCFCatalogo.Banco_Delete
        Return New TCatalogo().Banco_Delete(pConexion, pEmp_Id, pBanco_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Banco_ListKey(pConexion As String, pEmp_Id As Integer, pBanco_Id As Integer) As TRegBanco Implements IWCFCatalogo.Banco_ListKey
        Return New TCatalogo().Banco_ListKey(pConexion, pEmp_Id, pBanco_Id)
    End Function

    ''' <summary>
    ''' The business call is Banco_Lista.
    ''' </summary>
    Public Function Banco_List(pConexion As String, pParam As ParamFilter) As List(Of TRegBanco) Implements IWCFCatalogo.Banco_List
        Return New TCatalogo().Banco_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This operation uses TBancos.Bancos_Lista, not TCatalogo. The order is pCadena_Id then
    ''' pEmp_id, the reverse of the company-first order used elsewhere, and it is forwarded that
    ''' way.
    ''' </summary>
    Public Function Bancos_ListaFAS(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As List(Of TRegBanco) Implements IWCFCatalogo.Bancos_ListaFAS
        Return New TBancos().Bancos_Lista(pConexion, pCadena_Id, pEmp_id)
    End Function
#End Region

#Region "TARJETAS"

    ''' <summary>
    ''' Tarjeta writes take the record and the connection.
    ''' </summary>
    Public Function Tarjeta_Insert(pConexion As String, pDatos As TRegTarjeta) As String Implements IWCFCatalogo.Tarjeta_Insert
        Return New TCatalogo().Tarjeta_Insert(pConexion, pDatos)
    End Function

    Public Function Tarjeta_Update(pConexion As String, pDatos As TRegTarjeta) As String Implements IWCFCatalogo.Tarjeta_Update
        Return New TCatalogo().Tarjeta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pTarjeta_Id.
    ''' </summary>
    Public Function Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer) As String Implements IWCFCatalogo.Tarjeta_Delete
        Return New TCatalogo().Tarjeta_Delete(pConexion, pEmp_Id, pTarjeta_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer) As TRegTarjeta Implements IWCFCatalogo.Tarjeta_ListKey
        Return New TCatalogo().Tarjeta_ListKey(pConexion, pEmp_Id, pTarjeta_Id)
    End Function

    ''' <summary>
    ''' The business call is Tarjeta_Lista.
    ''' </summary>
    Public Function Tarjeta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTarjeta) Implements IWCFCatalogo.Tarjeta_List
        Return New TCatalogo().Tarjeta_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet form; the operation below returns the same selection as a typed list.
    ''' </summary>
    Public Function Tarjeta_ListaActivaxAutorizador(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Tarjeta_ListaActivaxAutorizador
        Return New TCatalogo().Tarjeta_ListaActivaxAutorizador(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Typed-list counterpart of the DataSet operation above, with its own business method.
    ''' </summary>
    Public Function Tarjeta_ListaActivaxAutorizador_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegTarjeta) Implements IWCFCatalogo.Tarjeta_ListaActivaxAutorizador_Lista
        Return New TCatalogo().Tarjeta_ListaActivaxAutorizador_Lista(pConexion, pParam)
    End Function


#End Region

#Region "TARJETA RANGO"

    ''' <summary>
    ''' TarjetaRango writes carry their tarjeta inside pDatos.
    ''' </summary>
    Public Function TarjetaRango_Insert(pConexion As String, pDatos As TRegTarjetaRango) As String Implements IWCFCatalogo.TarjetaRango_Insert
        Return New TCatalogo().TarjetaRango_Insert(pConexion, pDatos)
    End Function

    Public Function TarjetaRango_Update(pConexion As String, pDatos As TRegTarjetaRango) As String Implements IWCFCatalogo.TarjetaRango_Update
        Return New TCatalogo().TarjetaRango_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A range is addressed by pEmp_Id, pTarjeta_Id and pId together.
    ''' </summary>
    Public Function TarjetaRango_Delete(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer, pId As Integer) As String Implements IWCFCatalogo.TarjetaRango_Delete
        Return New TCatalogo().TarjetaRango_Delete(pConexion, pEmp_Id, pTarjeta_Id, pId)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function TarjetaRango_ListKey(pConexion As String, pEmp_Id As Integer, pTarjeta_Id As Integer, pId As Integer) As TRegTarjetaRango Implements IWCFCatalogo.TarjetaRango_ListKey
        Return New TCatalogo().TarjetaRango_ListKey(pConexion, pEmp_Id, pTarjeta_Id, pId)
    End Function

    ''' <summary>
    ''' Names cross over: TarjetaRango_List calls TCatalogo.TarjetaRango_Lista for a typed list.
    ''' </summary>
    Public Function TarjetaRango_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTarjetaRango) Implements IWCFCatalogo.TarjetaRango_List
        Return New TCatalogo().TarjetaRango_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' TarjetaRango_Lista calls TCatalogo.TarjetaRango_Lista_Rangos and returns a DataSet. Both
    ''' operations take the same inputs.
    ''' </summary>
    Function TarjetaRango_Lista(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.TarjetaRango_Lista
        Return New TCatalogo().TarjetaRango_Lista_Rangos(pConexion, pParam)
    End Function

#End Region

#Region "PAIS"
    ''' <summary>
    ''' Pais writes follow the same pattern.
    ''' </summary>
    Public Function Pais_Insert(pConexion As String, pDatos As TRegPais) As String Implements IWCFCatalogo.Pais_Insert
        Return New TCatalogo().Pais_Insert(pConexion, pDatos)
    End Function

    Public Function Pais_Update(pConexion As String, pDatos As TRegPais) As String Implements IWCFCatalogo.Pais_Update
        Return New TCatalogo().Pais_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pPais_Id.
    ''' </summary>
    Public Function Pais_Delete(pConexion As String, pEmp_Id As Integer, pPais_Id As Integer) As String Implements IWCFCatalogo.Pais_Delete
        Return New TCatalogo().Pais_Delete(pConexion, pEmp_Id, pPais_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Pais_ListKey(pConexion As String, pEmp_Id As Integer, pPais_Id As Integer) As TRegPais Implements IWCFCatalogo.Pais_ListKey
        Return New TCatalogo().Pais_ListKey(pConexion, pEmp_Id, pPais_Id)
    End Function

    ''' <summary>
    ''' Pais listing returned as a DataSet.
    ''' </summary>
    Public Function Pais_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Pais_List
        Return New TCatalogo().Pais_List(pConexion, pParam)
    End Function

#End Region

#Region "ADUANA"

    ''' <summary>
    ''' Aduana writes follow the same pattern.
    ''' </summary>
    Public Function Aduana_Insert(pConexion As String, pDatos As TRegAduana) As String Implements IWCFCatalogo.Aduana_Insert
        Return New TCatalogo().Aduana_Insert(pConexion, pDatos)
    End Function

    Public Function Aduana_Update(pConexion As String, pDatos As TRegAduana) As String Implements IWCFCatalogo.Aduana_Update
        Return New TCatalogo().Aduana_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete keyed by pEmp_Id and pAduana_Id.
    ''' </summary>
    Public Function Aduana_Delete(pConexion As String, pEmp_Id As Integer, pAduana_Id As Integer) As String Implements IWCFCatalogo.Aduana_Delete
        Return New TCatalogo().Aduana_Delete(pConexion, pEmp_Id, pAduana_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Aduana_ListKey(pConexion As String, pEmp_Id As Integer, pAduana_Id As Integer) As TRegAduana Implements IWCFCatalogo.Aduana_ListKey
        Return New TCatalogo().Aduana_ListKey(pConexion, pEmp_Id, pAduana_Id)
    End Function

    ''' <summary>
    ''' The business call is Aduana_Lista.
    ''' </summary>
    Public Function Aduana_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAduana) Implements IWCFCatalogo.Aduana_List
        Return New TCatalogo().Aduana_Lista(pConexion, pParam)
    End Function

#End Region

#Region "Tipo Sucursal"
    ''' <summary>
    ''' TipoSucursal writes follow the same pattern.
    ''' </summary>
    Public Function TipoSucursal_Insert(pConexion As String, pDatos As TRegTipoSucursal) As String Implements IWCFCatalogo.TipoSucursal_Insert
        Return New TCatalogo().TipoSucursal_Insert(pConexion, pDatos)
    End Function

    Public Function TipoSucursal_Update(pConexion As String, pDatos As TRegTipoSucursal) As String Implements IWCFCatalogo.TipoSucursal_Update
        Return New TCatalogo().TipoSucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The signature wraps; the delete is keyed by pEmp_Id and pTipoSucursal_Id.
    ''' </summary>
    Public Function TipoSucursal_Delete(pConexion As String, pEmp_Id As Integer,
                                        pTipoSucursal_Id As Integer) As String Implements IWCFCatalogo.TipoSucursal_Delete
        Return New TCatalogo().TipoSucursal_Delete(pConexion, pEmp_Id, pTipoSucursal_Id)
    End Function

    ''' <summary>
    ''' The As clause wraps onto the next line; the key is the same as the delete.
    ''' </summary>
    Public Function TipoSucursal_ListKey(pConexion As String, pEmp_Id As Integer, pTipoSucursal_Id As Integer) _
                                        As TRegTipoSucursal Implements IWCFCatalogo.TipoSucursal_ListKey
        Return New TCatalogo().TipoSucursal_ListKey(pConexion, pEmp_Id, pTipoSucursal_Id)
    End Function

    ''' <summary>
    ''' The business call is TipoSucursal_Lista.
    ''' </summary>
    Public Function TipoSucursal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoSucursal) _
        Implements IWCFCatalogo.TipoSucursal_List
        Return New TCatalogo().TipoSucursal_Lista(pConexion, pParam)
    End Function
#End Region

#Region "Autorizador de Servicios"
    ''' <summary>
    ''' pUsuario here is an Integer id, not the TRegSegUsuario record used elsewhere. pSucursales
    ''' and pFiltro are Strings forwarded without parsing.
    ''' </summary>
    Public Function Tesoreria_Sucursal_List(pConexion As String, pUsuario As Integer, pSucursales As String, pFiltro As String) As DataSet Implements IWCFCatalogo.Tesoreria_Sucursal_List
        Return New TCatalogo().Tesoreria_Sucursal_List(pConexion, pUsuario, pSucursales, pFiltro)
    End Function

    ''' <summary>
    ''' The Tesoreria reads from here to Tesoreria_MontoMaximo_List all take the connection and the
    ''' Integer user id and return DataSets.
    ''' </summary>
    Public Function Tesoreria_Localizacion_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_Localizacion_List
        Return New TCatalogo().Tesoreria_Localizacion_List(pConexion, pUsuario)
    End Function

    Public Function Tesoreria_Valores_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_Valores_List
        Return New TCatalogo().Tesoreria_Valores_List(pConexion, pUsuario)
    End Function

    Public Function Tesoreria_Proyeccion_Meta_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_Proyeccion_Meta_List
        Return New TCatalogo().Tesoreria_Proyeccion_Meta_List(pConexion, pUsuario)
    End Function
    Public Function Tesoreria_Proyeccion_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_Proyeccion_List
        Return New TCatalogo().Tesoreria_Proyeccion_List(pConexion, pUsuario)
    End Function
    Public Function Tesoreria_Retiros_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_Retiros_List
        Return New TCatalogo().Tesoreria_Retiros_List(pConexion, pUsuario)
    End Function

    Public Function Tesoreria_MontoMaximo_List(pConexion As String, pUsuario As Integer) As DataSet Implements IWCFCatalogo.Tesoreria_MontoMaximo_List
        Return New TCatalogo().Tesoreria_MontoMaximo_List(pConexion, pUsuario)
    End Function

    ''' <summary>
    ''' Takes only the connection and no user id.
    ''' </summary>
    Public Function Tesoreria_UbicacionDefecto(pConexion As String) As DataSet Implements IWCFCatalogo.Tesoreria_UbicacionDefecto
        Return New TCatalogo().Tesoreria_UbicacionDefecto(pConexion)
    End Function

    ''' <summary>
    ''' Update with the record only.
    ''' </summary>
    Public Function Autorizador_Servicio_Update(pConexion As String, pDatos As TRegAutorizadorServicio) As String Implements IWCFCatalogo.Autorizador_Servicio_Update
        Return New TCatalogo().Autorizador_Servicio_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id and pTipo_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegAutorizadorServicio Implements IWCFCatalogo.Autorizador_Servicio_ListKey
        Return New TCatalogo().Autorizador_Servicio_ListKey(pConexion, pEmp_Id, pTipo_Id)
    End Function


    ''' <summary>
    ''' The business call is Autorizador_Servicio_Lista.
    ''' </summary>
    Public Function Autorizador_Servicio_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorServicio) Implements IWCFCatalogo.Autorizador_Servicio_List
        Return New TCatalogo().Autorizador_Servicio_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes only the connection and returns a DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_List_WinServices(pConexion As String) As DataSet Implements IWCFCatalogo.Autorizador_Servicio_List_WinServices
        Return New TCatalogo().Autorizador_Servicio_List_WinServices(pConexion)
    End Function

#Region "Autorizador Servicio x Sucursal"
    ''' <summary>
    ''' Writes for the link between an autorizador and a sucursal take the record.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Insert(pConexion As String, pDatos As TRegAutorizadorServicioXSucursal) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_Insert
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Servicio_x_Sucursal_Update(pConexion As String, pDatos As TRegAutorizadorServicioXSucursal) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_Update
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The link is addressed by pEmp_Id, pAutorizador_Id and pSuc_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_Id As Integer) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_Delete
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_Delete(pConexion, pEmp_Id, pAutorizador_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_Id As Integer) As TRegAutorizadorServicioXSucursal Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_ListKey
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ListAutorizador(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_ListAutorizador
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_ListAutorizador(pConexion, pParam)
    End Function

    ''' <summary>
    ''' A whole DataSet of links is forwarded at once. Any server-side edits to it are not returned
    ''' to the caller.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ModifyList(pConexion As String, pAutorizador As DataSet) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Sucursal_ModifyList
        Return New TCatalogo().Autorizador_Servicio_x_Sucursal_ModifyList(pConexion, pAutorizador)
    End Function

#End Region

#Region "Autorizador Servicio x Cadena"
    ''' <summary>
    ''' The cadena links mirror the sucursal links above.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Insert(pConexion As String, pDatos As TRegAutorizadorServicioXCadena) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_Insert
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Servicio_x_Cadena_Update(pConexion As String, pDatos As TRegAutorizadorServicioXCadena) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_Update
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id, pAutorizador_Id and pCadena_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pCadena_Id As Integer) As String Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_Delete
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_Delete(pConexion, pEmp_Id, pAutorizador_Id, pCadena_Id)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pCadena_Id As Integer) As TRegAutorizadorServicioXCadena Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_ListKey
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pCadena_Id)
    End Function


    ''' <summary>
    ''' The business call is Autorizador_Servicio_x_Cadena_Lista.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorServicioXCadena) Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_List
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Omits pCadena_Id, so this read is addressed only by company and autorizador.
    ''' </summary>
    Function Autorizador_Servicio_x_Cadena_ListKey_WinServices(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As TRegAutorizadorServicioXCadena Implements IWCFCatalogo.Autorizador_Servicio_x_Cadena_ListKey_WinServices
        Return New TCatalogo().Autorizador_Servicio_x_Cadena_ListKey_WinServices(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

#End Region

#End Region

#Region "AUTORIZADOR DE SERVICIOS"

    ''' <summary>
    ''' Bitacora writes take the record.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_Insert(pConexion As String, pDatos As TRegAutorizadorServicioBitacora) As String Implements IWCFCatalogo.Autorizador_Servicio_Bitacora_Insert
        Return New TCatalogo().Autorizador_Servicio_Bitacora_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Servicio_Bitacora_Update(pConexion As String, pDatos As TRegAutorizadorServicioBitacora) As String Implements IWCFCatalogo.Autorizador_Servicio_Bitacora_Update
        Return New TCatalogo().Autorizador_Servicio_Bitacora_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id and pAutorizador_Id only.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String Implements IWCFCatalogo.Autorizador_Servicio_Bitacora_Delete
        Return New TCatalogo().Autorizador_Servicio_Bitacora_Delete(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    ''' <summary>
    ''' Same key as the delete.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As TRegAutorizadorServicioBitacora Implements IWCFCatalogo.Autorizador_Servicio_Bitacora_ListKey
        Return New TCatalogo().Autorizador_Servicio_Bitacora_ListKey(pConexion, pEmp_Id, pAutorizador_Id)
    End Function


    ''' <summary>
    ''' Returns a DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Autorizador_Servicio_Bitacora_List
        Return New TCatalogo().Autorizador_Servicio_Bitacora_List(pConexion, pParam)
    End Function

#End Region

#Region "SERVICIO EXTERNO"

    ''' <summary>
    ''' ServicioExterno writes take the record.
    ''' </summary>
    Public Function ServicioExterno_Insert(pConexion As String, pDatos As TRegServicioExterno) As String Implements IWCFCatalogo.ServicioExterno_Insert
        Return New TCatalogo().ServicioExterno_Insert(pConexion, pDatos)
    End Function

    Public Function ServicioExterno_Update(pConexion As String, pDatos As TRegServicioExterno) As String Implements IWCFCatalogo.ServicioExterno_Update
        Return New TCatalogo().ServicioExterno_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Forwards the whole record to the image update.
    ''' </summary>
    Public Function ServicioExterno_ActualizarImagen(pConexion As String, pDatos As TRegServicioExterno) As String Implements IWCFCatalogo.ServicioExterno_ActualizarImagen
        Return New TCatalogo().ServicioExterno_ActualizarImagen(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' This delete takes the whole record, not ids, so the identifying fields have to be set in
    ''' pDatos.
    ''' </summary>
    Function ServicioExterno_Delete(pConexion As String, pDatos As TRegServicioExterno) As String Implements IWCFCatalogo.ServicioExterno_Delete
        Return New TCatalogo().ServicioExterno_Delete(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id, pAutorizador_Id and pTipo_Id.
    ''' </summary>
    Public Function ServicioExterno_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pTipo_Id As Integer) As TRegServicioExterno Implements IWCFCatalogo.ServicioExterno_ListKey
        Return New TCatalogo().ServicioExterno_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' DataSet for the company and a String article id.
    ''' </summary>
    Public Function ServicioExterno_CargarArticulo(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogo.ServicioExterno_CargarArticulo
        Return New TCatalogo().ServicioExterno_CargarArticulo(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' The filter-based ServicioExterno listings from here to ServicioExterno_ListServicioEmpresa
    ''' all return DataSets.
    ''' </summary>
    Public Function ServicioExterno_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExterno_List
        Return New TCatalogo().ServicioExterno_List(pConexion, pParam)
    End Function

    Public Function ServicioExterno_ListConciliacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExterno_ListConciliacion
        Return New TCatalogo().ServicioExterno_ListConciliacion(pConexion, pParam)
    End Function

    Public Function ServicioExternoTipo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoTipo_List
        Return New TCatalogo().ServicioExternoTipo_List(pConexion, pParam)
    End Function

    Public Function ServicioExterno_ValidaTipoDocumento(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExterno_ValidaTipoDocumento
        Return New TCatalogo().ServicioExterno_ValidaTipoDocumento(pConexion, pParam)
    End Function

    Public Function ServicioExternoArticulo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoArticulo_List
        Return New TCatalogo().ServicioExternoArticulo_List(pConexion, pParam)
    End Function

    Public Function ServicioExternoList_Activos(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoList_Activos
        Return New TCatalogo().ServicioExternoList_Activos(pConexion, pParam)
    End Function

    Function ServicioExterno_ListServicioEmpresa(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExterno_ListServicioEmpresa
        Return New TCatalogo().ServicioExterno_ListServicioEmpresa(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Función que actualiza la información requerida por el win service
    ''' </summary>
    Public Function ServicioExterno_ActualizacionWinServices(pConexion As String, pDatos As TRegServicioExterno) As Boolean Implements IWCFCatalogo.ServicioExterno_ActualizacionWinServices
        ' Returns a Boolean rather than the String used by the other writes.
        Return New TCatalogo().ServicioExterno_ActualizacionWinServices(pConexion, pDatos)
    End Function

#Region "Servicio_Externo_Tipo"
    ''' <summary>
    ''' Tipo writes, including the delete, take the whole record.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_Insert(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String Implements IWCFCatalogo.Servicio_Externo_Tipo_Insert
        Return New TCatalogo().Servicio_Externo_Tipo_Insert(pConexion, pDatos)
    End Function
    Public Function Servicio_Externo_Tipo_Update(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String Implements IWCFCatalogo.Servicio_Externo_Tipo_Update
        Return New TCatalogo().Servicio_Externo_Tipo_Update(pConexion, pDatos)
    End Function
    Public Function Servicio_Externo_Tipo_Delete(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String Implements IWCFCatalogo.Servicio_Externo_Tipo_Delete
        Return New TCatalogo().Servicio_Externo_Tipo_Delete(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id and pTipo_Id.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegServicio_Externo_Tipo Implements IWCFCatalogo.Servicio_Externo_Tipo_ListKey
        Return New TCatalogo().Servicio_Externo_Tipo_ListKey(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' The business call is Servicio_Externo_Tipo_Lista.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegServicio_Externo_Tipo) Implements IWCFCatalogo.Servicio_Externo_Tipo_List
        Return New TCatalogo().Servicio_Externo_Tipo_Lista(pConexion, pParam)
    End Function
#End Region

#End Region

#Region "SERVICIO EXTERNO COMISION"

    ''' <summary>
    ''' Comision writes take the record.
    ''' </summary>
    Public Function ServicioExternoComision_Insert(pConexion As String, pDatos As TRegServicioExternoComision) As String Implements IWCFCatalogo.ServicioExternoComision_Insert
        Return New TCatalogo().ServicioExternoComision_Insert(pConexion, pDatos)
    End Function

    Public Function ServicioExternoComision_Update(pConexion As String, pDatos As TRegServicioExternoComision) As String Implements IWCFCatalogo.ServicioExternoComision_Update
        Return New TCatalogo().ServicioExternoComision_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete takes the whole record.
    ''' </summary>
    Function ServicioExternoComision_Delete(pConexion As String, pDatos As TRegServicioExternoComision) As String Implements IWCFCatalogo.ServicioExternoComision_Delete
        Return New TCatalogo().ServicioExternoComision_Delete(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by four ids after the connection: company, autorizador, servicio and comision.
    ''' </summary>
    Public Function ServicioExternoComision_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer, pComision_id As Integer) As TRegServicioExternoComision Implements IWCFCatalogo.ServicioExternoComision_ListKey
        Return New TCatalogo().ServicioExternoComision_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pServicio_Id, pComision_id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function ServicioExternoComision_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoComision_List
        Return New TCatalogo().ServicioExternoComision_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a DataSet from the filter.
    ''' </summary>
    Function ServicioExternoComision_ValidarRango(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoComision_ValidarRango
        Return New TCatalogo().ServicioExternoComision_ValidarRango(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Keyed by three ids, without pComision_id, so it can cover every comision of one servicio.
    ''' </summary>
    Function ServicioExternoComision_ListServicio(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer) As DataSet Implements IWCFCatalogo.ServicioExternoComision_ListServicio
        Return New TCatalogo().ServicioExternoComision_ListServicio(pConexion, pEmp_Id, pAutorizador_Id, pServicio_Id)
    End Function

#End Region

#Region "SERVICIO EXTERNO LLAVE DE CONSULTA"

    ''' <summary>
    ''' LlaveConsulta writes take the record.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_Insert(pConexion As String, pDatos As TRegServicioExternoLlaveConsulta) As String Implements IWCFCatalogo.ServicioExternoLlaveConsulta_Insert
        Return New TCatalogo().ServicioExternoLlaveConsulta_Insert(pConexion, pDatos)
    End Function

    Public Function ServicioExternoLlaveConsulta_Update(pConexion As String, pDatos As TRegServicioExternoLlaveConsulta) As String Implements IWCFCatalogo.ServicioExternoLlaveConsulta_Update
        Return New TCatalogo().ServicioExternoLlaveConsulta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete takes the whole record.
    ''' </summary>
    Function ServicioExternoLlaveConsulta_Delete(pConexion As String, pDatos As TRegServicioExternoLlaveConsulta) As String Implements IWCFCatalogo.ServicioExternoLlaveConsulta_Delete
        Return New TCatalogo().ServicioExternoLlaveConsulta_Delete(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by four ids after the connection: company, autorizador, servicio and
    ''' pServicioLlave_Id.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer, pServicioLlave_Id As Integer) As TRegServicioExternoLlaveConsulta Implements IWCFCatalogo.ServicioExternoLlaveConsulta_ListKey
        Return New TCatalogo().ServicioExternoLlaveConsulta_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pServicio_Id, pServicioLlave_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoLlaveConsulta_List
        Return New TCatalogo().ServicioExternoLlaveConsulta_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same first three ids as the key read but without the llave id, returning a DataSet.
    ''' </summary>
    Function ServicioExternoLlaveConsulta_Lista(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer) As DataSet Implements IWCFCatalogo.ServicioExternoLlaveConsulta_Lista
        Return New TCatalogo().ServicioExternoLlaveConsulta_Lista(pConexion, pEmp_Id, pAutorizador_Id, pServicio_Id)
    End Function

    ''' <summary>
    ''' Función que actualiza la información requerida por el win service
    ''' </summary>
    Public Function ServicioExternoLlaveConsulta_ActualizacionWinServices(pConexion As String, pDatos As TRegServicioExternoLlaveConsulta) As Boolean Implements IWCFCatalogo.ServicioExternoLlaveConsulta_ActualizacionWinServices
        ' Like ServicioExterno_ActualizacionWinServices, returns a Boolean.
        Return New TCatalogo().ServicioExternoLlaveConsulta_ActualizacionWinServices(pConexion, pDatos)
    End Function

#End Region

#Region "Servicio Externo Bitacora Actualización"

    ''' <summary>
    ''' BitacoraActualizacion writes take the record.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_Insert(pConexion As String, pDatos As TRegServicioExternoBitacoraActualizacion) As String Implements IWCFCatalogo.ServicioExternoBitacoraActualizacion_Insert
        Return New TCatalogo().ServicioExternoBitacoraActualizacion_Insert(pConexion, pDatos)
    End Function

    Public Function ServicioExternoBitacoraActualizacion_Update(pConexion As String, pDatos As TRegServicioExternoBitacoraActualizacion) As String Implements IWCFCatalogo.ServicioExternoBitacoraActualizacion_Update
        Return New TCatalogo().ServicioExternoBitacoraActualizacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete takes the whole record.
    ''' </summary>
    Function ServicioExternoBitacoraActualizacion_Delete(pConexion As String, pDatos As TRegServicioExternoBitacoraActualizacion) As String Implements IWCFCatalogo.ServicioExternoBitacoraActualizacion_Delete
        Return New TCatalogo().ServicioExternoBitacoraActualizacion_Delete(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pBitacora_Id alone, with no company id.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_ListKey(pConexion As String, pBitacora_Id As Integer) As TRegServicioExternoBitacoraActualizacion Implements IWCFCatalogo.ServicioExternoBitacoraActualizacion_ListKey
        Return New TCatalogo().ServicioExternoBitacoraActualizacion_ListKey(pConexion, pBitacora_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function ServicioExternoBitacoraActualizacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.ServicioExternoBitacoraActualizacion_List
        Return New TCatalogo().ServicioExternoBitacoraActualizacion_List(pConexion, pParam)
    End Function


#End Region

#Region "Cadena obtener contador"

    ''' <summary>
    ''' Returns an Integer for the company, cadena and a String pLlave. Callers get the value
    ''' TCatalogo produces, with no caching here.
    ''' </summary>
    Function Cadena_Contador_Siguiente(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pLlave As String) As Integer Implements IWCFCatalogo.Cadena_Contador_Siguiente
        Return New TCatalogo().Cadena_Contador_Siguiente(pConexion, pEmp_Id, pCadena_Id, pLlave)
    End Function

#End Region

#Region "Vendedor_x_Usuario"

    ''' <summary>
    ''' Vendedor_x_Usuario writes take the record.
    ''' </summary>
    Public Function Vendedor_x_Usuario_Insert(pConexion As String, pDatos As TRegVendedorxUsuario) As String Implements IWCFCatalogo.Vendedor_x_Usuario_Insert
        Return New TCatalogo().Vendedor_x_Usuario_Insert(pConexion, pDatos)
    End Function

    Public Function Vendedor_x_Usuario_Update(pConexion As String, pDatos As TRegVendedorxUsuario) As String Implements IWCFCatalogo.Vendedor_x_Usuario_Update
        Return New TCatalogo().Vendedor_x_Usuario_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed only by pUsuario_Id, so a user maps to at most one record through this signature.
    ''' </summary>
    Public Function Vendedor_x_Usuario_Delete(pConexion As String, pUsuario_Id As Integer) As String Implements IWCFCatalogo.Vendedor_x_Usuario_Delete
        Return New TCatalogo().Vendedor_x_Usuario_Delete(pConexion, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Same single-id key as the delete.
    ''' </summary>
    Public Function Vendedor_x_Usuario_ListKey(pConexion As String, pUsuario_Id As Integer) As TRegVendedorxUsuario Implements IWCFCatalogo.Vendedor_x_Usuario_ListKey
        Return New TCatalogo().Vendedor_x_Usuario_ListKey(pConexion, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function Vendedor_x_Usuario_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Vendedor_x_Usuario_List
        Return New TCatalogo().Vendedor_x_Usuario_List(pConexion, pParam)
    End Function

#End Region

#Region "OBSERVACIONES DE FACTURA CUSTOM"
    ''' <summary>
    ''' FacturaObservacionCustom writes take the record.
    ''' </summary>
    Public Function FacturaObservacionCustom_Insert(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String Implements IWCFCatalogo.FacturaObservacionCustom_Insert
        Return New TCatalogo().FacturaObservacionCustom_Insert(pConexion, pDatos)
    End Function

    Public Function FacturaObservacionCustom_Update(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String Implements IWCFCatalogo.FacturaObservacionCustom_Update
        Return New TCatalogo().FacturaObservacionCustom_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_Id, pObserv_Id and pObserv_Custom_Id.
    ''' </summary>
    Public Function FacturaObservacionCustom_Delete(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As String Implements IWCFCatalogo.FacturaObservacionCustom_Delete
        Return New TCatalogo().FacturaObservacionCustom_Delete(pConexion, pEmp_Id, pObserv_Id, pObserv_Custom_Id)
    End Function

    ''' <summary>
    ''' Same three-part key as the delete.
    ''' </summary>
    Public Function FacturaObservacionCustom_ListKey(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As TRegFacturaObservacionCustom Implements IWCFCatalogo.FacturaObservacionCustom_ListKey
        Return New TCatalogo().FacturaObservacionCustom_ListKey(pConexion, pEmp_Id, pObserv_Id, pObserv_Custom_Id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function FacturaObservacionCustom_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.FacturaObservacionCustom_List
        Return New TCatalogo().FacturaObservacionCustom_List(pConexion, pParam)
    End Function

#End Region

#Region "OBSERVACIONES DE FACTURA"

    ''' <summary>
    ''' Single insert with the record only.
    ''' </summary>
    Public Function FacturaObservacion_Insert(pConexion As String, pDatos As TRegFacturaObservacion) As String Implements IWCFCatalogo.FacturaObservacion_Insert
        Return New TCatalogo().FacturaObservacion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The Multiple variant adds pRol_id and pUsuario_id after the record and forwards them in that
    ''' order.
    ''' </summary>
    Public Function FacturaObservacion_InsertMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogo.FacturaObservacion_InsertMultiple
        Return New TCatalogo().FacturaObservacion_InsertMultiple(pConexion, pDatos, pRol_id, pUsuario_id)
    End Function

    ''' <summary>
    ''' Single update with the record only.
    ''' </summary>
    Public Function FacturaObservacion_Update(pConexion As String, pDatos As TRegFacturaObservacion) As String Implements IWCFCatalogo.FacturaObservacion_Update
        Return New TCatalogo().FacturaObservacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Mirrors InsertMultiple with pRol_Id and pUsuario_id.
    ''' </summary>
    Public Function FacturaObservacion_UpdateMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_Id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogo.FacturaObservacion_UpdateMultiple
        Return New TCatalogo().FacturaObservacion_UpdateMultiple(pConexion, pDatos, pRol_Id, pUsuario_id)
    End Function

    ''' <summary>
    ''' Keyed only by pObserv_Id, with no company id.
    ''' </summary>
    Public Function FacturaObservacion_Delete(pConexion As String, pObserv_Id As Integer) As String Implements IWCFCatalogo.FacturaObservacion_Delete
        Return New TCatalogo().FacturaObservacion_Delete(pConexion, pObserv_Id)
    End Function


    ''' <summary>
    ''' Same single-id key as the delete.
    ''' </summary>
    Public Function FacturaObservacion_ListKey(pConexion As String, pObserv_Id As Integer) As TRegFacturaObservacion Implements IWCFCatalogo.FacturaObservacion_ListKey
        Return New TCatalogo().FacturaObservacion_ListKey(pConexion, pObserv_Id)
    End Function

    ''' <summary>
    ''' pObservaciones is a String passed beside the filter.
    ''' </summary>
    Public Function FacturaObservacion_Lista(pConexion As String, pParam As ParamFilter, pObservaciones As String) As DataSet Implements IWCFCatalogo.FacturaObservacion_Lista
        Return New TCatalogo().FacturaObservacion_Lista(pConexion, pParam, pObservaciones)
    End Function

    ''' <summary>
    ''' Forwards to TCatalogo.FacturaObservacion_Grupo and returns TRegObservacionGrupo items.
    ''' </summary>
    Public Function GetListFacturaObservacion_Grupo(pConexion As String, pParam As ParamFilter) As List(Of TRegObservacionGrupo) Implements IWCFCatalogo.GetListFacturaObservacion_Grupo
        Return New TCatalogo().FacturaObservacion_Grupo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to ObservacionesXGrupos_ListKey. It takes a TRegObservacionXGrupos record as the
    ''' key and returns a DataSet.
    ''' </summary>
    Public Function FacturaObservacion_ListKey_x_Grupo(pConexion As String, pDatos As TRegObservacionXGrupos) As DataSet Implements IWCFCatalogo.FacturaObservacion_ListKey_x_Grupo
        Return New TCatalogo().ObservacionesXGrupos_ListKey(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Returns a Boolean for pOrden and pObserv_Id.
    ''' </summary>
    Public Function FacturaObservacion_VerificarOrden(pConexion As String, pOrden As Integer, pObserv_Id As Integer) As Boolean Implements IWCFCatalogo.FacturaObservacion_VerificarOrden
        Return New TCatalogo().FacturaObservacion_VerificarOrden(pConexion, pOrden, pObserv_Id)
    End Function

    ''' <summary>
    ''' A DataSet plus role and user ids go down. As with other DataSet inputs, server-side edits
    ''' are not returned.
    ''' </summary>
    Public Function FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion As String, pDatos As DataSet, pRolId As Integer, pUsuarioId As Integer) As String Implements IWCFCatalogo.FacturaObservacion_ActualizarFacturaObservacionCustom
        Return New TCatalogo().FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion, pDatos, pRolId, pUsuarioId)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function FacturaObservacion_ListMenu(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.FacturaObservacion_ListMenu
        Return New TCatalogo().FacturaObservacion_ListMenu(pConexion, pParam)
    End Function

#End Region

#Region "FACTURA OBSERVACION COLUMNA"

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Public Function FacturaObservacionColumna_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.FacturaObservacionColumna_List
        Return New TCatalogo().FacturaObservacionColumna_List(pConexion, pParam)
    End Function
#End Region

#Region "CLIENTE _TIPO_OBSERVACION"

    ''' <summary>
    ''' Forwards to ClienteTipoObservacion_Obtener_Restriccion, without the underscore, and returns
    ''' a TTipoRestriccionFacturaObservacion.
    ''' </summary>
    Public Function Cliente_TipoObservacion_Obtener_Restriccion(pConexion As String, pParam As ParamFilter) As TTipoRestriccionFacturaObservacion Implements IWCFCatalogo.Cliente_TipoObservacion_Obtener_Restriccion
        Return New TCatalogo().ClienteTipoObservacion_Obtener_Restriccion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards to ClienteTipoObservacion_Grupo and returns an Integer.
    ''' </summary>
    Public Function Cliente_TipoObservacionGrupo(pConexion As String, pParam As ParamFilter) As Integer Implements IWCFCatalogo.Cliente_TipoObservacionGrupo
        Return New TCatalogo().ClienteTipoObservacion_Grupo(pConexion, pParam)

    End Function
#End Region

#Region "CATEGORIA FAVORITOS"
    ''' <summary>
    ''' Returns True without touching any business object or database. A successful reply shows only
    ''' that the service answers.
    ''' </summary>
    Function Catalogo_Eco() As Boolean Implements IWCFCatalogo.Catalogo_Eco
        Return True
    End Function

    ''' <summary>
    ''' The business call is CategoriaFavoritos_Lista.
    ''' </summary>
    Public Function CategoriaFavoritos_List(pConexion As String, pParam As ParamFilter) As List(Of TRegCategoriaFavoritos) Implements IWCFCatalogo.CategoriaFavoritos_List
        Return New TCatalogo().CategoriaFavoritos_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a DataTable, not a DataSet.
    ''' </summary>
    Public Function ArticuloFavoritos_List(pConexion As String, pParam As ParamFilter) As DataTable Implements IWCFCatalogo.ArticuloFavoritos_List
        Return New TCatalogo().ArticuloFavoritos_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Nine arguments are forwarded in order. pDescuento_Maximo_Venta is a String while the other
    ''' eight, after the connection, are Integers.
    ''' </summary>
    Public Function ArticuloFavoritos_PrecioArticulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pCliente_Id As Integer, pCategoria_Id As Integer, pTipo_Cliente_Id As Integer, pCliente_Precio As Integer, pDescuento_Maximo_Venta As String) As List(Of TConsultaPrecioArticulo) Implements IWCFCatalogo.ArticuloFavoritos_PrecioArticulo
        Return New TCatalogo().ArticuloFavoritos_PrecioArticulo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pCliente_Id, pCategoria_Id, pTipo_Cliente_Id, pCliente_Precio, pDescuento_Maximo_Venta)
    End Function

    ''' <summary>
    ''' Returns a DataTable from the filter.
    ''' </summary>
    Public Function ArticuloFavoritos_HayDefinidos(pConexion As String, pParam As ParamFilter) As DataTable Implements IWCFCatalogo.ArticuloFavoritos_HayDefinidos
        Return New TCatalogo().ArticuloFavoritos_HayDefinidos(pConexion, pParam)
    End Function
#End Region


#Region "METODOS PARA ECCOMERCE"
    'Obtener los listados de informacion 
    'ECO INICIO
    Public Function Articulo_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticulo) Implements IWCFCatalogo.Articulo_ListaEcommerce
        ' The ecommerce listings take only pEmp_Id, or nothing for the company list, and pass no
        ' connection string down.
        Return New TCatalogo().Articulo_ListaEcommerce(pEmp_Id)
    End Function

    ''' <summary>
    ''' The only ecommerce operation with no input at all.
    ''' </summary>
    Public Function Empresa_ListaEcommerce() As List(Of TRegEmpresa) Implements IWCFCatalogo.Empresa_ListaEcommerce
        Return New TCatalogo().Empresa_ListaEcommerce()
    End Function
    Public Function Nivel1_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegNivel1) Implements IWCFCatalogo.Nivel1_ListaEcommerce
        Return New TCatalogo().Nivel1_ListaEcommerce(pEmp_Id)
    End Function
    Public Function Nivel2_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegNivel2) Implements IWCFCatalogo.Nivel2_ListaEcommerce
        Return New TCatalogo().Nivel2_ListaEcommerce(pEmp_Id)
    End Function
    Public Function Sucursal_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegSucursal) Implements IWCFCatalogo.Sucursal_ListaEcommerce
        Return New TCatalogo().Sucursal_ListaEcommerce(pEmp_Id)
    End Function

    Public Function Marca_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegMarca) Implements IWCFCatalogo.Marca_ListaEcommerce
        Return New TCatalogo().Marca_ListaEcommerce(pEmp_Id)
    End Function

    Public Function Casa_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegCasa) Implements IWCFCatalogo.Casa_ListaEcommerce
        Return New TCatalogo().Casa_ListaEcommerce(pEmp_Id)
    End Function

    Public Function Departamento_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegDepartamento) Implements IWCFCatalogo.Departamento_ListaEcommerce
        Return New TCatalogo().Departamento_ListaEcommerce(pEmp_Id)
    End Function

    Public Function CategoriaArticulo_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegCategoriaArticulo) Implements IWCFCatalogo.CategoriaArticulo_ListaEcommerce
        Return New TCatalogo().CategoriaArticulo_ListaEcommerce(pEmp_Id)
    End Function

    Public Function ArticuloCaracteristicas_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloCaracteristicas) Implements IWCFCatalogo.ArticuloCaracteristicas_ListaEcommerce
        Return New TCatalogo().ArticuloCaracteristicas_ListaEcommerce(pEmp_Id)
    End Function
    Public Function ArticuloPregFrecuentes_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloPregFrecuentes) Implements IWCFCatalogo.ArticuloPregFrecuentes_ListaEcommerce
        Return New TCatalogo().ArticuloPregFrecuentes_ListaEcommerce(pEmp_Id)
    End Function
    Public Function ArticuloImagen_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloImagen) Implements IWCFCatalogo.ArticuloImagen_ListaEcommerce
        Return New TCatalogo().ArticuloImagen_ListaEcommerce(pEmp_Id)
    End Function
    Public Function ArticuloSugerido_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloSugerido) Implements IWCFCatalogo.ArticuloSugerido_ListaEcommerce
        Return New TCatalogo().ArticuloSugerido_ListaEcommerce(pEmp_Id)
    End Function
    Public Function ArticuloXSucursal_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloXSucursal) Implements IWCFCatalogo.ArticuloXSucursal_ListaEcommerce
        ' The business method is spelled ArticuloXScursal_ListaEcommerce.
        Return New TCatalogo().ArticuloXScursal_ListaEcommerce(pEmp_Id)
    End Function
    'ECO FIN
#End Region

#Region "IDENTIFICACION FE"
    ''' <summary>
    ''' Forwards to TCatalogo.FE_Insert. Identificacion_FE_Insert further down forwards to the same
    ''' method, so both operations change together.
    ''' </summary>
    Public Function FEIdentificacionTributaria_Insert(pConexion As String, pDatos As TRegFE_Identificacion_Tributaria) As String Implements IWCFCatalogo.FEIdentificacionTributaria_Insert
        Return New TCatalogo().FE_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Forwards to FE_Update, the same target as Identificacion_FE_Update.
    ''' </summary>
    Function FEIdentificacionTributaria_Update(pConexion As String, pDatos As TRegFE_Identificacion_Tributaria) As String Implements IWCFCatalogo.FEIdentificacionTributaria_Update
        Return New TCatalogo().FE_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pFE_Id is a String here and goes to FE_Ljey as given, the same target as
    ''' Identificacion_FE_ListKey.
    ''' </summary>
    Function FEIdentificacionTributaria_ListKey(pConexion As String, pFE_Id As String) As TRegFE_Identificacion_Tributaria Implements IWCFCatalogo.FEIdentificacionTributaria_ListKey
        Return New TCatalogo().FE_ListKey(pConexion, pFE_Id)
    End Function
#End Region

#Region "CajaResolucion"
    ''' <summary>
    ''' CajaResolucion insert with the record.
    ''' </summary>
    Public Function CajaResolucion_Insert(pConexion As String, pDatos As TRegCajaResolucion) As String Implements IWCFCatalogo.CajaResolucion_Insert
        Return New TCatalogo().CajaResolucion_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Keyed by company, sucursal, caja and a String pSubDoc_Tipo_Consecutivo.
    ''' </summary>
    Public Function CajaResolucionActiva_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion Implements IWCFCatalogo.CajaResolucionActiva_ListKey
        Return New TCatalogo().CajaResolucionActiva_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo)
    End Function
    ''' <summary>
    ''' Same key as the Activa read, forwarded to the Pendiente variant.
    ''' </summary>
    Public Function CajaResolucionPendiente_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion Implements IWCFCatalogo.CajaResolucionPendiente_ListKey
        Return New TCatalogo().CajaResolucionPendiente_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo)
    End Function

    ''' <summary>
    ''' Adds a Long pDetalle_id to the four-part key and returns a Boolean.
    ''' </summary>
    Public Function CajaResolucion_Inicializa(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean Implements IWCFCatalogo.CajaResolucion_Inicializa
        Return New TCatalogo().CajaResolucion_Inicializa(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo, pDetalle_id)
    End Function

    ''' <summary>
    ''' Forwards to CajaResolucion_Inicializa_Vencida, with the extra underscore, using the same
    ''' inputs as CajaResolucion_Inicializa.
    ''' </summary>
    Public Function CajaResolucion_InicializaVencida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean Implements IWCFCatalogo.CajaResolucion_InicializaVencida
        Return New TCatalogo().CajaResolucion_Inicializa_Vencida(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo, pDetalle_id)
    End Function

#End Region

    ''' <summary>
    ''' This and the three Buscar operations below use TFacturacion, not TCatalogo. All take
    ''' company, sucursal and bodega ids, a client id and pVer_Incentivos.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sustituto_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer,
                                                            pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFCatalogo.Buscar_Articulo_Info_Sustituto_Sugerido
        Return New TFacturacion().Buscar_Articulo_Info_Sustituto_Sugerido(pConexion, pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
    End Function

    ''' <summary>
    ''' Searches by pArtNombre instead of an article id and forwards it unchanged.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Basica(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer,
                                                pArtNombre As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFCatalogo.Buscar_Articulo_Info_Basica
        Return New TFacturacion().Buscar_Articulo_Info_Basica(pConexion, pEmpID, pSucID, pBodID, pArtNombre, pCliente_id, pVer_Incentivos)
    End Function

    ''' <summary>
    ''' Same inputs as the Sustituto_Sugerido search, forwarded to a different TFacturacion method.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer,
                                                  pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFCatalogo.Buscar_Articulo_Info_Sugerido
        Return New TFacturacion().Buscar_Articulo_Info_Sugerido(pConexion, pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
    End Function

    ''' <summary>
    ''' Identifies the group by a Long pSustituto_Id rather than an article id.
    ''' </summary>
    Function Buscar_GrupoSustitutoEquiv_Articulo(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer,
                                                 pSustituto_Id As Long, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFCatalogo.Buscar_GrupoSustitutoEquiv_Articulo
        Return New TFacturacion().Buscar_GrupoSustitutoEquiv_Articulo(pConexion, pEmpID, pSucID, pBodID, pSustituto_Id, pCliente_id, pVer_Incentivos)
    End Function

#Region "PROVEEDOR POR CADENA y CEDI"

    ''' <summary>
    ''' Forwards to the identically spelled ProveeedorCedixCadena_ListKey. pCedi_Id comes before
    ''' pCadena_Id.
    ''' </summary>
    Function ProveeedorCedixCadena_ListKey(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pCadena_Id As Integer) As TRegProveedorCedixCadena Implements IWCFCatalogo.ProveeedorCedixCadena_ListKey
        Return New TCatalogo().ProveeedorCedixCadena_ListKey(pConexion, pEmp_Id, pCedi_Id, pCadena_Id)
    End Function

#End Region

#Region "ARTÍCULO SUSTITUTO"

    ''' <summary>
    ''' The business call is Articulo_Sustituto_Lista.
    ''' </summary>
    Public Function Articulo_Sustituto_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloSustituto) Implements IWCFCatalogo.Articulo_Sustituto_List
        Return New TCatalogo().Articulo_Sustituto_Lista(pConexion, pParam)
    End Function


#End Region

#Region "AFILIADO PARENTESCO"

    ''' <summary>
    ''' Keyed by a single pId.
    ''' </summary>
    Public Function AfiliadoParentesco_ListKey(pConexion As String, pId As Integer) As TRegAfiliadoParentesco Implements IWCFCatalogo.AfiliadoParentesco_ListKey
        Return New TCatalogo().AfiliadoParentesco_ListKey(pConexion, pId)
    End Function

    ''' <summary>
    ''' The business call is AfiliadoParentesco_Lista.
    ''' </summary>
    Public Function AfiliadoParentesco_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegAfiliadoParentesco) Implements IWCFCatalogo.AfiliadoParentesco_Lista
        Return New TCatalogo().AfiliadoParentesco_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes only the connection, so it returns one record per connection string.
    ''' </summary>
    Public Function AfiliadoParentesco_ListKey_Titular(pConexion As String) As TRegAfiliadoParentesco Implements IWCFCatalogo.AfiliadoParentesco_ListKey_Titular
        Return New TCatalogo().AfiliadoParentesco_ListKey_Titular(pConexion)
    End Function

#End Region

#Region "Consultar Articulo sucursal para handHeld"

    ''' <summary>
    ''' All inputs arrive in one pipe-delimited String so a handheld client can call with a single
    ''' text value. Example: "conn|1|5|B7" yields pConexion "conn", pEmpId 1, pSucId 5 and
    ''' pBodegaClienteID "B7". Fewer than four fields raises IndexOutOfRangeException, and a
    ''' non-numeric second or third field fails the Integer conversion. Both surface to the client
    ''' as faults.
    ''' </summary>
    Public Function AXS_ListKey_HandHeld(pCadena As String) As String Implements IWCFCatalogo.AXS_ListKey_HandHeld
        Dim pCatalogo As New TCatalogo
        ' Split runs again for each field and only the first four pieces are read, so any extra
        ' fields after the fourth are ignored.
        Dim pConexion As String = pCadena.Split("|")(0)
        Dim pEmpId As Integer = pCadena.Split("|")(1)
        Dim pSucId As Integer = pCadena.Split("|")(2)
        Dim pBodegaClienteID As String = pCadena.Split("|")(3)
        Dim pResult As String = ""
        ' The lookup receives the ids in a different order than they were parsed: pBodegaClienteID
        ' goes third and pSucId fourth, matching AXS_ListKey's parameters rather than the text
        ' layout.
        Dim pReg As TRegArticuloXSucursal = pCatalogo.AXS_ListKey(pConexion, pEmpId, pBodegaClienteID, pSucId)

        ' When nothing is found, pResult stays an empty String, so the handheld cannot tell a
        ' missing article from an empty answer by content alone.
        If Not IsNothing(pReg) Then
            ' Builds "Articulo_Id|name|Costo_Actual" after stripping commas and double quotes from
            ' the name. For example, id A1 named 'Gel, "X"' with cost 12.5 gives "A1|Gel X|12.5".
            ' A Nothing name would throw at Replace.
            pResult = pReg.Articulo_Id & "|" & pReg.Articulo_Nombre.Replace(",", "").Replace("""", "") & "|" &
                pReg.Costo_Actual
        End If
        Return pResult
    End Function

#End Region

#Region "LABORATORIO DESCUENTO"
    ''' <summary>
    ''' Keyed by pLaboratorio_Id alone.
    ''' </summary>
    Public Function LaboratorioDescuento_ListKey(pConexion As String, pLaboratorio_Id As Integer) As TRegLaboratorioDescuentoVenta Implements IWCFCatalogo.LaboratorioDescuento_ListKey
        Return New TCatalogo().LaboratorioDescuento_ListKey(pConexion, pLaboratorio_Id)
    End Function

    ''' <summary>
    ''' Returns TRegLaboratorioDescuentoVenta items from the filter.
    ''' </summary>
    Public Function LaboratorioDescuento_Lista_DescConCasa(pConexion As String, pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta) Implements IWCFCatalogo.LaboratorioDescuento_Lista_DescConCasa
        Return New TCatalogo().LaboratorioDescuento_Lista_DescConCasa(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Keyed by pLaboratorio_Id and pCadena_Id.
    ''' </summary>
    Public Function LaboratorioXCadena_ListKey_Cliente(pConexion As String, pLaboratorio_Id As Integer, pCadena_Id As Integer) As TRegLaboratorioDescuentoVentaCadena Implements IWCFCatalogo.LaboratorioXCadena_ListKey_Cliente
        Return New TCatalogo().LaboratorioXCadena_ListKey_Cliente(pConexion, pLaboratorio_Id, pCadena_Id)
    End Function
#End Region

#Region "Identificación FE"

    ''' <summary>
    ''' Same target as FEIdentificacionTributaria_Insert. Both contract names reach
    ''' TCatalogo.FE_Insert.
    ''' </summary>
    Public Function Identificacion_FE_Insert(pConexion As String, pDatos As TRegFE_Identificacion_Tributaria) As String Implements IWCFCatalogo.Identificacion_FE_Insert
        Return New TCatalogo().FE_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same target as FEIdentificacionTributaria_Update.
    ''' </summary>
    Public Function Identificacion_FE_Update(pConexion As String, pDatos As TRegFE_Identificacion_Tributaria) As String Implements IWCFCatalogo.Identificacion_FE_Update
        Return New TCatalogo().FE_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same target as FEIdentificacionTributaria_ListKey.
    ''' </summary>
    Public Function Identificacion_FE_ListKey(pConexion As String, pFE_Id As String) As TRegFE_Identificacion_Tributaria Implements IWCFCatalogo.Identificacion_FE_ListKey
        Return New TCatalogo().FE_ListKey(pConexion, pFE_Id)
    End Function

    ''' <summary>
    ''' Receptor operations use TReceptorFE instead of TCatalogo.
    ''' </summary>
    Public Function Receptor_Insert(pConexion As String, pDatos As TRegReceptor) As String Implements IWCFCatalogo.Receptor_Insert
        Return New TReceptorFE().Receptor_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The contract says Update, but the TReceptorFE method is Receptor_Modify.
    ''' </summary>
    Public Function Receptor_Update(pConexion As String, pDatos As TRegReceptor) As String Implements IWCFCatalogo.Receptor_Update
        Return New TReceptorFE().Receptor_Modify(pConexion, pDatos)
    End Function

    Public Function Receptor_ListKey(pConexion As String, pFE_Id As String) As TRegReceptor Implements IWCFCatalogo.Receptor_ListKey
        ' CType converts the String id to Int64 before the call. "12345" becomes 12345; text that
        ' is not a number throws InvalidCastException, and a value beyond the Int64 range throws
        ' OverflowException. Both reach the client as faults.
        Return New TReceptorFE().Receptor_ListKey(pConexion, CType(pFE_Id, Int64))
    End Function

    Public Function Receptor_ListKey_Con_Formato(pConexion As String, pFE_Id As String) As TRegReceptor Implements IWCFCatalogo.Receptor_ListKey_Con_Formato
        ' Unlike Receptor_ListKey, this operation passes pFE_Id on as a String without conversion.
        Return New TReceptorFE().Receptor_ListKey_Con_Formato(pConexion, pFE_Id)
    End Function

    Public Function FacturacionElectronica_Exoneracion_Verifica_Datos(pConexion As String, pEmp_id As Integer, pNumeroDocumento As String, pFecha As Date) As String Implements IWCFCatalogo.FacturacionElectronica_Exoneracion_Verifica_Datos
        ' Uses TFacturaElectronica.Exoneracion_Verifica_Datos. pNumeroDocumento and the Date
        ' pFecha are forwarded with the company.
        Return New TFacturaElectronica().Exoneracion_Verifica_Datos(pConexion, pEmp_id, pNumeroDocumento, pFecha)
    End Function

    ''' <summary>
    ''' Keyed by pEmp_id and pFormato_id.
    ''' </summary>
    Function FormatoIdent_ListKey(pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As TRegFormatoIdentificacion Implements IWCFCatalogo.FormatoIdent_ListKey
        Return New TCatalogo().FormatoIdent_ListKey(pConexion, pEmp_id, pFormato_id)
    End Function

    ''' <summary>
    ''' Filter-based DataSet.
    ''' </summary>
    Function FormatoIdent_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.FormatoIdent_List
        Return New TCatalogo().FormatoIdent_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Calls TTipo_IdentificacionFE.Tipo_Identificacion_ListKey with the connection and pFormato_id
    ''' only.
    ''' </summary>
    Function TipoIdent_ListKey(pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As TRegTipo_Identificacion Implements IWCFCatalogo.TipoIdent_ListKey
        Return New TTipo_IdentificacionFE().Tipo_Identificacion_ListKey(pConexion, pFormato_id)
    End Function

    ''' <summary>
    ''' Also uses TTipo_IdentificacionFE, returning a DataSet.
    ''' </summary>
    Function TipoIdent_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.TipoIdent_List
        Return New TTipo_IdentificacionFE().Tipo_Identificacion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-based DataSet from TCatalogo.
    ''' </summary>
    Function Tipo_Exoneracion_Lista(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogo.Tipo_Exoneracion_Lista
        Return New TCatalogo().Tipo_Exoneracion_Lista(pConexion, pParam)
    End Function


#End Region

#Region "DATAMATRIX"

    ''' <summary>
    ''' pFormato picks a format and pTodosFormatos is a Boolean forwarded beside it. Both reach
    ''' TCatalogo with the text unchanged.
    ''' </summary>
    Public Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As TRegDataMatrix Implements IWCFCatalogo.Validar_DataMatrix
        Return New TCatalogo().Validar_DataMatrix(pConexion, pEmp_Id, pTexto, pFormato, pTodosFormatos)
    End Function
    ''' <summary>
    ''' Consulta el estado del lote del artículo según el numero alfanumérico autogenerado en la recepción de factura.
    ''' </summary>
    ''' <param name="pEmp_Id">Empresa en la cual se va a revisar el inventario.</param>
    ''' <param name="pSuc_Id">Sucursal en la cual se va a revisar el inventario.</param>
    ''' <param name="pBodega_Id">Bodega en la cual se va a revisar el inventario.</param>
    ''' <param name="pArticulo_Id">Artículo que se va a verificar su inventario.</param>
    ''' <param name="pLote_Id">Numero de lote del artículo autogenerado con letras y números en la recepcion de factura con o sin IVA.</param>
    ''' <returns>Registro con la información del lote. estado, tipo de exoneración, compra o devolución</returns>
    Public Function Consulta_Lote_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Id As String) As TRegLoteArticulo Implements IWCFCatalogo.Consulta_Lote_Articulo
        ' All six inputs go straight to TCatalogo; the lot status, exoneration and purchase
        ' details described above come from there.
        Return New TCatalogo().Consulta_Lote_Articulo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id, pLote_Id)
    End Function
    ''' <summary>
    ''' Consulta el estado del inventario según el lote del artículo casero.
    ''' </summary>
    ''' <param name="pEmpId">Empresa en la cual se va a revisar el inventario.</param>
    ''' <param name="pSuc_Id">Sucursal en la cual se va a revisar el inventario.</param>
    ''' <param name="pBodega_Id">Bodega en la cual se va a revisar el inventario.</param>
    ''' <param name="pArticulo_Id">Articulo que se va a verificar su inventario.</param>
    Public Function AxB_Detalle_Lote(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Numero As String) As TRegArticuloXBodegaXLote Implements IWCFCatalogo.AxB_Detalle_Lote
        ' Forwarded in the same order; pLote_Numero is the String lot number, following
        ' pArticulo_Id.
        Return New TCatalogo().AxB_Detalle_Lote(pConexion, pEmpId, pSuc_Id, pBodega_Id, pArticulo_Id, pLote_Numero)
    End Function

    Public Function ListarFormato_DataMatrix(pConexion As String, pEmp_Id As Integer, pInterno As Boolean) As DataTable Implements IWCFCatalogo.ListarFormato_DataMatrix
        ' Returns a DataTable. pInterno is forwarded as a Boolean selector.
        Return New TCatalogo().ListarFormato_DataMatrix(pConexion, pEmp_Id, pInterno)
    End Function

    Public Function Referencia_Objetos_Formatos_Datamatrix() As TRegFormatoDataMatrix Implements IWCFCatalogo.Referencia_Objetos_Formatos_Datamatrix
        ' Returns a new TRegFormatoDataMatrix with no data access. Because the type is an
        ' operation's return type, WCF includes it in the service metadata that clients build
        ' proxies from.
        Return New TRegFormatoDataMatrix()
    End Function

    Public Function Referencia_Objetos_Formatos_Datamatrix_Detalle() As TRegFormatoDatamatrixDetalle Implements IWCFCatalogo.Referencia_Objetos_Formatos_Datamatrix_Detalle
        ' Same as the operation above, for TRegFormatoDatamatrixDetalle.
        Return New TRegFormatoDatamatrixDetalle()
    End Function
    Public Function ArticuloLote_ListDetalle(pConexion As String, pEmpresa_Id As Integer, pArticulo_Id As String, pLote As String) As TRegArticuloLote Implements IWCFCatalogo.ArticuloLote_ListDetalle
        ' Keyed by company, String article id and String lot.
        Return New TCatalogo().ArticuloLote_ListDetalle(pConexion, pEmpresa_Id, pArticulo_Id, pLote)
    End Function
    Function Obtener_Serie_Datamatrix(pConexion As String, pEmpId As Integer, pId_Articulo As String, pLote As String) As DataSet Implements IWCFCatalogo.Obtener_Serie_Datamatrix
        ' Takes the same kind of key as ArticuloLote_ListDetalle but returns a DataSet.
        Return New TCatalogo().Obtener_Serie_Datamatrix(pConexion, pEmpId, pId_Articulo, pLote)
    End Function
#End Region

#Region "Articulos facturacion automatica"

    Function Lista_Articulo_Fact_Autogestion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo As String) As List(Of TRegArticuloFactAuto) Implements IWCFCatalogo.Lista_Articulo_Fact_Autogestion
        ' Forwards to Lista_Fact_Autogestion and returns TRegArticuloFactAuto items.
        Return New TCatalogo().Lista_Fact_Autogestion(pConexion, pEmp_Id, pSuc_Id, pArticulo)
    End Function

    Function Lista_Sugeridos_Autogestion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo As String) As List(Of TRegArticuloFactAuto) Implements IWCFCatalogo.Lista_Sugeridos_Autogestion
        ' Same inputs and element type as the operation above, forwarded to
        ' Lista_Sugeridos_Autogestion.
        Return New TCatalogo().Lista_Sugeridos_Autogestion(pConexion, pEmp_Id, pSuc_Id, pArticulo)
    End Function

#End Region

End Class
