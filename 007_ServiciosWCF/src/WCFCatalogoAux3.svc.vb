' Publishes the operations of the IWCFCatalogoAux3 service contract as thin pass-through methods.
' These are groups of Insert, Update, Delete, ListKey and List calls, plus a few special actions,
' for many record kinds such as Taller, Especificacion, FacturaObservacion, Autorizador, Comision
' and Promocion_Cupon. Nearly every operation creates a TCatalogo inline (a few use TFacturacion
' or TExpress), passes its arguments in the same order and unchanged, and returns that object's
' result as is, so real behaviour and validation live in those ControlBussness classes. The class
' declares no fields, so nothing is shared between calls and this layer imposes no call order.
' AXB_ListKey_HandHeld is the one method with its own logic: it parses a pipe-delimited request
' and builds a pipe-delimited reply line.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required means the service only activates when the hosting configuration turns on ASP.NET
''' compatibility mode; with that switch off, WCF refuses to open the service host at startup. In
''' return, calls run through the ASP.NET pipeline, so HttpContext and session state are available
''' during a call to the TCatalogo, TFacturacion and TExpress code reached from here. Removing the
''' attribute or changing the mode changes what that downstream code can rely on.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCatalogoAux3
    Implements IWCFCatalogoAux3

    ''' <summary>
    ''' The body is empty, so a call returns at once with no side effect; only the round trip to the
    ''' service is exercised.
    ''' </summary>
    Public Sub DoWork() Implements IWCFCatalogoAux3.DoWork
    End Sub
#Region "Entrega_Direcciones"
    ''' <summary>
    ''' Pattern shared by almost every member below: a TCatalogo is created inline, used for exactly
    ''' one call and then dropped, so no state carries from one request to the next through this
    ''' class. pConexion and the other arguments reach TCatalogo unchanged. No Try/Catch wraps the
    ''' call, so an exception raised inside TCatalogo leaves this method and the WCF runtime reports
    ''' it to the client as a fault. The String result is returned exactly as TCatalogo produced it;
    ''' this layer adds no status text of its own.
    ''' </summary>
    Public Function Entrega_Direcciones_Insert(pConexion As String, pDatos As TRegDirecciones) As String Implements IWCFCatalogoAux3.Entrega_Direcciones_Insert
        Return (New TCatalogo).Entrega_Direcciones_Insert(pConexion, pDatos)
    End Function

    Public Function Entrega_Direcciones_Update(pConexion As String, pDatos As TRegDirecciones) As String Implements IWCFCatalogoAux3.Entrega_Direcciones_Update
        Return (New TCatalogo).Entrega_Direcciones_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The record is identified by the pair of company id and entrega id alone. Both are plain
    ''' Integers with no range check here, so 0 or negative values reach TCatalogo as given, and
    ''' whatever it does with a key that matches no row is what the client sees.
    ''' </summary>
    Public Function Entrega_Direcciones_Delete(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) As String Implements IWCFCatalogoAux3.Entrega_Direcciones_Delete
        Return (New TCatalogo).Entrega_Direcciones_Delete(pConexion, pEmp_id, pEntrega_id)
    End Function

    ''' <summary>
    ''' The TRegDirecciones returned is serialized by WCF into the reply, so the client works on its
    ''' own copy; edits made to it on the client side take effect only when the client sends the
    ''' record back through Entrega_Direcciones_Update.
    ''' </summary>
    Public Function Entrega_Direcciones_ListKey(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) As TRegDirecciones Implements IWCFCatalogoAux3.Entrega_Direcciones_ListKey
        Return (New TCatalogo).Entrega_Direcciones_ListKey(pConexion, pEmp_id, pEntrega_id)
    End Function

    ''' <summary>
    ''' The contract name ends in _List, but the target is TCatalogo.Entrega_Direcciones_Lista, the
    ''' variant that yields a typed List(Of TRegDirecciones) rather than a DataSet. Keep that
    ''' pairing in mind when renaming either side. The ParamFilter is handed over untouched, so
    ''' which of its fields take effect is decided entirely inside TCatalogo.
    ''' </summary>
    Public Function Entrega_Direcciones_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDirecciones) Implements IWCFCatalogoAux3.Entrega_Direcciones_List
        Return (New TCatalogo).Entrega_Direcciones_Lista(pConexion, pParam)
    End Function

#End Region
#Region "Inv_Conteo_DiasNoContar"
    Public Function Inv_Conteo_DiasNoContar_Insert(pConexion As String, pDatos As TRegConteoDiasNoContar) As String Implements IWCFCatalogoAux3.Inv_Conteo_DiasNoContar_Insert
        Return (New TCatalogo).Inv_Conteo_DiasNoContar_Insert(pConexion, pDatos)
    End Function

    Public Function Inv_Conteo_DiasNoContar_Update(pConexion As String, pDatos As TRegConteoDiasNoContar) As String Implements IWCFCatalogoAux3.Inv_Conteo_DiasNoContar_Update
        Return (New TCatalogo).Inv_Conteo_DiasNoContar_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete and ListKey for this record take a three-part key: company id, a day number and a
    ''' month number, in that order. A call with pEmp_id 1, pNoCont_Dia 25 and pNoCont_Mes 12
    ''' reaches TCatalogo as 1, 25, 12. Because all three are Integers and nothing here checks
    ''' ranges, swapping day and month at the caller still compiles and silently addresses a
    ''' different key.
    ''' </summary>
    Public Function Inv_Conteo_DiasNoContar_Delete(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, pNoCont_Mes As Integer) As String Implements IWCFCatalogoAux3.Inv_Conteo_DiasNoContar_Delete
        Return (New TCatalogo).Inv_Conteo_DiasNoContar_Delete(pConexion, pEmp_id, pNoCont_Dia, pNoCont_Mes)
    End Function

    Public Function Inv_Conteo_DiasNoContar_ListKey(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, pNoCont_Mes As Integer) As TRegConteoDiasNoContar Implements IWCFCatalogoAux3.Inv_Conteo_DiasNoContar_ListKey
        Return (New TCatalogo).Inv_Conteo_DiasNoContar_ListKey(pConexion, pEmp_id, pNoCont_Dia, pNoCont_Mes)
    End Function

    ''' <summary>
    ''' Unlike Entrega_Direcciones_List, the rows come back as an untyped DataSet. Clients therefore
    ''' read them by table and column name, and a column change in TCatalogo's result shows up only
    ''' at run time on the client.
    ''' </summary>
    Public Function Inv_Conteo_DiasNoContar_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Inv_Conteo_DiasNoContar_List
        Return (New TCatalogo).Inv_Conteo_DiasNoContar_List(pConexion, pParam)
    End Function

#End Region
#Region "Taller"

    ''' <summary>
    ''' Taller follows the common five-call shape keyed by company id and taller id. Insert and
    ''' Update carry a whole TRegTaller, while Delete and ListKey carry only the key. To change one
    ''' field, a client has to send a complete TRegTaller back, typically one it first fetched
    ''' through Taller_ListKey.
    ''' </summary>
    Public Function Taller_Insert(pConexion As String, pDatos As TRegTaller) As String Implements IWCFCatalogoAux3.Taller_Insert
        Return (New TCatalogo).Taller_Insert(pConexion, pDatos)
    End Function

    Public Function Taller_Update(pConexion As String, pDatos As TRegTaller) As String Implements IWCFCatalogoAux3.Taller_Update
        Return (New TCatalogo).Taller_Update(pConexion, pDatos)
    End Function

    Public Function Taller_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As String Implements IWCFCatalogoAux3.Taller_Delete
        Return (New TCatalogo).Taller_Delete(pConexion, pEmp_Id, pTaller_Id)
    End Function

    Public Function Taller_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As TRegTaller Implements IWCFCatalogoAux3.Taller_ListKey
        Return (New TCatalogo).Taller_ListKey(pConexion, pEmp_Id, pTaller_Id)
    End Function

    Public Function Taller_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_List
        Return (New TCatalogo).Taller_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Taller_List and this operation both accept a ParamFilter and return a DataSet; they differ
    ''' only in which TCatalogo method runs. Any difference in the rows or columns they produce,
    ''' including how a branch restriction is applied, comes from that method and from what the
    ''' caller put in the filter.
    ''' </summary>
    Public Function Taller_Lista_Para_Busqueda_X_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Lista_Para_Busqueda_X_Sucursal
        Return (New TCatalogo).Taller_Lista_Para_Busqueda_X_Sucursal(pConexion, pParam)
    End Function

#End Region
#Region "Taller_Cliente"

    ''' <summary>
    ''' In the Taller_Cliente calls the client id is a Long while the company id stays Integer. A
    ''' client id above 2,147,483,647 is therefore valid here, even though it would not fit the
    ''' Integer ids used for most other records in this class.
    ''' </summary>
    Public Function Taller_Cliente_Insert(pConexion As String, pDatos As TRegTallerCliente) As String Implements IWCFCatalogoAux3.Taller_Cliente_Insert
        Return (New TCatalogo).Taller_Cliente_Insert(pConexion, pDatos)
    End Function

    Public Function Taller_Cliente_Update(pConexion As String, pDatos As TRegTallerCliente) As String Implements IWCFCatalogoAux3.Taller_Cliente_Update
        Return (New TCatalogo).Taller_Cliente_Update(pConexion, pDatos)
    End Function

    Public Function Taller_Cliente_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String Implements IWCFCatalogoAux3.Taller_Cliente_Delete
        Return (New TCatalogo).Taller_Cliente_Delete(pConexion, pEmp_Id, pCliente_Id)
    End Function

    Public Function Taller_Cliente_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As TRegTallerCliente Implements IWCFCatalogoAux3.Taller_Cliente_ListKey
        Return (New TCatalogo).Taller_Cliente_ListKey(pConexion, pEmp_Id, pCliente_Id)
    End Function

    Public Function Taller_Cliente_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Cliente_List
        Return (New TCatalogo).Taller_Cliente_List(pConexion, pParam)
    End Function

#End Region
#Region "ParamTaller"
    ''' <summary>
    ''' Only two operations exist for this record. A single Save covers both creating and changing
    ''' it, and a List that, despite its name, returns one TRegParamTaller for a company id and
    ''' taller id pair rather than a collection.
    ''' </summary>
    Public Function ParametroTaller_Save(pConexion As String, pDatos As TRegParamTaller) As String Implements IWCFCatalogoAux3.ParametroTaller_Save
        Return (New TCatalogo).ParametroTaller_Save(pConexion, pDatos)
    End Function
    Public Function ParametroTaller_List(pConexion As String, pEmp_id As Integer, pTaller_id As Integer) As TRegParamTaller Implements IWCFCatalogoAux3.ParametroTaller_List
        Return (New TCatalogo).ParametroTaller_List(pConexion, pEmp_id, pTaller_id)
    End Function
#End Region
#Region "Taller_Tecnico"

    ''' <summary>
    ''' Technician records are keyed by company id and a Long technician id; Insert and Update send
    ''' the whole TRegTallerTecnico, while Delete and ListKey send only those two values in that
    ''' order.
    ''' </summary>
    Public Function Taller_Tecnico_Insert(pConexion As String, pDatos As TRegTallerTecnico) As String Implements IWCFCatalogoAux3.Taller_Tecnico_Insert
        Return (New TCatalogo).Taller_Tecnico_Insert(pConexion, pDatos)
    End Function

    Public Function Taller_Tecnico_Update(pConexion As String, pDatos As TRegTallerTecnico) As String Implements IWCFCatalogoAux3.Taller_Tecnico_Update
        Return (New TCatalogo).Taller_Tecnico_Update(pConexion, pDatos)
    End Function

    Public Function Taller_Tecnico_Delete(pConexion As String, pEmp_Id As Integer, pTecnico_Id As Long) As String Implements IWCFCatalogoAux3.Taller_Tecnico_Delete
        Return (New TCatalogo).Taller_Tecnico_Delete(pConexion, pEmp_Id, pTecnico_Id)
    End Function

    Public Function Taller_Tecnico_ListKey(pConexion As String, pEmp_Id As Integer, pTecnico_Id As Long) As TRegTallerTecnico Implements IWCFCatalogoAux3.Taller_Tecnico_ListKey
        Return (New TCatalogo).Taller_Tecnico_ListKey(pConexion, pEmp_Id, pTecnico_Id)
    End Function

    Public Function Taller_Tecnico_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Tecnico_List
        Return (New TCatalogo).Taller_Tecnico_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Only pConexion is passed here, with no ParamFilter, company or taller id. Whatever scope the
    ''' tree covers is therefore fixed inside TCatalogo.Taller_Tecnico_List_Arbol, and a client
    ''' cannot narrow it through this operation.
    ''' </summary>
    Public Function Taller_Tecnico_List_Arbol(pConexion As String) As DataSet Implements IWCFCatalogoAux3.Taller_Tecnico_List_Arbol
        Return (New TCatalogo).Taller_Tecnico_List_Arbol(pConexion)
    End Function

#End Region
#Region "Taller_Desperfecto"

    Public Function Taller_Desperfecto_Insert(pConexion As String, pDatos As TRegTallerDesperfecto) As String Implements IWCFCatalogoAux3.Taller_Desperfecto_Insert
        Return (New TCatalogo).Taller_Desperfecto_Insert(pConexion, pDatos)
    End Function

    Public Function Taller_Desperfecto_Update(pConexion As String, pDatos As TRegTallerDesperfecto) As String Implements IWCFCatalogoAux3.Taller_Desperfecto_Update
        Return (New TCatalogo).Taller_Desperfecto_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The desperfecto key has five Integer parts in this order: company, categoria, subcategoria,
    ''' marca and desperfecto. They are passed positionally, so a call (1, 4, 7, 2, 15) reaches
    ''' TCatalogo with categoria 4 and marca 2. Exchanging two arguments at the caller still
    ''' compiles and addresses another row. ListKey uses the same order.
    ''' </summary>
    Public Function Taller_Desperfecto_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubcategoria_Id As Integer, pMarca_Id As Integer, pDesperfecto_Id As Integer) As String Implements IWCFCatalogoAux3.Taller_Desperfecto_Delete
        Return (New TCatalogo).Taller_Desperfecto_Delete(pConexion, pEmp_Id, pCategoria_Id, pSubcategoria_Id, pMarca_Id, pDesperfecto_Id)
    End Function

    Public Function Taller_Desperfecto_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubcategoria_Id As Integer, pMarca_Id As Integer, pDesperfecto_Id As Integer) As TRegTallerDesperfecto Implements IWCFCatalogoAux3.Taller_Desperfecto_ListKey
        Return (New TCatalogo).Taller_Desperfecto_ListKey(pConexion, pEmp_Id, pCategoria_Id, pSubcategoria_Id, pMarca_Id, pDesperfecto_Id)
    End Function

    Public Function Taller_Desperfecto_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Desperfecto_List
        Return (New TCatalogo).Taller_Desperfecto_List(pConexion, pParam)
    End Function

#End Region
#Region "Taller_Reparacion"

    ''' <summary>
    ''' Reparacion records carry a three-part key of company id, taller id and a Long reparacion id,
    ''' used by Delete and ListKey. The region also holds workflow actions, such as technician
    ''' assignment, state change and pre-invoice loading, that are forwarded in the same
    ''' pass-through way.
    ''' </summary>
    Public Function Taller_Reparacion_Insert(pConexion As String, pDatos As TRegTallerReparacion) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Insert
        Return (New TCatalogo).Taller_Reparacion_Insert(pConexion, pDatos)
    End Function

    Public Function Taller_Reparacion_Update(pConexion As String, pDatos As TRegTallerReparacion) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Update
        Return (New TCatalogo).Taller_Reparacion_Update(pConexion, pDatos)
    End Function

    Public Function Taller_Reparacion_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Delete
        Return (New TCatalogo).Taller_Reparacion_Delete(pConexion, pEmp_Id, pTaller_Id, pReparacion_Id)
    End Function

    Public Function Taller_Reparacion_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As TRegTallerReparacion Implements IWCFCatalogoAux3.Taller_Reparacion_ListKey
        Return (New TCatalogo).Taller_Reparacion_ListKey(pConexion, pEmp_Id, pTaller_Id, pReparacion_Id)
    End Function

    Public Function Taller_Reparacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_List
        Return (New TCatalogo).Taller_Reparacion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This operation filters with a TRegTallerArticulo record instead of a ParamFilter. Which of
    ''' its fields act as criteria is decided by TCatalogo.Taller_Reparacion_Filtrar_Articulos.
    ''' </summary>
    Public Function Taller_Reparacion_Filtrar_Articulos(pConexion As String, pRegTallerArt As TRegTallerArticulo) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_Filtrar_Articulos
        Return (New TCatalogo).Taller_Reparacion_Filtrar_Articulos(pConexion, pRegTallerArt)
    End Function

    ''' <summary>
    ''' Both Asignar_Tecnico and Cambiar_Estado receive a full TRegTallerReparacion instead of
    ''' separate ids. The client must fill in the key fields together with the technician or state
    ''' it wants applied; which fields are read is up to TCatalogo.
    ''' </summary>
    Public Function Taller_Reparacion_Asignar_Tecnico(pConexion As String, pDatos As TRegTallerReparacion) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Asignar_Tecnico
        Return (New TCatalogo).Taller_Reparacion_Asignar_Tecnico(pConexion, pDatos)
    End Function

    Public Function Taller_Reparacion_Cambiar_Estado(pConexion As String, pDatos As TRegTallerReparacion) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Cambiar_Estado
        Return (New TCatalogo).Taller_Reparacion_Cambiar_Estado(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' In this operation the repair id pRep_Id is an Integer, whereas Delete and ListKey in this
    ''' region take a Long. Only ids up to 2,147,483,647 can be sent here; an id of 3,000,000,000 is
    ''' accepted by Taller_Reparacion_Delete but cannot be expressed in this call. The X, Y and Z
    ''' positions are Integers forwarded without range checks.
    ''' </summary>
    Public Function Taller_Reparacion_Actualizar_Posiciones_Bodega(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pRep_Id As Integer, pPosX As Integer, pPosY As Integer, pPosZ As Integer) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Actualizar_Posiciones_Bodega
        Return (New TCatalogo).Taller_Reparacion_Actualizar_Posiciones_Bodega(pConexion, pEmp_Id, pTaller_Id, pRep_Id, pPosX, pPosY, pPosZ)
    End Function

    ''' <summary>
    ''' The state list needs no company or filter, only pConexion, so every caller gets whatever
    ''' TCatalogo.Taller_Reparacion_Estados_List returns for that value.
    ''' </summary>
    Public Function Taller_Reparacion_Estados_List(pConexion As String) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_Estados_List
        Return (New TCatalogo).Taller_Reparacion_Estados_List(pConexion)
    End Function

    Public Function Taller_Reparacion_List_x_Tecnico(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_List_x_Tecnico
        Return (New TCatalogo).Taller_Reparacion_List_x_Tecnico(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Unlike the other repair lookups, this one also takes a branch id, pSuc_Id, placed between
    ''' the company and taller ids. The argument order is company, branch, taller, reparacion.
    ''' </summary>
    Public Function Taller_Reparacion_Cargar_Para_Prefactura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_Cargar_Para_Prefactura
        Return (New TCatalogo).Taller_Reparacion_Cargar_Para_Prefactura(pConexion, pEmp_Id, pSuc_Id, pTaller_Id, pReparacion_Id)
    End Function

    Public Function Taller_Reparacion_List_x_Facturar(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_List_x_Facturar
        Return (New TCatalogo).Taller_Reparacion_List_x_Facturar(pConexion, pParam)
    End Function

#End Region
#Region "Taller_Repuesto"

    ''' <summary>
    ''' Repuesto_Insert takes a header record plus a detail DataSet, while Repuesto_Update takes
    ''' only the header. Changes to detail rows therefore go through Aplicar or Desaplicar rather
    ''' than Update.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Insert(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Insert
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Insert(pConexion, pDatos, pDetalle)
    End Function

    Public Function Taller_Reparacion_Repuesto_Update(pConexion As String, pDatos As TRegTallerRepuesto) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Update
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Update(pConexion, pDatos)
    End Function

    Public Function Taller_Reparacion_Repuesto_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Delete
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Delete(pConexion, pEmp_Id, pTaller_Id, pReparacion_Id, pRepuesto_Id)
    End Function

    Public Function Taller_Reparacion_Repuesto_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As TRegTallerRepuesto Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_ListKey
        Return (New TCatalogo).Taller_Reparacion_Repuesto_ListKey(pConexion, pEmp_Id, pTaller_Id, pReparacion_Id, pRepuesto_Id)
    End Function

    Public Function Taller_Reparacion_Repuesto_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_List
        Return (New TCatalogo).Taller_Reparacion_Repuesto_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Aplicar and Desaplicar share an identical signature: the header, the detail DataSet and the
    ''' pEsGarantia flag. Both pass all four values straight to the TCatalogo method of the same
    ''' name, so the only difference between them is which of those two methods runs.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Aplicar(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet, pEsGarantia As Boolean) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Aplicar
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Aplicar(pConexion, pDatos, pDetalle, pEsGarantia)
    End Function

    Public Function Taller_Reparacion_Repuesto_Desaplicar(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet, pEsGarantia As Boolean) As String Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Desaplicar
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Desaplicar(pConexion, pDatos, pDetalle, pEsGarantia)
    End Function

    ''' <summary>
    ''' This is the only operation in the region that returns an Integer. Its key mixes three
    ''' Integer ids (company, branch, bodega) with a String article id, pArt_Id, passed last.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Verificar_Existencia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBod_Id As Integer, pArt_Id As String) As Integer Implements IWCFCatalogoAux3.Taller_Reparacion_Repuesto_Verificar_Existencia
        Return (New TCatalogo).Taller_Reparacion_Repuesto_Verificar_Existencia(pConexion, pEmp_Id, pSuc_Id, pBod_Id, pArt_Id)
    End Function
