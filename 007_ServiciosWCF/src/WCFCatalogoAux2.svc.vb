' Exposes catalogue maintenance as a WCF service. Every operation creates a fresh TCatalogo
' business object, or a TFacturacion for the CEDI bonus group, passes it the caller's arguments
' unchanged and returns its result as is. The class holds no fields, so no state survives between
' calls and concurrent requests share nothing at this level. Each call carries its own connection
' string, so the client picks the database per request. Writes return a String from the business
' layer, keyed reads return one TReg record, and listings return either a DataSet or a typed
' List(Of …). Nothing here validates input, enforces a call order or catches exceptions, so
' sequencing rules such as saving a header before its detail rest with the client and the business
' objects.
Imports System.ServiceModel.Activation
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required mode lets the service be activated only when the host enables ASP.NET compatibility
''' through aspNetCompatibilityEnabled in serviceHostingEnvironment; hosted without it, WCF refuses
''' to open the service. With it on, each request runs through the ASP.NET pipeline, and
''' HttpContext.Current is available to the business layer for the length of the call.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCatalogoAux2
    Implements IWCFCatalogoAux2

    ''' <summary>
    ''' The body is empty, so a call returns at once without touching any database or business
    ''' object, and it needs no connection string.
    ''' </summary>
    Public Sub DoWork() Implements IWCFCatalogoAux2.DoWork

    End Sub

    ''' <summary>
    ''' This is the one signature in the class that spells out the WELVAVEX.AccesoTablas namespace.
    ''' The Imports above make the short TRegLicencia name resolve to the same type, so both
    ''' spellings are interchangeable. The TCatalogo built here lives only for this call.
    ''' </summary>
    Public Function Licencia_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegLicencia) As String Implements IWCFCatalogoAux2.Licencia_Update
        Return New TCatalogo().Licencia_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The licence is looked up by its String key alone, with no company id, unlike most keyed
    ''' reads in this class. Whatever TCatalogo returns for an unknown key, including Nothing, goes
    ''' back to the client unchanged.
    ''' </summary>
    Public Function Licencia_ListKey(pConexion As String, pLicencia As String) As TRegLicencia Implements IWCFCatalogoAux2.Licencia_ListKey
        Return New TCatalogo().Licencia_ListKey(pConexion, pLicencia)
    End Function

    ''' <summary>
    ''' The listing returns a DataSet, which WCF serialises together with its schema, so the client
    ''' gets tables and column definitions rather than typed records. The ParamFilter passes through
    ''' untouched, so all filtering rules live in TCatalogo.
    ''' </summary>
    Public Function Licencia_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Licencia_List
        Return New TCatalogo().Licencia_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Insert and update both take a whole TRegMonederoPlan, and nothing here tells a new plan from
    ''' an existing one. Choosing between the two operations is therefore the client's decision.
    ''' </summary>
    Public Function Monedero_Insert(pConexion As String, pDatos As TRegMonederoPlan) As String Implements IWCFCatalogoAux2.Monedero_Insert
        Return New TCatalogo().Monedero_Insert(pConexion, pDatos)
    End Function

    Public Function Monedero_Update(pConexion As String, pDatos As TRegMonederoPlan) As String Implements IWCFCatalogoAux2.Monedero_Update
        Return New TCatalogo().Monedero_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' A plan is identified by the pair pEmp_id and pMonedero_id, the same composite key
    ''' Monedero_ListKey takes. A plan read with ListKey can be removed by passing those two values
    ''' back.
    ''' </summary>
    Public Function Monedero_Delete(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer) As String Implements IWCFCatalogoAux2.Monedero_Delete
        Return New TCatalogo().Monedero_Delete(pConexion, pEmp_id, pMonedero_id)
    End Function

    Public Function Monedero_ListKey(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer) As TRegMonederoPlan Implements IWCFCatalogoAux2.Monedero_ListKey
        Return New TCatalogo().Monedero_ListKey(pConexion, pEmp_id, pMonedero_id)
    End Function

    ''' <summary>
    ''' The service name puts Tarjeta first, but the call goes to
    ''' TCatalogo.Monedero_Tarjeta_ListKey, so search the business layer under the Monedero_Tarjeta
    ''' prefix. The card key is a String and is forwarded exactly as given, so leading zeros or
    ''' spaces reach TCatalogo intact.
    ''' </summary>
    Public Function Tarjeta_Monedero_ListKey(pConexion As String, pEmp_id As Integer, pTarjeta_Id As String) As TRegMonederoTarjeta Implements IWCFCatalogoAux2.Tarjeta_Monedero_ListKey
        Return New TCatalogo().Monedero_Tarjeta_ListKey(pConexion, pEmp_id, pTarjeta_Id)
    End Function

    ''' <summary>
    ''' The same name swap as the card lookup above applies here. The only result is the Boolean
    ''' TCatalogo computes from company and identification, so no card record comes back to the
    ''' caller.
    ''' </summary>
    Public Function Tarjeta_Monedero_ExisteIdentificacion(pConexion As String, pEmp_Id As Integer, pIdentificacion As String) As Boolean Implements IWCFCatalogoAux2.Tarjeta_Monedero_ExisteIdentificacion
        Return New TCatalogo().Monedero_Tarjeta_ExisteIdentificacion(pConexion, pEmp_Id, pIdentificacion)
    End Function

    ''' <summary>
    ''' pTarjetaId and pIdentificacion are both Strings and are passed by position, so swapping them
    ''' would still compile. Keep the order company, card, identification when editing either side.
    ''' </summary>
    Public Function Monedero_Tarjeta_ValidaIdentificacionOtraTarjeta(pConexion As String, pEmp_Id As Integer, pTarjetaId As String, pIdentificacion As String) As Boolean Implements IWCFCatalogoAux2.Monedero_Tarjeta_ValidaIdentificacionOtraTarjeta
        Return New TCatalogo().Monedero_Tarjeta_ValidaIdentificacionOtraTarjeta(pConexion, pEmp_Id, pTarjetaId, pIdentificacion)
    End Function

    ''' <summary>
    ''' Card insert and update take the same TRegMonederoTarjeta record and differ only in which
    ''' TCatalogo method receives it.
    ''' </summary>
    Public Function Monedero_Tarjeta_Insert(pConexion As String, pDatos As TRegMonederoTarjeta) As String Implements IWCFCatalogoAux2.Monedero_Tarjeta_Insert
        Return New TCatalogo().Monedero_Tarjeta_Insert(pConexion, pDatos)
    End Function

    Public Function Monedero_Tarjeta_Update(pConexion As String, pDatos As TRegMonederoTarjeta) As String Implements IWCFCatalogoAux2.Monedero_Tarjeta_Update
        Return New TCatalogo().Monedero_Tarjeta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Despite the _List name, this returns typed TRegMonederoPlan objects from
    ''' TCatalogo.Monedero_Lista, which WCF sends as a serialised array of records. It does not
    ''' follow the DataSet pattern that Licencia_List uses.
    ''' </summary>
    Public Function Monedero_List(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan) Implements IWCFCatalogoAux2.Monedero_List
        Return New TCatalogo().Monedero_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This maps to TCatalogo.Monedero_List_Solo_POS, whose name has an extra underscore. It shares
    ''' Monedero_List's ParamFilter input and typed result, so any difference in which plans come
    ''' back is decided inside the business method.
    ''' </summary>
    Public Function Monedero_List_SoloPOS(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan) Implements IWCFCatalogoAux2.Monedero_List_SoloPOS
        Return New TCatalogo().Monedero_List_Solo_POS(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Branches are read back as a DataSet, and the saving operation below accepts a DataSet. A
    ''' client can edit the returned tables and send them back, but this layer does not compare the
    ''' two shapes.
    ''' </summary>
    Public Function Monedero_Obtener_Sucursales(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Monedero_Obtener_Sucursales
        Return New TCatalogo().Monedero_Obtener_Sucursales(pConexion, pParam)
    End Function
    ''' <summary>
    ''' No company or plan id travels beside pData, unlike the article and category savers below.
    ''' Any such key can reach TCatalogo only inside the DataSet itself.
    ''' </summary>
    Public Function Monedero_Salvar_Sucursales(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux2.Monedero_Salvar_Sucursales
        Return New TCatalogo().Monedero_Salvar_Sucursales(pConexion, pData)
    End Function
    ''' <summary>
    ''' A single pPorcentaje goes with the whole article DataSet in one call. It is forwarded as a
    ''' Double without rounding, so 12.5 reaches TCatalogo as 12.5.
    ''' </summary>
    Public Function Monedero_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pPorcentaje As Double, pArticulos As DataSet) As String Implements IWCFCatalogoAux2.Monedero_Salvar_Articulos
        Return New TCatalogo().Monedero_Salvar_Articulos(pConexion, pEmp_Id, pMonedero_Id, pPorcentaje, pArticulos)
    End Function
    ''' <summary>
    ''' This uses the same company and plan pair as the article saver, passed explicitly, but takes
    ''' no percentage argument.
    ''' </summary>
    Public Function Monedero_Salvar_Categorias(pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pCategorias As DataSet) As String Implements IWCFCatalogoAux2.Monedero_Salvar_Categorias
        Return New TCatalogo().Monedero_Salvar_Categorias(pConexion, pEmp_Id, pMonedero_Id, pCategorias)
    End Function

    ''' <summary>
    ''' The associated articles, and the categories read below, are selected by ParamFilter rather
    ''' than the explicit id pair the savers take. Which plan's rows come back depends entirely on
    ''' what the client puts in pParam.
    ''' </summary>
    Public Function Monedero_ConsultaArticulosAsociados(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Monedero_ConsultaArticulosAsociados
        Return New TCatalogo().Monedero_ConsultaArticulosAsociados(pConexion, pParam)
    End Function

    Public Function Monedero_DevuelveCategoriasAsociadas(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Monedero_DevuelveCategoriasAsociadas
        Return New TCatalogo().Monedero_DevuelveCategoriasAsociadas(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Besides the connection, the only input is pDatos, with no plan, company or percentage
    ''' argument. This differs from Monedero_Salvar_Articulos, which receives one percentage for the
    ''' whole set.
    ''' </summary>
    Public Function Monedero_ActualizarPorcentajes(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Monedero_ActualizarPorcentajes
        Return New TCatalogo().Monedero_ActualizarPorcentajes(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' One article is removed from a plan by a three-part key: company, plan, and the article id as
    ''' a String.
    ''' </summary>
    Public Function Monedero_DeleteArticulo(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer, pArticuloId As String) As String Implements IWCFCatalogoAux2.Monedero_DeleteArticulo
        Return New TCatalogo().Monedero_DeleteArticulo(pConexion, pEmp_id, pMonedero_id, pArticuloId)
    End Function

    ''' <summary>
    ''' Cards are listed per company as a DataSet. The _Plan variant below takes pMonedero_Id as a
    ''' further argument and calls a separate TCatalogo method.
    ''' </summary>
    Public Function Monedero_ListaTarjetas(pConexion As String, pEmp_id As Integer) As DataSet Implements IWCFCatalogoAux2.Monedero_ListaTarjetas
        Return New TCatalogo().Monedero_ListaTarjetas(pConexion, pEmp_id)
    End Function

    Public Function Monedero_ListaTarjetas_Plan(pConexion As String, pEmp_id As Integer, pMonedero_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Monedero_ListaTarjetas_Plan
        Return New TCatalogo().Monedero_ListaTarjetas_Plan(pConexion, pEmp_id, pMonedero_Id)
    End Function

    ''' <summary>
    ''' Resets come in a company-wide form and a per-plan form that adds pMonedero_ID. Both return a
    ''' String and take no record, so their entire effect is worked out by TCatalogo from these ids.
    ''' </summary>
    Public Function Monedero_ReiniciarTarjetas(pConexion As String, pEmp_id As Integer) As String Implements IWCFCatalogoAux2.Monedero_ReiniciarTarjetas
        Return New TCatalogo().Monedero_ReiniciarTarjetas(pConexion, pEmp_id)
    End Function

    Public Function Monedero_ReiniciarTarjetas_Plan(pConexion As String, pEmp_id As Integer, pMonedero_ID As Integer) As String Implements IWCFCatalogoAux2.Monedero_ReiniciarTarjetas_Plan
        Return New TCatalogo().Monedero_ReiniciarTarjetas_Plan(pConexion, pEmp_id, pMonedero_ID)
    End Function
    ''' <summary>
    ''' Active-card records have their own id, pMonederoAct_id, which is distinct from a plan's
    ''' pMonedero_id. The delete and lookup below pair it with the company id.
    ''' </summary>
    Public Function MonederoTarjetasActivas_Insert(pConexion As String, pDatos As TRegMonederoTarjetaActiva) As String Implements IWCFCatalogoAux2.MonederoTarjetasActivas_Insert
        Return New TCatalogo().MonederoTarjetasActivas_Insert(pConexion, pDatos)
    End Function

    Public Function MonederoTarjetasActivas_Update(pConexion As String, pDatos As TRegMonederoTarjetaActiva) As String Implements IWCFCatalogoAux2.MonederoTarjetasActivas_Update
        Return New TCatalogo().MonederoTarjetasActivas_Update(pConexion, pDatos)
    End Function

    Public Function MonederoTarjetasActivas_Delete(pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As String Implements IWCFCatalogoAux2.MonederoTarjetasActivas_Delete
        Return New TCatalogo().MonederoTarjetasActivas_Delete(pConexion, pEmp_id, pMonederoAct_id)
    End Function

    Public Function MonederoTarjetasActivas_ListKey(pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As TRegMonederoTarjetaActiva Implements IWCFCatalogoAux2.MonederoTarjetasActivas_ListKey
        Return New TCatalogo().MonederoTarjetasActivas_ListKey(pConexion, pEmp_id, pMonederoAct_id)
    End Function
    ''' <summary>
    ''' This listing and MonederoTarjetas_List below have the same ParamFilter signature and DataSet
    ''' result but call different TCatalogo methods. The operation the client picks, not the filter,
    ''' decides which listing runs.
    ''' </summary>
    Public Function MonederoTarjetasActivas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.MonederoTarjetasActivas_List
        Return New TCatalogo().MonederoTarjetasActivas_List(pConexion, pParam)
    End Function
    Public Function MonederoTarjetas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.MonederoTarjetas_List
        Return New TCatalogo().MonederoTarjetas_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This is the only Dum14 write that takes two inputs: the TRegDum14 record and a DataSet,
    ''' forwarded in that order. Dum14_Update takes the record alone, so the DataSet reaches
    ''' TCatalogo only on insert.
    ''' </summary>
    Public Function Dum14_Insert(pConexion As String, pReg As TRegDum14, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Dum14_Insert
        Return New TCatalogo().Dum14_Insert(pConexion, pReg, pDatos)
    End Function

    Public Function Dum14_Update(pConexion As String, pDatos As TRegDum14) As String Implements IWCFCatalogoAux2.Dum14_Update
        Return New TCatalogo().Dum14_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The composite key is company, article id and Dum id, with the two Strings side by side.
    ''' Swapping pArticulo_Id and pDum_Id would compile silently, so keep the same order as
    ''' Dum14_ListKey.
    ''' </summary>
    Public Function Dum14_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDum_Id As String) As String Implements IWCFCatalogoAux2.Dum14_Delete
        Return New TCatalogo().Dum14_Delete(pConexion, pEmp_Id, pArticulo_Id, pDum_Id)
    End Function

    ''' <summary>
    ''' One Dum14 record is read by the same three-part key that Dum14_Delete uses.
    ''' </summary>
    Public Function Dum14_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDum_Id As String) As TRegDum14 Implements IWCFCatalogoAux2.Dum14_ListKey
        Return New TCatalogo().Dum14_ListKey(pConexion, pEmp_Id, pArticulo_Id, pDum_Id)
    End Function

    ''' <summary>
    ''' Unlike Dum14_ListKey, this lookup leaves out the article id and passes only company and Dum
    ''' id.
    ''' </summary>
    Public Function Dum14_Consultar(pConexion As String, pEmp_Id As Integer, pDum_Id As String) As TRegDum14 Implements IWCFCatalogoAux2.Dum14_Consultar
        Return New TCatalogo().Dum14_Consultar(pConexion, pEmp_Id, pDum_Id)
    End Function

    ''' <summary>
    ''' Returns a typed list from TCatalogo.Dum14_Lista.
    ''' </summary>
    Public Function Dum14_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDum14) Implements IWCFCatalogoAux2.Dum14_List
        Return New TCatalogo().Dum14_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The code check returns a String rather than a Boolean. The client has to interpret the text
    ''' TCatalogo produces, because nothing here converts it.
    ''' </summary>
    Public Function Dum14_Verificar_Codigo(pConexion As String, pEmp_Id As Integer, pDum_Id As String) As String Implements IWCFCatalogoAux2.Dum14_Verificar_Codigo
        Return New TCatalogo().Dum14_Verificar_Codigo(pConexion, pEmp_Id, pDum_Id)
    End Function
    ''' <summary>
    ''' Task definitions are keyed by company, branch and task id, as the delete and lookup show.
    ''' Insert and update take the full TRegTareaDefinicion instead.
    ''' </summary>
    Public Function TareaDefinicion_Insert(pConexion As String, pDatos As TRegTareaDefinicion) As String Implements IWCFCatalogoAux2.TareaDefinicion_Insert
        Return New TCatalogo().TareaDefinicion_Insert(pConexion, pDatos)
    End Function

    Public Function TareaDefinicion_Update(pConexion As String, pDatos As TRegTareaDefinicion) As String Implements IWCFCatalogoAux2.TareaDefinicion_Update
        Return New TCatalogo().TareaDefinicion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' All three key parts are Integers, so passing pTarea_id where pSuc_id belongs compiles and
    ''' reaches TCatalogo unnoticed. The order is company, branch, task.
    ''' </summary>
    Public Function TareaDefinicion_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarea_id As Integer) As String Implements IWCFCatalogoAux2.TareaDefinicion_Delete
        Return New TCatalogo().TareaDefinicion_Delete(pConexion, pEmp_id, pSuc_id, pTarea_id)
    End Function

    Public Function TareaDefinicion_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarea_id As Integer) As TRegTareaDefinicion Implements IWCFCatalogoAux2.TareaDefinicion_ListKey
        Return New TCatalogo().TareaDefinicion_ListKey(pConexion, pEmp_id, pSuc_id, pTarea_id)
    End Function

    Public Function TareaDefinicion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.TareaDefinicion_List
        Return New TCatalogo().TareaDefinicion_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Article bonuses go to TCatalogo with TRegArticuloBonificacion. The BonificacionCEDI group
    ''' further down uses TFacturacion and TRegBonificacion, so the two groups are not
    ''' interchangeable.
    ''' </summary>
    Public Function Bonificacion_Insert(pConexion As String, pDatos As TRegArticuloBonificacion) As String Implements IWCFCatalogoAux2.Bonificacion_Insert
        Return New TCatalogo().Bonificacion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' This is a bulk save for one article and supplier. The DataSet is forwarded beside the
    ''' company, supplier and article ids in the order company, supplier, article, data.
    ''' </summary>
    Public Function Bonificacion_GuardarBonificaciones(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Bonificacion_GuardarBonificaciones
        Return New TCatalogo().Bonificacion_GuardarBonificaciones(pConexion, pEmp_Id, pProv_Id, pArticulo_Id, pDatos)
    End Function

    Public Function Bonificacion_Update(pConexion As String, pDatos As TRegArticuloBonificacion) As String Implements IWCFCatalogoAux2.Bonificacion_Update
        Return New TCatalogo().Bonificacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The key is company, article, supplier and pCantidad as an Integer, so the quantity is part
    ''' of the key passed for deletion and lookup.
    ''' </summary>
    Public Function Bonificacion_Delete(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Integer, pCantidad As Integer) As String Implements IWCFCatalogoAux2.Bonificacion_Delete
        Return New TCatalogo().Bonificacion_Delete(pConexion, pemp_id, pArticulo_id, pProv_Id, pCantidad)
    End Function

    Public Function Bonificacion_ListKey(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Integer, pCantidad As Integer) As TRegArticuloBonificacion Implements IWCFCatalogoAux2.Bonificacion_ListKey
        Return New TCatalogo().Bonificacion_ListKey(pConexion, pemp_id, pArticulo_id, pProv_Id, pCantidad)
    End Function

    Public Function Bonificacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloBonificacion) Implements IWCFCatalogoAux2.Bonificacion_List
        Return New TCatalogo().Bonificacion_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Here pProv_Id is a Long and pCantidad a Double, whereas the delete and lookup use Integer
    ''' for both. A fractional quantity such as 2.5 passes through unchanged here, but the
    ''' Integer-keyed methods can't receive one.
    ''' </summary>
    Public Function Bonificacion_ObtieneSiguiente(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Long, pCantidad As Double) As TRegArticuloBonificacion Implements IWCFCatalogoAux2.Bonificacion_ObtieneSiguiente
        Return New TCatalogo().Bonificacion_ObtieneSiguiente(pConexion, pemp_id, pArticulo_id, pProv_Id, pCantidad)
    End Function

    ''' <summary>
    ''' Questions are keyed by company and pPregunta_id, while insert and update carry the whole
    ''' TRegPreguntas.
    ''' </summary>
    Public Function Preguntas_Insert(pConexion As String, pDatos As TRegPreguntas) As String Implements IWCFCatalogoAux2.Preguntas_Insert
        Return New TCatalogo().Preguntas_Insert(pConexion, pDatos)
    End Function

    Public Function Preguntas_Update(pConexion As String, pDatos As TRegPreguntas) As String Implements IWCFCatalogoAux2.Preguntas_Update
        Return New TCatalogo().Preguntas_Update(pConexion, pDatos)
    End Function

    Public Function Preguntas_Delete(pConexion As String, pEmp_id As Integer, pPregunta_id As Integer) As String Implements IWCFCatalogoAux2.Preguntas_Delete
        Return New TCatalogo().Preguntas_Delete(pConexion, pEmp_id, pPregunta_id)
    End Function

    Public Function Preguntas_ListKey(pConexion As String, pEmp_id As Integer, pPregunta_id As Integer) As TRegPreguntas Implements IWCFCatalogoAux2.Preguntas_ListKey
        Return New TCatalogo().Preguntas_ListKey(pConexion, pEmp_id, pPregunta_id)
    End Function
    ''' <summary>
    ''' The point-of-sale question list is chosen by explicit company and branch ids rather than a
    ''' ParamFilter, and comes back as a DataSet.
    ''' </summary>
    Public Function Preguntas_PV_List(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Preguntas_PV_List
        Return New TCatalogo().Preguntas_PV_List(pConexion, pEmp_id, pSuc_Id)
    End Function
    ''' <summary>
    ''' Preguntas_List and Preguntas_Lista take the same ParamFilter but return a DataSet and a
    ''' typed list respectively. Each calls the TCatalogo method of the same name.
    ''' </summary>
    Public Function Preguntas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Preguntas_List
        Return New TCatalogo().Preguntas_List(pConexion, pParam)
    End Function
    Public Function Preguntas_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegPreguntas) Implements IWCFCatalogoAux2.Preguntas_Lista
        Return New TCatalogo().Preguntas_Lista(pConexion, pParam)
    End Function
    Public Function Preguntas_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Preguntas_Obtener_Localizacion
        Return New TCatalogo().Preguntas_Obtener_Localizacion(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The plural service name maps to the singular TCatalogo.Preguntas_Salvar_Localizacion. As
    ''' with the Monedero branch saver, no key argument goes with the DataSet.
    ''' </summary>
    Public Function Preguntas_Salvar_Localizaciones(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux2.Preguntas_Salvar_Localizaciones
        Return New TCatalogo().Preguntas_Salvar_Localizacion(pConexion, pData)
    End Function

    ''' <summary>
    ''' Future-price header insert and update take the whole TRegArticuloPrecioFuturoEncabezado.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Insert(pConexion As String, pDatos As TRegArticuloPrecioFuturoEncabezado) As String Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_Insert
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_Insert(pConexion, pDatos)
    End Function
    Public Function Articulo_Precio_Futuro_Encabezado_Update(pConexion As String, pDatos As TRegArticuloPrecioFuturoEncabezado) As String Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_Update
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Deleting needs company, branch and pPF_Id, but the ListKey below needs only company and
    ''' pPF_Id. A header can be read without its branch, while deleting it needs the branch as well.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPF_Id As Integer) As String Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_Delete
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_Delete(pConexion, pEmp_Id, pSuc_Id, pPF_Id)
    End Function
    Public Function Articulo_Precio_Futuro_Encabezado_ListKey(pConexion As String, pEmp_Id As Integer, pPF_Id As Integer) As TRegArticuloPrecioFuturoEncabezado Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_ListKey
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_ListKey(pConexion, pEmp_Id, pPF_Id)
    End Function
    ''' <summary>
    ''' The DataSet and typed-list forms of the header listing share one filter type, and each is
    ''' backed by the TCatalogo method of its own name.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_List
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_List(pConexion, pParam)
    End Function
    Public Function Articulo_Precio_Futuro_Encabezado_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloPrecioFuturoEncabezado) Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Encabezado_Lista
        Return New TCatalogo().Articulo_Precio_Futuro_Encabezado_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Future-price rows are selected by branch id only, with no company argument, and come back as
    ''' typed TRegArticuloPrecioFuturoSucursal records.
    ''' </summary>
    Public Function Articulo_Precio_Futuro_Sucursal_X_Sucursal(pConexion As String, pSucursalId As Integer) As List(Of TRegArticuloPrecioFuturoSucursal) Implements IWCFCatalogoAux2.Articulo_Precio_Futuro_Sucursal_X_Sucursal
        Return New TCatalogo().Articulo_Precio_Futuro_Sucursal_X_Sucursal(pConexion, pSucursalId)
    End Function

    ''' <summary>
    ''' Company min/max bands are keyed by company plus pPV_Min and pPV_Max as Doubles. The client
    ''' should resend exactly the values it read, because a recomputed Double can differ: 0.1 + 0.2
    ''' is not equal to 0.3.
    ''' </summary>
    Public Function Empresa_Min_Max_Insert(pConexion As String, pDatos As TRegEmpresaMinMax) As String Implements IWCFCatalogoAux2.Empresa_Min_Max_Insert
        Return New TCatalogo().Empresa_Min_Max_Insert(pConexion, pDatos)
    End Function
    Public Function Empresa_Min_Max_Update(pConexion As String, pDatos As TRegEmpresaMinMax) As String Implements IWCFCatalogoAux2.Empresa_Min_Max_Update
        Return New TCatalogo().Empresa_Min_Max_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Delete adds a pRango_Dias Boolean that Empresa_Min_Max_ListKey does not take, so deleting a
    ''' band needs one more argument than looking it up.
    ''' </summary>
    Public Function Empresa_Min_Max_Delete(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double, pRango_Dias As Boolean) As String Implements IWCFCatalogoAux2.Empresa_Min_Max_Delete
        Return New TCatalogo().Empresa_Min_Max_Delete(pConexion, pEmp_Id, pPV_Min, pPV_Max, pRango_Dias)
    End Function
    Public Function Empresa_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegEmpresaMinMax Implements IWCFCatalogoAux2.Empresa_Min_Max_ListKey
        Return New TCatalogo().Empresa_Min_Max_ListKey(pConexion, pEmp_Id, pPV_Min, pPV_Max)
    End Function
    Public Function Empresa_Min_Max_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEmpresaMinMax) Implements IWCFCatalogoAux2.Empresa_Min_Max_List
        Return New TCatalogo().Empresa_Min_Max_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This is a bulk save of one company's bands from a DataSet, with the company id passed
    ''' explicitly.
    ''' </summary>
    Public Function Empresa_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Empresa_Min_Max_Salvar
        Return New TCatalogo().Empresa_Min_Max_Salvar(pConexion, pEmp_Id, pDatos)
    End Function

    ''' <summary>
    ''' Branch min/max works like the company version, with pSuc_Id added to the key.
    ''' </summary>
    Public Function Sucursal_Min_Max_Insert(pConexion As String, pDatos As TRegSucursalMinMax) As String Implements IWCFCatalogoAux2.Sucursal_Min_Max_Insert
        Return New TCatalogo().Sucursal_Min_Max_Insert(pConexion, pDatos)
    End Function
    Public Function Sucursal_Min_Max_Update(pConexion As String, pDatos As TRegSucursalMinMax) As String Implements IWCFCatalogoAux2.Sucursal_Min_Max_Update
        Return New TCatalogo().Sucursal_Min_Max_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Unlike Empresa_Min_Max_Delete, this delete takes the whole TRegSucursalMinMax record instead
    ''' of key values, the same kind of object an update sends.
    ''' </summary>
    Public Function Sucursal_Min_Max_Delete(pConexion As String, pDatos As TRegSucursalMinMax) As String Implements IWCFCatalogoAux2.Sucursal_Min_Max_Delete
        Return New TCatalogo().Sucursal_Min_Max_Delete(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The key order is company, branch, minimum, maximum. The two Doubles sit side by side, so
    ''' swapping minimum and maximum compiles without complaint.
    ''' </summary>
    Public Function Sucursal_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegSucursalMinMax Implements IWCFCatalogoAux2.Sucursal_Min_Max_ListKey
        Return New TCatalogo().Sucursal_Min_Max_ListKey(pConexion, pEmp_Id, pSuc_Id, pPV_Min, pPV_Max)
    End Function
    Public Function Sucursal_Min_Max_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalMinMax) Implements IWCFCatalogoAux2.Sucursal_Min_Max_List
        Return New TCatalogo().Sucursal_Min_Max_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' In the bulk branch save, company and branch ids travel as separate arguments beside the
    ''' DataSet.
    ''' </summary>
    Public Function Sucursal_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Sucursal_Min_Max_Salvar
        Return New TCatalogo().Sucursal_Min_Max_Salvar(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

    ''' <summary>
    ''' Sub-documents are keyed by company, document and sub-document ids, all Integers.
    ''' </summary>
    Public Function SubDocumento_Insert(pConexion As String, pDatos As TRegSubDocumento) As String Implements IWCFCatalogoAux2.SubDocumento_Insert
        Return New TCatalogo().SubDocumento_Insert(pConexion, pDatos)
    End Function

    Public Function SubDocumento_Update(pConexion As String, pDatos As TRegSubDocumento) As String Implements IWCFCatalogoAux2.SubDocumento_Update
        Return New TCatalogo().SubDocumento_Update(pConexion, pDatos)
    End Function

    Public Function SubDocumento_Delete(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As String Implements IWCFCatalogoAux2.SubDocumento_Delete
        Return New TCatalogo().SubDocumento_Delete(pConexion, pEmp_Id, pDoc_Id, pSubDoc_Id)
    End Function

    Public Function SubDocumento_ListKey(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As TRegSubDocumento Implements IWCFCatalogoAux2.SubDocumento_ListKey
        Return New TCatalogo().SubDocumento_ListKey(pConexion, pEmp_Id, pDoc_Id, pSubDoc_Id)
    End Function

    ''' <summary>
    ''' pSuc_Id_FE is a Boolean switch forwarded with the filter to TCatalogo.SubDocumento_Lista.
    ''' The DataSet-returning point-of-sale variant below takes the same switch, and its effect is
    ''' defined in the business layer.
    ''' </summary>
    Public Function SubDocumento_List(pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As List(Of TRegSubDocumento) Implements IWCFCatalogoAux2.SubDocumento_List
        Return New TCatalogo().SubDocumento_Lista(pConexion, pParam, pSuc_Id_FE)
    End Function
    Public Function SubDocumento_List_PV(pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As DataSet Implements IWCFCatalogoAux2.SubDocumento_List_PV
        Return New TCatalogo().SubDocumento_List_PV(pConexion, pParam, pSuc_Id_FE)
    End Function
    ''' <summary>
    ''' This read takes the same three-part key and return type as SubDocumento_ListKey but calls a
    ''' different TCatalogo method. The two reads are therefore not guaranteed to run the same
    ''' query.
    ''' </summary>
    Public Function SubDocumento_GetSubDocumento(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As TRegSubDocumento Implements IWCFCatalogoAux2.SubDocumento_GetSubDocumento
        Return New TCatalogo().SubDocumento_GetSubDocumento(pConexion, pEmp_Id, pDoc_Id, pSubDoc_Id)
    End Function

    ''' <summary>
    ''' The by-type listing is driven by the filter alone and returns a DataSet.
    ''' </summary>
    Public Function SubDocumento_List_X_Tipo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.SubDocumento_List_X_Tipo
        Return New TCatalogo().SubDocumento_List_X_Tipo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Neither consecutive-type list takes a filter or company id, so the connection string alone
    ''' selects the data. The _ListaSuc variant is a separate TCatalogo method with the same
    ''' signature.
    ''' </summary>
    Public Function SubDocumentoTipoConse_Lista(pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo) Implements IWCFCatalogoAux2.SubDocumentoTipoConse_Lista
        Return New TCatalogo().SubDocumentoTipoConse_Lista(pConexion)
    End Function
    Public Function SubDocumentoTipoConse_ListaSuc(pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo) Implements IWCFCatalogoAux2.SubDocumentoTipoConse_ListaSuc
        Return New TCatalogo().SubDocumentoTipoConse_ListaSuc(pConexion)
    End Function

    ''' <summary>
    ''' Incoterms are keyed by company and pIncoterm_Id, and their list comes back as a DataSet.
    ''' </summary>
    Public Function Incoterm_Insert(pConexion As String, pDatos As TRegIncoterm) As String Implements IWCFCatalogoAux2.Incoterm_Insert
        Return New TCatalogo().Incoterm_Insert(pConexion, pDatos)
    End Function
    Public Function Incoterm_Update(pConexion As String, pDatos As TRegIncoterm) As String Implements IWCFCatalogoAux2.Incoterm_Update
        Return New TCatalogo().Incoterm_Update(pConexion, pDatos)
    End Function
    Public Function Incoterm_Delete(pConexion As String, pEmp_Id As Integer, pIncoterm_Id As Integer) As String Implements IWCFCatalogoAux2.Incoterm_Delete
        Return New TCatalogo().Incoterm_Delete(pConexion, pEmp_Id, pIncoterm_Id)
    End Function
    Public Function Incoterm_ListKey(pConexion As String, pEmp_Id As Integer, pIncoterm_Id As Integer) As TRegIncoterm Implements IWCFCatalogoAux2.Incoterm_ListKey
        Return New TCatalogo().Incoterm_ListKey(pConexion, pEmp_Id, pIncoterm_Id)
    End Function
    Public Function Incoterm_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Incoterm_List
        Return New TCatalogo().Incoterm_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Transports use the same company-plus-id key, but their list comes back typed from
    ''' TCatalogo.Transporte_Lista.
    ''' </summary>
    Public Function Transporte_Insert(pConexion As String, pDatos As TRegTransporte) As String Implements IWCFCatalogoAux2.Transporte_Insert
        Return New TCatalogo().Transporte_Insert(pConexion, pDatos)
    End Function
    Public Function Transporte_Update(pConexion As String, pDatos As TRegTransporte) As String Implements IWCFCatalogoAux2.Transporte_Update
        Return New TCatalogo().Transporte_Update(pConexion, pDatos)
    End Function
    Public Function Transporte_Delete(pConexion As String, pEmp_Id As Integer, pTransporte_Id As Integer) As String Implements IWCFCatalogoAux2.Transporte_Delete
        Return New TCatalogo().Transporte_Delete(pConexion, pEmp_Id, pTransporte_Id)
    End Function
    Public Function Transporte_ListKey(pConexion As String, pEmp_Id As Integer, pTransporte_Id As Integer) As TRegTransporte Implements IWCFCatalogoAux2.Transporte_ListKey
        Return New TCatalogo().Transporte_ListKey(pConexion, pEmp_Id, pTransporte_Id)
    End Function
    Public Function Transporte_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTransporte) Implements IWCFCatalogoAux2.Transporte_List
        Return New TCatalogo().Transporte_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The TCatalogo method name starts in lower case, and Visual Basic resolves names without
    ''' regard to case, so this binds to the same member either way. Normal and overflow positions
    ''' are set by separate methods that take the same TRegArticuloXBodega.
    ''' </summary>
    Public Function Actualiza_Posicion_Normal_Articulo(pConexion As String, pAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Actualiza_Posicion_Normal_Articulo
        Return New TCatalogo().actualiza_Posicion_Normal_Articulo(pConexion, pAxB)
    End Function
    Public Function Actualiza_Posicion_Overflow_Articulo(pConexion As String, pAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Actualiza_Posicion_Overflow_Articulo
        Return New TCatalogo().actualiza_Posicion_Overflow_Articulo(pConexion, pAxB)
    End Function
    ''' <summary>
    ''' Normal and overflow position listings are separate operations with identical ParamFilter
    ''' signatures.
    ''' </summary>
    Public Function List_Posicion_Articulo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.List_Posicion_Articulo
        Return New TCatalogo().List_Posicion_Articulo(pConexion, pParam)
    End Function
    Public Function List_Posicion_Articulo_OverFlow(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.List_Posicion_Articulo_OverFlow
        Return New TCatalogo().List_Posicion_Articulo_OverFlow(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The assignment request is a raw XML string that this layer neither parses nor checks. Its
    ''' structure is whatever TCatalogo.Asigna_Posicion_Articulo reads, so a malformed document can
    ''' fail only inside that call.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo(pConexion As String, pXML As String) As String Implements IWCFCatalogoAux2.Asigna_Posicion_Articulo
        Return New TCatalogo().Asigna_Posicion_Articulo(pConexion, pXML)
    End Function
    Public Function Busca_Posicion_Articulo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Busca_Posicion_Articulo
        Return New TCatalogo().Busca_Posicion_Articulo(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Removing an assigned or overflow position is driven by a ParamFilter rather than a record,
    ''' and both removals return a String.
    ''' </summary>
    Public Function AXB_Quitar_Posicion_Articulo_Asignado(pConexion As String, pParam As ParamFilter) As String Implements IWCFCatalogoAux2.AXB_Quitar_Posicion_Articulo_Asignado
        Return New TCatalogo().AXB_Quitar_Posicion_Articulo_Asignado(pConexion, pParam)
    End Function
    Public Function AXB_Quitar_Posicion_Articulo_Overflow(pConexion As String, pParam As ParamFilter) As String Implements IWCFCatalogoAux2.AXB_Quitar_Posicion_Articulo_Overflow
        Return New TCatalogo().AXB_Quitar_Posicion_Articulo_Overflow(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This takes the same raw XML input as Asigna_Posicion_Articulo but returns a Double computed
    ''' by TCatalogo. No rounding is applied here.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo_Cantidad(pConexion As String, pXML As String) As Double Implements IWCFCatalogoAux2.Asigna_Posicion_Articulo_Cantidad
        Return New TCatalogo().Asigna_Posicion_Articulo_Cantidad(pConexion, pXML)
    End Function
    Public Function AXB_Consulta_Articulo_Ubicar_Bodega(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.AXB_Consulta_Articulo_Ubicar_Bodega
        Return New TCatalogo().AXB_Consulta_Articulo_Ubicar_Bodega(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Positions form three levels, X, Y and Z. Each deeper level's key extends the one above it:
    ''' company, branch, warehouse, X, then Y, then Z, as the Delete and ListKey signatures show.
    ''' </summary>
    Public Function Posicion_X_Insert(pConexion As String, pDatos As TRegInvPosicionX) As String Implements IWCFCatalogoAux2.Posicion_X_Insert
        Return New TCatalogo().Posicion_X_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Updating an X position also carries a TRegArticuloXBodega as a second object. Insert takes
    ''' none, so at this level only update and delete pass article-in-warehouse data to TCatalogo.
    ''' </summary>
    Public Function Posicion_X_Update(pConexion As String, pDatos As TRegInvPosicionX, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_X_Update
        Return New TCatalogo().Posicion_X_Update(pConexion, pDatos, pDatosAxB)
    End Function
    ''' <summary>
    ''' Four Integer key parts come before pDatosAxB, and a swap among them compiles. Keep the order
    ''' company, branch, warehouse, X exactly.
    ''' </summary>
    Public Function Posicion_X_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_X_Delete
        Return New TCatalogo().Posicion_X_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id, pDatosAxB)
    End Function
    ''' <summary>
    ''' The X lookup takes the same four ids as Posicion_X_Delete, without pDatosAxB.
    ''' </summary>
    Public Function Posicion_X_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer) As TRegInvPosicionX Implements IWCFCatalogoAux2.Posicion_X_ListKey
        Return New TCatalogo().Posicion_X_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id)
    End Function
    Public Function Posicion_X_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Posicion_X_List
        Return New TCatalogo().Posicion_X_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This is one filter-driven DataSet call, separate from the per-level X, Y and Z listings.
    ''' </summary>
    Public Function Posicion_XYZ_PorBodega(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Posicion_XYZ_PorBodega
        Return New TCatalogo().Posicion_XYZ_PorBodega(pConexion, pParam)
    End Function
    Public Function Posicion_Y_Insert(pConexion As String, pDatos As TRegInvPosicionY) As String Implements IWCFCatalogoAux2.Posicion_Y_Insert
        Return New TCatalogo().Posicion_Y_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Like X, the Y update carries pDatosAxB beside the Y record.
    ''' </summary>
    Public Function Posicion_Y_Update(pConexion As String, pDatos As TRegInvPosicionY, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_Y_Update
        Return New TCatalogo().Posicion_Y_Update(pConexion, pDatos, pDatosAxB)
    End Function
    ''' <summary>
    ''' The _Impresores update takes the Y record without pDatosAxB and goes to a separate TCatalogo
    ''' method that receives no article-in-warehouse data.
    ''' </summary>
    Public Function Posicion_Y_Update_Impresores(pConexion As String, pDatos As TRegInvPosicionY) As String Implements IWCFCatalogoAux2.Posicion_Y_Update_Impresores
        Return New TCatalogo().Posicion_Y_Update_Impresores(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Deleting a Y position needs the full path of company, branch, warehouse, X and Y ids,
    ''' followed by pDatosAxB.
    ''' </summary>
    Public Function Posicion_Y_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_Y_Delete
        Return New TCatalogo().Posicion_Y_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id, pPosicion_Y_Id, pDatosAxB)
    End Function
    Public Function Posicion_Y_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer) As TRegInvPosicionY Implements IWCFCatalogoAux2.Posicion_Y_ListKey
        Return New TCatalogo().Posicion_Y_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id, pPosicion_Y_Id)
    End Function
    Public Function Posicion_Y_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Posicion_Y_List
        Return New TCatalogo().Posicion_Y_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Z is the deepest level, and its key adds pPosicion_Z_Id to the Y path.
    ''' </summary>
    Public Function Posicion_Z_Insert(pConexion As String, pDatos As TRegInvPosicionZ) As String Implements IWCFCatalogoAux2.Posicion_Z_Insert
        Return New TCatalogo().Posicion_Z_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The Z update carries pDatosAxB as X and Y do; the printer variants below do not.
    ''' </summary>
    Public Function Posicion_Z_Update(pConexion As String, pDatos As TRegInvPosicionZ, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_Z_Update
        Return New TCatalogo().Posicion_Z_Update(pConexion, pDatos, pDatosAxB)
    End Function
    ''' <summary>
    ''' Z has two printer updates, plain and _Codigo_X. Both take only the Z record, and which
    ''' fields each one writes is decided by its own TCatalogo method.
    ''' </summary>
    Public Function Posicion_Z_Update_Impresores(pConexion As String, pDatos As TRegInvPosicionZ) As String Implements IWCFCatalogoAux2.Posicion_Z_Update_Impresores
        Return New TCatalogo().Posicion_Z_Update_Impresores(pConexion, pDatos)
    End Function

    Public Function Posicion_Z_Update_Impresores_Codigo_X(pConexion As String, pDatos As TRegInvPosicionZ) As String Implements IWCFCatalogoAux2.Posicion_Z_Update_Impresores_Codigo_X
        Return New TCatalogo().Posicion_Z_Update_Impresores_Codigo_X(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Six Integer key parts lead to the Z position, followed by pDatosAxB. They match
    ''' Posicion_Z_ListKey's key in the same order.
    ''' </summary>
    Public Function Posicion_Z_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pPosicion_Z_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String Implements IWCFCatalogoAux2.Posicion_Z_Delete
        Return New TCatalogo().Posicion_Z_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id, pPosicion_Y_Id, pPosicion_Z_Id, pDatosAxB)
    End Function
    Public Function Posicion_Z_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pPosicion_Z_Id As Integer) As TRegInvPosicionZ Implements IWCFCatalogoAux2.Posicion_Z_ListKey
        Return New TCatalogo().Posicion_Z_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pPosicion_X_Id, pPosicion_Y_Id, pPosicion_Z_Id)
    End Function
    Public Function Posicion_Z_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Posicion_Z_List
        Return New TCatalogo().Posicion_Z_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This alternative Z listing has its own TCatalogo method but the same filter input as
    ''' Posicion_Z_List.
    ''' </summary>
    Public Function Posicion_Z_Lista_Nombre_Con_Codigo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Posicion_Z_Lista_Nombre_Con_Codigo
        Return New TCatalogo().Posicion_Z_Lista_Nombre_Con_Codigo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Formato_Reimpresion operations are backed by TCatalogo's Format_Doc_Encabezado methods,
    ''' so search the business layer under that name rather than Reimpresion.
    ''' </summary>
    Public Function Insert_Formato_Reimpresion(pConexion As String, pDatos As TRegFormat_Doc_Encabezado) As String Implements IWCFCatalogoAux2.Insert_Formato_Reimpresion
        Return New TCatalogo().Format_Doc_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Update_Formato_Reimpresion(pConexion As String, pDatos As TRegFormat_Doc_Encabezado) As String Implements IWCFCatalogoAux2.Update_Formato_Reimpresion
        Return New TCatalogo().Format_Doc_Encabezado_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Only the connection string is passed and no key comes from here. Which rows
    ''' TCatalogo.Format_Doc_Encabezado_Delete affects is decided entirely inside that method.
    ''' </summary>
    Public Function Delete_Formato_Reimpresion(pConexion As String) As String Implements IWCFCatalogoAux2.Delete_Formato_Reimpresion
        Return New TCatalogo().Format_Doc_Encabezado_Delete(pConexion)
    End Function


    ''' <summary>
    ''' A reprint format is looked up by a String document key forwarded as is, unlike the ticket
    ''' format lookup below, which converts its key.
    ''' </summary>
    Public Function ListKey_Formato_Reimpresion(pConexion As String, pDocumento As String) As TRegFormat_Doc_Encabezado Implements IWCFCatalogoAux2.ListKey_Formato_Reimpresion
        Return New TCatalogo().Format_Doc_Encabezado_ListKey(pConexion, pDocumento)
    End Function

    ''' <summary>
    ''' Reprint formats are listed as a DataSet, whereas ticket formats are listed as typed records.
    ''' </summary>
    Public Function List_Formato_Reimpresion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.List_Formato_Reimpresion
        Return New TCatalogo().Format_Doc_Encabezado_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Ticket header insert and update call the same TCatalogo methods as Format_Ticket_Insert and
    ''' Format_Ticket_Update further down, so the two operation names give the same behaviour.
    ''' </summary>
    Public Function Insert_Formato_Ticket_Encabezado(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String Implements IWCFCatalogoAux2.Insert_Formato_Ticket_Encabezado
        Return New TCatalogo().Format_Ticket_Encabezado_Insert(pConexion, pDatos)
    End Function
    Public Function Update_Formato_Ticket_Encabezado(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String Implements IWCFCatalogoAux2.Update_Formato_Ticket_Encabezado
        Return New TCatalogo().Format_Ticket_Encabezado_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' This delete by pformato_Id goes to the same TCatalogo method that Format_Ticket_Delete uses.
    ''' </summary>
    Public Function Delete_Formato_Ticket_Encabezado(pConexion As String, pformato_Id As Integer) As String Implements IWCFCatalogoAux2.Delete_Formato_Ticket_Encabezado
        Return New TCatalogo().Format_Ticket_Encabezado_Delete(pConexion, pformato_Id)
    End Function

    ''' <summary>
    ''' CInt turns the String key into an Integer before the call. "42" becomes 42 and Nothing
    ''' becomes 0, while a fraction is rounded half to even, so 2.5 becomes 2 and 3.5 becomes 4,
    ''' with the decimal separator taken from the server's current culture. An empty or non-numeric
    ''' string such as "abc" throws InvalidCastException, and a value beyond Integer range throws
    ''' OverflowException; either reaches the client as a fault. Format_Ticket_ListKey takes the
    ''' Integer directly and skips this conversion.
    ''' </summary>
    Public Function ListKey_Formato_Ticket_Encabezado(pConexion As String, pDocumento As String) As TRegFormat_Ticket_Encabezado Implements IWCFCatalogoAux2.ListKey_Formato_Ticket_Encabezado
        Return New TCatalogo().Format_Ticket_Encabezado_ListKey(pConexion, CInt(pDocumento))
    End Function

    Public Function List_Formato_Ticket_Encabezado(pConexion As String, pParam As ParamFilter) As List(Of TRegFormat_Ticket_Encabezado) Implements IWCFCatalogoAux2.List_Formato_Ticket_Encabezado
        Return New TCatalogo().Format_Ticket_Encabezado_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Price lists are keyed by company and list id. The detail, client and copy operations below
    ''' all take that same pair, named pListaP_Id or pLista_Id.
    ''' </summary>
    Public Function Lista_Precios_Insert(pConexion As String, pDatos As TRegListaPrecios) As String Implements IWCFCatalogoAux2.Lista_Precios_Insert
        Return New TCatalogo().Lista_Precios_Insert(pConexion, pDatos)
    End Function

    Public Function Lista_Precios_Update(pConexion As String, pDatos As TRegListaPrecios) As String Implements IWCFCatalogoAux2.Lista_Precios_Update
        Return New TCatalogo().Lista_Precios_Update(pConexion, pDatos)
    End Function

    Public Function Lista_Precios_Delete(pConexion As String, pEmp_id As Integer, pListaP_id As Integer) As String Implements IWCFCatalogoAux2.Lista_Precios_Delete
        Return New TCatalogo().Lista_Precios_Delete(pConexion, pEmp_id, pListaP_id)
    End Function

    Public Function Lista_Precios_ListKey(pConexion As String, pEmp_id As Integer, pListaP_id As Integer) As TRegListaPrecios Implements IWCFCatalogoAux2.Lista_Precios_ListKey
        Return New TCatalogo().Lista_Precios_ListKey(pConexion, pEmp_id, pListaP_id)
    End Function

    Public Function Lista_Precios_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Lista_Precios_List
        Return New TCatalogo().Lista_Precios_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Detail generation, like the detail update below, receives a DataSet with explicit company
    ''' and list ids.
    ''' </summary>
    Public Function Lista_Precios_Generar_Detalle(pConexion As String, pEmp_Id As Integer, pListaP_Id As Integer, pData As DataSet) As String Implements IWCFCatalogoAux2.Lista_Precios_Generar_Detalle
        Return New TCatalogo().Lista_Precios_Generar_Detalle(pConexion, pEmp_Id, pListaP_Id, pData)
    End Function

    ''' <summary>
    ''' The service says Consultar_Detalle, but the business method is
    ''' Lista_Precios_Consulta_Detalle. Likewise, Actualizar_Articulo below maps to
    ''' Lista_Precios_Actualizar_Detalle.
    ''' </summary>
    Public Function Lista_Precios_Consultar_Detalle(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Lista_Precios_Consultar_Detalle
        Return New TCatalogo().Lista_Precios_Consulta_Detalle(pConexion, pParam)
    End Function

    ''' <summary>
    ''' One article is removed from one list by company, list id, and the article id as a String.
    ''' </summary>
    Public Function Lista_Precios_Delete_Articulo(pConexion As String, pEmp_id As Integer, pLista_id As Integer, pArticuloId As String) As String Implements IWCFCatalogoAux2.Lista_Precios_Delete_Articulo
        Return New TCatalogo().Lista_Precios_Delete_Articulo(pConexion, pEmp_id, pLista_id, pArticuloId)
    End Function

    Public Function Lista_Precios_Actualizar_Articulo(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Lista_Precios_Actualizar_Articulo
        Return New TCatalogo().Lista_Precios_Actualizar_Detalle(pConexion, pEmp_Id, pLista_Id, pDatos)
    End Function

    ''' <summary>
    ''' Both list ids are Integers, so reversing them compiles. Keep pListaDestino before
    ''' pListaFuente, because TCatalogo.Lista_Precio_Copiar_Detalle, with singular Precio, receives
    ''' them by position.
    ''' </summary>
    Public Function Lista_Precio_Copiar_Detalle(pConexion As String, pEmp_Id As Integer, pListaDestino As Integer, pListaFuente As Integer) As String Implements IWCFCatalogoAux2.Lista_Precio_Copiar_Detalle
        Return New TCatalogo().Lista_Precio_Copiar_Detalle(pConexion, pEmp_Id, pListaDestino, pListaFuente)
    End Function

    ''' <summary>
    ''' Adding clients takes a DataSet, while removing takes a single Integer named pDatos. Removal
    ''' therefore handles one value per call, whereas addition can carry many rows.
    ''' </summary>
    Public Function Lista_Precios_Agregar_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Lista_Precios_Agregar_Clientes
        Return New TCatalogo().Lista_Precios_Agregar_Clientes(pConexion, pEmp_Id, pLista_Id, pDatos)
    End Function

    Public Function Lista_Precios_Remover_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As Integer) As String Implements IWCFCatalogoAux2.Lista_Precios_Remover_Clientes
        Return New TCatalogo().Lista_Precios_Remover_Clientes(pConexion, pEmp_Id, pLista_Id, pDatos)
    End Function

    ''' <summary>
    ''' A list's client membership is read by explicit company and list ids.
    ''' </summary>
    Public Function Lista_Precios_Consultar_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Lista_Precios_Consultar_Clientes
        Return New TCatalogo().Lista_Precios_Consultar_Clientes(pConexion, pEmp_Id, pLista_Id)
    End Function
    ''' <summary>
    ''' Insert takes pEmp_Id separately from the TRegRedondeoRangos record, but update takes the
    ''' record alone. For updates, the only company information reaching TCatalogo is whatever the
    ''' record holds.
    ''' </summary>
    Public Function Redondeo_Rangos_Insert(pConexion As String, pEmp_Id As Integer, pDatos As TRegRedondeoRangos) As String Implements IWCFCatalogoAux2.Redondeo_Rangos_Insert
        Return New TCatalogo().Redondeo_Rangos_Insert(pConexion, pEmp_Id, pDatos)
    End Function

    Public Function Redondeo_Rangos_Update(pConexion As String, pDatos As TRegRedondeoRangos) As String Implements IWCFCatalogoAux2.Redondeo_Rangos_Update
        Return New TCatalogo().Redondeo_Rangos_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Rounding ranges are keyed by company plus the Double bounds pRedondeo_Desde and
    ''' pRedondeo_Hasta, so the same exact-Double caution as for the min/max bands applies.
    ''' </summary>
    Public Function Redondeo_Rangos_Delete(pConexion As String, pEmp_id As Integer, pRedondeo_Desde As Double, pRedondeo_Hasta As Double) As String Implements IWCFCatalogoAux2.Redondeo_Rangos_Delete
        Return New TCatalogo().Redondeo_Rangos_Delete(pConexion, pEmp_id, pRedondeo_Desde, pRedondeo_Hasta)
    End Function

    Public Function Redondeo_Rangos_ListKey(pConexion As String, pEmp_id As Integer, pRedondeo_Desde As Double, pRedondeo_Hasta As Double) As TRegRedondeoRangos Implements IWCFCatalogoAux2.Redondeo_Rangos_ListKey
        Return New TCatalogo().Redondeo_Rangos_ListKey(pConexion, pEmp_id, pRedondeo_Desde, pRedondeo_Hasta)
    End Function

    Public Function Redondeo_Rangos_List(pConexion As String, pParam As ParamFilter) As List(Of TRegRedondeoRangos) Implements IWCFCatalogoAux2.Redondeo_Rangos_List
        Return New TCatalogo().Redondeo_Rangos_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This company-scoped list takes no filter and returns typed TRegRedondeoRangos from its own
    ''' TCatalogo method.
    ''' </summary>
    Public Function Redondeo_Rangos_Lista_Aplicacion(pConexion As String, pEmp_Id As Integer) As List(Of TRegRedondeoRangos) Implements IWCFCatalogoAux2.Redondeo_Rangos_Lista_Aplicacion
        Return New TCatalogo().Redondeo_Rangos_Lista_Aplicacion(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' The filter-driven sales variant returns a different record type, TRegRedondeoRangosVentas.
    ''' </summary>
    Public Function Redondeo_Rangos_Ventas_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegRedondeoRangosVentas) Implements IWCFCatalogoAux2.Redondeo_Rangos_Ventas_Lista
        Return New TCatalogo().Redondeo_Rangos_Ventas_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Branch taxes are updated in bulk from a DataSet here, or one row at a time below.
    ''' </summary>
    Public Function Impuesto_Sucursal_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Impuesto_Sucursal_Update
        Return New TCatalogo().Impuesto_Sucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The one-row update takes a TRegImpuestoSucursal plus a pAsociado String, forwarded unchanged
    ''' for TCatalogo to interpret.
    ''' </summary>
    Public Function Impuesto_Sucursal_UpdateOneRow(pConexion As String, pDatos As TRegImpuestoSucursal, pAsociado As String) As String Implements IWCFCatalogoAux2.Impuesto_Sucursal_UpdateOneRow
        Return New TCatalogo().Impuesto_Sucursal_UpdateOneRow(pConexion, pDatos, pAsociado)
    End Function

    Public Function Impuesto_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Impuesto_Sucursal_List
        Return New TCatalogo().Impuesto_Sucursal_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This takes the same filter as Impuesto_Sucursal_List and returns a typed result from
    ''' TCatalogo.Impuesto_Sucursal_Lista.
    ''' </summary>
    Public Function Impuesto_Sucursal_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegImpuestoSucursal) Implements IWCFCatalogoAux2.Impuesto_Sucursal_Lista
        Return New TCatalogo().Impuesto_Sucursal_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The CEDI bonus operations build a TFacturacion instead of a TCatalogo, so their behaviour
    ''' lives in that class. The record type is TRegBonificacion.
    ''' </summary>
    Public Function BonificacionCEDI_Insert(pConexion As String, pDatos As TRegBonificacion) As String Implements IWCFCatalogoAux2.BonificacionCEDI_Insert
        Return New TFacturacion().Bonificacion_Insert(pConexion, pDatos)
    End Function

    Public Function BonificacionCEDI_Update(pConexion As String, pDatos As TRegBonificacion) As String Implements IWCFCatalogoAux2.BonificacionCEDI_Update
        Return New TFacturacion().Bonificacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The CEDI bonus delete and lookup share the key of company plus pBonificacion_id.
    ''' </summary>
    Public Function BonificacionCEDI_Delete(pConexion As String, pEmp_id As Integer, pBonificacion_id As Integer) As String Implements IWCFCatalogoAux2.BonificacionCEDI_Delete
        Return New TFacturacion().Bonificacion_Delete(pConexion, pEmp_id, pBonificacion_id)
    End Function

    Public Function BonificacionCEDI_ListKey(pConexion As String, pEmp_id As Integer, pBonificacion_id As Integer) As TRegBonificacion Implements IWCFCatalogoAux2.BonificacionCEDI_ListKey
        Return New TFacturacion().Bonificacion_ListKey(pConexion, pEmp_id, pBonificacion_id)
    End Function

    ''' <summary>
    ''' The typed list comes from TFacturacion.Bonificacion_Lista, not from TCatalogo.
    ''' </summary>
    Public Function BonificacionCEDI_List(pConexion As String, pParam As ParamFilter) As List(Of TRegBonificacion) Implements IWCFCatalogoAux2.BonificacionCEDI_List
        Return New TFacturacion().Bonificacion_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Clients tied to a CEDI bonus are read by explicit ids and written back as a DataSet by the
    ''' association method below.
    ''' </summary>
    Public Function BonificacionCEDI_List_Clientes(pConexion As String, pEmp_Id As Integer, pBonificacion_Id As Integer) As DataSet Implements IWCFCatalogoAux2.BonificacionCEDI_List_Clientes
        Return New TFacturacion().Bonificacion_Lista_Clientes(pConexion, pEmp_Id, pBonificacion_Id)
    End Function

    ''' <summary>
    ''' The clients in pClientes are associated with one CEDI bonus, with the DataSet passed last
    ''' after the two ids.
    ''' </summary>
    Public Function BonificacionCEDI_Asociar_Clientes(pConexion As String, pEmp_Id As Integer, pBonificacion_Id As Integer, pClientes As DataSet) As String Implements IWCFCatalogoAux2.BonificacionCEDI_Asociar_Clientes
        Return New TFacturacion().Bonificacion_Asociar_Clientes(pConexion, pEmp_Id, pBonificacion_Id, pClientes)
    End Function

    ''' <summary>
    ''' Price log entries are read by company and pBitacora_Id.
    ''' </summary>
    Public Function Bitacora_Precios_ListKey(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer) As TRegBitacoraPrecios Implements IWCFCatalogoAux2.Bitacora_Precios_ListKey
        Return New TCatalogo().Bitacora_Precios_ListKey(pConexion, pEmp_Id, pBitacora_Id)
    End Function
    Public Function Bitacora_Precios_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Bitacora_Precios_List
        Return New TCatalogo().Bitacora_Precios_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The filters recorded for a log entry come back as a DataSet, selected by company and log id.
    ''' </summary>
    Public Function Bitacora_Precios_Consultar_Filtros(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Bitacora_Precios_Consultar_Filtros
        Return New TCatalogo().Bitacora_Precios_Consultar_Filtros(pConexion, pEmp_Id, pBitacora_Id)
    End Function
    ''' <summary>
    ''' The detail lookup passes six arguments in order: company, log id, branch, the String article
    ''' id and pPrecio_Id.
    ''' </summary>
    Public Function Bitacora_Precios_Consultar_Detalle(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pPrecio_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Bitacora_Precios_Consultar_Detalle
        Return New TCatalogo().Bitacora_Precios_Consultar_Detalle(pConexion, pEmp_Id, pBitacora_Id, pSuc_Id, pArticulo_Id, pPrecio_Id)
    End Function
    ''' <summary>
    ''' Restore takes company, log entry and pUsuario_Id, all Integers, with the user id last.
    ''' </summary>
    Public Function Bitacora_Precios_Restaurar(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer, pUsuario_Id As Integer) As String Implements IWCFCatalogoAux2.Bitacora_Precios_Restaurar
        Return New TCatalogo().Bitacora_Precios_Restaurar(pConexion, pEmp_Id, pBitacora_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Services use a String pServicio_Id, unlike most catalogue entities here, which use Integer
    ''' ids.
    ''' </summary>
    Public Function Servicio_Insert(pConexion As String, pDatos As TRegServicio) As String Implements IWCFCatalogoAux2.Servicio_Insert
        Return New TCatalogo().Servicio_Insert(pConexion, pDatos)
    End Function
    Public Function Servicio_Update(pConexion As String, pDatos As TRegServicio) As String Implements IWCFCatalogoAux2.Servicio_Update
        Return New TCatalogo().Servicio_Update(pConexion, pDatos)
    End Function
    Public Function Servicio_Delete(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As String Implements IWCFCatalogoAux2.Servicio_Delete
        Return New TCatalogo().Servicio_Delete(pConexion, pEmp_Id, pServicio_Id)
    End Function
    Public Function Servicio_ListKey(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As TRegServicio Implements IWCFCatalogoAux2.Servicio_ListKey
        Return New TCatalogo().Servicio_ListKey(pConexion, pEmp_Id, pServicio_Id)
    End Function
    ''' <summary>
    ''' Servicio_List, _Lista_Express and _ListaConImpuesto all take a ParamFilter and return a
    ''' DataSet. Servicio_ListaImpuesto instead takes explicit company, branch and client ids.
    ''' </summary>
    Public Function Servicio_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Servicio_List
        Return New TCatalogo().Servicio_List(pConexion, pParam)
    End Function
    Public Function Servicio_Lista_Express(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Servicio_Lista_Express
        Return New TCatalogo().Servicio_Lista_Express(pConexion, pParam)
    End Function
    Public Function Servicio_ListaConImpuesto(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Servicio_ListaConImpuesto
        Return New TCatalogo().Servicio_ListaConImpuesto(pConexion, pParam)
    End Function

    Public Function Servicio_ListaImpuesto(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCliente_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Servicio_ListaImpuesto
        Return New TCatalogo().Servicio_ListaImpuesto(pConexion, pEmp_id, pSuc_id, pCliente_Id)
    End Function
    ''' <summary>
    ''' A service's taxes come back as a DataSet here, and as typed TRegServicioImpuesto records
    ''' from Servicio_Lista_ImpuestoxServicio below. Both take company and service id.
    ''' </summary>
    Public Function Servicio_Impuestos(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As DataSet Implements IWCFCatalogoAux2.Servicio_Impuestos
        Return New TCatalogo().Servicio_Impuestos(pConexion, pEmp_Id, pServicio_Id)
    End Function
    ''' <summary>
    ''' The taxes in pImpuestos are sent with the service identified by company and String id.
    ''' </summary>
    Public Function Servicio_Asociar_Impuestos(pConexion As String, pEmp_Id As Integer, pServicio_Id As String, pImpuestos As DataSet) As String Implements IWCFCatalogoAux2.Servicio_Asociar_Impuestos
        Return New TCatalogo().Servicio_Asociar_Impuestos(pConexion, pEmp_Id, pServicio_Id, pImpuestos)
    End Function
    ''' <summary>
    ''' This listing is selected by company id alone.
    ''' </summary>
    Public Function Servicio_Lista_Cobrar(pConexion As String, pEmp_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Servicio_Lista_Cobrar
        Return New TCatalogo().Servicio_Lista_Cobrar(pConexion, pEmp_Id)
    End Function
    Public Function Servicio_Lista_ImpuestoxServicio(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As List(Of TRegServicioImpuesto) Implements IWCFCatalogoAux2.Servicio_Lista_ImpuestoxServicio
        Return New TCatalogo().Servicio_Lista_ImpuestoxServicio(pConexion, pEmp_Id, pServicio_Id)
    End Function
    ''' <summary>
    ''' Routes are keyed by company and pRuta_id, and route-client links add pCliente_id as a Long.
    ''' </summary>
    Public Function Ruta_Insert(pConexion As String, pDatos As TRegRuta) As String Implements IWCFCatalogoAux2.Ruta_Insert
        Return New TCatalogo().Ruta_Insert(pConexion, pDatos)
    End Function

    Public Function Ruta_Update(pConexion As String, pDatos As TRegRuta) As String Implements IWCFCatalogoAux2.Ruta_Update
        Return New TCatalogo().Ruta_Update(pConexion, pDatos)
    End Function

    Public Function Ruta_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As String Implements IWCFCatalogoAux2.Ruta_Delete
        Return New TCatalogo().Ruta_Delete(pConexion, pEmp_id, pRuta_id)
    End Function

    Public Function Ruta_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As TRegRuta Implements IWCFCatalogoAux2.Ruta_ListKey
        Return New TCatalogo().Ruta_ListKey(pConexion, pEmp_id, pRuta_id)
    End Function

    Public Function Ruta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegRuta) Implements IWCFCatalogoAux2.Ruta_List
        Return New TCatalogo().Ruta_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The INV_ prefix exists only on the service side; these operations map to TCatalogo's
    ''' Ruta_Cliente_ methods.
    ''' </summary>
    Public Function INV_Ruta_Cliente_Insert(pConexion As String, pDatos As TRegRutaCliente) As String Implements IWCFCatalogoAux2.INV_Ruta_Cliente_Insert
        Return New TCatalogo().Ruta_Cliente_Insert(pConexion, pDatos)
    End Function

    Public Function INV_Ruta_Cliente_Update(pConexion As String, pDatos As TRegRutaCliente) As String Implements IWCFCatalogoAux2.INV_Ruta_Cliente_Update
        Return New TCatalogo().Ruta_Cliente_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pCliente_id is a Long, wider than the Integer ids elsewhere, and is forwarded without
    ''' narrowing at this layer.
    ''' </summary>
    Public Function INV_Ruta_Cliente_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As String Implements IWCFCatalogoAux2.INV_Ruta_Cliente_Delete
        Return New TCatalogo().Ruta_Cliente_Delete(pConexion, pEmp_id, pRuta_id, pCliente_id)
    End Function

    ''' <summary>
    ''' The route-client lookup needs all three ids: company, route, and the Long client id.
    ''' </summary>
    Public Function INV_Ruta_Cliente_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As TRegRutaCliente Implements IWCFCatalogoAux2.INV_Ruta_Cliente_ListKey
        Return New TCatalogo().Ruta_Cliente_ListKey(pConexion, pEmp_id, pRuta_id, pCliente_id)
    End Function

    Public Function Ruta_Cliente_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Ruta_Cliente_List
        Return New TCatalogo().Ruta_Cliente_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' A route's client rows are sent as a DataSet with explicit company and route ids, and
    ''' Ruta_Consultar_Clientes reads them back by the same pair.
    ''' </summary>
    Public Function Ruta_Actualizar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Ruta_Actualizar_Clientes
        Return New TCatalogo().Ruta_Actualizar_Clientes(pConexion, pEmp_Id, pRuta_Id, pDatos)
    End Function
    Public Function Ruta_Consultar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer) As DataSet Implements IWCFCatalogoAux2.Ruta_Consultar_Clientes
        Return New TCatalogo().Ruta_Consultar_Clientes(pConexion, pEmp_Id, pRuta_Id)
    End Function
    ''' <summary>
    ''' This filter-driven listing of route-client links is a DataSet operation separate from
    ''' Ruta_Cliente_List.
    ''' </summary>
    Public Function Ruta_Cliente_List_x_Cliente(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Ruta_Cliente_List_x_Cliente
        Return New TCatalogo().Ruta_Cliente_List_x_Cliente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The service name is COMI_Comision_Calcula, but the business method is
    ''' COMI_Comision_Calcular. The range pDesde to pHasta arrives as two Date values, and whether
    ''' either end is inclusive is decided in TCatalogo.
    ''' </summary>
    Public Function COMI_Comision_Calcula(pConexion As String, pEmp_id As Integer, pComision_id As Integer, pDesde As Date, pHasta As Date, pUsuario_Id As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_Calcula
        Return New TCatalogo().COMI_Comision_Calcular(pConexion, pEmp_id, pComision_id, pDesde, pHasta, pUsuario_Id)
    End Function
    ''' <summary>
    ''' Commissions are keyed by company and pComision_Id, and the per-branch and per-salesperson
    ''' operations below take that id too.
    ''' </summary>
    Public Function COMI_Comision_Insert(pConexion As String, pDatos As TRegComision) As String Implements IWCFCatalogoAux2.COMI_Comision_Insert
        Return New TCatalogo().COMI_Comision_Insert(pConexion, pDatos)
    End Function

    Public Function COMI_Comision_Update(pConexion As String, pDatos As TRegComision) As String Implements IWCFCatalogoAux2.COMI_Comision_Update
        Return New TCatalogo().COMI_Comision_Update(pConexion, pDatos)
    End Function

    Public Function COMI_Comision_Delete(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_Delete
        Return New TCatalogo().COMI_Comision_Delete(pConexion, pEmp_Id, pComision_Id)
    End Function

    Public Function COMI_Comision_ListKey(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As TRegComision Implements IWCFCatalogoAux2.COMI_Comision_ListKey
        Return New TCatalogo().COMI_Comision_ListKey(pConexion, pEmp_Id, pComision_Id)
    End Function

    Public Function COMI_Comision_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.COMI_Comision_List
        Return New TCatalogo().COMI_Comision_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The branch insert takes the DataSet first and the ids after it, in the order company,
    ''' branch, commission. The deletes below put their ids first.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Integer, pSuc_id As Integer, pComision_id As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_X_Sucursal_Insert
        Return New TCatalogo().COMI_Comision_X_Sucursal_Insert(pConexion, pDatos, pEmp_Id, pSuc_id, pComision_id)
    End Function
    ''' <summary>
    ''' Deleting a branch row adds pRango_min as an Integer to the key, while the ListKey below
    ''' stops at the commission id and returns a single TRegComision_X_Sucursal.
    ''' </summary>
    Public Function COMI_Comision_X_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pComision_Id As Integer, pRango_min As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_X_Sucursal_Delete
        Return New TCatalogo().COMI_Comision_X_Sucursal_Delete(pConexion, pEmp_Id, pSuc_Id, pComision_Id, pRango_min)
    End Function
    Public Function COMI_Comision_X_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pComision_Id As Integer) As TRegComision_X_Sucursal Implements IWCFCatalogoAux2.COMI_Comision_X_Sucursal_ListKey
        Return New TCatalogo().COMI_Comision_X_Sucursal_ListKey(pConexion, pEmp_Id, pSuc_Id, pComision_Id)
    End Function
    Public Function COMI_Comision_X_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.COMI_Comision_X_Sucursal_List
        Return New TCatalogo().COMI_Comision_X_Sucursal_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The salesperson insert uses the same argument order as the branch insert: DataSet, company,
    ''' branch, commission.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Integer, pSuc_id As Integer, pComision_id As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_X_Vendedor_Insert
        Return New TCatalogo().COMI_Comision_X_Vendedor_Insert(pConexion, pDatos, pEmp_Id, pSuc_id, pComision_id)
    End Function
    ''' <summary>
    ''' The salesperson update takes one TRegComision_X_Vendedor, unlike the DataSet-based insert.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Update(pConexion As String, pDatos As TRegComision_X_Vendedor) As String Implements IWCFCatalogoAux2.COMI_Comision_X_Vendedor_Update
        Return New TCatalogo().COMI_Comision_X_Vendedor_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The key order here is company, commission, branch, salesperson, which differs from the
    ''' insert's company, branch, commission. All parts are Integers, so a mixed-up order compiles.
    ''' </summary>
    Public Function COMI_Comision_X_Vendedor_Delete(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer, pSuc_Id As Integer, pVendedor_Id As Integer) As String Implements IWCFCatalogoAux2.COMI_Comision_X_Vendedor_Delete
        Return New TCatalogo().COMI_Comision_X_Vendedor_Delete(pConexion, pEmp_Id, pComision_Id, pSuc_Id, pVendedor_Id)
    End Function
    Public Function COMI_Comision_X_Vendedor_ListKey(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer, pSuc_Id As Integer, pVendedor_Id As Integer) As TRegComision_X_Vendedor Implements IWCFCatalogoAux2.COMI_Comision_X_Vendedor_ListKey
        Return New TCatalogo().COMI_Comision_X_Vendedor_ListKey(pConexion, pEmp_Id, pComision_Id, pSuc_Id, pVendedor_Id)
    End Function
    Public Function COMI_Comision_X_Vendedor_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.COMI_Comision_X_Vendedor_List
        Return New TCatalogo().COMI_Comision_X_Vendedor_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Sync table entries are keyed by pTabla_Nombre, a String, with no company id.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_Insert(pConexion As String, pDatos As TRegSincroniza_Tablas) As String Implements IWCFCatalogoAux2.PV_Sincroniza_Tablas_Insert
        Return New TCatalogo().PV_Sincroniza_Tablas_Insert(pConexion, pDatos)
    End Function

    Public Function PV_Sincroniza_Tablas_Update(pConexion As String, pDatos As TRegSincroniza_Tablas) As String Implements IWCFCatalogoAux2.PV_Sincroniza_Tablas_Update
        Return New TCatalogo().PV_Sincroniza_Tablas_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The table name is passed exactly as given, so a name that differs only in case or spacing is
    ''' a different argument here.
    ''' </summary>
    Public Function PV_Sincroniza_Tablas_Delete(pConexion As String, pTabla_Nombre As String) As String Implements IWCFCatalogoAux2.PV_Sincroniza_Tablas_Delete
        Return New TCatalogo().PV_Sincroniza_Tablas_Delete(pConexion, pTabla_Nombre)
    End Function

    Public Function PV_Sincroniza_Tablas_ListKey(pConexion As String, pTabla_Nombre As String) As TRegSincroniza_Tablas Implements IWCFCatalogoAux2.PV_Sincroniza_Tablas_ListKey
        Return New TCatalogo().PV_Sincroniza_Tablas_ListKey(pConexion, pTabla_Nombre)
    End Function

    Public Function PV_Sincroniza_Tablas_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.PV_Sincroniza_Tablas_List
        Return New TCatalogo().PV_Sincroniza_Tablas_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The cash-register-per-table list comes back as a DataSet, and the sync method below accepts
    ''' a DataSet, so the client can send edited rows back.
    ''' </summary>
    Public Function PV_Cajas_X_Tabla_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.PV_Cajas_X_Tabla_List
        Return New TCatalogo().PV_Cajas_X_Tabla_List(pConexion, pParam)
    End Function
    Public Function PV_Cajas_X_Tabla_Sincronizar(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.PV_Cajas_X_Tabla_Sincronizar
        Return New TCatalogo().PV_Cajas_X_Tabla_Sincronizar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The chain tax account insert takes a DataSet for many rows, but the update takes one
    ''' TRegImpuesto_Cuenta_Conta. The key is company, chain, tax and pTipo, four Integers.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Cadena_Impuesto_Cuenta_Conta_Insert
        Return New TCatalogo().Cadena_Impuesto_Cuenta_Conta_Insert(pConexion, pDatos)
    End Function

    Public Function Cadena_Impuesto_Cuenta_Conta_Update(pConexion As String, pDatos As TRegImpuesto_Cuenta_Conta) As String Implements IWCFCatalogoAux2.Cadena_Impuesto_Cuenta_Conta_Update
        Return New TCatalogo().Cadena_Impuesto_Cuenta_Conta_Update(pConexion, pDatos)
    End Function

    Public Function Cadena_Impuesto_Cuenta_Conta_Delete(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pImpuesto_id As Integer, pTipo As Integer) As String Implements IWCFCatalogoAux2.Cadena_Impuesto_Cuenta_Conta_Delete
        Return New TCatalogo().Cadena_Impuesto_Cuenta_Conta_Delete(pConexion, pEmp_id, pCadena_id, pImpuesto_id, pTipo)
    End Function

    Public Function Cadena_Impuesto_Cuenta_Conta_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pImpuesto_id As Integer, pTipo As Integer) As TRegImpuesto_Cuenta_Conta Implements IWCFCatalogoAux2.Cadena_Impuesto_Cuenta_Conta_ListKey
        Return New TCatalogo().Cadena_Impuesto_Cuenta_Conta_ListKey(pConexion, pEmp_id, pCadena_id, pImpuesto_id, pTipo)
    End Function

    Public Function Cadena_Impuesto_Cuenta_Conta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Cadena_Impuesto_Cuenta_Conta_List
        Return New TCatalogo().Cadena_Impuesto_Cuenta_Conta_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Card accounts follow the same pattern as the tax accounts above, but are keyed by company,
    ''' chain and card id with no type.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Cadena_Tarjeta_Cuenta_Conta_Insert
        Return New TCatalogo().Cadena_Tarjeta_Cuenta_Conta_Insert(pConexion, pDatos)
    End Function

    Public Function Cadena_Tarjeta_Cuenta_Conta_Update(pConexion As String, pDatos As TRegTarjeta_Cuenta_Conta) As String Implements IWCFCatalogoAux2.Cadena_Tarjeta_Cuenta_Conta_Update
        Return New TCatalogo().Cadena_Tarjeta_Cuenta_Conta_Update(pConexion, pDatos)
    End Function

    Public Function Cadena_Tarjeta_Cuenta_Conta_Delete(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pTarjeta_id As Integer) As String Implements IWCFCatalogoAux2.Cadena_Tarjeta_Cuenta_Conta_Delete
        Return New TCatalogo().Cadena_Tarjeta_Cuenta_Conta_Delete(pConexion, pEmp_id, pCadena_id, pTarjeta_id)
    End Function

    Public Function Cadena_Tarjeta_Cuenta_Conta_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pTarjeta_id As Integer) As TRegTarjeta_Cuenta_Conta Implements IWCFCatalogoAux2.Cadena_Tarjeta_Cuenta_Conta_ListKey
        Return New TCatalogo().Cadena_Tarjeta_Cuenta_Conta_ListKey(pConexion, pEmp_id, pCadena_id, pTarjeta_id)
    End Function

    Public Function Cadena_Tarjeta_Cuenta_Conta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Cadena_Tarjeta_Cuenta_Conta_List
        Return New TCatalogo().Cadena_Tarjeta_Cuenta_Conta_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Entry definitions are inserted from a DataSet and listed per branch through the filter.
    ''' </summary>
    Public Function Asiento_Definicion_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux2.Asiento_Definicion_Insert
        Return New TCatalogo().Asiento_Definicion_Insert(pConexion, pDatos)
    End Function

    Public Function Asiento_Definicion_Lista_x_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Asiento_Definicion_Lista_x_Sucursal
        Return New TCatalogo().Asiento_Definicion_Lista_x_Sucursal(pConexion, pParam)
    End Function

    ''' <summary>
    ''' These three asiento helpers take no connection string, so whatever database they use is
    ''' chosen inside TCatalogo. They receive company and branch ids directly.
    ''' </summary>
    Public Function Asiento_Obtener_Cuenta_Recibos(pEmp_Id As Integer, pSuc_Id As Integer) As String Implements IWCFCatalogoAux2.Asiento_Obtener_Cuenta_Recibos
        Return New TCatalogo().Asiento_Obtener_Cuenta_Recibos(pEmp_Id, pSuc_Id)
    End Function

    Public Function Asiento_Obtener_Cuenta_Notas_Pronto_Pago(pEmp_Id As Integer, pSuc_Id As Integer) As String Implements IWCFCatalogoAux2.Asiento_Obtener_Cuenta_Notas_Pronto_Pago
        Return New TCatalogo().Asiento_Obtener_Cuenta_Notas_Pronto_Pago(pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Returns a Boolean from company, branch, card and pAutorizador ids; the last two are both
    ''' Integers and sit side by side.
    ''' </summary>
    Public Function Asiento_Verifica_Cuenta_Tarjeta(pEmp_Id As Integer, pSuc_Id As Integer, pTarjeta As Integer, pAutorizador As Integer) As Boolean Implements IWCFCatalogoAux2.Asiento_Verifica_Cuenta_Tarjeta
        Return New TCatalogo().Asiento_Verifica_Cuenta_Tarjeta(pEmp_Id, pSuc_Id, pTarjeta, pAutorizador)
    End Function

    ''' <summary>
    ''' This maps to TCatalogo.Asiento_Encabezado_ListKey. The key is company, chain, branch, the
    ''' String pAsiento_Tipo and a Long pAsiento_Id.
    ''' </summary>
    Public Function Asiento_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pSuc_id As Integer, pAsiento_Tipo As String, pAsiento_Id As Long) As TRegAsiento Implements IWCFCatalogoAux2.Asiento_ListKey
        Return New TCatalogo().Asiento_Encabezado_ListKey(pConexion, pEmp_id, pCadena_id, pSuc_id, pAsiento_Tipo, pAsiento_Id)
    End Function

    ''' <summary>
    ''' The listing maps to TCatalogo.Asiento_Encabezado_List.
    ''' </summary>
    Public Function Asiento_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Asiento_List
        Return New TCatalogo().Asiento_Encabezado_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Branches and entry types arrive as the Strings pSucursales and pTipos_Asiento and are
    ''' forwarded unparsed. Their format is whatever TCatalogo.Asiento_Generar reads.
    ''' </summary>
    Public Function Asiento_Generar(pConexion As String, pEmp_Id As Integer, pSucursales As String, pTipos_Asiento As String, pUsuario_Crea As Integer) As String Implements IWCFCatalogoAux2.Asiento_Generar
        Return New TCatalogo().Asiento_Generar(pConexion, pEmp_Id, pSucursales, pTipos_Asiento, pUsuario_Crea)
    End Function

    ''' <summary>
    ''' pAsientos_Info is another String forwarded unparsed, and pConsolidado is a Boolean switch
    ''' passed straight through.
    ''' </summary>
    Public Function Asiento_Enviar(pConexion As String, pAsientos_Info As String, pConsolidado As Boolean) As String Implements IWCFCatalogoAux2.Asiento_Enviar
        Return New TCatalogo().Asiento_Enviar(pConexion, pAsientos_Info, pConsolidado)
    End Function

    ''' <summary>
    ''' Takes a whole TRegAsiento and returns the Boolean TCatalogo computes from that record.
    ''' </summary>
    Public Function Asiento_Tiene_Cuentas_Vacias(pConexion As String, pAsiento As TRegAsiento) As Boolean Implements IWCFCatalogoAux2.Asiento_Tiene_Cuentas_Vacias
        Return New TCatalogo().Asiento_Tiene_Cuentas_Vacias(pConexion, pAsiento)
    End Function

    ''' <summary>
    ''' The filter parameter is called Param, without the p prefix used elsewhere. It is forwarded
    ''' last, after the name, account and entry type strings.
    ''' </summary>
    Public Function Asiento_Modificar(pConexion As String, pNombre As String, pCuenta As String, pTipoAsiento As String, Param As ParamFilter) As String Implements IWCFCatalogoAux2.Asiento_Modificar
        Return New TCatalogo().Asiento_Modificar(pConexion, pNombre, pCuenta, pTipoAsiento, Param)
    End Function

    ''' <summary>
    ''' Invoice types are keyed by company and pFactura_Tipo_id, and their listing is typed.
    ''' </summary>
    Public Function Factura_Tipo_Insert(pConexion As String, pDatos As TRegFacturaTipo) As String Implements IWCFCatalogoAux2.Factura_Tipo_Insert
        Return New TCatalogo().Factura_Tipo_Insert(pConexion, pDatos)
    End Function

    Public Function Factura_Tipo_Update(pConexion As String, pDatos As TRegFacturaTipo) As String Implements IWCFCatalogoAux2.Factura_Tipo_Update
        Return New TCatalogo().Factura_Tipo_Update(pConexion, pDatos)
    End Function

    Public Function Factura_Tipo_Delete(pConexion As String, pEmp_id As Integer, pFactura_Tipo_id As Integer) As String Implements IWCFCatalogoAux2.Factura_Tipo_Delete
        Return New TCatalogo().Factura_Tipo_Delete(pConexion, pEmp_id, pFactura_Tipo_id)
    End Function

    Public Function Factura_Tipo_ListKey(pConexion As String, pEmp_id As Integer, pFactura_Tipo_id As Integer) As TRegFacturaTipo Implements IWCFCatalogoAux2.Factura_Tipo_ListKey
        Return New TCatalogo().Factura_Tipo_ListKey(pConexion, pEmp_id, pFactura_Tipo_id)
    End Function

    Public Function Factura_Tipo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegFacturaTipo) Implements IWCFCatalogoAux2.Factura_Tipo_List
        Return New TCatalogo().Factura_Tipo_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This group repeats the Formato_Ticket_Encabezado operations above and calls the same
    ''' TCatalogo methods. Its ListKey takes the Integer id directly.
    ''' </summary>
    Public Function Format_Ticket_Insert(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String Implements IWCFCatalogoAux2.Format_Ticket_Insert
        Return New TCatalogo().Format_Ticket_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Format_Ticket_Update(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String Implements IWCFCatalogoAux2.Format_Ticket_Update
        Return New TCatalogo().Format_Ticket_Encabezado_Update(pConexion, pDatos)
    End Function

    Public Function Format_Ticket_Delete(pConexion As String, pFormat_ticket_id As Integer) As String Implements IWCFCatalogoAux2.Format_Ticket_Delete
        Return New TCatalogo().Format_Ticket_Encabezado_Delete(pConexion, pFormat_ticket_id)
    End Function

    Public Function Format_Ticket_ListKey(pConexion As String, pFormat_ticket_id As Integer) As TRegFormat_Ticket_Encabezado Implements IWCFCatalogoAux2.Format_Ticket_ListKey
        Return New TCatalogo().Format_Ticket_Encabezado_ListKey(pConexion, pFormat_ticket_id)
    End Function

    Public Function Format_Ticket_List(pConexion As String, pParam As ParamFilter) As List(Of TRegFormat_Ticket_Encabezado) Implements IWCFCatalogoAux2.Format_Ticket_List
        Return New TCatalogo().Format_Ticket_Encabezado_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns one TRegFormat_Ticket_Detalle for the part of a ticket format named by the
    ''' pFormato_Parte String.
    ''' </summary>
    Public Function Format_Ticket_ListParte(pConexion As String, pformatTicket_Id As Integer, pFormato_Parte As String) As TRegFormat_Ticket_Detalle Implements IWCFCatalogoAux2.Format_Ticket_ListParte
        Return New TCatalogo().Format_Ticket_Encabezado_ListParte(pConexion, pformatTicket_Id, pFormato_Parte)
    End Function

    ''' <summary>
    ''' Denominations are keyed by pDenominacion_Id alone, with no company id.
    ''' </summary>
    Public Function Denominacion_Insert(pConexion As String, pDatos As TRegDenominacion) As String Implements IWCFCatalogoAux2.Denominacion_Insert
        Return New TCatalogo().Denominacion_Insert(pConexion, pDatos)
    End Function

    Public Function Denominacion_Update(pConexion As String, pDatos As TRegDenominacion) As String Implements IWCFCatalogoAux2.Denominacion_Update
        Return New TCatalogo().Denominacion_Update(pConexion, pDatos)
    End Function

    Public Function Denominacion_Delete(pConexion As String, pDenominacion_Id As Integer) As String Implements IWCFCatalogoAux2.Denominacion_Delete
        Return New TCatalogo().Denominacion_Delete(pConexion, pDenominacion_Id)
    End Function

    Public Function Denominacion_ListKey(pConexion As String, pDenominacion_Id As Integer) As TRegDenominacion Implements IWCFCatalogoAux2.Denominacion_ListKey
        Return New TCatalogo().Denominacion_ListKey(pConexion, pDenominacion_Id)
    End Function

    Public Function Denominacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDenominacion) Implements IWCFCatalogoAux2.Denominacion_List
        Return New TCatalogo().Denominacion_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Supplier discount definitions are keyed by company and pDefDesc_Id.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Insert(pConexion As String, pDatos As TRegProvDefDescuento) As String Implements IWCFCatalogoAux2.Prov_Def_Descuentos_Insert
        Return New TCatalogo().Prov_Def_Descuentos_Insert(pConexion, pDatos)
    End Function

    Public Function Prov_Def_Descuentos_Update(pConexion As String, pDatos As TRegProvDefDescuento) As String Implements IWCFCatalogoAux2.Prov_Def_Descuentos_Update
        Return New TCatalogo().Prov_Def_Descuentos_Update(pConexion, pDatos)
    End Function

    Public Function Prov_Def_Descuentos_Delete(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) As String Implements IWCFCatalogoAux2.Prov_Def_Descuentos_Delete
        Return New TCatalogo().Prov_Def_Descuentos_Delete(pConexion, pEmp_Id, pDefDesc_Id)
    End Function

    Public Function Prov_Def_Descuentos_ListKey(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) As TRegProvDefDescuento Implements IWCFCatalogoAux2.Prov_Def_Descuentos_ListKey
        Return New TCatalogo().Prov_Def_Descuentos_ListKey(pConexion, pEmp_Id, pDefDesc_Id)
    End Function

    Public Function Prov_Def_Descuentos_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Prov_Def_Descuentos_List
        Return New TCatalogo().Prov_Def_Descuentos_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The article-by-supplier discount lookup uses company, supplier and a String article id.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Lista_Articulo_x_Proveedor(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogoAux2.Prov_Def_Descuentos_Lista_Articulo_x_Proveedor
        Return New TCatalogo().Prov_Def_Descuentos_Lista_Articulo_x_Proveedor(pConexion, pEmp_Id, pProv_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' The x_Fechas variant adds pAgencia_Id and a pMonto Double but no date argument. Any date it
    ''' uses comes from within TCatalogo.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Lista_AxP_x_Fechas(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pArticulo_Id As String, pMonto As Double) As DataSet Implements IWCFCatalogoAux2.Prov_Def_Descuentos_Lista_AxP_x_Fechas
        Return New TCatalogo().Prov_Def_Descuentos_Lista_AxP_x_Fechas(pConexion, pEmp_Id, pProv_Id, pAgencia_Id, pArticulo_Id, pMonto)
    End Function

    ''' <summary>
    ''' Price-change headers are keyed by company, branch and a Long pPrecios_id.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_Insert(pConexion As String, pDatos As TRegCambioPrecios) As String Implements IWCFCatalogoAux2.Cambio_Precio_Encabezado_Insert
        Return New TCatalogo().Cambio_Precio_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Cambio_Precio_Encabezado_Update(pConexion As String, pDatos As TRegCambioPrecios) As String Implements IWCFCatalogoAux2.Cambio_Precio_Encabezado_Update
        Return New TCatalogo().Cambio_Precio_Encabezado_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete uses the same company, branch and Long id as ListKey.
    ''' </summary>
    Public Function Cambio_Precio_Encabezado_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrecios_id As Long) As String Implements IWCFCatalogoAux2.Cambio_Precio_Encabezado_Delete
        Return New TCatalogo().Cambio_Precio_Encabezado_Delete(pConexion, pEmp_id, pSuc_id, pPrecios_id)
    End Function

    Public Function Cambio_Precio_Encabezado_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrecios_id As Long) As TRegCambioPrecios Implements IWCFCatalogoAux2.Cambio_Precio_Encabezado_ListKey
        Return New TCatalogo().Cambio_Precio_Encabezado_ListKey(pConexion, pEmp_id, pSuc_id, pPrecios_id)
    End Function

    Public Function Cambio_Precio_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux2.Cambio_Precio_Encabezado_List
        Return New TCatalogo().Cambio_Precio_Encabezado_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Applying a price change takes the whole TRegCambioPrecios, not just its key.
    ''' </summary>
    Public Function Cambio_Precio_Aplicar(pConexion As String, pDatos As TRegCambioPrecios) As String Implements IWCFCatalogoAux2.Cambio_Precio_Aplicar
        Return New TCatalogo().Cambio_Precio_Aplicar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pPrecio_Id is an Integer here, so it accepts ids only up to 2147483647, a narrower range
    ''' than the Long that ListKey and Delete take. pPrecio_Corporativo is a Boolean switch passed
    ''' through.
    ''' </summary>
    Public Function Cambio_Precio_Anular(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrecio_Id As Integer, pUsuario_Id As Integer, pPrecio_Corporativo As Boolean) As String Implements IWCFCatalogoAux2.Cambio_Precio_Anular
        Return New TCatalogo().Cambio_Precio_Anular(pConexion, pEmp_Id, pSuc_Id, pPrecio_Id, pUsuario_Id, pPrecio_Corporativo)
    End Function

    ''' <summary>
    ''' Articles go in as a DataSet with company and branch ids, and a DataSet comes back. This is
    ''' the only operation in the class that both takes and returns a DataSet.
    ''' </summary>
    Public Function Cambio_Precio_Verifica_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDsArticulos As DataSet) As DataSet Implements IWCFCatalogoAux2.Cambio_Precio_Verifica_Articulos
        Return New TCatalogo().Cambio_Precio_Verifica_Articulos(pConexion, pEmp_Id, pSuc_Id, pDsArticulos)
    End Function
    ''' <summary>
    ''' The service name says FacturaObservacionGrupo, but the business method is
    ''' TCatalogo.ObservacionGrupo_ListKey.
    ''' </summary>
    Public Function FacturaObservacionGrupo_ListKey(pConexion As String, pEmp_Id As Integer, pGrupoObserv_Id As Integer) As TRegObservacionGrupo Implements IWCFCatalogoAux2.FacturaObservacionGrupo_ListKey
        Return New TCatalogo().ObservacionGrupo_ListKey(pConexion, pEmp_Id, pGrupoObserv_Id)
    End Function

    ''' <summary>
    ''' Returns a typed diagnostic list driven by the filter, from TCatalogo.Diagnostico_Lista.
    ''' </summary>
    Public Function Diagnostico_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDiagnostico) Implements IWCFCatalogoAux2.Diagnostico_Lista
        Return New TCatalogo().Diagnostico_Lista(pConexion, pParam)
    End Function

End Class
