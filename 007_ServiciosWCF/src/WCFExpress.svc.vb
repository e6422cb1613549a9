' Exposes service operations that each hand their arguments to a newly created TExpress object and
' return its result unchanged, including the connection text pConexion. The class holds no fields,
' so nothing carries over between calls, and the operations can be called in any order. Each call
' creates and discards its own TExpress instance. Writes return a String, ListKey lookups return a
' single record, and list queries return a DataSet, with one operation returning a Boolean. Three
' operations convert an argument with a plain VB conversion before forwarding it; the rest pass
' every value through as received.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required mode means the host must enable ASP.NET compatibility in its configuration, or WCF
''' refuses to activate the service. With the setting on, each call runs through the ASP.NET
''' pipeline, so HttpContext.Current is available while the call lasts.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFExpress
    Implements IWCFExpress

    ''' <summary>
    ''' Implements the DoWork member of IWCFExpress but touches no data, so a call to it has no
    ''' effect beyond an empty reply.
    ''' </summary>
    Public Sub DoWork() Implements IWCFExpress.DoWork
        ' Agregue aquí la implementación de la operación.
        Return
    End Sub

#Region "1 CallCenter"



    ''' <summary>
    ''' The TExpress instance lives only for this call. Whatever String it produces, whether a
    ''' success or an error message, goes back to the client exactly as written below this layer.
    ''' </summary>
    Public Function CallCenter_Insert(pConexion As String, pDatos As TRegCallCenter) As String Implements IWCFExpress.CallCenter_Insert
        Return New TExpress().CallCenter_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update takes the whole TRegCallCenter record, as insert does, rather than separate key
    ''' values. Which fields identify the row is decided by TExpress.
    ''' </summary>
    Public Function CallCenter_Update(pConexion As String, pDatos As TRegCallCenter) As String Implements IWCFExpress.CallCenter_Update
        Return New TExpress().CallCenter_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A call center is addressed by the pair of company id and call-center id, both Integer.
    ''' Passing them in the wrong order still compiles but targets a different row.
    ''' </summary>
    Public Function CallCenter_Delete(pConexion As String, pEmp_id As Integer, pCC_id As Integer) As String Implements IWCFExpress.CallCenter_Delete
        Return New TExpress().CallCenter_Delete(pConexion, pEmp_id, pCC_id)
    End Function

    ''' <summary>
    ''' Returns the TRegCallCenter that TExpress builds, untouched. What comes back when no row
    ''' matches the pair is decided by TExpress, not here.
    ''' </summary>
    Public Function CallCenter_ListKey(pConexion As String, pEmp_id As Integer, pCC_id As Integer) As TRegCallCenter Implements IWCFExpress.CallCenter_ListKey
        Return New TExpress().CallCenter_ListKey(pConexion, pEmp_id, pCC_id)
    End Function

    ''' <summary>
    ''' Uses four positional filter values instead of the ParamFilter object used by most later
    ''' lists. How pTipoFiltro chooses between pId and pNombre is decided inside TExpress.
    ''' </summary>
    Public Function CallCenter_List(pConexion As String, pEmpresa As Integer, pTipoFiltro As Integer, pId As Integer, pNombre As String) As DataSet Implements IWCFExpress.CallCenter_List
        Return New TExpress().CallCenter_List(pConexion, pEmpresa, pTipoFiltro, pId, pNombre)
    End Function

    ''' <summary>
    ''' Returns a typed List of TRegCallCenter for one company instead of a DataSet, so clients read
    ''' record properties rather than table columns.
    ''' </summary>
    Public Function CallCenter_ListaXEmpresa(ByVal pConexion As String, ByVal pEmpresaId As Integer) As List(Of TRegCallCenter) Implements IWCFExpress.CallCenter_ListaXEmpresa
        Return New TExpress().CallCenter_ListaXEmpresa(pConexion, pEmpresaId)
    End Function


#End Region