#End Region
#Region "Carga de Documentos mediante Excel"
    ''' <summary>
    ''' No pConexion is taken. The single pArchivoExcell string goes to TCatalogo.Carga_Excell, a
    ''' method whose name differs from this operation's, and what that string must contain is
    ''' defined there. The DataSet comes back unchanged.
    ''' </summary>
    Public Function Carga_Archivo(pArchivoExcell As String) As DataSet Implements IWCFCatalogoAux3.Carga_Archivo
        Return (New TCatalogo()).Carga_Excell(pArchivoExcell)
    End Function
    ''' <summary>
    ''' Archivo_Insert forwards a TRegArchivo with the pConexion value and returns TCatalogo's
    ''' String; it has no link in this class to Carga_Archivo, so any call order between the two is
    ''' left to the client.
    ''' </summary>
    Public Function Archivo_Insert(pConexion As String, pDatos As TRegArchivo) As String Implements IWCFCatalogoAux3.Archivo_Insert
        Return (New TCatalogo()).Archivo_Insert(pConexion, pDatos)
    End Function
#End Region
#Region "Pedido_Web_Status"
    ''' <summary>
    ''' The status list is scoped by company id, a Long client id and a branch id, passed in that
    ''' order; note that the branch comes after the client here.
    ''' </summary>
    Public Function Pedido_Web_Status_List(pConexion As String, pEmp_id As Integer, pCliente_id As Long, pSuc_id As Integer) As DataSet Implements IWCFCatalogoAux3.Pedido_Web_Status_List
        Return (New TCatalogo).Pedido_Web_Status_List(pConexion, pEmp_id, pCliente_id, pSuc_id)
    End Function
    ''' <summary>
    ''' Detail lookup keyed by company, branch, a Long prefactura id and a Long proceso id. Both
    ''' Long values are forwarded without any check against the rows of Pedido_Web_Status_List.
    ''' </summary>
    Public Function Pedido_Web_Status_List_Detalle(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pProceso_id As Long) As DataSet Implements IWCFCatalogoAux3.Pedido_Web_Status_List_Detalle
        Return (New TCatalogo).Pedido_Web_Status_List_Detalle(pConexion, pEmp_id, pSuc_id, pPrefactura_id, pProceso_id)
    End Function
    Public Function Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura(pConexion As String, pEmp_id As Integer) As DataSet Implements IWCFCatalogoAux3.Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura
        Return (New TCatalogo).Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura(pConexion, pEmp_id)
    End Function
    ''' <summary>
    ''' The web order id pPedidoWeb_Id is an Integer here, while Pedido_Web_Estatus_ListKey takes
    ''' the same kind of id as a Long. Only values up to 2,147,483,647 can reach this update.
    ''' </summary>
    Public Function Pedido_Web_Actualiza_Estado(pConexion As String, pEmp_Id As Integer, pPedidoWeb_Id As Integer, pSuc_Id As Integer) As String Implements IWCFCatalogoAux3.Pedido_Web_Actualiza_Estado
        Return (New TCatalogo).Pedido_Web_Actualiza_Estado(pConexion, pEmp_Id, pPedidoWeb_Id, pSuc_Id)
    End Function
#End Region
#Region "Cliente_Tarjeta"

    ''' <summary>
    ''' Card records are keyed by company id, a Long client id and an Integer tarjeta detalle id.
    ''' Cliente_Tarjeta_List maps to TCatalogo.Cliente_Tarjeta_Lista and returns a typed List rather
    ''' than a DataSet.
    ''' </summary>
    Public Function Cliente_Tarjeta_Insert(pConexion As String, pDatos As TRegClienteTarjeta) As String Implements IWCFCatalogoAux3.Cliente_Tarjeta_Insert
        Return (New TCatalogo).Cliente_Tarjeta_Insert(pConexion, pDatos)
    End Function

    Public Function Cliente_Tarjeta_Update(pConexion As String, pDatos As TRegClienteTarjeta) As String Implements IWCFCatalogoAux3.Cliente_Tarjeta_Update
        Return (New TCatalogo).Cliente_Tarjeta_Update(pConexion, pDatos)
    End Function

    Public Function Cliente_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As String Implements IWCFCatalogoAux3.Cliente_Tarjeta_Delete
        Return (New TCatalogo).Cliente_Tarjeta_Delete(pConexion, pEmp_Id, pCliente_Id, pTarjeta_Detalle_Id)
    End Function

    Public Function Cliente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As TRegClienteTarjeta Implements IWCFCatalogoAux3.Cliente_Tarjeta_ListKey
        Return (New TCatalogo).Cliente_Tarjeta_ListKey(pConexion, pEmp_Id, pCliente_Id, pTarjeta_Detalle_Id)
    End Function

    Public Function Cliente_Tarjeta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteTarjeta) Implements IWCFCatalogoAux3.Cliente_Tarjeta_List
        Return (New TCatalogo).Cliente_Tarjeta_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Asociar carries a whole DataSet in one call instead of a single TRegClienteTarjeta. How many
    ''' rows it handles, and whether they succeed or fail together, is decided in
    ''' TCatalogo.Cliente_Tarjeta_Asociar.
    ''' </summary>
    Public Function Cliente_Tarjeta_Asociar(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux3.Cliente_Tarjeta_Asociar
        Return (New TCatalogo).Cliente_Tarjeta_Asociar(pConexion, pData)
    End Function

#End Region
#Region "Proveedor_Agencia"

    ''' <summary>
    ''' Although the region is labelled Proveedor_Agencia, its operations are named
    ''' Sucursal_Proveedor_* and carry TRegProveedorAgencia records. The key is company id, provider
    ''' id and a sucursal-provider id, in that order.
    ''' </summary>
    Public Function Sucursal_Proveedor_Insert(pConexion As String, pDatos As TRegProveedorAgencia) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Insert
        Return (New TCatalogo).Sucursal_Proveedor_Insert(pConexion, pDatos)
    End Function

    Public Function Sucursal_Proveedor_Update(pConexion As String, pDatos As TRegProveedorAgencia) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Update
        Return (New TCatalogo).Sucursal_Proveedor_Update(pConexion, pDatos)
    End Function

    Public Function Sucursal_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Delete
        Return (New TCatalogo).Sucursal_Proveedor_Delete(pConexion, pEmp_Id, pProv_Id, pSucProv_Id)
    End Function

    Public Function Sucursal_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As TRegProveedorAgencia Implements IWCFCatalogoAux3.Sucursal_Proveedor_ListKey
        Return (New TCatalogo).Sucursal_Proveedor_ListKey(pConexion, pEmp_Id, pProv_Id, pSucProv_Id)
    End Function

    Public Function Sucursal_Proveedor_List(pConexion As String, pParam As ParamFilter) As List(Of TRegProveedorAgencia) Implements IWCFCatalogoAux3.Sucursal_Proveedor_List
        Return (New TCatalogo).Sucursal_Proveedor_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Forwards an origin and a destination agency id after the company and provider ids. Both are
    ''' Integers, and nothing here prevents them from being equal.
    ''' </summary>
    Public Function Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Origen_Id As Integer, pAgencia_Destino_Id As Integer) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor
        Return (New TCatalogo).Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor(pConexion, pEmp_Id, pProv_Id, pAgencia_Origen_Id, pAgencia_Destino_Id)
    End Function

    Public Function Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor(pConexion As String, pEmp_Id As Integer, pAgencia_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogoAux3.Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor
        Return (New TCatalogo).Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor(pConexion, pEmp_Id, pAgencia_Id, pProv_Id, pArticulo_Id)
    End Function


    ''' <summary>
    ''' GetDatos_Asociar and SetDatos_Asociar work as a read and write pair: the first returns a
    ''' DataSet chosen by a ParamFilter, and the second saves one TRegArticuloXProveedorAgencia. The
    ''' pAsociarAgencias Boolean is forwarded unchanged, and TCatalogo decides what it adds to the
    ''' save.
    ''' </summary>
    Public Function GetDatos_Asociar(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.GetDatos_Asociar
        Return (New TCatalogo).GetDatos_Asociar(pConexion, pParam)
    End Function

    Public Function SetDatos_Asociar(pConexion As String, pDatos As TRegArticuloXProveedorAgencia, pAsociarAgencias As Boolean) As String Implements IWCFCatalogoAux3.SetDatos_Asociar
        Return (New TCatalogo).SetDatos_Asociar(pConexion, pDatos, pAsociarAgencias)
    End Function

    ''' <summary>
    ''' A single free-text pValor is forwarded along with the company id. Whether it is matched
    ''' against the provider id, the name or both is decided by
    ''' TCatalogo.Proveedor_Lista_x_Id_Nombre.
    ''' </summary>
    Public Function Proveedor_Lista_x_Id_Nombre(pConexion As String, pEmp_Id As Integer, pValor As String) As DataSet Implements IWCFCatalogoAux3.Proveedor_Lista_x_Id_Nombre
        Return (New TCatalogo).Proveedor_Lista_x_Id_Nombre(pConexion, pEmp_Id, pValor)
    End Function

#End Region
#Region "Proveedor_Agencia_Ftp"
    Public Function Sucursal_Proveedor_Ftp_Insert(pConexion As String, pDatos As TRegProveedorAgenciaFtp) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Ftp_Insert
        Return (New TCatalogo).Sucursal_Proveedor_Ftp_Insert(pConexion, pDatos)
    End Function

    Public Function Sucursal_Proveedor_Ftp_Update(pConexion As String, pDatos As TRegProveedorAgenciaFtp) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Ftp_Update
        Return (New TCatalogo).Sucursal_Proveedor_Ftp_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Ftp Delete takes the three-part company, provider and sucursal-provider key, while
    ''' Ftp_ListKey adds a fourth value, pFtp_id. The delete call therefore carries no ftp id of its
    ''' own.
    ''' </summary>
    Public Function Sucursal_Proveedor_Ftp_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As String Implements IWCFCatalogoAux3.Sucursal_Proveedor_Ftp_Delete
        Return (New TCatalogo).Sucursal_Proveedor_Ftp_Delete(pConexion, pEmp_Id, pProv_Id, pSucProv_Id)
    End Function

    Public Function Sucursal_Proveedor_Ftp_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer, pFtp_id As Integer) As TRegProveedorAgenciaFtp Implements IWCFCatalogoAux3.Sucursal_Proveedor_Ftp_ListKey
        Return (New TCatalogo).Sucursal_Proveedor_Ftp_ListKey(pConexion, pEmp_Id, pProv_Id, pSucProv_Id, pFtp_id)
    End Function

    Public Function Sucursal_Proveedor_Ftp_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Sucursal_Proveedor_Ftp_List
        Return (New TCatalogo).Sucursal_Proveedor_Ftp_List(pConexion, pParam)
    End Function
#End Region
#Region "Articulo_x_Proveedor_Agencia"

    Public Function Articulo_x_Proveedor_Agencia_Insert(pConexion As String, pDatos As TRegArticuloXProveedorAgencia) As String Implements IWCFCatalogoAux3.Articulo_x_Proveedor_Agencia_Insert
        Return (New TCatalogo).Articulo_x_Proveedor_Agencia_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update takes a discount DataSet besides the record, but Insert does not. Discounts for a new
    ''' association can only be sent in a later Update. The key used by Delete and ListKey is
    ''' company id, String article id, provider id and agency id.
    ''' </summary>
    Public Function Articulo_x_Proveedor_Agencia_Update(pConexion As String, pDatos As TRegArticuloXProveedorAgencia, pDescuentos As System.Data.DataSet) As String Implements IWCFCatalogoAux3.Articulo_x_Proveedor_Agencia_Update
        Return (New TCatalogo).Articulo_x_Proveedor_Agencia_Update(pConexion, pDatos, pDescuentos)
    End Function

    Public Function Articulo_x_Proveedor_Agencia_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer, pAgencia_Id As Integer) As String Implements IWCFCatalogoAux3.Articulo_x_Proveedor_Agencia_Delete
        Return (New TCatalogo).Articulo_x_Proveedor_Agencia_Delete(pConexion, pEmp_Id, pArticulo_Id, pProv_Id, pAgencia_Id)
    End Function

    Public Function Articulo_x_Proveedor_Agencia_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer, pAgencia_Id As Integer) As TRegArticuloXProveedorAgencia Implements IWCFCatalogoAux3.Articulo_x_Proveedor_Agencia_ListKey
        Return (New TCatalogo).Articulo_x_Proveedor_Agencia_ListKey(pConexion, pEmp_Id, pArticulo_Id, pProv_Id, pAgencia_Id)
    End Function

    Public Function Articulo_x_Proveedor_Agencia_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloXProveedorAgencia) Implements IWCFCatalogoAux3.Articulo_x_Proveedor_Agencia_List
        Return (New TCatalogo).Articulo_x_Proveedor_Agencia_Lista(pConexion, pParam)
    End Function

#End Region
#Region "GLN"

    Public Function GLN_Insert(pConexion As String, pDatos As TRegGLN) As String Implements IWCFCatalogoAux3.GLN_Insert
        Return (New TCatalogo).GLN_Insert(pConexion, pDatos)
    End Function

    Public Function GLN_Update(pConexion As String, pDatos As TRegGLN) As String Implements IWCFCatalogoAux3.GLN_Update
        Return (New TCatalogo).GLN_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The GLN id is a String key, not a number, so leading zeros and letters reach TCatalogo
    ''' exactly as sent.
    ''' </summary>
    Public Function GLN_Delete(pConexion As String, pEmp_Id As Integer, pGLN_Id As String) As String Implements IWCFCatalogoAux3.GLN_Delete
        Return (New TCatalogo).GLN_Delete(pConexion, pEmp_Id, pGLN_Id)
    End Function

    Public Function GLN_ListKey(pConexion As String, pEmp_Id As Integer, pGLN_Id As String) As TRegGLN Implements IWCFCatalogoAux3.GLN_ListKey
        Return (New TCatalogo).GLN_ListKey(pConexion, pEmp_Id, pGLN_Id)
    End Function

    Public Function GLN_List(pConexion As String, pParam As ParamFilter) As List(Of TRegGLN) Implements IWCFCatalogoAux3.GLN_List
        Return (New TCatalogo).GLN_Lista(pConexion, pParam)
    End Function

#End Region
#Region "Pedido_Web_Estatus"

    ''' <summary>
    ''' The contract's Insert maps to TCatalogo.Pedido_Web_Estatus_Insertar and sends one header
    ''' plus a single detail record, not a detail set. Update sends only the header.
    ''' </summary>
    Public Function Pedido_Web_Estatus_Insert(pConexion As String, pDatos As TRegPedidoWebEstatus, pDetalle As TRegPedidoWebEstatusDetalle) As String Implements IWCFCatalogoAux3.Pedido_Web_Estatus_Insert
        Return (New TCatalogo).Pedido_Web_Estatus_Insertar(pConexion, pDatos, pDetalle)
    End Function

    Public Function Pedido_Web_Estatus_Update(pConexion As String, pDatos As TRegPedidoWebEstatus) As String Implements IWCFCatalogoAux3.Pedido_Web_Estatus_Update
        Return (New TCatalogo).Pedido_Web_Estatus_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key order is company, branch, Long prefactura id, then Long pedidoweb id. The last two have
    ''' the same type, so exchanging them still compiles.
    ''' </summary>
    Public Function Pedido_Web_Estatus_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pPedidoweb_id As Long) As TRegPedidoWebEstatus Implements IWCFCatalogoAux3.Pedido_Web_Estatus_ListKey
        Return (New TCatalogo).Pedido_Web_Estatus_ListKey(pConexion, pEmp_id, pSuc_id, pPrefactura_id, pPedidoweb_id)
    End Function

    Public Function Pedido_Web_Estatus_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Pedido_Web_Estatus_List
        Return (New TCatalogo).Pedido_Web_Estatus_List(pConexion, pParam)
    End Function

#End Region
#Region "Proveedor_Agencia_x_Sucursal"

    Public Function Proveedor_Agencia_x_Sucursal_Insert(pConexion As String, pDatos As TRegProveedorAgenciaXSucursal) As String Implements IWCFCatalogoAux3.Proveedor_Agencia_x_Sucursal_Insert
        Return (New TCatalogo).Proveedor_Agencia_x_Sucursal_Insert(pConexion, pDatos)
    End Function

    Public Function Proveedor_Agencia_x_Sucursal_Update(pConexion As String, pDatos As TRegProveedorAgenciaXSucursal) As String Implements IWCFCatalogoAux3.Proveedor_Agencia_x_Sucursal_Update
        Return (New TCatalogo).Proveedor_Agencia_x_Sucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete is keyed by company, branch, provider and agency, while ListKey uses only company,
    ''' branch and provider. The single record returned by ListKey is located without any agency id.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer) As String Implements IWCFCatalogoAux3.Proveedor_Agencia_x_Sucursal_Delete
        Return (New TCatalogo).Proveedor_Agencia_x_Sucursal_Delete(pConexion, pEmp_Id, pSuc_Id, pProv_Id, pAgencia_Id)
    End Function

    Public Function Proveedor_Agencia_x_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer) As TRegProveedorAgenciaXSucursal Implements IWCFCatalogoAux3.Proveedor_Agencia_x_Sucursal_ListKey
        Return (New TCatalogo).Proveedor_Agencia_x_Sucursal_ListKey(pConexion, pEmp_Id, pSuc_Id, pProv_Id)
    End Function

    Public Function Proveedor_Agencia_x_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Proveedor_Agencia_x_Sucursal_List
        Return (New TCatalogo).Proveedor_Agencia_x_Sucursal_List(pConexion, pParam)
    End Function

#End Region
#Region "PrecioArticuloXProveedor"

    Public Function PrecioArticuloXProveedor_Insert(pConexion As String, pDatos As TRegPrecioArticuloXProveedor) As String Implements IWCFCatalogoAux3.PrecioArticuloXProveedor_Insert
        Return (New TCatalogo).PrecioArticuloXProveedor_Insert(pConexion, pDatos)
    End Function

    Public Function PrecioArticuloXProveedor_Update(pConexion As String, pDatos As TRegPrecioArticuloXProveedor) As String Implements IWCFCatalogoAux3.PrecioArticuloXProveedor_Update
        Return (New TCatalogo).PrecioArticuloXProveedor_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete for this price record takes only company id and article id, while
    ''' PrecioArticuloXProveedor_ListKey also takes a provider id. The delete call carries no
    ''' provider value.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogoAux3.PrecioArticuloXProveedor_Delete
        Return (New TCatalogo).PrecioArticuloXProveedor_Delete(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    Public Function PrecioArticuloXProveedor_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer) As TRegPrecioArticuloXProveedor Implements IWCFCatalogoAux3.PrecioArticuloXProveedor_ListKey
        Return (New TCatalogo).PrecioArticuloXProveedor_ListKey(pConexion, pEmp_Id, pArticulo_Id, pProv_Id)
    End Function

    Public Function PrecioArticuloXProveedor_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.PrecioArticuloXProveedor_List
        Return (New TCatalogo).PrecioArticuloXProveedor_List(pConexion, pParam)
    End Function
#End Region
#Region "PrecioTipoArticuloXProveedorOrden"
    Public Function PrecioTipoArticuloXProveedorOrden_Insert(pConexion As String, pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_Insert
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_Insert(pConexion, pDatos)
    End Function
    Public Function PrecioTipoArticuloXProveedorOrden_Update(pConexion As String, pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_Update
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same split as the price region above: Delete is keyed by company and article, and ListKey
    ''' adds a provider id.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_Delete
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_Delete(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    Public Function PrecioTipoArticuloXProveedorOrden_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer) As TRegPrecioTipoArticuloXProveedorOrden Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_ListKey
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_ListKey(pConexion, pEmp_Id, pArticulo_Id, pProv_Id)
    End Function

    Public Function PrecioTipoArticuloXProveedorOrden_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_List
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns an Integer for a company and a tipo articulo id, computed by
    ''' TCatalogo.PrecioTipoArticuloXProveedorOrden_UltimoOrden.
    ''' </summary>
    Public Function PrecioTipoArticuloXProveedorOrden_UltimoOrden(pConexion As String, pEmp_Id As Integer, pTipo_Articulo_Id As Integer) As Integer Implements IWCFCatalogoAux3.PrecioTipoArticuloXProveedorOrden_UltimoOrden
        Return (New TCatalogo).PrecioTipoArticuloXProveedorOrden_UltimoOrden(pConexion, pEmp_Id, pTipo_Articulo_Id)
    End Function