#Region "CallCenter_X_ZonaEntrega"

    ''' <summary>
    ''' Insert and update forward the whole link record between a call center and a delivery zone.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_Insert(pConexion As String, pDatos As TRegCallCenter_X_ZonaEntrega) As String Implements IWCFExpress.CallCenter_X_ZonaEntrega_Insert
        Return New TExpress().CallCenter_X_ZonaEntrega_Insert(pConexion, pDatos)
    End Function

    Public Function CallCenter_X_ZonaEntrega_Update(pConexion As String, pDatos As TRegCallCenter_X_ZonaEntrega) As String Implements IWCFExpress.CallCenter_X_ZonaEntrega_Update
        Return New TExpress().CallCenter_X_ZonaEntrega_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A link row is keyed by company, call center and zone, forwarded in that order. All three are
    ''' Integer, so swapping pCC_id and pZona_id compiles yet addresses another row.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_Delete(pConexion As String, pEmp_id As Integer, pCC_id As Integer, pZona_id As Integer) As String Implements IWCFExpress.CallCenter_X_ZonaEntrega_Delete
        Return New TExpress().CallCenter_X_ZonaEntrega_Delete(pConexion, pEmp_id, pCC_id, pZona_id)
    End Function

    Public Function CallCenter_X_ZonaEntrega_ListKey(pConexion As String, pEmp_id As Integer, pCC_id As Integer, pZona_id As Integer) As TRegCallCenter_X_ZonaEntrega Implements IWCFExpress.CallCenter_X_ZonaEntrega_ListKey
        Return New TExpress().CallCenter_X_ZonaEntrega_ListKey(pConexion, pEmp_id, pCC_id, pZona_id)
    End Function

    ''' <summary>
    ''' Filtering arrives as one ParamFilter forwarded whole. Adding a criterion therefore changes
    ''' ParamFilter and TExpress, not this contract.
    ''' </summary>
    Public Function CallCenter_X_ZonaEntrega_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.CallCenter_X_ZonaEntrega_List
        Return New TExpress().CallCenter_X_ZonaEntrega_List(pConexion, pParam)
    End Function

#End Region

#Region "Cotizacion"

    ''' <summary>
    ''' Quotes travel as an untyped DataSet rather than a record type. The tables and columns the
    ''' payload must hold are left to TExpress to check.
    ''' </summary>
    Public Function Cotizacion_Insert(pConexion As String, pDatos As System.Data.DataSet) As String Implements IWCFExpress.Cotizacion_Insert
        Return New TExpress().Cotizacion_Insert(pConexion, pDatos)
    End Function

    Public Function Cotizacion_Update(pConexion As String, pDatos As System.Data.DataSet) As String Implements IWCFExpress.Cotizacion_Update
        Return New TExpress().Cotizacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A quote is keyed by four integers: company, branch, warehouse and quote id. Delete and both
    ''' ListKey operations forward them in that order, and a transposed pair would still compile.
    ''' </summary>
    Public Function Cotizacion_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pCotizacion_Id As Integer) As String Implements IWCFExpress.Cotizacion_Delete
        Return New TExpress().Cotizacion_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pCotizacion_Id)
    End Function

    ''' <summary>
    ''' Returns a DataSet, while CotizacionDetalle_ListKey below takes the same four keys but
    ''' returns a single TRegCotizacionDetalle record.
    ''' </summary>
    Public Function Cotizacion_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pCotizacion_Id As Integer) As System.Data.DataSet Implements IWCFExpress.Cotizacion_ListKey
        Return New TExpress().Cotizacion_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pCotizacion_Id)
    End Function

    Public Function CotizacionDetalle_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pCotizacion_Id As Integer) As TRegCotizacionDetalle Implements IWCFExpress.CotizacionDetalle_ListKey
        Return New TExpress().CotizacionDetalle_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pCotizacion_Id)
    End Function

    Public Function Cotizacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Cotizacion_List
        Return New TExpress().Cotizacion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards both a ParamFilter and a DataSet payload unchanged. The returned String is exactly
    ''' what TExpress reports for the send.
    ''' </summary>
    Public Function Cotizacion_EnviarCotizacion(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String Implements IWCFExpress.Cotizacion_EnviarCotizacion
        Return New TExpress().Cotizacion_EnviarCotizacion(pConexion, pParam, pDatos)
    End Function

#End Region

#Region "Color"

    ''' <summary>
    ''' Colors follow the same pattern: whole-record insert and update, with delete and lookup by
    ''' company id and color id.
    ''' </summary>
    Public Function Color_Insert(pConexion As String, pDatos As TRegColor) As String Implements IWCFExpress.Color_Insert
        Return New TExpress().Color_Insert(pConexion, pDatos)
    End Function

    Public Function Color_Update(pConexion As String, pDatos As TRegColor) As String Implements IWCFExpress.Color_Update
        Return New TExpress().Color_Update(pConexion, pDatos)
    End Function

    Public Function Color_Delete(pConexion As String, pEmp_Id As Integer, pColor_Id As Integer) As String Implements IWCFExpress.Color_Delete
        Return New TExpress().Color_Delete(pConexion, pEmp_Id, pColor_Id)
    End Function

    Public Function Color_ListKey(pConexion As String, pEmp_Id As Integer, pColor_Id As Integer) As TRegColor Implements IWCFExpress.Color_ListKey
        Return New TExpress().Color_ListKey(pConexion, pEmp_Id, pColor_Id)
    End Function

    ''' <summary>
    ''' Forwards to TExpress.Color_Lista, whose name differs from this operation's. Renaming either
    ''' side requires keeping this mapping in step.
    ''' </summary>
    Public Function Color_List(pConexion As String, pEmpresa As Integer, pTipoFiltro As Integer, pId As Integer, pNombre As String) As DataSet Implements IWCFExpress.Color_List
        Return New TExpress().Color_Lista(pConexion, pEmpresa, pTipoFiltro, pId, pNombre)
    End Function

#End Region

#Region "Parametros"

    ''' <summary>
    ''' The parameter record is a TRegParametroCallCenter. Delete and ListKey address it by company
    ''' and call-center id, the same pair used by CallCenter_Delete.
    ''' </summary>
    Public Function Exp_Parametros_Insert(pConexion As String, pDatos As TRegParametroCallCenter) As String Implements IWCFExpress.Exp_Parametros_Insert
        Return New TExpress().Exp_Parametros_Insert(pConexion, pDatos)
    End Function

    Public Function Exp_Parametros_Update(pConexion As String, pDatos As TRegParametroCallCenter) As String Implements IWCFExpress.Exp_Parametros_Update
        Return New TExpress().Exp_Parametros_Update(pConexion, pDatos)
    End Function

    Public Function Exp_Parametros_Delete(pConexion As String, pEmp_id As Integer, pCC_Id As Integer) As String Implements IWCFExpress.Exp_Parametros_Delete
        Return New TExpress().Exp_Parametros_Delete(pConexion, pEmp_id, pCC_Id)
    End Function

    Public Function Exp_Parametros_ListKey(pConexion As String, pEmp_id As Integer, pCC_Id As Integer) As TRegParametroCallCenter Implements IWCFExpress.Exp_Parametros_ListKey
        Return New TExpress().Exp_Parametros_ListKey(pConexion, pEmp_id, pCC_Id)
    End Function

    ''' <summary>
    ''' The list query takes a ParamFilter, unlike CallCenter_List, which uses positional filter
    ''' values.
    ''' </summary>
    Public Function Exp_Parametros_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Parametros_List
        Return New TExpress().Exp_Parametros_List(pConexion, pParam)
    End Function

#End Region

#Region "SucusralZona"

    ''' <summary>
    ''' Insert forwards a whole TRegSucursalZona record describing the tie between a branch and a
    ''' zone.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Insert(pConexion As String, pDatos As TRegSucursalZona) As String Implements IWCFExpress.Exp_Sucursal_x_Zona_Insert
        Return New TExpress().Exp_Sucursal_x_Zona_Insert(pConexion, pDatos)
    End Function
    Public Function Exp_Sucursal_x_Zona_Update(pConexion As String, pDatos As TRegSucursalZona) As String Implements IWCFExpress.Exp_Sucursal_x_Zona_Update
        Return New TExpress().Exp_Sucursal_x_Zona_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Keyed by company, branch, call center and zone in that order. Sucursal_Apoyo operations use
    ''' company, zone, branch instead, so the two groups cannot share argument order.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCC_Id As Integer, pZona_id As Integer) As String Implements IWCFExpress.Exp_Sucursal_x_Zona_Delete
        Return New TExpress().Exp_Sucursal_x_Zona_Delete(pConexion, pEmp_id, pSuc_id, pCC_Id, pZona_id)
    End Function
    Public Function Exp_Sucursal_x_Zona_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCC_Id As Integer, pZona_id As Integer) As TRegSucursalZona Implements IWCFExpress.Exp_Sucursal_x_Zona_ListKey
        Return New TExpress().Exp_Sucursal_x_Zona_ListKey(pConexion, pEmp_id, pSuc_id, pCC_Id, pZona_id)
    End Function
    Public Function Exp_Sucursal_x_Zona_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Sucursal_x_Zona_List
        Return New TExpress().Exp_Sucursal_x_Zona_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Returns, as a DataSet, the branches tied to a zone that the ParamFilter selects. The
    ''' selection itself is done by TExpress.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_ObtenerListaSucursalesXZona(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Sucursal_x_Zona_ObtenerListaSucursalesXZona
        Return New TExpress().Exp_Sucursal_x_Zona_ObtenerListaSucursalesXZona(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Saves a whole set of branch rows for one zone in a single call. The DataSet carries the
    ''' rows, and the three integers name the company, call center and zone they belong to. Nothing
    ''' here iterates the rows, so per-row handling lies entirely in TExpress.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona(pConexion As String, pData As DataSet, pEmpId As Integer, pCallCenter_Id As Integer, pZonaId As Integer) As String Implements IWCFExpress.Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona
        Return New TExpress().Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona(pConexion, pData, pEmpId, pCallCenter_Id, pZonaId)
    End Function

#End Region

#Region "Tiempos"

    ''' <summary>
    ''' Time records are created and changed as whole TRegTiempo objects.
    ''' </summary>
    Public Function Exp_Tiempo_Insert(pConexion As String, pDatos As TRegTiempo) As String Implements IWCFExpress.Exp_Tiempo_Insert
        Return New TExpress().Exp_Tiempo_Insert(pConexion, pDatos)
    End Function

    Public Function Exp_Tiempo_Update(pConexion As String, pDatos As TRegTiempo) As String Implements IWCFExpress.Exp_Tiempo_Update
        Return New TExpress().Exp_Tiempo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The status id arrives as a String, but TExpress takes a Char. CChar keeps only the first
    ''' character, so "AB" is forwarded as "A" and any extra characters are dropped without error.
    ''' </summary>
    Public Function Exp_Tiempo_Delete(pConexion As String, pEmp_id As Integer, pEstatus_Id As String) As String Implements IWCFExpress.Exp_Tiempo_Delete
        Return New TExpress().Exp_Tiempo_Delete(pConexion, pEmp_id, CChar(pEstatus_Id))
    End Function

    ''' <summary>
    ''' Applies the same CChar conversion as the delete, so a lookup with "AB" behaves exactly like
    ''' a lookup with "A".
    ''' </summary>
    Public Function Exp_Tiempo_ListKey(pConexion As String, pEmp_id As Integer, pEstatus_Id As String) As TRegTiempo Implements IWCFExpress.Exp_Tiempo_ListKey
        Return New TExpress().Exp_Tiempo_ListKey(pConexion, pEmp_id, CChar(pEstatus_Id))
    End Function

    Public Function Exp_Tiempo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Tiempo_List
        Return New TExpress().Exp_Tiempo_List(pConexion, pParam)
    End Function


#End Region

#Region "TipoReclamo"

    ''' <summary>
    ''' Claim types use TRegTipoReclamo for insert and update.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_Insert(pConexion As String, pDatos As TRegTipoReclamo) As String Implements IWCFExpress.Exp_Tipo_Reclamo_Insert
        Return New TExpress().Exp_Tipo_Reclamo_Insert(pConexion, pDatos)
    End Function

    Public Function Exp_Tipo_Reclamo_Update(pConexion As String, pDatos As TRegTipoReclamo) As String Implements IWCFExpress.Exp_Tipo_Reclamo_Update
        Return New TExpress().Exp_Tipo_Reclamo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The type id is a Long, wider than the Integer ids elsewhere, and is forwarded without
    ''' narrowing.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_Delete(pConexion As String, pEmp_id As Integer, pTipo_id As Long) As String Implements IWCFExpress.Exp_Tipo_Reclamo_Delete
        Return New TExpress().Exp_Tipo_Reclamo_Delete(pConexion, pEmp_id, pTipo_id)
    End Function

    Public Function Exp_Tipo_Reclamo_ListKey(pConexion As String, pEmp_id As Integer, pTipo_id As Long) As TRegTipoReclamo Implements IWCFExpress.Exp_Tipo_Reclamo_ListKey
        Return New TExpress().Exp_Tipo_Reclamo_ListKey(pConexion, pEmp_id, pTipo_id)
    End Function

    Public Function Exp_Tipo_Reclamo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Tipo_Reclamo_List
        Return New TExpress().Exp_Tipo_Reclamo_List(pConexion, pParam)
    End Function
#End Region

#Region "Zona"
    ''' <summary>
    ''' Exp_Zona records are addressed by company, call center and zone for delete and lookup.
    ''' </summary>
    Public Function Exp_Zona_Insert(pConexion As String, pDatos As TRegExp_Zona) As String Implements IWCFExpress.Exp_Zona_Insert
        Return New TExpress().Exp_Zona_Insert(pConexion, pDatos)
    End Function

    Public Function Exp_Zona_Update(pConexion As String, pDatos As TRegExp_Zona) As String Implements IWCFExpress.Exp_Zona_Update
        Return New TExpress().Exp_Zona_Update(pConexion, pDatos)
    End Function

    Public Function Exp_Zona_Delete(pConexion As String, pEmp_Id As Integer, pCC_id As Integer, pZona_Id As Integer) As String Implements IWCFExpress.Exp_Zona_Delete
        Return New TExpress().Exp_Zona_Delete(pConexion, pEmp_Id, pCC_id, pZona_Id)
    End Function

    Public Function Exp_Zona_ListKey(pConexion As String, pEmp_Id As Integer, pCC_id As Integer, pZona_Id As Integer) As TRegExp_Zona Implements IWCFExpress.Exp_Zona_ListKey
        Return New TExpress().Exp_Zona_ListKey(pConexion, pEmp_Id, pCC_id, pZona_Id)
    End Function

    Public Function Exp_Zona_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Zona_List
        Return New TExpress().Exp_Zona_List(pConexion, pParam)
    End Function
#End Region

#Region "Repartidores"

    ''' <summary>
    ''' Delivery-person records use TRegRepartidor. Delete and ListKey key them by company, call
    ''' center and a Long delivery-person id.
    ''' </summary>
    Public Function Exp_Repartidor_Insert(pConexion As String, pDatos As TRegRepartidor) As String Implements IWCFExpress.Exp_Repartidor_Insert
        Return New TExpress().Exp_Repartidor_Insert(pConexion, pDatos)
    End Function

    Public Function Exp_Repartidor_Update(pConexion As String, pDatos As TRegRepartidor) As String Implements IWCFExpress.Exp_Repartidor_Update
        Return New TExpress().Exp_Repartidor_Update(pConexion, pDatos)
    End Function

    Public Function Exp_Repartidor_Delete(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Long) As String Implements IWCFExpress.Exp_Repartidor_Delete
        Return New TExpress().Exp_Repartidor_Delete(pConexion, pEmp_id, pCC_Id, pRepartidor_Id)
    End Function

    Public Function Exp_Repartidor_ListKey(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Long) As TRegRepartidor Implements IWCFExpress.Exp_Repartidor_ListKey
        Return New TExpress().Exp_Repartidor_ListKey(pConexion, pEmp_id, pCC_Id, pRepartidor_Id)
    End Function

    Public Function Exp_Repartidor_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Exp_Repartidor_List
        Return New TExpress().Exp_Repartidor_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a Boolean taken straight from TExpress, decided from the ParamFilter as received. It
    ''' is the only operation here that returns neither a String, a record nor a DataSet.
    ''' </summary>
    Public Function Exp_Repartidor_Asignado_Orden(pConexion As String, pParam As ParamFilter) As Boolean Implements IWCFExpress.Exp_Repartidor_Asignado_Orden
        Return New TExpress().Exp_Repartidor_Asignado_Orden(pConexion, pParam)
    End Function

#End Region

#Region "Sucursal Apoyo"

    ''' <summary>
    ''' Support-branch records use TRegSucursal_Apoyo for insert and update.
    ''' </summary>
    Public Function Sucursal_Apoyo_Insert(pConexion As String, pDatos As TRegSucursal_Apoyo) As String Implements IWCFExpress.Sucursal_Apoyo_Insert
        Return New TExpress().Sucursal_Apoyo_Insert(pConexion, pDatos)
    End Function

    Public Function Sucursal_Apoyo_Update(pConexion As String, pDatos As TRegSucursal_Apoyo) As String Implements IWCFExpress.Sucursal_Apoyo_Update
        Return New TExpress().Sucursal_Apoyo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key order is company, zone, branch, all Integer. A call written with the Exp_Sucursal_x_Zona
    ''' order in mind would compile but address the wrong row.
    ''' </summary>
    Public Function Sucursal_Apoyo_Delete(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSuc_id As Integer) As String Implements IWCFExpress.Sucursal_Apoyo_Delete
        Return New TExpress().Sucursal_Apoyo_Delete(pConexion, pEmp_id, pZona_id, pSuc_id)
    End Function

    Public Function Sucursal_Apoyo_ListKey(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSuc_id As Integer) As TRegSucursal_Apoyo Implements IWCFExpress.Sucursal_Apoyo_ListKey
        Return New TExpress().Sucursal_Apoyo_ListKey(pConexion, pEmp_id, pZona_id, pSuc_id)
    End Function

    Public Function Sucursal_Apoyo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Sucursal_Apoyo_List
        Return New TExpress().Sucursal_Apoyo_List(pConexion, pParam)
    End Function

#End Region

#Region "Subzona_Entrega"

    ''' <summary>
    ''' Subzone records use TRegSubzona_Entrega for insert and update.
    ''' </summary>
    Public Function Subzona_Entrega_Insert(pConexion As String, pDatos As TRegSubzona_Entrega) As String Implements IWCFExpress.Subzona_Entrega_Insert
        Return New TExpress().Subzona_Entrega_Insert(pConexion, pDatos)
    End Function

    Public Function Subzona_Entrega_Update(pConexion As String, pDatos As TRegSubzona_Entrega) As String Implements IWCFExpress.Subzona_Entrega_Update
        Return New TExpress().Subzona_Entrega_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A subzone is keyed by company, parent zone and subzone id, forwarded in that order.
    ''' </summary>
    Public Function Subzona_Entrega_Delete(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSubzona_id As Integer) As String Implements IWCFExpress.Subzona_Entrega_Delete
        Return New TExpress().Subzona_Entrega_Delete(pConexion, pEmp_id, pZona_id, pSubzona_id)
    End Function

    Public Function Subzona_Entrega_ListKey(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSubzona_id As Integer) As TRegSubzona_Entrega Implements IWCFExpress.Subzona_Entrega_ListKey
        Return New TExpress().Subzona_Entrega_ListKey(pConexion, pEmp_id, pZona_id, pSubzona_id)
    End Function

    Public Function Subzona_Entrega_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Subzona_Entrega_List
        Return New TExpress().Subzona_Entrega_List(pConexion, pParam)
    End Function

#End Region

#Region "Ubicación"

    ''' <summary>
    ''' Locations offer list, insert, delete and key lookup, but no update operation.
    ''' </summary>
    Public Function Ubicacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Ubicacion_List
        Return New TExpress().Ubicacion_List(pConexion, pParam)
    End Function

    Public Function Ubicacion_Insert(pConexion As String, pDatos As TRegUbicacion) As String Implements IWCFExpress.Ubicacion_Insert
        Return New TExpress().Ubicacion_Insert(pConexion, pDatos)
    End Function

    Public Function Ubicacion_Delete(pConexion As String, pEmp_ID As Integer, pUbicacion_ID As Integer) As String Implements IWCFExpress.Ubicacion_Delete
        Return New TExpress().Ubicacion_Delete(pConexion, pEmp_ID, pUbicacion_ID)
    End Function

    ''' <summary>
    ''' The contract takes the location id as an Integer, but TExpress receives its text form
    ''' through CStr, so 42 is forwarded as "42". Ubicacion_Delete above passes the same id as an
    ''' Integer.
    ''' </summary>
    Public Function Ubicacion_ListKey(pConexion As String, pEmp_ID As Integer, pUbicacion_ID As Integer) As TRegUbicacion Implements IWCFExpress.Ubicacion_ListKey
        Return New TExpress().Ubicacion_ListKey(pConexion, pEmp_ID, CStr(pUbicacion_ID))
    End Function

#End Region

#Region "Zona_Entrega"

    ''' <summary>
    ''' Delivery zones are keyed by company and zone only, unlike Exp_Zona, which also needs a
    ''' call-center id.
    ''' </summary>
    Public Function Zona_Entrega_Insert(pConexion As String, pDatos As TRegZona_Entrega) As String Implements IWCFExpress.Zona_Entrega_Insert
        Return New TExpress().Zona_Entrega_Insert(pConexion, pDatos)
    End Function

    Public Function Zona_Entrega_Update(pConexion As String, pDatos As TRegZona_Entrega) As String Implements IWCFExpress.Zona_Entrega_Update
        Return New TExpress().Zona_Entrega_Update(pConexion, pDatos)
    End Function

    Public Function Zona_Entrega_Delete(pConexion As String, pEmp_id As Integer, pZona_id As Integer) As String Implements IWCFExpress.Zona_Entrega_Delete
        Return New TExpress().Zona_Entrega_Delete(pConexion, pEmp_id, pZona_id)
    End Function

    Public Function Zona_Entrega_ListKey(pConexion As String, pEmp_id As Integer, pZona_id As Integer) As TRegZona_Entrega Implements IWCFExpress.Zona_Entrega_ListKey
        Return New TExpress().Zona_Entrega_ListKey(pConexion, pEmp_id, pZona_id)
    End Function

    ''' <summary>
    ''' The ParamFilter is forwarded whole, and the DataSet returned is the one TExpress builds.
    ''' </summary>
    Public Function Zona_Entrega_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFExpress.Zona_Entrega_List
        Return New TExpress().Zona_Entrega_List(pConexion, pParam)
    End Function


#End Region

End Class