#End Region
#Region "Especificacion"

    Public Function Especificacion_Insert(pConexion As String, pDatos As TRegEspecificacion) As String Implements IWCFCatalogoAux3.Especificacion_Insert
        Return (New TCatalogo).Especificacion_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' InsertMultiple and UpdateMultiple differ from plain Insert and Update only by the added rol
    ''' id and usuario id, which are forwarded in that order after the record.
    ''' </summary>
    Public Function Especificacion_InsertMultiple(pConexion As String, pDatos As TRegEspecificacion, pRol_id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogoAux3.Especificacion_InsertMultiple
        Return (New TCatalogo).Especificacion_InsertMultiple(pConexion, pDatos, pRol_id, pUsuario_id)
    End Function

    Public Function Especificacion_Update(pConexion As String, pDatos As TRegEspecificacion) As String Implements IWCFCatalogoAux3.Especificacion_Update
        Return (New TCatalogo).Especificacion_Update(pConexion, pDatos)
    End Function
    Public Function Especificacion_UpdateMultiple(pConexion As String, pDatos As TRegEspecificacion, pRol_Id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogoAux3.Especificacion_UpdateMultiple
        Return (New TCatalogo).Especificacion_UpdateMultiple(pConexion, pDatos, pRol_Id, pUsuario_id)
    End Function

    ''' <summary>
    ''' Delete and ListKey here use a bare pEspec_Id with no company id, unlike most records in this
    ''' class, so the id alone identifies the record at this layer.
    ''' </summary>
    Public Function Especificacion_Delete(pConexion As String, pEspec_Id As Integer) As String Implements IWCFCatalogoAux3.Especificacion_Delete
        Return (New TCatalogo).Especificacion_Delete(pConexion, pEspec_Id)
    End Function

    Public Function Especificacion_ListKey(pConexion As String, pEspec_Id As Integer) As TRegEspecificacion Implements IWCFCatalogoAux3.Especificacion_ListKey
        Return (New TCatalogo).Especificacion_ListKey(pConexion, pEspec_Id)
    End Function

    Public Function Especificacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEspecificacion) Implements IWCFCatalogoAux3.Especificacion_List
        Return (New TCatalogo).Especificacion_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Arguments are the order value first and the especificacion id second; both are Integers, so
    ''' exchanging them compiles. The Boolean result comes straight from
    ''' TCatalogo.Especificacion_VerificarOrden.
    ''' </summary>
    Public Function Especificacion_VerificarOrden(pConexion As String, pOrden As Integer, pEspec_Id As Integer) As Boolean Implements IWCFCatalogoAux3.Especificacion_VerificarOrden
        Return (New TCatalogo).Especificacion_VerificarOrden(pConexion, pOrden, pEspec_Id)
    End Function

    ''' <summary>
    ''' Takes a DataSet of custom rows with the rol and usuario ids, and returns TCatalogo's String;
    ''' no row-level work happens in this class.
    ''' </summary>
    Public Function Especificacion_ActualizarEspecificacionCustom(pConexion As String, pDatos As DataSet, pRolId As Integer, pUsuarioId As Integer) As String Implements IWCFCatalogoAux3.Especificacion_ActualizarEspecificacionCustom
        Return (New TCatalogo).Especificacion_ActualizarEspecificacionCustom(pConexion, pDatos, pRolId, pUsuarioId)
    End Function

    Public Function Especificacion_ListMenu(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Especificacion_ListMenu
        Return (New TCatalogo).Especificacion_ListMenu(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Lists specifications for one article, scoped by company id and a grupo id, with the article
    ''' id as a String passed last.
    ''' </summary>
    Public Function Especificacion_Lista_x_Articulo(pConexion As String, pEmp_Id As Integer, pGrupo_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogoAux3.Especificacion_Lista_x_Articulo
        Return (New TCatalogo).Especificacion_Lista_x_Articulo(pConexion, pEmp_Id, pGrupo_Id, pArticulo_Id)
    End Function

#End Region
#Region "FacturaObservacion"

    ''' <summary>
    ''' FacturaObservacion mirrors Especificacion: single and Multiple variants of Insert and
    ''' Update, where the Multiple variants add rol and usuario ids, and Delete and ListKey keyed by
    ''' an observacion id alone.
    ''' </summary>
    Public Function FacturaObservacion_Insert(pConexion As String, pDatos As TRegFacturaObservacion) As String Implements IWCFCatalogoAux3.FacturaObservacion_Insert
        Return (New TCatalogo).FacturaObservacion_Insert(pConexion, pDatos)
    End Function
    Public Function FacturaObservacion_InsertMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacion_InsertMultiple
        Return (New TCatalogo).FacturaObservacion_InsertMultiple(pConexion, pDatos, pRol_id, pUsuario_id)
    End Function
    Public Function FacturaObservacion_Update(pConexion As String, pDatos As TRegFacturaObservacion) As String Implements IWCFCatalogoAux3.FacturaObservacion_Update
        Return (New TCatalogo).FacturaObservacion_Update(pConexion, pDatos)
    End Function

    Public Function FacturaObservacion_UpdateMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_Id As Integer, pUsuario_id As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacion_UpdateMultiple
        Return (New TCatalogo).FacturaObservacion_UpdateMultiple(pConexion, pDatos, pRol_Id, pUsuario_id)
    End Function
    Public Function FacturaObservacion_Delete(pConexion As String, pObserv_Id As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacion_Delete
        Return (New TCatalogo).FacturaObservacion_Delete(pConexion, pObserv_Id)
    End Function

    Public Function FacturaObservacion_ListKey(pConexion As String, pObserv_Id As Integer) As TRegFacturaObservacion Implements IWCFCatalogoAux3.FacturaObservacion_ListKey
        Return (New TCatalogo).FacturaObservacion_ListKey(pConexion, pObserv_Id)
    End Function

    ''' <summary>
    ''' Two list operations have near-identical names. FacturaObservacion_Lista takes an extra
    ''' pObservaciones string, while FacturaObservacion_List, further down, takes only a
    ''' ParamFilter. Each maps to the TCatalogo method of the same name, so they are not
    ''' interchangeable.
    ''' </summary>
    Public Function FacturaObservacion_Lista(pConexion As String, pParam As ParamFilter, pObservaciones As String) As DataSet Implements IWCFCatalogoAux3.FacturaObservacion_Lista
        Return (New TCatalogo).FacturaObservacion_Lista(pConexion, pParam, pObservaciones)
    End Function

    ''' <summary>
    ''' Maps to TCatalogo.FacturaObservacion_Grupo, a method whose name differs from the contract's,
    ''' and returns a typed List(Of TRegObservacionGrupo).
    ''' </summary>
    Public Function GetListFacturaObservacion_Grupo(pConexion As String, pParam As ParamFilter) As List(Of TRegObservacionGrupo) Implements IWCFCatalogoAux3.GetListFacturaObservacion_Grupo
        Return (New TCatalogo).FacturaObservacion_Grupo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Despite ListKey in its name, this operation takes a TRegObservacionXGrupos record as its key
    ''' and returns a DataSet. It is served by TCatalogo.ObservacionesXGrupos_ListKey.
    ''' </summary>
    Public Function FacturaObservacion_ListKey_x_Grupo(pConexion As String, pDatos As TRegObservacionXGrupos) As DataSet Implements IWCFCatalogoAux3.FacturaObservacion_ListKey_x_Grupo
        Return (New TCatalogo).ObservacionesXGrupos_ListKey(pConexion, pDatos)
    End Function

    Public Function FacturaObservacion_VerificarOrden(pConexion As String, pOrden As Integer, pObserv_Id As Integer) As Boolean Implements IWCFCatalogoAux3.FacturaObservacion_VerificarOrden
        Return (New TCatalogo).FacturaObservacion_VerificarOrden(pConexion, pOrden, pObserv_Id)
    End Function

    ''' <summary>
    ''' Maps to TCatalogo.ClienteTipoObservacion_Grupo and returns a single Integer derived from the
    ''' ParamFilter.
    ''' </summary>
    Public Function Cliente_TipoObservacionGrupo(pConexion As String, pParam As ParamFilter) As Integer Implements IWCFCatalogoAux3.Cliente_TipoObservacionGrupo
        Return (New TCatalogo).ClienteTipoObservacion_Grupo(pConexion, pParam)
    End Function

    Public Function FacturaObservacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.FacturaObservacion_List
        Return (New TCatalogo).FacturaObservacion_List(pConexion, pParam)
    End Function

    Public Function FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion As String, pDatos As DataSet, pRolId As Integer, pUsuarioId As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacion_ActualizarFacturaObservacionCustom
        Return (New TCatalogo).FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion, pDatos, pRolId, pUsuarioId)
    End Function

    Public Function FacturaObservacion_ListMenu(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.FacturaObservacion_ListMenu
        Return (New TCatalogo).FacturaObservacion_ListMenu(pConexion, pParam)
    End Function

#End Region
#Region "PromocionCupon"
    ''' <summary>
    ''' This region reuses the PromocionCupon label, but its members handle Caja lookup and
    ''' FacturaObservacionColumna and FacturaObservacionCustom records. The coupon operations are in
    ''' the later region with the same label; region labels have no effect on compilation.
    ''' </summary>
    Public Function Caja_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegCaja Implements IWCFCatalogoAux3.Caja_ListKey
        Return (New TCatalogo).Caja_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function
    Public Function FacturaObservacionColumna_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.FacturaObservacionColumna_List
        Return (New TCatalogo).FacturaObservacionColumna_List(pConexion, pParam)
    End Function
    Public Function FacturaObservacionCustom_Insert(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String Implements IWCFCatalogoAux3.FacturaObservacionCustom_Insert
        Return (New TCatalogo).FacturaObservacionCustom_Insert(pConexion, pDatos)
    End Function

    Public Function FacturaObservacionCustom_Update(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String Implements IWCFCatalogoAux3.FacturaObservacionCustom_Update
        Return (New TCatalogo).FacturaObservacionCustom_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Custom observation rows are keyed by company id, observacion id and custom id, in that
    ''' order, for both Delete and ListKey.
    ''' </summary>
    Public Function FacturaObservacionCustom_Delete(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacionCustom_Delete
        Return (New TCatalogo).FacturaObservacionCustom_Delete(pConexion, pEmp_Id, pObserv_Id, pObserv_Custom_Id)
    End Function

    Public Function FacturaObservacionCustom_ListKey(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As TRegFacturaObservacionCustom Implements IWCFCatalogoAux3.FacturaObservacionCustom_ListKey
        Return (New TCatalogo).FacturaObservacionCustom_ListKey(pConexion, pEmp_Id, pObserv_Id, pObserv_Custom_Id)
    End Function

    Public Function FacturaObservacionCustom_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.FacturaObservacionCustom_List
        Return (New TCatalogo).FacturaObservacionCustom_List(pConexion, pParam)
    End Function
    Public Function FacturaObservacionColumna_Insert(pConexion As String, pDatos As TRegFacturaObservacionColumna) As String Implements IWCFCatalogoAux3.FacturaObservacionColumna_Insert
        Return (New TCatalogo).FacturaObservacionColumna_Insert(pConexion, pDatos)
    End Function

    Public Function FacturaObservacionColumna_Update(pConexion As String, pDatos As TRegFacturaObservacionColumna) As String Implements IWCFCatalogoAux3.FacturaObservacionColumna_Update
        Return (New TCatalogo).FacturaObservacionColumna_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Columna Delete takes only the observacion id, while ListKey takes both observacion and
    ''' columna ids. The delete call carries no columna id to narrow it.
    ''' </summary>
    Public Function FacturaObservacionColumna_Delete(pConexion As String, pObserv_Id As Integer) As String Implements IWCFCatalogoAux3.FacturaObservacionColumna_Delete
        Return (New TCatalogo).FacturaObservacionColumna_Delete(pConexion, pObserv_Id)
    End Function

    Public Function FacturaObservacionColumna_ListKey(pConexion As String, pObserv_Id As Integer, pObserv_Columna_Id As Integer) As TRegFacturaObservacionColumna Implements IWCFCatalogoAux3.FacturaObservacionColumna_ListKey
        Return (New TCatalogo).FacturaObservacionColumna_ListKey(pConexion, pObserv_Id, pObserv_Columna_Id)
    End Function
#End Region
#Region "EspecificacionCustom"

    ''' <summary>
    ''' EspecificacionCustom uses a three-part key of company, especificacion and custom id. Its
    ''' List maps to TCatalogo.EspecificacionCustom_Lista and returns a typed list, which is a
    ''' different operation from EspecificacionCustom_Lista further below.
    ''' </summary>
    Public Function EspecificacionCustom_Insert(pConexion As String, pDatos As TRegEspecificacionCustom) As String Implements IWCFCatalogoAux3.EspecificacionCustom_Insert
        Return (New TCatalogo).EspecificacionCustom_Insert(pConexion, pDatos)
    End Function

    Public Function EspecificacionCustom_Update(pConexion As String, pDatos As TRegEspecificacionCustom) As String Implements IWCFCatalogoAux3.EspecificacionCustom_Update
        Return (New TCatalogo).EspecificacionCustom_Update(pConexion, pDatos)
    End Function

    Public Function EspecificacionCustom_Delete(pConexion As String, pEmp_Id As Integer, pEspec_Id As Integer, pEspec_Custom_Id As Integer) As String Implements IWCFCatalogoAux3.EspecificacionCustom_Delete
        Return (New TCatalogo).EspecificacionCustom_Delete(pConexion, pEmp_Id, pEspec_Id, pEspec_Custom_Id)
    End Function

    Public Function EspecificacionCustom_ListKey(pConexion As String, pEmp_Id As Integer, pEspec_Id As Integer, pEspec_Custom_Id As Integer) As TRegEspecificacionCustom Implements IWCFCatalogoAux3.EspecificacionCustom_ListKey
        Return (New TCatalogo).EspecificacionCustom_ListKey(pConexion, pEmp_Id, pEspec_Id, pEspec_Custom_Id)
    End Function

    Public Function EspecificacionCustom_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEspecificacionCustom) Implements IWCFCatalogoAux3.EspecificacionCustom_List
        Return (New TCatalogo).EspecificacionCustom_Lista(pConexion, pParam)
    End Function

#End Region
#Region "EspecificacionGrupo"

    Public Function EspecificacionGrupo_Insert(pConexion As String, pDatos As TRegEspecificacionGrupo) As String Implements IWCFCatalogoAux3.EspecificacionGrupo_Insert
        Return (New TCatalogo).EspecificacionGrupo_Insert(pConexion, pDatos)
    End Function

    Public Function EspecificacionGrupo_Update(pConexion As String, pDatos As TRegEspecificacionGrupo) As String Implements IWCFCatalogoAux3.EspecificacionGrupo_Update
        Return (New TCatalogo).EspecificacionGrupo_Update(pConexion, pDatos)
    End Function

    Public Function EspecificacionGrupo_Delete(pConexion As String, pEmp_Id As Integer, pGrupoEspec_Id As Integer) As String Implements IWCFCatalogoAux3.EspecificacionGrupo_Delete
        Return (New TCatalogo).EspecificacionGrupo_Delete(pConexion, pEmp_Id, pGrupoEspec_Id)
    End Function

    Public Function EspecificacionGrupo_ListKey(pConexion As String, pEmp_Id As Integer, pGrupoEspec_Id As Integer) As TRegEspecificacionGrupo Implements IWCFCatalogoAux3.EspecificacionGrupo_ListKey
        Return (New TCatalogo).EspecificacionGrupo_ListKey(pConexion, pEmp_Id, pGrupoEspec_Id)
    End Function

    ''' <summary>
    ''' The list for grupo records returns List(Of TRegEspecificacionesXGrupos), not the
    ''' TRegEspecificacionGrupo type used by Insert, Update and ListKey, so clients get the grouping
    ''' rows rather than bare grupo records.
    ''' </summary>
    Public Function EspecificacionGrupo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEspecificacionesXGrupos) Implements IWCFCatalogoAux3.EspecificacionGrupo_List
        Return (New TCatalogo).EspecificacionGrupo_Lista(pConexion, pParam)
    End Function

#End Region
#Region "EspecificacionesXGrupos"

    ''' <summary>
    ''' Bulk Update receives a DataSet and maps to TCatalogo.EspecificacionesXGrupos_Update. The
    ''' single-row Insert, UpdateOneRow and Delete map to differently spelled Especificacion_x_Grupo
    ''' and Especificaciones_x_Grupo methods.
    ''' </summary>
    Public Function EspecificacionesxGrupos_Update(pConexion As String, pDatos As System.Data.DataSet) As String Implements IWCFCatalogoAux3.EspecificacionesxGrupos_Update
        Return (New TCatalogo).EspecificacionesXGrupos_Update(pConexion, pDatos)
    End Function
    Public Function EspecificacionxGrupo_Insert(pConexion As String, pDatos As TRegEspecificacionesXGrupos) As String Implements IWCFCatalogoAux3.EspecificacionxGrupo_Insert
        Return (New TCatalogo).Especificacion_x_Grupo_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pAsociado is a String passed with the row, and how its value is read is decided in
    ''' TCatalogo.Especificaciones_x_Grupo_UpdateOneRow.
    ''' </summary>
    Public Function EspecificacionesxGrupos_UpdateOneRow(pConexion As String, pDatos As TRegEspecificacionesXGrupos, pAsociado As String) As String Implements IWCFCatalogoAux3.EspecificacionesxGrupos_UpdateOneRow
        Return (New TCatalogo).Especificaciones_x_Grupo_UpdateOneRow(pConexion, pDatos, pAsociado)
    End Function

    ''' <summary>
    ''' The parameter names are spelled pEmId, pEspecificaion_Id and pGrupoEspecificaiones_Id as
    ''' they stand. The order is company, especificacion, grupo, and all three are Integers.
    ''' </summary>
    Public Function EspecificacionesxGrupos_Delete(pConexion As String, pEmId As Integer, pEspecificaion_Id As Integer, pGrupoEspecificaiones_Id As Integer) As String Implements IWCFCatalogoAux3.EspecificacionesxGrupos_Delete
        Return (New TCatalogo).Especificaciones_x_Grupo_Delete(pConexion, pEmId, pEspecificaion_Id, pGrupoEspecificaiones_Id)
    End Function

    Public Function EspecificacionesxGrupos_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.EspecificacionesxGrupos_List
        Return (New TCatalogo).EspecificacionesXGrupos_List(pConexion, pParam)
    End Function
#End Region
#Region "EspecificacionArticulo"
    ''' <summary>
    ''' EspecificacionArticulo_Lista and EspecificacionArticulo_ListaCA take identical arguments
    ''' (company id and String article id) and differ only in the TCatalogo method they reach.
    ''' </summary>
    Public Function EspecificacionArticulo_Lista(pConexion As String, pEmpresa As Integer, pArticulo As String) As DataSet Implements IWCFCatalogoAux3.EspecificacionArticulo_Lista
        Return (New TCatalogo).EspecificacionArticulo_Lista(pConexion, pEmpresa, pArticulo)
    End Function
    Public Function EspecificacionArticulo_ListaCA(pConexion As String, pEmpresa As Integer, pArticulo As String) As DataSet Implements IWCFCatalogoAux3.EspecificacionArticulo_ListaCA
        Return (New TCatalogo).EspecificacionArticulo_ListaCA(pConexion, pEmpresa, pArticulo)
    End Function
    Public Function EspecificacionCustom_Lista(pConexion As String, pEmpresa As Integer, pGrupo As Integer, pEspecificacion As Integer, pCustom As String) As DataSet Implements IWCFCatalogoAux3.EspecificacionCustom_Lista
        Return (New TCatalogo).EspecificacionCustom_Lista(pConexion, pEmpresa, pGrupo, pEspecificacion, pCustom)
    End Function
#End Region
#Region "EspecificacionCustomSuc"
    ''' <summary>
    ''' The branch variant inserts pSucursal as the second argument; otherwise it matches
    ''' EspecificacionCustom_Lista, with grupo, especificacion and the custom string following.
    ''' </summary>
    Public Function EspecificacionCustom_ListaSuc(pConexion As String, pEmpresa As Integer, pSucursal As Integer, pGrupo As Integer, pEspecificacion As Integer, pCustom As String) As DataSet Implements IWCFCatalogoAux3.EspecificacionCustom_ListaSuc
        Return (New TCatalogo).EspecificacionCustom_ListaSuc(pConexion, pEmpresa, pSucursal, pGrupo, pEspecificacion, pCustom)
    End Function
#End Region
#Region "EspecificacionXArticulo"
    Public Function EspecificacionesxArticulo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.EspecificacionesxArticulo_List
        Return (New TCatalogo).EspecificacionesXArticulo_List(pConexion, pParam)
    End Function
#End Region
#Region "EspecificacionesxGrupo_Articulo"

    Public Function EspecificacionesxGrupo_Articulo_List(pConexion As String, pEmp_id As Integer, pArt_Id As String) As List(Of TRegArticuloEspecificacion) Implements IWCFCatalogoAux3.EspecificacionesxGrupo_Articulo_List
        Return (New TCatalogo).Especificaciones_x_Grupo_Articulo_List(pConexion, pEmp_id, pArt_Id)
    End Function

    ''' <summary>
    ''' This insert returns a Boolean rather than the String most writes in this class return, and
    ''' it takes the whole set of rows as a DataSet for one article.
    ''' </summary>
    Public Function EspecificacionesxGrupo_Articulo_Insert(pConexion As String, pEmp_id As Integer, pArt_Id As String, pdatos As DataSet) As Boolean Implements IWCFCatalogoAux3.EspecificacionesxGrupo_Articulo_Insert
        Return (New TCatalogo).EspecificacionesXGrupo_Articulo_Insert(pConexion, pEmp_id, pArt_Id, pdatos)
    End Function

#End Region
#Region "ArticuloCaracteristicas"
    ''' <summary>
    ''' There is no Insert or Delete for characteristics. Update receives a ParamFilter together
    ''' with a DataSet, so adding and removing rows both go through this one call. ListKey is keyed
    ''' by company, String article id and characteristic id.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Update(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String Implements IWCFCatalogoAux3.ArticuloCaracteristicas_Update
        Return (New TCatalogo).ArticuloCaracteristicas_Update(pConexion, pParam, pDatos)
    End Function
    Public Function ArticuloCaracteristicas_ListKey(pConexion As String, pEmp_Id As Integer, pArticuloId As String, pCaract_Id As Integer) As TRegArticuloCaracteristicas Implements IWCFCatalogoAux3.ArticuloCaracteristicas_ListKey
        Return (New TCatalogo).ArticuloCaracteristicas_ListKey(pConexion, pEmp_Id, pArticuloId, pCaract_Id)
    End Function
    Public Function ArticuloCaracteristicas_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloCaracteristicas) Implements IWCFCatalogoAux3.ArticuloCaracteristicas_List
        Return (New TCatalogo).ArticuloCaracteristicas_Lista(pConexion, pParam)
    End Function
#End Region
#Region "ArticuloPregFrecuentes"
    ''' <summary>
    ''' Same shape as ArticuloCaracteristicas: a single batch Update with a ParamFilter and a
    ''' DataSet, plus ListKey by company, String article id and question id.
    ''' </summary>
    Public Function ArticuloPregFrecuentes_Update(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String Implements IWCFCatalogoAux3.ArticuloPregFrecuentes_Update
        Return (New TCatalogo).ArticuloPregFrecuentes_Update(pConexion, pParam, pDatos)
    End Function
    Public Function ArticuloPregFrecuentes_ListKey(pConexion As String, pEmp_Id As Integer, pArticuloId As String, pPregFrec_Id As Integer) As TRegArticuloPregFrecuentes Implements IWCFCatalogoAux3.ArticuloPregFrecuentes_ListKey
        Return (New TCatalogo).ArticuloPregFrecuentes_ListKey(pConexion, pEmp_Id, pArticuloId, pPregFrec_Id)
    End Function
    Public Function ArticuloPregFrecuentes_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloPregFrecuentes) Implements IWCFCatalogoAux3.ArticuloPregFrecuentes_List
        Return (New TCatalogo).ArticuloPregFrecuentes_Lista(pConexion, pParam)
    End Function
#End Region
#Region "Temporada"

    Public Function Temporada_Insert(pConexion As String, pDatos As TRegTemporada) As String Implements IWCFCatalogoAux3.Temporada_Insert
        Return (New TCatalogo).Temporada_Insert(pConexion, pDatos)
    End Function

    Public Function Temporada_Update(pConexion As String, pDatos As TRegTemporada) As String Implements IWCFCatalogoAux3.Temporada_Update
        Return (New TCatalogo).Temporada_Update(pConexion, pDatos)
    End Function

    Public Function Temporada_Delete(pConexion As String, pEmp_Id As Integer, pTemporada_Id As Integer) As String Implements IWCFCatalogoAux3.Temporada_Delete
        Return (New TCatalogo).Temporada_Delete(pConexion, pEmp_Id, pTemporada_Id)
    End Function

    Public Function Temporada_ListKey(pConexion As String, pEmp_Id As Integer, pTemporada_Id As Integer) As TRegTemporada Implements IWCFCatalogoAux3.Temporada_ListKey
        Return (New TCatalogo).Temporada_ListKey(pConexion, pEmp_Id, pTemporada_Id)
    End Function

    Public Function Temporada_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTemporada) Implements IWCFCatalogoAux3.Temporada_List
        Return (New TCatalogo).Temporada_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' ObtenerListaXArticulo and GuardarListaXArticulo form a read and write pair over a DataSet:
    ''' the first is filtered by a ParamFilter, and the second takes only the DataSet and returns
    ''' TCatalogo's String.
    ''' </summary>
    Public Function Temporada_ObtenerListaXArticulo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Temporada_ObtenerListaXArticulo
        Return (New TCatalogo).Temporada_ObtenerListaXArticulo(pConexion, pParam)
    End Function

    Public Function Temporada_GuardarListaXArticulo(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux3.Temporada_GuardarListaXArticulo
        Return (New TCatalogo).Temporada_GuardarListaXArticulo(pConexion, pData)
    End Function
#End Region
#Region "Articulo_x_Temporada"

    Public Function Articulo_x_Temporada_Insert(pConexion As String, pDatos As TRegArticuloXTemporada) As String Implements IWCFCatalogoAux3.Articulo_x_Temporada_Insert
        Return (New TCatalogo).Articulo_x_Temporada_Insert(pConexion, pDatos)
    End Function

    Public Function Articulo_x_Temporada_Update(pConexion As String, pDatos As TRegArticuloXTemporada) As String Implements IWCFCatalogoAux3.Articulo_x_Temporada_Update
        Return (New TCatalogo).Articulo_x_Temporada_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Article-season links are keyed by company id, String article id and temporada id, in that
    ''' order, for Delete and ListKey.
    ''' </summary>
    Public Function Articulo_x_Temporada_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pTemporada_Id As Integer) As String Implements IWCFCatalogoAux3.Articulo_x_Temporada_Delete
        Return (New TCatalogo).Articulo_x_Temporada_Delete(pConexion, pEmp_Id, pArticulo_Id, pTemporada_Id)
    End Function

    Public Function Articulo_x_Temporada_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pTemporada_Id As Integer) As TRegArticuloXTemporada Implements IWCFCatalogoAux3.Articulo_x_Temporada_ListKey
        Return (New TCatalogo).Articulo_x_Temporada_ListKey(pConexion, pEmp_Id, pArticulo_Id, pTemporada_Id)
    End Function

    Public Function Articulo_x_Temporada_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloXTemporada) Implements IWCFCatalogoAux3.Articulo_x_Temporada_List
        Return (New TCatalogo).Articulo_x_Temporada_Lista(pConexion, pParam)
    End Function

#End Region
#Region "CajaLector"

    Public Function CajaLector_Insert(pConexion As String, pDatos As TRegCajaLector) As String Implements IWCFCatalogoAux3.CajaLector_Insert
        Return (New TCatalogo).CajaLector_Insert(pConexion, pDatos)
    End Function

    Public Function CajaLector_Update(pConexion As String, pDatos As TRegCajaLector) As String Implements IWCFCatalogoAux3.CajaLector_Update
        Return (New TCatalogo).CajaLector_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Lector records are keyed by company, branch and caja id. Insert and Update carry the full
    ''' TRegCajaLector.
    ''' </summary>
    Public Function CajaLector_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As String Implements IWCFCatalogoAux3.CajaLector_Delete
        Return (New TCatalogo).CajaLector_Delete(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    Public Function CajaLector_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegCajaLector Implements IWCFCatalogoAux3.CajaLector_ListKey
        Return (New TCatalogo).CajaLector_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    Public Function CajaLector_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.CajaLector_List
        Return (New TCatalogo).CajaLector_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This operation takes no pConexion; it forwards eight values, from company id through the
    ''' full description, and returns a Boolean. Msg_Message_Save takes the same parameter list but
    ''' returns a String and reaches a different TCatalogo method.
    ''' </summary>
    Public Function Indicar_Mensaje_Error(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer, pFecha As Date, pCodigo As String, pDescripcion As String, pDescripcion_Full As String) As Boolean Implements IWCFCatalogoAux3.Indicar_Mensaje_Error
        Return (New TCatalogo).Indicar_Mensaje_Error(pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
    End Function

#End Region
#Region "PV_Barra Opción"

    ''' <summary>
    ''' The PV_Barra and Preventa_Barra operations use TFacturacion instead of TCatalogo, following
    ''' the same create-call-return pattern. Actualizar_Posiciones saves a whole DataSet in one
    ''' call.
    ''' </summary>
    Public Function PV_Barra_Opcion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.PV_Barra_Opcion_List
        Return (New TFacturacion).PV_Barra_Opcion_List(pConexion, pParam)
    End Function

    Public Function PV_Barra_Actualizar_Posiciones(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux3.PV_Barra_Actualizar_Posiciones
        Return (New TFacturacion).PV_Barra_Actualizar_Posiciones(pConexion, pDatos)
    End Function

#End Region
#Region "PV_Preventa_Barra Opción"

    Public Function Preventa_Barra_Opcion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Preventa_Barra_Opcion_List
        Return (New TFacturacion).Preventa_Barra_Opcion_List(pConexion, pParam)
    End Function

    Public Function Preventa_Barra_Actualizar_Posiciones(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux3.Preventa_Barra_Actualizar_Posiciones
        Return (New TFacturacion).Preventa_Barra_Actualizar_Posiciones(pConexion, pDatos)
    End Function

#End Region
#Region "TipoGasto"

    ''' <summary>
    ''' TipoGasto is keyed by company id and tipo gasto id. Its List maps to
    ''' TCatalogo.TipoGasto_Lista and returns a typed list.
    ''' </summary>
    Public Function TipoGasto_Insert(pConexion As String, pDatos As TRegTipoGasto) As String Implements IWCFCatalogoAux3.TipoGasto_Insert
        Return (New TCatalogo).TipoGasto_Insert(pConexion, pDatos)
    End Function

    Public Function TipoGasto_Update(pConexion As String, pDatos As TRegTipoGasto) As String Implements IWCFCatalogoAux3.TipoGasto_Update
        Return (New TCatalogo).TipoGasto_Update(pConexion, pDatos)
    End Function

    Public Function TipoGasto_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_id As Integer) As String Implements IWCFCatalogoAux3.TipoGasto_Delete
        Return (New TCatalogo).TipoGasto_Delete(pConexion, pEmp_id, pTipoGasto_id)
    End Function

    Public Function TipoGasto_ListKey(pConexion As String, pEmp_id As Integer, pTipoGasto_id As Integer) As TRegTipoGasto Implements IWCFCatalogoAux3.TipoGasto_ListKey
        Return (New TCatalogo).TipoGasto_ListKey(pConexion, pEmp_id, pTipoGasto_id)
    End Function

    Public Function TipoGasto_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoGasto) Implements IWCFCatalogoAux3.TipoGasto_List
        Return (New TCatalogo).TipoGasto_Lista(pConexion, pParam)
    End Function

#End Region
#Region "Cliente_Frecuente_Tarjeta_Activa"

    ''' <summary>
    ''' Only Insert, ListKey and List exist for active cards; this class offers no Update or Delete
    ''' for them.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Activa_Insert(pConexion As String, pDatos As TRegCFTarjetaActiva) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_Activa_Insert
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_Activa_Insert(pConexion, pDatos)
    End Function

    Public Function Cliente_Frecuente_Tarjeta_Activa_ListKey(pConexion As String, pEmp_Id As Integer, pCFTA_Id As Integer) As TRegCFTarjetaActiva Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_Activa_ListKey
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_Activa_ListKey(pConexion, pEmp_Id, pCFTA_Id)
    End Function

    Public Function Cliente_Frecuente_Tarjeta_Activa_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_Activa_List
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_Activa_List(pConexion, pParam)
    End Function

#End Region
#Region "Cliente_Frecuente_Tarjeta"

    ''' <summary>
    ''' Card records here offer Update, ListKey and List only, and the card id pCF_Tarjeta_Id is a
    ''' String. Cliente_Frecuente_ListKeyTarjeta, below, takes the same two arguments but reaches a
    ''' different TCatalogo method.
    ''' </summary>
    Public Function Cliente_Frecuente_Tarjeta_Update(pConexion As String, pDatos As TRegCFTarjeta) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_Update
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_Update(pConexion, pDatos)
    End Function

    Public Function Cliente_Frecuente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_ListKey
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_ListKey(pConexion, pEmp_Id, pCF_Tarjeta_Id)
    End Function
    Public Function Cliente_Frecuente_ListKeyTarjeta(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta Implements IWCFCatalogoAux3.Cliente_Frecuente_ListKeyTarjeta
        Return (New TCatalogo).Cliente_Frecuente_ListKeyTarjeta(pConexion, pEmp_Id, pCF_Tarjeta_Id)
    End Function

    Public Function Cliente_Frecuente_Tarjeta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Cliente_Frecuente_Tarjeta_List
        Return (New TCatalogo).Cliente_Frecuente_Tarjeta_List(pConexion, pParam)
    End Function

#End Region
#Region "TipoGastoXSucursal"

    ''' <summary>
    ''' Insert takes company, branch and a DataSet of rows, but Delete is keyed by company, branch
    ''' and a String periodo, and ListKey by company, branch and tipo gasto id. Each operation
    ''' addresses rows by a different key.
    ''' </summary>
    Public Function TipoGastoXSucursal_Insert(pConexion As String, pEmpresa As Integer, pSucursal As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux3.TipoGastoXSucursal_Insert
        Return (New TCatalogo).TipoGastoXSucursal_Insert(pConexion, pEmpresa, pSucursal, pDatos)
    End Function

    Public Function TipoGastoXSucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As String Implements IWCFCatalogoAux3.TipoGastoXSucursal_Delete
        Return (New TCatalogo).TipoGastoXSucursal_Delete(pConexion, pEmp_Id, pSuc_Id, pPeriodo)
    End Function

    Public Function TipoGastoXSucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoGasto_Id As Integer) As TRegTipoGastoXSucursal Implements IWCFCatalogoAux3.TipoGastoXSucursal_ListKey
        Return (New TCatalogo).TipoGastoXSucursal_ListKey(pConexion, pEmp_Id, pSuc_Id, pTipoGasto_Id)
    End Function

    Public Function TipoGastoXSucursal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoGastoXSucursal) Implements IWCFCatalogoAux3.TipoGastoXSucursal_List
        Return (New TCatalogo).TipoGastoXSucursal_Lista(pConexion, pParam)
    End Function
#End Region
#Region "Tipo_Gasto_X_Sucursal_Acumulado"

    ''' <summary>
    ''' The acumulado key order is company, tipo gasto, branch, periodo, which differs from
    ''' TipoGastoXSucursal_ListKey, where branch comes before tipo gasto. A call for branch 3 and
    ''' tipo gasto 8 must pass (emp, 8, 3, periodo) here but (emp, 3, 8) there.
    ''' </summary>
    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Insert(pConexion As String, pDatos As TRegTipoGastoXSucursalAcumulado) As String Implements IWCFCatalogoAux3.Tipo_Gasto_X_Sucursal_Acumulado_Insert
        Return (New TCatalogo).Tipo_Gasto_X_Sucursal_Acumulado_Insert(pConexion, pDatos)
    End Function

    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Update(pConexion As String, pDatos As TRegTipoGastoXSucursalAcumulado) As String Implements IWCFCatalogoAux3.Tipo_Gasto_X_Sucursal_Acumulado_Update
        Return (New TCatalogo).Tipo_Gasto_X_Sucursal_Acumulado_Update(pConexion, pDatos)
    End Function

    Public Function Tipo_Gasto_X_Sucursal_Acumulado_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As String Implements IWCFCatalogoAux3.Tipo_Gasto_X_Sucursal_Acumulado_Delete
        Return (New TCatalogo).Tipo_Gasto_X_Sucursal_Acumulado_Delete(pConexion, pEmp_id, pTipoGasto_Id, pSuc_Id, pPeriodo)
    End Function

    Public Function Tipo_Gasto_X_Sucursal_Acumulado_ListKey(pConexion As String, pEmp_id As Integer, pTipoGasto_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As TRegTipoGastoXSucursalAcumulado Implements IWCFCatalogoAux3.Tipo_Gasto_X_Sucursal_Acumulado_ListKey
        Return (New TCatalogo).Tipo_Gasto_X_Sucursal_Acumulado_ListKey(pConexion, pEmp_id, pTipoGasto_Id, pSuc_Id, pPeriodo)
    End Function

    Public Function Tipo_Gasto_X_Sucursal_Acumulado_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Tipo_Gasto_X_Sucursal_Acumulado_List
        Return (New TCatalogo).Tipo_Gasto_X_Sucursal_Acumulado_List(pConexion, pParam)
    End Function

#End Region
#Region "Comision"

    ''' <summary>
    ''' Contract names drop Encabezado, but each maps to a TCatalogo.Comision_Encabezado_* method.
    ''' Rechazar and Aplicar take the full header record, so the client must send its key fields
    ''' with it.
    ''' </summary>
    Public Function Comision_Insert(pConexion As String, pDatos As TRegComision_Encabezado) As String Implements IWCFCatalogoAux3.Comision_Insert
        Return (New TCatalogo).Comision_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Comision_Update(pConexion As String, pDatos As TRegComision_Encabezado) As String Implements IWCFCatalogoAux3.Comision_Update
        Return (New TCatalogo).Comision_Encabezado_Update(pConexion, pDatos)
    End Function
    Public Function Comision_Rechazar(pConexion As String, pDatos As TRegComision_Encabezado) As String Implements IWCFCatalogoAux3.Comision_Rechazar
        Return (New TCatalogo).Comision_Encabezado_Rechazar(pConexion, pDatos)
    End Function
    Public Function Comision_Aplicar(pConexion As String, pDatos As TRegComision_Encabezado) As String Implements IWCFCatalogoAux3.Comision_Aplicar
        Return (New TCatalogo).Comision_Encabezado_Aplicar(pConexion, pDatos)
    End Function
    Public Function Comision_Delete(pConexion As String, pEmp_Id As Integer, pComision_id As Integer) As String Implements IWCFCatalogoAux3.Comision_Delete
        Return (New TCatalogo).Comision_Encabezado_Delete(pConexion, pEmp_Id, pComision_id)
    End Function

    Public Function Comision_ListKey(pConexion As String, pEmp_Id As Integer, pComision_id As Integer) As TRegComision_Encabezado Implements IWCFCatalogoAux3.Comision_ListKey
        Return (New TCatalogo).Comision_Encabezado_ListKey(pConexion, pEmp_Id, pComision_id)
    End Function

    Public Function Comision_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Comision_List
        Return (New TCatalogo).Comision_Encabezado_List(pConexion, pParam)
    End Function

#End Region
#Region "Cliente_Frecuente_Sorteo"

    Public Function Cliente_Frecuente_Sorteo_Insert(pConexion As String, pDatos As TRegCFSorteo) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_Insert
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_Insert(pConexion, pDatos)
    End Function

    Public Function Cliente_Frecuente_Sorteo_Update(pConexion As String, pDatos As TRegCFSorteo) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_Update
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Sorteo ids are Longs, keyed together with the company id for Delete and ListKey.
    ''' </summary>
    Public Function Cliente_Frecuente_Sorteo_Delete(pConexion As String, pEmp_Id As Integer, pSorteo_Id As Long) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_Delete
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_Delete(pConexion, pEmp_Id, pSorteo_Id)
    End Function

    Public Function Cliente_Frecuente_Sorteo_ListKey(pConexion As String, pEmp_Id As Integer, pSorteo_Id As Long) As TRegCFSorteo Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_ListKey
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_ListKey(pConexion, pEmp_Id, pSorteo_Id)
    End Function
    ''' <summary>
    ''' The frequent-client id pCF_Id is an Integer, while the sorteo id stays a Long; they are
    ''' forwarded after the company id in that order.
    ''' </summary>
    Public Function Cliente_Frecuente_Asignar_Acciones(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pSorteo_Id As Long) As String Implements IWCFCatalogoAux3.Cliente_Frecuente_Asignar_Acciones
        Return (New TCatalogo).Cliente_Frecuente_Asignar_Acciones(pConexion, pEmp_Id, pCF_Id, pSorteo_Id)
    End Function
    Public Function Cliente_Frecuente_Sorteo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_List
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' This list takes only the company id, with no ParamFilter to narrow it.
    ''' </summary>
    Public Function Cliente_Frecuente_Sorteo_Lista_General(pConexion As String, pEmp_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Cliente_Frecuente_Sorteo_Lista_General
        Return (New TCatalogo).Cliente_Frecuente_Sorteo_Lista_General(pConexion, pEmp_Id)
    End Function
#End Region
#Region "Cliente_x_Usuario"

    Public Function Cliente_x_Usuario_Insert(pConexion As String, pDatos As TRegClientexUsuario) As String Implements IWCFCatalogoAux3.Cliente_x_Usuario_Insert
        Return (New TCatalogo).Cliente_x_Usuario_Insert(pConexion, pDatos)
    End Function

    Public Function Cliente_x_Usuario_Update(pConexion As String, pDatos As TRegClientexUsuario) As String Implements IWCFCatalogoAux3.Cliente_x_Usuario_Update
        Return (New TCatalogo).Cliente_x_Usuario_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Cliente_x_Usuario is keyed by usuario id alone, with no company id, for both Delete and
    ''' ListKey.
    ''' </summary>
    Public Function Cliente_x_Usuario_Delete(pConexion As String, pUsuario_Id As Integer) As String Implements IWCFCatalogoAux3.Cliente_x_Usuario_Delete
        Return (New TCatalogo).Cliente_x_Usuario_Delete(pConexion, pUsuario_Id)
    End Function

    Public Function Cliente_x_Usuario_ListKey(pConexion As String, pUsuario_Id As Integer) As TRegClientexUsuario Implements IWCFCatalogoAux3.Cliente_x_Usuario_ListKey
        Return (New TCatalogo).Cliente_x_Usuario_ListKey(pConexion, pUsuario_Id)
    End Function

    Public Function Cliente_x_Usuario_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Cliente_x_Usuario_List
        Return (New TCatalogo).Cliente_x_Usuario_List(pConexion, pParam)
    End Function
#End Region

#Region "DepositoEncargado"

    ''' <summary>
    ''' DepositoEncargado is keyed by company id and encargado id. Its List maps to
    ''' TCatalogo.DepositoEncargado_Lista and returns a typed list.
    ''' </summary>
    Public Function DepositoEncargado_Insert(pConexion As String, pDatos As TRegDepositoEncargado) As String Implements IWCFCatalogoAux3.DepositoEncargado_Insert
        Return (New TCatalogo).DepositoEncargado_Insert(pConexion, pDatos)
    End Function
    Public Function DepositoEncargado_Update(pConexion As String, pDatos As TRegDepositoEncargado) As String Implements IWCFCatalogoAux3.DepositoEncargado_Update
        Return (New TCatalogo).DepositoEncargado_Update(pConexion, pDatos)
    End Function

    Public Function DepositoEncargado_Delete(pConexion As String, pEmp_Id As Integer, pEncargado_Id As Integer) As String Implements IWCFCatalogoAux3.DepositoEncargado_Delete
        Return (New TCatalogo).DepositoEncargado_Delete(pConexion, pEmp_Id, pEncargado_Id)
    End Function
    Public Function DepositoEncargado_ListKey(pConexion As String, pEmp_Id As Integer, pEncargado_Id As Integer) As TRegDepositoEncargado Implements IWCFCatalogoAux3.DepositoEncargado_ListKey
        Return (New TCatalogo).DepositoEncargado_ListKey(pConexion, pEmp_Id, pEncargado_Id)
    End Function
    Public Function DepositoEncargado_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDepositoEncargado) Implements IWCFCatalogoAux3.DepositoEncargado_List
        Return (New TCatalogo).DepositoEncargado_Lista(pConexion, pParam)
    End Function
#End Region

    ''' <summary>
    ''' The three Cola_Documento operations sit outside any region. Lista_Pendientes needs only
    ''' pConexion, Consultar_Detalle_CXC takes a DataSet and returns a DataSet, and
    ''' Registrar_Doc_Enviado takes a DataSet and returns TCatalogo's String. This class enforces no
    ''' order among them.
    ''' </summary>
    Public Function Cola_Documento_Lista_Pendientes(pConexion As String) As DataSet Implements IWCFCatalogoAux3.Cola_Documento_Lista_Pendientes
        Return (New TCatalogo).Cola_Documento_Lista_Pendientes(pConexion)
    End Function

    Public Function Cola_Documento_Consultar_Detalle_CXC(pConexion As String, pData As DataSet) As DataSet Implements IWCFCatalogoAux3.Cola_Documento_Consultar_Detalle_CXC
        Return (New TCatalogo).Cola_Documento_Consultar_Detalle_CXC(pConexion, pData)
    End Function

    Public Function Cola_Documento_Registrar_Doc_Enviado(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux3.Cola_Documento_Registrar_Doc_Enviado
        Return (New TCatalogo).Cola_Documento_Registrar_Doc_Enviado(pConexion, pData)
    End Function

#Region "Sucursal_Meta"
    ''' <summary>
    ''' Goals are saved as a DataTable rather than a DataSet, for a company and a String periodo.
    ''' Sucursal_Meta_Listar_X_Periodo likewise returns a DataTable, so both directions use the same
    ''' container type.
    ''' </summary>
    Public Function Sucursal_Meta_Guardar(pConexion As String, pEmp_Id As Integer, pPeriodo As String, pDato As System.Data.DataTable) As String Implements IWCFCatalogoAux3.Sucursal_Meta_Guardar
        Return (New TCatalogo).Sucursal_Meta_Guardar(pConexion, pEmp_Id, pPeriodo, pDato)
    End Function
    Public Function Sucursal_Meta_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As TRegSucursalMeta Implements IWCFCatalogoAux3.Sucursal_Meta_ListKey
        Return (New TCatalogo).Sucursal_Meta_ListKey(pConexion, pEmp_Id, pSuc_Id, pPeriodo)
    End Function

    Public Function Sucursal_Meta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Sucursal_Meta_List
        Return (New TCatalogo).Sucursal_Meta_List(pConexion, pParam)
    End Function
    Public Function Sucursal_Meta_Listar_X_Periodo(pConexion As String, pEmpresa As Integer, pPeriodo As String, pUsuario As Integer) As System.Data.DataTable Implements IWCFCatalogoAux3.Sucursal_Meta_Listar_X_Periodo
        Return (New TCatalogo).Sucursal_Meta_Listar_X_Periodo(pConexion, pEmpresa, pPeriodo, pUsuario)
    End Function
#End Region
#Region "PromocionCupon"

    ''' <summary>
    ''' Coupon promotions are keyed by company id and an Integer promotion id. Promocion_Cupon_List
    ''' maps to TCatalogo.Promocion_Cupon_Lista and returns a typed list.
    ''' </summary>
    Public Function Promocion_Cupon_Insert(pConexion As String, pDatos As TRegPromocionCupon) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Insert
        Return (New TCatalogo).Promocion_Cupon_Insert(pConexion, pDatos)
    End Function

    Public Function Promocion_Cupon_Update(pConexion As String, pDatos As TRegPromocionCupon) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Update
        Return (New TCatalogo).Promocion_Cupon_Update(pConexion, pDatos)
    End Function

    Public Function Promocion_Cupon_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Cupon_Id As Integer) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Delete
        Return (New TCatalogo).Promocion_Cupon_Delete(pConexion, pEmp_Id, pPromocion_Cupon_Id)
    End Function

    Public Function Promocion_Cupon_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Cupon_Id As Integer) As TRegPromocionCupon Implements IWCFCatalogoAux3.Promocion_Cupon_ListKey
        Return (New TCatalogo).Promocion_Cupon_ListKey(pConexion, pEmp_Id, pPromocion_Cupon_Id)
    End Function

    Public Function Promocion_Cupon_List(pConexion As String, pParam As ParamFilter) As List(Of TRegPromocionCupon) Implements IWCFCatalogoAux3.Promocion_Cupon_List
        Return (New TCatalogo).Promocion_Cupon_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Obtener_Localizacion and Salvar_Localizacion form a read and write pair: locations are read
    ''' with a ParamFilter and written back as a DataSet.
    ''' </summary>
    Public Function Promocion_Cupon_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Promocion_Cupon_Obtener_Localizacion
        Return (New TCatalogo).Promocion_Cupon_Obtener_Localizacion(pConexion, pParam)
    End Function

    Public Function Promocion_Cupon_Salvar_Localizacion(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Salvar_Localizacion
        Return (New TCatalogo).Promocion_Cupon_Salvar_Localizacion(pConexion, pData)
    End Function


    Public Function Promocion_Cupon_Consultar_Articulos_x_Asociar(pConexion As String, pParam As ParamFilter) As List(Of TRegArticulo) Implements IWCFCatalogoAux3.Promocion_Cupon_Consultar_Articulos_x_Asociar
        Return (New TCatalogo).Promocion_Cupon_Consultar_Articulos_x_Asociar(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Ten arguments are forwarded positionally: company, promotion, the article DataSet, three
    ''' Doubles (descuento, porcentaje, monto), two Integers (base pieces and pieces not charged)
    ''' and a ParamFilter. The three Doubles share one type, so exchanging them compiles. The
    ''' DataSet result comes straight from TCatalogo.
    ''' </summary>
    Public Function Promocion_Cupon_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticulos As DataSet, pDescuento As Double, pPorcentaje As Double, pMonto As Double, pPiezasBase As Integer, pPiezasNoCobrar As Integer, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Promocion_Cupon_Salvar_Articulos
        Return (New TCatalogo).Promocion_Cupon_Salvar_Articulos(pConexion, pEmp_Id, pPromocion_Id, pArticulos, pDescuento, pPorcentaje, pMonto, pPiezasBase, pPiezasNoCobrar, pParam)
    End Function

    Public Function Promocion_Cupon_Consulta_Articulos_Asociados(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Promocion_Cupon_Consulta_Articulos_Asociados
        Return (New TCatalogo).Promocion_Cupon_Consulta_Articulos_Asociados(pConexion, pParam)
    End Function
    Public Function Promocion_Cupon_Actualizar_Datos_Articulos_Asociados(pConexion As String, pDatos As TRegPromoCuponArticulo) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Actualizar_Datos_Articulos_Asociados
        Return (New TCatalogo).Promocion_Cupon_Actualizar_Datos_Articulos_Asociados(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Agregar takes a full TRegPromoCuponArticulo, while Quitar takes company id, promotion id and
    ''' the String article id as separate values.
    ''' </summary>
    Public Function Promocion_Cupon_Agregar_Articulo_Especifico(pConexion As String, pDato As TRegPromoCuponArticulo) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Agregar_Articulo_Especifico
        Return (New TCatalogo).Promocion_Cupon_Agregar_Articulo_Especifico(pConexion, pDato)
    End Function
    Public Function Promocion_Cupon_Quitar_Articulo_Especifico(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogoAux3.Promocion_Cupon_Quitar_Articulo_Especifico
        Return (New TCatalogo).Promocion_Cupon_Quitar_Articulo_Especifico(pConexion, pEmp_Id, pPromocion_Id, pArticulo_Id)
    End Function

#End Region
#Region "Noticias"

    ''' <summary>
    ''' The plural contract name maps to the singular TCatalogo.Noticias_Salvar_Localizacion. Unlike
    ''' the coupon case, the matching read returns a typed List(Of TRegNoticiaSucursal) rather than
    ''' a DataSet.
    ''' </summary>
    Public Function Noticias_Salvar_Localizaciones(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux3.Noticias_Salvar_Localizaciones
        Return (New TCatalogo).Noticias_Salvar_Localizacion(pConexion, pData)
    End Function

    Public Function Noticias_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As List(Of TRegNoticiaSucursal) Implements IWCFCatalogoAux3.Noticias_Obtener_Localizacion
        Return (New TCatalogo).Noticias_Obtener_Localizacion(pConexion, pParam)
    End Function

    Public Function Noticias_ListKey(pConexion As String, pEmp_id As Integer, pNoticia_id As Integer) As TRegNoticias Implements IWCFCatalogoAux3.Noticias_ListKey
        Return (New TCatalogo).Noticias_ListKey(pConexion, pEmp_id, pNoticia_id)
    End Function

    Public Function Noticias_Insert(pConexion As String, pDatos As TRegNoticias) As String Implements IWCFCatalogoAux3.Noticias_Insert
        Return (New TCatalogo).Noticias_Insert(pConexion, pDatos)
    End Function

    Public Function Noticias_Update(pConexion As String, pDatos As TRegNoticias) As String Implements IWCFCatalogoAux3.Noticias_Update
        Return (New TCatalogo).Noticias_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' News Delete takes a Long id, while Noticias_ListKey above takes an Integer. Ids beyond
    ''' 2,147,483,647 can be deleted through this call but not fetched through ListKey.
    ''' </summary>
    Public Function Noticias_Delete(pConexion As String, pEmp_id As Integer, pNoticias_id As Long) As String Implements IWCFCatalogoAux3.Noticias_Delete
        Return (New TCatalogo).Noticias_Delete(pConexion, pEmp_id, pNoticias_id)
    End Function

    Public Function Noticias_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNoticias) Implements IWCFCatalogoAux3.Noticias_List
        Return (New TCatalogo).Noticias_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes no arguments at all, not even pConexion, so its data source is fixed inside
    ''' TCatalogo.Noticias_Listado.
    ''' </summary>
    Public Function Noticias_Listado() As DataSet Implements IWCFCatalogoAux3.Noticias_Listado
        Return (New TCatalogo).Noticias_Listado()
    End Function

    Public Function Noticias_Listado_X_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Noticias_Listado_X_Sucursal
        Return (New TCatalogo).Noticias_Listado_X_Sucursal(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The _Todas variant has the same signature as Noticias_Listado_X_Sucursal and reaches a
    ''' separate TCatalogo method.
    ''' </summary>
    Public Function Noticias_Listado_X_Sucursal_Todas(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Noticias_Listado_X_Sucursal_Todas
        Return (New TCatalogo).Noticias_Listado_X_Sucursal_Todas(pConexion, pParam)
    End Function

#End Region
#Region "APP_Despacho"
    ''' <summary>
    ''' Each Despacho_* operation maps to a TCatalogo method with a reworded name, for example
    ''' Lista_Facturas_Cola_Despacho or Apartado_Despacho_Imprimir. A search for the contract name
    ''' will not find its implementation in TCatalogo.
    ''' </summary>
    Public Function Despacho_Inserta_Documentos_Entregados(pConexion As String, pDatos As DataSet) As String Implements IWCFCatalogoAux3.Despacho_Inserta_Documentos_Entregados
        Return (New TCatalogo).Inserta_Documentos_Entregados(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The factura id here is an Integer, whereas the Apartado operations below take a Long. Only
    ''' invoice ids up to 2,147,483,647 reach this lookup.
    ''' </summary>
    Public Function Despacho_Detalle_Factura_Entregar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Despacho_Detalle_Factura_Entregar
        Return (New TCatalogo).Detalle_Factura_Entregar(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    Public Function Despacho_Lista_Facturas_Cola(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFecha As DateTime) As DataSet Implements IWCFCatalogoAux3.Despacho_Lista_Facturas_Cola
        Return (New TCatalogo).Lista_Facturas_Cola_Despacho(pConexion, pEmp_Id, pSuc_Id, pFecha)
    End Function
    ''' <summary>
    ''' A queue entry is removed by its Long consecutive number alone, with no company or branch id
    ''' passed.
    ''' </summary>
    Public Function Despacho_Eliminar_Factura_Cola(pConexion As String, pConsecutivo As Long) As String Implements IWCFCatalogoAux3.Despacho_Eliminar_Factura_Cola
        Return (New TCatalogo).Eliminar_Factura_Cola_Despacho(pConexion, pConsecutivo)
    End Function
    ''' <summary>
    ''' Both dates are forwarded unchanged. Nothing here checks that pFechaInicio is not after
    ''' pFechaFinal, so a reversed range is answered however TCatalogo handles it.
    ''' </summary>
    Public Function Despacho_Lista_Apartados(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFechaInicio As DateTime, pFechaFinal As DateTime) As DataSet Implements IWCFCatalogoAux3.Despacho_Lista_Apartados
        Return (New TCatalogo).Lista_Apartados_Despacho(pConexion, pEmp_Id, pSuc_Id, pFechaInicio, pFechaFinal)
    End Function
    ''' <summary>
    ''' Imprimir_Apartado and EstadoImpreso_Apartado share the same key of company, branch, caja and
    ''' Long factura id; the first returns a DataSet and the second TCatalogo's String.
    ''' </summary>
    Public Function Despacho_Imprimir_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFCatalogoAux3.Despacho_Imprimir_Apartado
        Return (New TCatalogo).Apartado_Despacho_Imprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    Public Function Despacho_EstadoImpreso_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As String Implements IWCFCatalogoAux3.Despacho_EstadoImpreso_Apartado
        Return (New TCatalogo).Apartado_Despacho_EstadoImpreso(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
#End Region
#Region "Evento"

    ''' <summary>
    ''' Events use a Long id with the company id for Delete and ListKey.
    ''' </summary>
    Public Function Evento_Insert(pConexion As String, pDatos As TRegEvento) As String Implements IWCFCatalogoAux3.Evento_Insert
        Return (New TCatalogo).Evento_Insert(pConexion, pDatos)
    End Function

    Public Function Evento_Update(pConexion As String, pDatos As TRegEvento) As String Implements IWCFCatalogoAux3.Evento_Update
        Return (New TCatalogo).Evento_Update(pConexion, pDatos)
    End Function

    Public Function Evento_Delete(pConexion As String, pEmp_id As Integer, pEvento_id As Long) As String Implements IWCFCatalogoAux3.Evento_Delete
        Return (New TCatalogo).Evento_Delete(pConexion, pEmp_id, pEvento_id)
    End Function

    Public Function Evento_ListKey(pConexion As String, pEmp_id As Integer, pEvento_id As Long) As TRegEvento Implements IWCFCatalogoAux3.Evento_ListKey
        Return (New TCatalogo).Evento_ListKey(pConexion, pEmp_id, pEvento_id)
    End Function

    Public Function Evento_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Evento_List
        Return (New TCatalogo).Evento_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' ListCombo, Evento_x_Id and ListaDescripcion take a TRegSegUsuario instead of pConexion, so
    ''' the user record is the first argument they give TCatalogo.
    ''' </summary>
    Public Function Evento_ListCombo(pUsuario As TRegSegUsuario, pEmp_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Evento_ListCombo
        Return (New TCatalogo).Evento_ListCombo(pUsuario, pEmp_Id)
    End Function
    Public Function Evento_x_Id(pUsuario As TRegSegUsuario, pEmp_Id As Integer, pEvento_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Evento_x_Id
        Return (New TCatalogo).Evento_x_Id(pUsuario, pEmp_Id, pEvento_Id)
    End Function
    Public Function Evento_ListaDescripcion(pUsuario As TRegSegUsuario, pEmp_Id As Integer, pDescripcion As String) As DataSet Implements IWCFCatalogoAux3.Evento_ListaDescripcion
        Return (New TCatalogo).Evento_ListaDescripcion(pUsuario, pEmp_Id, pDescripcion)
    End Function
#End Region
#Region "Evento_Tipo"

    Public Function Evento_Tipo_Insert(pConexion As String, pDatos As TRegEventoTipo) As String Implements IWCFCatalogoAux3.Evento_Tipo_Insert
        Return (New TCatalogo).Evento_Tipo_Insert(pConexion, pDatos)
    End Function

    Public Function Evento_Tipo_Update(pConexion As String, pDatos As TRegEventoTipo) As String Implements IWCFCatalogoAux3.Evento_Tipo_Update
        Return (New TCatalogo).Evento_Tipo_Update(pConexion, pDatos)
    End Function

    Public Function Evento_Tipo_Delete(pConexion As String, pEmp_id As Integer, pEvento_Tipo_id As Integer) As String Implements IWCFCatalogoAux3.Evento_Tipo_Delete
        Return (New TCatalogo).Evento_Tipo_Delete(pConexion, pEmp_id, pEvento_Tipo_id)
    End Function

    Public Function Evento_Tipo_ListKey(pConexion As String, pEmp_id As Integer, pEvento_Tipo_id As Integer) As TRegEventoTipo Implements IWCFCatalogoAux3.Evento_Tipo_ListKey
        Return (New TCatalogo).Evento_Tipo_ListKey(pConexion, pEmp_id, pEvento_Tipo_id)
    End Function

    ''' <summary>
    ''' Evento_Tipo_List and Evento_Tipo_Lista share an identical signature and both return a
    ''' DataSet, but they reach different TCatalogo methods. Choosing the wrong one compiles and
    ''' only differs at run time.
    ''' </summary>
    Public Function Evento_Tipo_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Evento_Tipo_List
        Return (New TCatalogo).Evento_Tipo_List(pConexion, pParam)
    End Function
    Public Function Evento_Tipo_Lista(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Evento_Tipo_Lista
        Return (New TCatalogo).Evento_Tipo_Lista(pConexion, pParam)
    End Function
#End Region
#Region "Valuacion_Inventario"
    Public Function Estadistica_Valuacion_Inventario_Insert(pConexion As String, pDatos As TRegValuacion_Inventario) As String Implements IWCFCatalogoAux3.Estadistica_Valuacion_Inventario_Insert
        Return (New TCatalogo).Estadistica_Valuacion_Inventario_Insert(pConexion, pDatos)
    End Function

    Public Function Estadistica_Valuacion_Inventario_Update(pConexion As String, pDatos As TRegValuacion_Inventario) As String Implements IWCFCatalogoAux3.Estadistica_Valuacion_Inventario_Update
        Return (New TCatalogo).Estadistica_Valuacion_Inventario_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The valuation key has five parts in this order: company, String periodo, branch, String
    ''' article id and bodega id. Periodo and article are both Strings, so a call that exchanges
    ''' them still compiles.
    ''' </summary>
    Public Function Estadistica_Valuacion_Inventario_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String Implements IWCFCatalogoAux3.Estadistica_Valuacion_Inventario_Delete
        Return (New TCatalogo).Estadistica_Valuacion_Inventario_Delete(pConexion, pEmp_id, pPeriodo_id, pSuc_id, pArticulo_id, pBodega_id)
    End Function

    Public Function Estadistica_Valuacion_Inventario_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As TRegValuacion_Inventario Implements IWCFCatalogoAux3.Estadistica_Valuacion_Inventario_ListKey
        Return (New TCatalogo).Estadistica_Valuacion_Inventario_ListKey(pConexion, pEmp_id, pPeriodo_id, pSuc_id, pArticulo_id, pBodega_id)
    End Function

    Public Function Estadistica_Valuacion_Inventario_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Estadistica_Valuacion_Inventario_List
        Return (New TCatalogo).Estadistica_Valuacion_Inventario_List(pConexion, pParam)
    End Function
#End Region
#Region "Valuacion_Inventario_Resumen"
    ''' <summary>
    ''' The resumen operations use the same five-part key and order as
    ''' Estadistica_Valuacion_Inventario, but they reach separate Valuacion_Inventario_Resumen_*
    ''' methods in TCatalogo.
    ''' </summary>
    Public Function Valuacion_Inventario_Resumen_Insert(pConexion As String, pDatos As TRegValuacion_Inventario_Resumen) As String Implements IWCFCatalogoAux3.Valuacion_Inventario_Resumen_Insert
        Return (New TCatalogo).Valuacion_Inventario_Resumen_Insert(pConexion, pDatos)
    End Function

    Public Function Valuacion_Inventario_Resumen_Update(pConexion As String, pDatos As TRegValuacion_Inventario_Resumen) As String Implements IWCFCatalogoAux3.Valuacion_Inventario_Resumen_Update
        Return (New TCatalogo).Valuacion_Inventario_Resumen_Update(pConexion, pDatos)
    End Function

    Public Function Valuacion_Inventario_Resumen_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String Implements IWCFCatalogoAux3.Valuacion_Inventario_Resumen_Delete
        Return (New TCatalogo).Valuacion_Inventario_Resumen_Delete(pConexion, pEmp_id, pPeriodo_id, pSuc_id, pArticulo_id, pBodega_id)
    End Function

    Public Function Valuacion_Inventario_Resumen_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As TRegValuacion_Inventario_Resumen Implements IWCFCatalogoAux3.Valuacion_Inventario_Resumen_ListKey
        Return (New TCatalogo).Valuacion_Inventario_Resumen_ListKey(pConexion, pEmp_id, pPeriodo_id, pSuc_id, pArticulo_id, pBodega_id)
    End Function

    Public Function Valuacion_Inventario_Resumen_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Valuacion_Inventario_Resumen_List
        Return (New TCatalogo).Valuacion_Inventario_Resumen_List(pConexion, pParam)
    End Function
#End Region
#Region "Mensajes"
    ''' <summary>
    ''' Like Indicar_Mensaje_Error, this takes no pConexion; the same eight values are forwarded,
    ''' but a String comes back instead of a Boolean.
    ''' </summary>
    Public Function Msg_Message_Save(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer, pFecha As Date, pCodigo As String, pDescripcion As String, pDescripcion_Full As String) As String Implements IWCFCatalogoAux3.Msg_Message_Save
        Return (New TCatalogo).Msg_Message_Save(pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
    End Function
#End Region
#Region "Comision_Definicion"

    Public Function Comision_Definicion_Insert(pConexion As String, pDatos As TRegComisionDefinicion) As String Implements IWCFCatalogoAux3.Comision_Definicion_Insert
        Return (New TCatalogo).Comision_Definicion_Insert(pConexion, pDatos)
    End Function

    Public Function Comision_Definicion_Update(pConexion As String, pDatos As TRegComisionDefinicion) As String Implements IWCFCatalogoAux3.Comision_Definicion_Update
        Return (New TCatalogo).Comision_Definicion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Comision_Definicion is keyed by company id alone, so each company has a single key value for
    ''' Delete and ListKey.
    ''' </summary>
    Public Function Comision_Definicion_Delete(pConexion As String, pEmp_Id As Integer) As String Implements IWCFCatalogoAux3.Comision_Definicion_Delete
        Return (New TCatalogo).Comision_Definicion_Delete(pConexion, pEmp_Id)
    End Function

    Public Function Comision_Definicion_ListKey(pConexion As String, pEmp_Id As Integer) As TRegComisionDefinicion Implements IWCFCatalogoAux3.Comision_Definicion_ListKey
        Return (New TCatalogo).Comision_Definicion_ListKey(pConexion, pEmp_Id)
    End Function

    Public Function Comision_Definicion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Comision_Definicion_List
        Return (New TCatalogo).Comision_Definicion_List(pConexion, pParam)
    End Function
#End Region
#Region "Comision_Forma_Pago"
    ''' <summary>
    ''' Forma_Pago and Rango insert from a company id plus a DataSet of rows, but update one typed
    ''' record at a time; Delete and ListKey take company id and the row's own id.
    ''' </summary>
    Public Function Comision_Forma_Pago_Insert(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux3.Comision_Forma_Pago_Insert
        Return (New TCatalogo).Comision_Forma_Pago_Insert(pConexion, pEmp_Id, pDatos)
    End Function

    Public Function Comision_Forma_Pago_Update(pConexion As String, pDatos As TRegComisionFormaPago) As String Implements IWCFCatalogoAux3.Comision_Forma_Pago_Update
        Return (New TCatalogo).Comision_Forma_Pago_Update(pConexion, pDatos)
    End Function

    Public Function Comision_Forma_Pago_Delete(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As String Implements IWCFCatalogoAux3.Comision_Forma_Pago_Delete
        Return (New TCatalogo).Comision_Forma_Pago_Delete(pConexion, pEmp_Id, pFP_Id)
    End Function

    Public Function Comision_Forma_Pago_ListKey(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As TRegComisionFormaPago Implements IWCFCatalogoAux3.Comision_Forma_Pago_ListKey
        Return (New TCatalogo).Comision_Forma_Pago_ListKey(pConexion, pEmp_Id, pFP_Id)
    End Function

    Public Function Comision_Forma_Pago_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Comision_Forma_Pago_List
        Return (New TCatalogo).Comision_Forma_Pago_List(pConexion, pParam)
    End Function
#End Region
#Region "Comision_Rango"

    Public Function Comision_Rango_Insert(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux3.Comision_Rango_Insert
        Return (New TCatalogo).Comision_Rango_Insert(pConexion, pEmp_Id, pDatos)
    End Function

    Public Function Comision_Rango_Update(pConexion As String, pDatos As TRegComisionRango) As String Implements IWCFCatalogoAux3.Comision_Rango_Update
        Return (New TCatalogo).Comision_Rango_Update(pConexion, pDatos)
    End Function

    Public Function Comision_Rango_Delete(pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As String Implements IWCFCatalogoAux3.Comision_Rango_Delete
        Return (New TCatalogo).Comision_Rango_Delete(pConexion, pEmp_Id, pRango_Id)
    End Function

    Public Function Comision_Rango_ListKey(pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As TRegComisionRango Implements IWCFCatalogoAux3.Comision_Rango_ListKey
        Return (New TCatalogo).Comision_Rango_ListKey(pConexion, pEmp_Id, pRango_Id)
    End Function

    Public Function Comision_Rango_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Comision_Rango_List
        Return (New TCatalogo).Comision_Rango_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Agregar_Utilidad writes a DataSet for a company, and Lista_Utilidad reads back a DataSet for
    ''' the same company id with no further filter.
    ''' </summary>
    Public Function Comision_Rango_Agregar_Utilidad(pConexion As String, pEmp_Id As Integer, pData As DataSet) As String Implements IWCFCatalogoAux3.Comision_Rango_Agregar_Utilidad
        Return (New TCatalogo).Comision_Rango_Agregar_Utilidad(pConexion, pEmp_Id, pData)
    End Function
    Public Function Comision_Rango_Lista_Utilidad(pConexion As String, pEmp_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Comision_Rango_Lista_Utilidad
        Return (New TCatalogo).Comision_Rango_Lista_Utilidad(pConexion, pEmp_Id)
    End Function
#End Region
#Region "Autorizador_Tarjeta"

    Public Function Autorizador_Tarjeta_Insert(pConexion As String, pDatos As TRegAutorizadorTarjeta) As String Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Insert
        Return (New TCatalogo).Autorizador_Tarjeta_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Tarjeta_Update(pConexion As String, pDatos As TRegAutorizadorTarjeta) As String Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Update
        Return (New TCatalogo).Autorizador_Tarjeta_Update(pConexion, pDatos)
    End Function

    Public Function Autorizador_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Delete
        Return (New TCatalogo).Autorizador_Tarjeta_Delete(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    Public Function Autorizador_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As TRegAutorizadorTarjeta Implements IWCFCatalogoAux3.Autorizador_Tarjeta_ListKey
        Return (New TCatalogo).Autorizador_Tarjeta_ListKey(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    ''' <summary>
    ''' In this region the typed list maps to TCatalogo.Autorizador_Tarjeta_List, not to a _Lista
    ''' method as in most other regions. Its ParamFilter is forwarded unchanged.
    ''' </summary>
    Public Function Autorizador_Tarjeta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorTarjeta) Implements IWCFCatalogoAux3.Autorizador_Tarjeta_List
        Return (New TCatalogo).Autorizador_Tarjeta_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Autorizador_Tarjeta_Lista passes company, branch, caja and tarjeta ids.
    ''' Autorizador_Tarjeta_Lista_INV, below, calls the same TCatalogo method name with only
    ''' company, branch and tarjeta, so the overload is chosen by argument count.
    ''' </summary>
    Public Function Autorizador_Tarjeta_Lista(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pTarjeta_id As Integer) As List(Of TRegAutorizadorTarjeta) Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Lista
        Return (New TCatalogo).Autorizador_Tarjeta_Lista(pConexion, pEmp_id, pSuc_id, pCaja_id, pTarjeta_id)
    End Function
    ''' <summary>
    ''' Returns a Boolean from TCatalogo.Autorizador_Tarjeta_PanelBasico for the given ParamFilter.
    ''' </summary>
    Public Function Autorizador_Tarjeta_PanelBasico(pConexion As String, pParam As ParamFilter) As Boolean Implements IWCFCatalogoAux3.Autorizador_Tarjeta_PanelBasico
        Return (New TCatalogo).Autorizador_Tarjeta_PanelBasico(pConexion, pParam)
    End Function
    Public Function Autorizador_Tarjeta_Lista_INV(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarjeta_id As Integer) As List(Of TRegAutorizadorTarjeta) Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Lista_INV
        Return (New TCatalogo).Autorizador_Tarjeta_Lista(pConexion, pEmp_id, pSuc_id, pTarjeta_id)
    End Function
    Public Function Autorizador_Lista(pConexion As String, pEmp_id As Integer) As List(Of TRegAutorizadorTarjeta) Implements IWCFCatalogoAux3.Autorizador_Lista
        Return (New TCatalogo).Autorizador_Lista(pConexion, pEmp_id)
    End Function
    ''' <summary>
    ''' Errors come back as a typed List(Of ListaAutorizadorTarjetaErrores) for a company and
    ''' autorizador id.
    ''' </summary>
    Public Function Autorizador_Tarjeta_Obtiene_Errores(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As List(Of ListaAutorizadorTarjetaErrores) Implements IWCFCatalogoAux3.Autorizador_Tarjeta_Obtiene_Errores
        Return (New TCatalogo).Autorizador_Tarjeta_Obtiene_Errores(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

#End Region
#Region "Autorizador_X_Tarjeta"

    Public Function Autorizador_X_Tarjeta_Insert(pConexion As String, pDatos As TRegAutorizadorXTarjeta) As String Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_Insert
        Return (New TCatalogo).Autorizador_X_Tarjeta_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_X_Tarjeta_Update(pConexion As String, pDatos As TRegAutorizadorXTarjeta) As String Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_Update
        Return (New TCatalogo).Autorizador_X_Tarjeta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete takes company, tarjeta, autorizador, but Autorizador_X_Tarjeta_ListKey takes company,
    ''' autorizador, tarjeta. For autorizador 5 and tarjeta 9, the caller passes (emp, 9, 5) to
    ''' delete and (emp, 5, 9) to read. All are Integers, so a mix-up compiles.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pTarjera_Id As Integer, pAutorizador As Integer) As String Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_Delete
        Return (New TCatalogo).Autorizador_X_Tarjeta_Delete(pConexion, pEmp_Id, pTarjera_Id, pAutorizador)
    End Function

    Public Function Autorizador_X_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pTarjeta_id As Integer) As TRegAutorizadorXTarjeta Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_ListKey
        Return (New TCatalogo).Autorizador_X_Tarjeta_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pTarjeta_id)
    End Function

    Public Function Autorizador_X_Tarjeta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorXTarjeta) Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_List
        Return (New TCatalogo).Autorizador_X_Tarjeta_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' ListTodos takes the same ParamFilter as Autorizador_X_Tarjeta_List but reaches
    ''' TCatalogo.Autorizador_X_Tarjeta_ListTodos.
    ''' </summary>
    Public Function Autorizador_X_Tarjeta_ListTodos(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorXTarjeta) Implements IWCFCatalogoAux3.Autorizador_X_Tarjeta_ListTodos
        Return (New TCatalogo).Autorizador_X_Tarjeta_ListTodos(pConexion, pParam)
    End Function
    ''' <summary>
    ''' The autorizador parameter is named Autorizador_id without the p prefix used elsewhere; it is
    ''' forwarded after company and branch like the others.
    ''' </summary>
    Public Function Tarjeta_X_Autorizador_Lista(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, Autorizador_id As Integer) As DataSet Implements IWCFCatalogoAux3.Tarjeta_X_Autorizador_Lista
        Return (New TCatalogo).Tarjeta_X_Autorizador_Lista(pConexion, pEmp_id, pSuc_id, Autorizador_id)
    End Function
#End Region
#Region "Autorizador_X_Sucursal"

    Public Function Autorizador_X_Sucursal_Insert(pConexion As String, pDatos As TRegAutorizadorXSucursal) As String Implements IWCFCatalogoAux3.Autorizador_X_Sucursal_Insert
        Return (New TCatalogo).Autorizador_X_Sucursal_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_X_Sucursal_Update(pConexion As String, pDatos As TRegAutorizadorXSucursal) As String Implements IWCFCatalogoAux3.Autorizador_X_Sucursal_Update
        Return (New TCatalogo).Autorizador_X_Sucursal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete is keyed by company and autorizador only, while Autorizador_X_Sucursal_ListKey adds
    ''' the branch id. The delete call carries no branch value.
    ''' </summary>
    Public Function Autorizador_X_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String Implements IWCFCatalogoAux3.Autorizador_X_Sucursal_Delete
        Return (New TCatalogo).Autorizador_X_Sucursal_Delete(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    Public Function Autorizador_X_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As TRegAutorizadorXSucursal Implements IWCFCatalogoAux3.Autorizador_X_Sucursal_ListKey
        Return (New TCatalogo).Autorizador_X_Sucursal_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pSuc_id)
    End Function

    Public Function Autorizador_X_Sucursal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorXSucursal) Implements IWCFCatalogoAux3.Autorizador_X_Sucursal_List
        Return (New TCatalogo).Autorizador_X_Sucursal_Lista(pConexion, pParam)
    End Function

#End Region
#Region "Autorizador_X_Caja"

    Public Function Autorizador_X_Caja_Insert(pConexion As String, pDatos As TRegAutorizadorXCaja) As String Implements IWCFCatalogoAux3.Autorizador_X_Caja_Insert
        Return (New TCatalogo).Autorizador_X_Caja_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_X_Caja_Update(pConexion As String, pDatos As TRegAutorizadorXCaja) As String Implements IWCFCatalogoAux3.Autorizador_X_Caja_Update
        Return (New TCatalogo).Autorizador_X_Caja_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete takes company, autorizador and branch, while ListKey adds a fifth value, pId. The
    ''' delete call carries no pId.
    ''' </summary>
    Public Function Autorizador_X_Caja_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As String Implements IWCFCatalogoAux3.Autorizador_X_Caja_Delete
        Return (New TCatalogo).Autorizador_X_Caja_Delete(pConexion, pEmp_Id, pAutorizador_Id, pSuc_id)
    End Function

    Public Function Autorizador_X_Caja_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer, pId As Integer) As TRegAutorizadorXCaja Implements IWCFCatalogoAux3.Autorizador_X_Caja_ListKey
        Return (New TCatalogo).Autorizador_X_Caja_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pSuc_id, pId)
    End Function

    Public Function Autorizador_X_Caja_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_List
        Return (New TCatalogo).Autorizador_X_Caja_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Datos_Terminal and Datos_Terminal_Verificacion take the same six Integer ids, in the same
    ''' order of company, branch, caja, autorizador, tarjeta and operacion, and reach separate
    ''' TCatalogo methods.
    ''' </summary>
    Public Function Autorizador_X_Caja_Datos_Terminal(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pAutorizador_id As Integer, pTarjeta_id As Integer, pOperacion_id As Integer) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_Datos_Terminal
        Return (New TCatalogo).Autorizador_X_Caja_Datos_Terminal(pConexion, pEmp_id, pSuc_id, pCaja_id, pAutorizador_id, pTarjeta_id, pOperacion_id)
    End Function

    Public Function Autorizador_X_Caja_Datos_Terminal_Verificacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pAutorizador_Id As Integer, pTarjeta_Id As Integer, pOperacion_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_Datos_Terminal_Verificacion
        Return (New TCatalogo).Autorizador_X_Caja_Datos_Terminal_Verificacion(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pAutorizador_Id, pTarjeta_Id, pOperacion_Id)
    End Function
    Public Function Autorizador_X_Caja_Terminal_x_Autorizador(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pAutorizador_id As Integer) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_Terminal_x_Autorizador
        Return (New TCatalogo).Autorizador_X_Caja_Terminal_x_Autorizador(pConexion, pEmp_id, pSuc_id, pCaja_id, pAutorizador_id)
    End Function
    Public Function Autorizador_X_Caja_Terminal_Caja_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_Terminal_Caja_List
        Return (New TCatalogo).Autorizador_X_Caja_Terminal_Caja_List(pConexion, pParam)
    End Function

    Public Function Autorizador_X_Caja_Terminal_Operacion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Autorizador_X_Caja_Terminal_Operacion_List
        Return (New TCatalogo).Autorizador_X_Caja_Terminal_Operacion_List(pConexion, pParam)
    End Function

#End Region
#Region "Autorizador_Operacion"

    ''' <summary>
    ''' Contract names are Autorizador_Operacion_*, but they map to
    ''' TCatalogo.AutorizadorTarjetaOperacion_*. Delete takes company and autorizador, and ListKey
    ''' adds a branch id.
    ''' </summary>
    Public Function Autorizador_Operacion_Insert(pConexion As String, pDatos As TRegAutorizadorTarjetaOperacion) As String Implements IWCFCatalogoAux3.Autorizador_Operacion_Insert
        Return (New TCatalogo).AutorizadorTarjetaOperacion_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Operacion_Update(pConexion As String, pDatos As TRegAutorizadorTarjetaOperacion) As String Implements IWCFCatalogoAux3.Autorizador_Operacion_Update
        Return (New TCatalogo).AutorizadorTarjetaOperacion_Update(pConexion, pDatos)
    End Function

    Public Function Autorizador_Operacion_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String Implements IWCFCatalogoAux3.Autorizador_Operacion_Delete
        Return (New TCatalogo).AutorizadorTarjetaOperacion_Delete(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    Public Function Autorizador_Operacion_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As TRegAutorizadorTarjetaOperacion Implements IWCFCatalogoAux3.Autorizador_Operacion_ListKey
        Return (New TCatalogo).AutorizadorTarjetaOperacion_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pSuc_id)
    End Function

    Public Function Autorizador_Operacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorTarjetaOperacion) Implements IWCFCatalogoAux3.Autorizador_Operacion_List
        Return (New TCatalogo).AutorizadorTarjetaOperacion_Lista(pConexion, pParam)
    End Function

#End Region
#Region "Autorizador_Respuesta"

    ''' <summary>
    ''' The Respuesta operations map to TCatalogo.AutorizadorTarjetaRespuesta_*, with the same
    ''' Delete and ListKey key split as Autorizador_Operacion.
    ''' </summary>
    Public Function Autorizador_Respuesta_Insert(pConexion As String, pDatos As TRegAutorizadorTarjetaRespuesta) As String Implements IWCFCatalogoAux3.Autorizador_Respuesta_Insert
        Return (New TCatalogo).AutorizadorTarjetaRespuesta_Insert(pConexion, pDatos)
    End Function

    Public Function Autorizador_Respuesta_Update(pConexion As String, pDatos As TRegAutorizadorTarjetaRespuesta) As String Implements IWCFCatalogoAux3.Autorizador_Respuesta_Update
        Return (New TCatalogo).AutorizadorTarjetaRespuesta_Update(pConexion, pDatos)
    End Function

    Public Function Autorizador_Respuesta_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String Implements IWCFCatalogoAux3.Autorizador_Respuesta_Delete
        Return (New TCatalogo).AutorizadorTarjetaRespuesta_Delete(pConexion, pEmp_Id, pAutorizador_Id)
    End Function

    Public Function Autorizador_Respuesta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As TRegAutorizadorTarjetaRespuesta Implements IWCFCatalogoAux3.Autorizador_Respuesta_ListKey
        Return (New TCatalogo).AutorizadorTarjetaRespuesta_ListKey(pConexion, pEmp_Id, pAutorizador_Id, pSuc_id)
    End Function

    Public Function Autorizador_Respuesta_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Autorizador_Respuesta_List
        Return (New TCatalogo).AutorizadorTarjetaRespuesta_List(pConexion, pParam)
    End Function

#End Region
#Region "ClienteAfiliado"

    ''' <summary>
    ''' Cliente_Afiliado_* maps to TCatalogo.ClienteAfiliado_*. Delete takes the client id as a
    ''' Long, but ListKey takes it as an Integer, so client ids above 2,147,483,647 can be deleted
    ''' but not fetched here.
    ''' </summary>
    Public Function Cliente_Afiliado_Insert(pConexion As String, pDatos As TRegClienteAfiliado) As String Implements IWCFCatalogoAux3.Cliente_Afiliado_Insert
        Return (New TCatalogo).ClienteAfiliado_Insert(pConexion, pDatos)
    End Function

    Public Function Cliente_Afiliado_Update(pConexion As String, pDatos As TRegClienteAfiliado) As String Implements IWCFCatalogoAux3.Cliente_Afiliado_Update
        Return (New TCatalogo).ClienteAfiliado_Update(pConexion, pDatos)
    End Function

    Public Function Cliente_Afiliado_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pAfiliado As Integer) As String Implements IWCFCatalogoAux3.Cliente_Afiliado_Delete
        Return (New TCatalogo).ClienteAfiliado_Delete(pConexion, pEmp_Id, pCliente_Id, pAfiliado)
    End Function

    Public Function Cliente_Afiliado_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_id As Integer, pAfiliado_Id As Integer) As TRegClienteAfiliado Implements IWCFCatalogoAux3.Cliente_Afiliado_ListKey
        Return (New TCatalogo).ClienteAfiliado_ListKey(pConexion, pEmp_Id, pCliente_id, pAfiliado_Id)
    End Function

    Public Function Cliente_Afiliado_List(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteAfiliado) Implements IWCFCatalogoAux3.Cliente_Afiliado_List
        Return (New TCatalogo).ClienteAfiliado_Lista(pConexion, pParam)
    End Function
    Public Function ClienteAfiliado_ListaParentesco(pConexion As String) As DataSet Implements IWCFCatalogoAux3.ClienteAfiliado_ListaParentesco
        Return (New TCatalogo).ClienteAfiliado_ListaParentesco(pConexion)
    End Function

    ''' <summary>
    ''' CargaArchivoInicio and CargaArchivoFinal take the same company and Long client id. This
    ''' class does not tie them together, so any required Inicio-then-Final sequence is left to the
    ''' caller and TCatalogo.
    ''' </summary>
    Public Function ClienteAfiliado_CargaArchivoInicio(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String Implements IWCFCatalogoAux3.ClienteAfiliado_CargaArchivoInicio
        Return (New TCatalogo).ClienteAfiliado_CargaArchivoInicio(pConexion, pEmp_Id, pCliente_id)
    End Function

    Public Function ClienteAfiliado_CargaArchivoFinal(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String Implements IWCFCatalogoAux3.ClienteAfiliado_CargaArchivoFinal
        Return (New TCatalogo).ClienteAfiliado_CargaArchivoFinal(pConexion, pEmp_Id, pCliente_id)
    End Function

#End Region
#Region "ClienteXArticulo"

    ''' <summary>
    ''' ClienteXArticulo CRUD takes the client id as an Integer, while its CargaArchivoInicio and
    ''' CargaArchivoFinal take a Long. The key for Delete and ListKey is company, client and String
    ''' article id.
    ''' </summary>
    Public Function ClienteXArticulo_Insert(pConexion As String, pDatos As TRegClienteXArticulo) As String Implements IWCFCatalogoAux3.ClienteXArticulo_Insert
        Return (New TCatalogo).ClienteXArticulo_Insert(pConexion, pDatos)
    End Function

    Public Function ClienteXArticulo_Update(pConexion As String, pDatos As TRegClienteXArticulo) As String Implements IWCFCatalogoAux3.ClienteXArticulo_Update
        Return (New TCatalogo).ClienteXArticulo_Update(pConexion, pDatos)
    End Function

    Public Function ClienteXArticulo_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_id As String) As String Implements IWCFCatalogoAux3.ClienteXArticulo_Delete
        Return (New TCatalogo).ClienteXArticulo_Delete(pConexion, pEmp_Id, pCliente_Id, pArticulo_id)
    End Function

    Public Function ClienteXArticulo_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_Id As String) As TRegClienteXArticulo Implements IWCFCatalogoAux3.ClienteXArticulo_ListKey
        Return (New TCatalogo).ClienteXArticulo_ListKey(pConexion, pEmp_Id, pCliente_Id, pArticulo_Id)
    End Function

    Public Function ClienteXArticulo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteXArticulo) Implements IWCFCatalogoAux3.ClienteXArticulo_List
        Return (New TCatalogo).ClienteXArticulo_Lista(pConexion, pParam)
    End Function
    ''' <summary>
    ''' List_Cliente reaches TCatalogo.ClienteXArticulo_Lista_Cliente with the same ParamFilter type
    ''' as ClienteXArticulo_List.
    ''' </summary>
    Public Function ClienteXArticulo_List_Cliente(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteXArticulo) Implements IWCFCatalogoAux3.ClienteXArticulo_List_Cliente
        Return (New TCatalogo).ClienteXArticulo_Lista_Cliente(pConexion, pParam)
    End Function

    Public Function ClienteXArticulo_CargaArchivoInicio(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String Implements IWCFCatalogoAux3.ClienteXArticulo_CargaArchivoInicio
        Return (New TCatalogo).ClienteXArticulo_CargaArchivoInicio(pConexion, pEmp_Id, pCliente_id)
    End Function

    Public Function ClienteXArticulo_CargaArchivoFinal(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String Implements IWCFCatalogoAux3.ClienteXArticulo_CargaArchivoFinal
        Return (New TCatalogo).ClienteXArticulo_CargaArchivoFinal(pConexion, pEmp_Id, pCliente_id)
    End Function

#End Region
#Region "CadenaImagen"

    Public Function Cadena_Imagen_Insert(pConexion As String, pDatos As TRegCadenaImagen) As String Implements IWCFCatalogoAux3.Cadena_Imagen_Insert
        Return (New TCatalogo).Cadena_Imagen_Insert(pConexion, pDatos)
    End Function

    Public Function Cadena_Imagen_Update(pConexion As String, pDatos As TRegCadenaImagen) As String Implements IWCFCatalogoAux3.Cadena_Imagen_Update
        Return (New TCatalogo).Cadena_Imagen_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete takes company and String cadena id, while Cadena_Imagen_ListKey also takes a Long
    ''' image id. The delete call carries no image id.
    ''' </summary>
    Public Function Cadena_Imagen_Delete(pConexion As String, pEmp_Id As Integer, pCadena_Id As String) As String Implements IWCFCatalogoAux3.Cadena_Imagen_Delete
        Return (New TCatalogo).Cadena_Imagen_Delete(pConexion, pEmp_Id, pCadena_Id)
    End Function

    Public Function Cadena_Imagen_ListKey(pConexion As String, pEmp_Id As Integer, pCadena_Id As String, pImagen_Id As Long) As TRegCadenaImagen Implements IWCFCatalogoAux3.Cadena_Imagen_ListKey
        Return (New TCatalogo).Cadena_Imagen_ListKey(pConexion, pEmp_Id, pCadena_Id, pImagen_Id)
    End Function

    Public Function Cadena_Imagen_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.Cadena_Imagen_List
        Return (New TCatalogo).Cadena_Imagen_List(pConexion, pParam)
    End Function

#End Region
#Region "ParamCadena"

    ''' <summary>
    ''' Despite its name, this returns one TRegParamCadena. Its cadena id is an Integer, while
    ''' Cadena_Imagen uses a String cadena id.
    ''' </summary>
    Public Function Parametro_Cadena_List(pConexion As String, pEmp_id As Integer, pCadena_id As Integer) As TRegParamCadena Implements IWCFCatalogoAux3.Parametro_Cadena_List
        Return (New TCatalogo).Parametro_Cadena_List(pConexion, pEmp_id, pCadena_id)
    End Function

#End Region
#Region "BodegaXNivelesReporte"
    ''' <summary>
    ''' pLlave takes the first-argument slot that pConexion fills elsewhere and is forwarded
    ''' unchanged with the ParamFilter.
    ''' </summary>
    Public Function Bodega_ListXNivelesReporte(pLlave As String, pParam As ParamFilter) As System.Data.DataSet Implements IWCFCatalogoAux3.Bodega_ListXNivelesReporte
        Return (New TCatalogo).Bodega_ListXNivelesReporte(pLlave, pParam)
    End Function
#End Region
#Region "SUCURSAL"
    ''' <summary>
    ''' Same first-argument convention as Bodega_ListXNivelesReporte, with the company id added
    ''' after the ParamFilter.
    ''' </summary>
    Public Function Sucursal_ListXNivelesReporte(pLlave As String, pParam As ParamFilter, pEmp_Id As Integer) As DataSet Implements IWCFCatalogoAux3.Sucursal_ListXNivelesReporte
        Return (New TCatalogo).Sucursal_ListXNivelesReporte(pLlave, pParam, pEmp_Id)
    End Function
#End Region


#Region "AxB_HandHeld"
    ''' <summary>
    ''' Handheld-oriented lookup that exchanges one delimited string in each direction instead of
    ''' typed records, and takes no pConexion. The request must carry at least five pipe-separated
    ''' fields. The reply is either an empty string or six pipe-separated fields: article id,
    ''' cleaned name, positions A1 to A3 and stock.
    ''' </summary>
    Public Function AXB_ListKey_HandHeld(pCadena As String) As String Implements IWCFCatalogoAux3.AXB_ListKey_HandHeld

        Dim cat As New TCatalogo
        Dim Linea As String
        ' Each Split call yields the same array, so indexes 0 to 4 map positionally. For
        ' "1|5|2|3|ART-9", pEmpresa is "1", pSucursal 5, pBodega 2, pCaja 3 and pArticulo "ART-9".
        ' With fewer than five fields an IndexOutOfRangeException is raised before any lookup, and
        ' fields past the fifth are ignored.
        Dim pEmpresa As String = pCadena.Split("|")(0)
        ' Assigning a String field to an Integer relies on Visual Basic's implicit conversion, so
        ' non-numeric text such as "B2" raises InvalidCastException. The first field stays a
        ' String and is passed as such.
        Dim pSucursal As Integer = pCadena.Split("|")(1)
        Dim pBodega As Integer = pCadena.Split("|")(2)
        Dim pCaja As Integer = pCadena.Split("|")(3)
        Dim pArticulo As String = pCadena.Split("|")(4)

        ' Starting from an empty string means a missing record yields an empty reply rather than
        ' Nothing, which the handheld can test by length.
        Linea = ""

        Dim axb As TRegArticuloXBodega

        ' All five parsed values go to TCatalogo.AXB_ListKey in request order, with the first
        ' field as a String.
        axb = cat.AXB_ListKey(pEmpresa, pSucursal, pBodega, pCaja, pArticulo)

        ' Articulo_Nombre is used without its own Nothing check, so a record returned here must
        ' carry a name.
        If Not IsNothing(axb) Then
            ' Only the name is cleaned: commas and double quotes are removed, so a name like
            ' Tornillo 3", acero becomes Tornillo 3 acero. The other fields are joined as-is with
            ' &, which turns numbers into text, giving a reply of the form ART-9|Tornillo 3
            ' acero|A1|A2|A3|stock.
            Linea = axb.Articulo_Id & "|" & axb.Articulo_Nombre.Replace(",", "").Replace("""", "") & "|" &
                    axb.AxB_Posicion_A1 & "|" & axb.AxB_Posicion_A2 & "|" &
                    axb.AxB_Posicion_A3 & "|" & axb.Existencia
        End If

        Return Linea

    End Function
#End Region

#Region "FormatoIdent"

    ''' <summary>
    ''' The names cross over: FormatoIdent_List calls TCatalogo.FormatoIdent_Lista and returns a
    ''' typed list, while FormatoIdent_Lista calls TCatalogo.FormatoIdent_List and returns a
    ''' DataSet. Keep the pairing when editing either side.
    ''' </summary>
    Public Function FormatoIdent_List(pConexion As String, pParam As ParamFilter) As List(Of TRegFormatoIdentificacion) Implements IWCFCatalogoAux3.FormatoIdent_List
        Return (New TCatalogo).FormatoIdent_Lista(pConexion, pParam)
    End Function
    Public Function FormatoIdent_ListKey(pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As TRegFormatoIdentificacion Implements IWCFCatalogoAux3.FormatoIdent_ListKey
        Return (New TCatalogo).FormatoIdent_ListKey(pConexion, pEmp_id, pFormato_id)
    End Function
    Public Function FormatoIdent_Lista(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.FormatoIdent_Lista
        Return (New TCatalogo).FormatoIdent_List(pConexion, pParam)
    End Function
#End Region
#Region "SucursalResolucion"
    Public Function SucursalResolucion_Insert(pConexion As String, pDatos As TRegSucursalResolucion) As String Implements IWCFCatalogoAux3.SucursalResolucion_Insert
        Return (New TCatalogo).SucursalResolucion_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The active and pending lookups take the same key of company, branch and String
    ''' subdocument-type value, and reach separate TCatalogo methods.
    ''' </summary>
    Public Function SucursalResolucionActiva_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String) As TRegSucursalResolucion Implements IWCFCatalogoAux3.SucursalResolucionActiva_ListKey
        Return (New TCatalogo).SucursalResolucionActiva_ListKey(pConexion, pEmp_Id, pSuc_Id, pSubDoc_Tipo_Consecutivo)
    End Function
    Public Function SucursalResolucionPendiente_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String) As TRegSucursalResolucion Implements IWCFCatalogoAux3.SucursalResolucionPendiente_ListKey
        Return (New TCatalogo).SucursalResolucionPendiente_ListKey(pConexion, pEmp_Id, pSuc_Id, pSubDoc_Tipo_Consecutivo)
    End Function
    ''' <summary>
    ''' Inicializa and InicializaVencida add a Long detalle id and return a Boolean. The second maps
    ''' to TCatalogo.SucursalResolucion_Inicializa_Vencida, whose name includes an extra underscore.
    ''' </summary>
    Public Function SucursalResolucion_Inicializa(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean Implements IWCFCatalogoAux3.SucursalResolucion_Inicializa
        Return (New TCatalogo).SucursalResolucion_Inicializa(pConexion, pEmp_Id, pSuc_Id, pSubDoc_Tipo_Consecutivo, pDetalle_id)
    End Function
    Public Function SucursalResolucion_InicializaVencida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean Implements IWCFCatalogoAux3.SucursalResolucion_InicializaVencida
        Return (New TCatalogo).SucursalResolucion_Inicializa_Vencida(pConexion, pEmp_Id, pSuc_Id, pSubDoc_Tipo_Consecutivo, pDetalle_id)
    End Function
#End Region
#Region "Monedero x Cadena-Cliente"
    ''' <summary>
    ''' Note that the argument order here is monedero id first, then cadena id, with no company id
    ''' passed.
    ''' </summary>
    Public Function MonederoXCadena_ListKey_Cliente(pConexion As String, pMonedero_Id As Integer, pCadena_Id As Integer) As TRegMonederoPlanXCadena Implements IWCFCatalogoAux3.MonederoXCadena_ListKey_Cliente
        Return (New TCatalogo).MonederoXCadena_ListKey_Cliente(pConexion, pMonedero_Id, pCadena_Id)
    End Function
#End Region
#Region "Catalogo_Cedi_Interfaz"
    ''' <summary>
    ''' Returns a typed list for a company and branch id pair; the return type is written fully
    ''' qualified, but it is the same generic List used elsewhere in this class.
    ''' </summary>
    Public Function Cedi_TipoInterfaz_List(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer) As System.Collections.Generic.List(Of TRegCediTipoInterfaz) Implements IWCFCatalogoAux3.Cedi_TipoInterfaz_List
        Return (New TCatalogo).Cedi_TipoInterfaz_List(pConexion, pEmp_Id, pSuc_ID)
    End Function
    Public Function Cedi_TipoInterfaz_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer, pTipo As ListaTipoInterfazCedi) As TRegCediTipoInterfaz Implements IWCFCatalogoAux3.Cedi_TipoInterfaz_ListKey
        Dim Catalogo As New TCatalogo
        Return Nothing
    End Function

#End Region

#Region "Transferencia Bancaria (Pedidos X Orden Express)"

    ''' <summary>
    ''' Unlike most list operations, this one returns a String rather than a DataSet. The
    ''' ParamFilter type is written fully qualified but is the same type imported above.
    ''' </summary>
    Public Function TransferenciaBancaria_Lista_Por_Orden_Express(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As String Implements IWCFCatalogoAux3.TransferenciaBancaria_Lista_Por_Orden_Express
        Return (New TCatalogo).TransferenciaBancaria_Lista_Por_Orden_Express(pConexion, pParam)
    End Function

#End Region

    ''' <summary>
    ''' Sits outside any region; it forwards its record to the TCatalogo method of the same name and
    ''' returns that method's String.
    ''' </summary>
    Public Function Credomatic_Bitacora_Insertar_DLL(pConexion As String, pDatos As TRegCredomaticBitacora) As String Implements IWCFCatalogoAux3.Credomatic_Bitacora_Insertar_DLL
        Return (New TCatalogo).Credomatic_Bitacora_Insertar_DLL(pConexion, pDatos)
    End Function

#Region "Ubicacion"

    ''' <summary>
    ''' The Ubicacion operations use TExpress instead of TCatalogo. The e-mail address, sender
    ''' alias, names and location link are forwarded unchanged, with no format check at this layer.
    ''' </summary>
    Public Function Exp_Enviar_Email_Localizacion_Cliente(pConexion As String, pEmail_Cliente As String, pAlias_From As String, pEmp_Nombre As String, pCliente As String, pAlias_Direccion As String, pUrl_Localizacion As String) As String Implements IWCFCatalogoAux3.Exp_Enviar_Email_Localizacion_Cliente
        Return (New TExpress).Exp_Enviar_Email_Localizacion_Cliente(pConexion, pEmail_Cliente, pAlias_From, pEmp_Nombre, pCliente, pAlias_Direccion, pUrl_Localizacion)
    End Function

    Public Function Insertar_Exp_Ubicacion_Util(pConexion As String, pReg As TRegExp_Ubicacion_Util) As String Implements IWCFCatalogoAux3.Insertar_Exp_Ubicacion_Util
        Return (New TExpress).Insertar_Exp_Ubicacion_Util(pConexion, pReg)
    End Function

    ''' <summary>
    ''' Returns the Integer that TExpress derives from the company and usuario ids.
    ''' </summary>
    Public Function Consultar_Vendedor_x_Usuario(pConexion As String, pEmp_Id As Integer, pUsuario_Id As Integer) As Integer Implements IWCFCatalogoAux3.Consultar_Vendedor_x_Usuario
        Return (New TExpress).Consultar_Vendedor_x_Usuario(pConexion, pEmp_Id, pUsuario_Id)
    End Function

#End Region
#Region "TipoForma_Pago"
    ''' <summary>
    ''' TipoForma_Pago is keyed by a tipo id alone, with no company id, for both Delete and ListKey;
    ''' List returns a DataSet.
    ''' </summary>
    Public Function TipoForma_Pago_Insert(pConexion As String, pDatos As TRegTipoForma_Pago) As String Implements IWCFCatalogoAux3.TipoForma_Pago_Insert
        Return (New TCatalogo).TipoForma_Pago_Insert(pConexion, pDatos)
    End Function
    Public Function TipoForma_Pago_Update(pConexion As String, pDatos As TRegTipoForma_Pago) As String Implements IWCFCatalogoAux3.TipoForma_Pago_Update
        Return (New TCatalogo).TipoForma_Pago_Update(pConexion, pDatos)
    End Function
    Public Function TipoForma_Pago_Delete(pConexion As String, pTipo_Id As Integer) As String Implements IWCFCatalogoAux3.TipoForma_Pago_Delete
        Return (New TCatalogo).TipoForma_Pago_Delete(pConexion, pTipo_Id)
    End Function
    Public Function TipoForma_Pago_ListKey(pConexion As String, pTipo_Id As Integer) As TRegTipoForma_Pago Implements IWCFCatalogoAux3.TipoForma_Pago_ListKey
        Return (New TCatalogo).TipoForma_Pago_ListKey(pConexion, pTipo_Id)
    End Function
    Public Function TipoForma_Pago_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux3.TipoForma_Pago_List
        Return (New TCatalogo).TipoForma_Pago_List(pConexion, pParam)
    End Function

#End Region


End Class
