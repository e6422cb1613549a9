Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Data
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Every member marked OperationContract is exposed to clients. The operation name and each
''' parameter name become part of the message, so renaming either breaks clients built against the
''' current contract. WCF rejects two operations with the same name in one contract, so a variant
''' needs a new method name, not an overload. Adding an operation leaves existing clients working.
''' Almost every operation takes pConexion as its first argument. The few that do not are noted
''' where they appear.
''' </summary>
<ServiceContract()>
Public Interface IWCFCatalogoAux3
    ''' <summary>
    ''' No parameters and no return value. The operation is not marked IsOneWay, so it is still
    ''' request-reply and the client waits until the service returns or faults.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

#Region " Entregas Directas Declaraciones "

    ''' <summary>
    ''' Takes the whole TRegDirecciones record. The key values Delete and ListKey use later
    ''' (pEmp_id, pEntrega_id) must be set inside it.
    ''' </summary>
    <OperationContract()>
    Function Entrega_Direcciones_Insert(pConexion As String, pDatos As TRegDirecciones) As String

    ''' <summary>
    ''' Uses the same record type as Insert. The key fields inside pDatos select the row to change,
    ''' so they must match an existing pEmp_id and pEntrega_id pair.
    ''' </summary>
    <OperationContract()>
    Function Entrega_Direcciones_Update(pConexion As String, pDatos As TRegDirecciones) As String

    ''' <summary>
    ''' A row in this region is addressed by the pair pEmp_id and pEntrega_id. Both are Integer, so
    ''' swapping them in a positional call still compiles.
    ''' </summary>
    <OperationContract()>
    Function Entrega_Direcciones_Delete(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) As String

    ''' <summary>
    ''' Same key pair and order as Delete. Returns a single TRegDirecciones rather than a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Entrega_Direcciones_ListKey(pConexion As String, pEmp_id As Integer, pEntrega_id As Integer) As WELVAVEX.AccesoTablas.TRegDirecciones

    ''' <summary>
    ''' Returns List(Of TRegDirecciones), not a DataSet like most lists in this contract. Clients
    ''' generated with default proxy settings receive an array instead of a List. Changing the
    ''' return type changes the contract for every caller.
    ''' </summary>
    <OperationContract()>
    Function Entrega_Direcciones_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDirecciones)

#End Region

#Region "Inv_Conteo_DiasNoContar"

    ''' <summary>
    ''' Takes the whole TRegConteoDiasNoContar record. The three key values used by Delete and
    ''' ListKey (pEmp_id, pNoCont_Dia, pNoCont_Mes) must be set inside it.
    ''' </summary>
    <OperationContract()>
    Function Inv_Conteo_DiasNoContar_Insert(pConexion As String, pDatos As TRegConteoDiasNoContar) As String

    ''' <summary>
    ''' The key fields inside pDatos select the row to change, so they must match an existing key.
    ''' </summary>
    <OperationContract()>
    Function Inv_Conteo_DiasNoContar_Update(pConexion As String, pDatos As TRegConteoDiasNoContar) As String

    ''' <summary>
    ''' The key holds a day and a month as separate Integers and no year. Integer does not limit
    ''' either value to a valid calendar day or month, so the caller must send a valid combination.
    ''' Day comes before month, and both are Integer, so a swapped positional call compiles.
    ''' </summary>
    <OperationContract()>
    Function Inv_Conteo_DiasNoContar_Delete(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, pNoCont_Mes As Integer) As String

    ''' <summary>
    ''' Same three key values in the same order as Delete.
    ''' </summary>
    <OperationContract()>
    Function Inv_Conteo_DiasNoContar_ListKey(pConexion As String, pEmp_id As Integer, pNoCont_Dia As Integer, pNoCont_Mes As Integer) As WELVAVEX.AccesoTablas.TRegConteoDiasNoContar

    ''' <summary>
    ''' Unlike the other list in the neighbouring region, this one returns a DataSet. A DataSet
    ''' travels with its schema inline, so large results make larger messages than a typed list.
    ''' </summary>
    <OperationContract()>
    Function Inv_Conteo_DiasNoContar_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "Taller"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller
    ''' </summary>
    <OperationContract()>
    Function Taller_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTaller) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller
    ''' </summary>
    <OperationContract()>
    Function Taller_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTaller) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller
    ''' </summary>
    <OperationContract()>
    Function Taller_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller
    ''' </summary>
    <OperationContract()>
    Function Taller_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer) As WELVAVEX.AccesoTablas.TRegTaller

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller
    ''' </summary>
    <OperationContract()>
    Function Taller_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller limitado por el usuario
    ''' </summary>
    <OperationContract()>
    Function Taller_Lista_Para_Busqueda_X_Sucursal(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Cliente
    ''' </summary>
    <OperationContract()>
    Function Taller_Cliente_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerCliente) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller_Cliente
    ''' </summary>
    <OperationContract()>
    Function Taller_Cliente_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerCliente) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller_Cliente
    ''' </summary>
    <OperationContract()>
    Function Taller_Cliente_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller_Cliente
    ''' </summary>
    <OperationContract()>
    Function Taller_Cliente_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long) As WELVAVEX.AccesoTablas.TRegTallerCliente

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Cliente
    ''' </summary>
    <OperationContract()>
    Function Taller_Cliente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla de parametros para taller
    ''' </summary>
    <OperationContract()>
    Function ParametroTaller_Save(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegParamTaller) As String

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla de parametros para taller
    ''' </summary>
    <OperationContract()>
    Function ParametroTaller_List(pConexion As String, pEmp_id As Integer, pTaller_id As Integer) As WELVAVEX.AccesoTablas.TRegParamTaller

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Tecnico
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerTecnico) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller_Tecnico
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerTecnico) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller_Tecnico
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_Delete(pConexion As String, pEmp_Id As Integer, pTecnico_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller_Tecnico
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_ListKey(pConexion As String, pEmp_Id As Integer, pTecnico_Id As Long) As WELVAVEX.AccesoTablas.TRegTallerTecnico

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Tecnico
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Tecnico y los formatea para poderlos insertar en un TreeView
    ''' </summary>
    <OperationContract()>
    Function Taller_Tecnico_List_Arbol(pConexion As String) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Desperfecto
    ''' </summary>
    <OperationContract()>
    Function Taller_Desperfecto_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerDesperfecto) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller_Desperfecto
    ''' </summary>
    <OperationContract()>
    Function Taller_Desperfecto_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerDesperfecto) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller_Desperfecto
    ''' </summary>
    <OperationContract()>
    Function Taller_Desperfecto_Delete(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubcategoria_Id As Integer, pMarca_Id As Integer, pDesperfecto_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller_Desperfecto
    ''' </summary>
    <OperationContract()>
    Function Taller_Desperfecto_ListKey(pConexion As String, pEmp_Id As Integer, pCategoria_Id As Integer, pSubcategoria_Id As Integer, pMarca_Id As Integer, pDesperfecto_Id As Integer) As WELVAVEX.AccesoTablas.TRegTallerDesperfecto

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Desperfecto
    ''' </summary>
    <OperationContract()>
    Function Taller_Desperfecto_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerReparacion) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller_Reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerReparacion) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller_Reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller_Reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As WELVAVEX.AccesoTablas.TRegTallerReparacion

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que dado un numero de artículo determina articulo de reemplazo y alternos del taller
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Filtrar_Articulos(pConexion As String, pRegTallerArt As WELVAVEX.AccesoTablas.TRegTallerArticulo) As System.Data.DataSet

    ''' <summary>
    ''' Asigna un tecnico a una reparación
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Asignar_Tecnico(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerReparacion) As String

    ''' <summary>
    ''' Cambia el estado a una reparación
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Cambiar_Estado(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerReparacion) As String

    ''' <summary>
    ''' Procedimiento que actualiza la posicion de una reparación en el mantenimiento de bodegas
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Actualizar_Posiciones_Bodega(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pRep_Id As Integer, pPosX As Integer, pPosY As Integer, pPosZ As Integer) As String

    ''' <summary>
    ''' Takes only pConexion. No company or branch id is passed, so nothing in the call scopes the
    ''' result by pEmp_Id.
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Estados_List(pConexion As String) As System.Data.DataSet

    ''' <summary>
    ''' Carga un grid para la reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_List_x_Tecnico(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Carga los datos de una reparación lsta para facturar 
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Cargar_Para_Prefactura(pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long) As System.Data.DataSet

    ''' <summary>
    ''' Carga un grid para la reparacion
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_List_x_Facturar(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerRepuesto, pDetalle As System.Data.DataSet) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerRepuesto) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As WELVAVEX.AccesoTablas.TRegTallerRepuesto

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Aplicar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerRepuesto, pDetalle As System.Data.DataSet, pEsGarantia As Boolean) As String

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Taller_Reparacion_Repuesto
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Desaplicar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTallerRepuesto, pDetalle As System.Data.DataSet, pEsGarantia As Boolean) As String

    ''' <summary>
    ''' Verifica si el artículo se encuentra en la bodega
    ''' </summary>
    <OperationContract()>
    Function Taller_Reparacion_Repuesto_Verificar_Existencia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBod_Id As Integer, pArt_Id As String) As Integer

#End Region

#Region "Carga de archivo"

    ''' <summary>
    ''' No pConexion. The single string argument is all the service receives. The result comes back
    ''' as a DataSet whose tables and columns are not described by the contract.
    ''' </summary>
    <OperationContract()>
    Function Carga_Archivo(pArchivoExcell As String) As Data.DataSet

    ''' <summary>
    ''' The TRegArchivo record is the only input besides pConexion, so any key or owner values must
    ''' be set inside it.
    ''' </summary>
    <OperationContract()>
    Function Archivo_Insert(pConexion As String, pDatos As TRegArchivo) As String

#End Region


#Region "Pedido Web"

    ''' <summary>
    ''' Procdimiento que carga la lista de status
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Status_List(pConexion As String, pEmp_id As Integer, pCliente_id As Long, pSuc_id As Integer) As Data.DataSet

    ''' <summary>
    ''' Procdimiento que carga la lista de status detalle
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Status_List_Detalle(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pProceso_id As Long) As Data.DataSet

    ''' <summary>
    ''' Procdimiento que determina si existen pedidos web para pasar a prefactura y carga el listado para confirmar el paso
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura(pConexion As String, pEmp_id As Integer) As Data.DataSet

    ''' <summary>
    ''' pPedidoWeb_Id is Integer here, but Pedido_Web_Estatus_ListKey takes pPedidoweb_id as Long.
    ''' Ids above 2,147,483,647 can be read there but cannot be passed here.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Actualiza_Estado(pConexion As String, pEmp_Id As Integer, pPedidoWeb_Id As Integer, pSuc_Id As Integer) As String


#End Region

#Region "Cliente_Tarjeta"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Cliente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_Insert(pConexion As String, ByVal pDatos As TRegClienteTarjeta) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Cliente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_Update(pConexion As String, ByVal pDatos As TRegClienteTarjeta) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Cliente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Cliente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteTarjeta


    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Cliente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteTarjeta)

    ''' <summary>
    ''' Procedimiento que permite asociar artículos, Tarjetas descutos y/o preguntas frecuentes
    ''' </summary>
    <OperationContract()>
    Function Cliente_Tarjeta_Asociar(pConexion As String, pData As Data.DataSet) As String

#End Region

#Region "Proveedor Agencia"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Sucursal_Proveedor
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Insert(pConexion As String, ByVal pDatos As TRegProveedorAgencia) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Sucursal_Proveedor
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Update(pConexion As String, ByVal pDatos As TRegProveedorAgencia) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Sucursal_Proveedor
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Sucursal_Proveedor
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegProveedorAgencia

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Sucursal_Proveedor
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegProveedorAgencia)

    ''' <summary>
    ''' Procedimiento que actualiza el catalogo de articulos relacionado y el precio en base al cambio de agencia del proveedor.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Origen_Id As Integer, pAgencia_Destino_Id As Integer) As String

    ''' <summary>
    ''' Lista los descuentos asociados con la agencia del proveedor
    ''' </summary> 
    <OperationContract()>
    Function Sucursal_Proveedor_Def_Descuentos_Lista_Articulo_x_Agencia_Proveedor(pConexion As String, pEmp_Id As Integer, pAgencia_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As Data.DataSet

    ''' <summary>
    ''' Procedimiento que obtine un listado de articulos y agencias asociadas
    ''' </summary>
    <OperationContract()>
    Function GetDatos_Asociar(pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Procedimiento que actualizan el catalogo y precios
    ''' </summary>
    <OperationContract()>
    Function SetDatos_Asociar(pConexion As String, pDatos As TRegArticuloXProveedorAgencia, pAsociarAgencias As Boolean) As String

    ''' <summary>
    ''' Lista los proveedores que coinciden con el patrón de búsqueda
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Lista_x_Id_Nombre(pConexion As String, pEmp_Id As Integer, pValor As String) As System.Data.DataSet


#Region "Proveedor_Agencia_Ftp"
    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Sucursal_Proveedor_Ftp
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Ftp_Insert(pConexion As String, ByVal pDatos As TRegProveedorAgenciaFtp) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Sucursal_Proveedor_Ftp
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Ftp_Update(pConexion As String, ByVal pDatos As TRegProveedorAgenciaFtp) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Sucursal_Proveedor_Ftp
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Ftp_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Sucursal_Proveedor_Ftp
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Ftp_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pSucProv_Id As Integer, pFtp_id As Integer) As WELVAVEX.AccesoTablas.TRegProveedorAgenciaFtp

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Sucursal_Proveedor_Ftp
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Proveedor_Ftp_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet
#End Region

#Region "ARTICULO_X_PROVEEDOR_AGENCIA"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Articulo_x_Proveedor_Agencia
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Proveedor_Agencia_Insert(pConexion As String, ByVal pDatos As TRegArticuloXProveedorAgencia) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Articulo_x_Proveedor_Agencia
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Proveedor_Agencia_Update(pConexion As String, ByVal pDatos As TRegArticuloXProveedorAgencia, pDescuentos As System.Data.DataSet) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Articulo_x_Proveedor_Agencia
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Proveedor_Agencia_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer, pAgencia_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Articulo_x_Proveedor_Agencia
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Proveedor_Agencia_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer, pAgencia_Id As Integer) As WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Articulo_x_Proveedor_Agencia
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Proveedor_Agencia_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedorAgencia)

#End Region

#End Region

#Region "GLN"
    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla GLN
    ''' </summary> 
    <OperationContract()>
    Function GLN_Insert(pConexion As String, ByVal pDatos As TRegGLN) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla GLN
    ''' </summary> 
    <OperationContract()>
    Function GLN_Update(pConexion As String, ByVal pDatos As TRegGLN) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla GLN
    ''' </summary> 
    <OperationContract()>
    Function GLN_Delete(pConexion As String, pEmp_Id As Integer, pGLN_Id As String) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla GLN
    ''' </summary> 
    <OperationContract()>
    Function GLN_ListKey(pConexion As String, pEmp_Id As Integer, pGLN_Id As String) As WELVAVEX.AccesoTablas.TRegGLN

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla GLN
    ''' </summary> 
    <OperationContract()>
    Function GLN_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegGLN)
#End Region

#Region "PEDIDO_WEB_ESTATUS"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Pedido_Web_Estatus
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Estatus_Insert(pConexion As String, ByVal pDatos As TRegPedidoWebEstatus, ByVal pDetalle As WELVAVEX.AccesoTablas.TRegPedidoWebEstatusDetalle) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Pedido_Web_Estatus
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Estatus_Update(pConexion As String, ByVal pDatos As TRegPedidoWebEstatus) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Pedido_Web_Estatus
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Estatus_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pPedidoweb_id As Long) As WELVAVEX.AccesoTablas.TRegPedidoWebEstatus

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Pedido_Web_Estatus
    ''' </summary>
    <OperationContract()>
    Function Pedido_Web_Estatus_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "PROVEEDOR_AGENCIA_X_SUCURSAL"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Proveedor_Agencia_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Agencia_x_Sucursal_Insert(pConexion As String, ByVal pDatos As TRegProveedorAgenciaXSucursal) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Proveedor_Agencia_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Agencia_x_Sucursal_Update(pConexion As String, ByVal pDatos As TRegProveedorAgenciaXSucursal) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Proveedor_Agencia_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Agencia_x_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Proveedor_Agencia_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Agencia_x_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegProveedorAgenciaXSucursal

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Proveedor_Agencia_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Agencia_x_Sucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "PRECIO_ARTICULO_X_PROVEEDOR"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Precio_Articulo_X_Proveedor
    ''' </summary>
    <OperationContract()>
    Function PrecioArticuloXProveedor_Insert(pConexion As String, ByVal pDatos As TRegPrecioArticuloXProveedor) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Precio_Articulo_X_Proveedor
    ''' </summary>
    <OperationContract()>
    Function PrecioArticuloXProveedor_Update(pConexion As String, ByVal pDatos As TRegPrecioArticuloXProveedor) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Precio_Articulo_X_Proveedor
    ''' </summary>
    <OperationContract()>
    Function PrecioArticuloXProveedor_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Precio_Articulo_X_Proveedor
    ''' </summary>
    <OperationContract()>
    Function PrecioArticuloXProveedor_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegPrecioArticuloXProveedor

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Precio_Articulo_X_Proveedor
    ''' </summary>
    <OperationContract()>
    Function PrecioArticuloXProveedor_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "PRECIO_TIPO_ARTICULO_X_PROVEEDOR_ORDEN"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Precio_Tipo_Articulo_X_Proveedor_Orden
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_Insert(pConexion As String, ByVal pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Precio_Tipo_Articulo_X_Proveedor_Orden
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_Update(pConexion As String, ByVal pDatos As TRegPrecioTipoArticuloXProveedorOrden) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Precio_Tipo_Articulo_X_Proveedor_Orden
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Precio_Tipo_Articulo_X_Proveedor_Orden
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegPrecioTipoArticuloXProveedorOrden

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Precio_Tipo_Articulo_X_Proveedor_Orden
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Funcion que determina el último orden ocupado para un tipo de artículo en un proveedor.
    ''' </summary>
    <OperationContract()>
    Function PrecioTipoArticuloXProveedorOrden_UltimoOrden(pConexion As String, pEmp_Id As Integer, pTipo_Articulo_Id As Integer) As Integer


#End Region


#Region "Especificacion"


    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Especificación
    ''' </summary>
    <OperationContract()>
    Function Especificacion_Insert(pConexion As String, ByVal pDatos As TRegEspecificacion) As String
    ''' <summary>
    ''' Differs from Especificacion_Insert by pRol_id and pUsuario_id, so the caller's role and user
    ''' travel with the call. Both are Integer and sit next to each other, so swapping them
    ''' compiles.
    ''' </summary>
    <OperationContract()>
    Function Especificacion_InsertMultiple(pConexion As String, ByVal pDatos As TRegEspecificacion, pRol_id As Integer, pUsuario_id As Integer) As String
    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Especificacion
    ''' </summary>
    <OperationContract()>
    Function Especificacion_Update(pConexion As String, ByVal pDatos As TRegEspecificacion) As String
    ''' <summary>
    ''' Same extra role and user arguments as InsertMultiple. Here they are written pRol_Id and
    ''' pUsuario_id, and those exact spellings are the names in the message.
    ''' </summary>
    <OperationContract()>
    Function Especificacion_UpdateMultiple(pConexion As String, ByVal pDatos As TRegEspecificacion, pRol_Id As Integer, pUsuario_id As Integer) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Especificacion
    ''' </summary>
    <OperationContract()>
    Function Especificacion_Delete(pConexion As String, pEspec_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Especificacion
    ''' </summary>
    <OperationContract()>
    Function Especificacion_ListKey(pConexion As String, pEspec_Id As Integer) As WELVAVEX.AccesoTablas.TRegEspecificacion

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Especificacion
    ''' </summary>
    <OperationContract()>
    Function Especificacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEspecificacion)
    ''' <summary>
    ''' Rows in this region are addressed by pEspec_Id alone, with no company id, just as in
    ''' Especificacion_Delete and Especificacion_ListKey. pOrden and pEspec_Id are both Integer, so
    ''' a swapped positional call compiles.
    ''' </summary>
    <OperationContract()>
    Function Especificacion_VerificarOrden(ByVal pConexion As String, pOrden As Integer, pEspec_Id As Integer) As Boolean

    ''' <summary>
    ''' Actualiza un conjunto registros de una especificacion
    ''' </summary>
    <OperationContract()>
    Function Especificacion_ActualizarEspecificacionCustom(pConexion As String, ByVal pDatos As Data.DataSet, pRolId As Integer, pUsuarioId As Integer) As String

    ''' <summary>
    ''' Returns a DataSet, while Especificacion_List returns List(Of TRegEspecificacion) for the
    ''' same kind of filter. Callers that switch between the two must also switch how they read the
    ''' result.
    ''' </summary>
    <OperationContract()>
    Function Especificacion_ListMenu(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

#End Region

#Region "Especificacion x Grupo"

    ''' <summary>
    ''' Carga los grupos de especificadores asociados a un artículo
    ''' </summary>
    <OperationContract()>
    Function Especificacion_Lista_x_Articulo(pConexion As String, pEmp_Id As Integer, pGrupo_Id As Integer, pArticulo_Id As String) As Data.DataSet

#End Region

#Region "Factura_Observacion"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Factura_Observacion
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_Insert(pConexion As String, ByVal pDatos As TRegFacturaObservacion) As String
    ''' <summary>
    ''' Differs from FacturaObservacion_Insert by pRol_id and pUsuario_id. Both are Integer and
    ''' adjacent, so a swapped positional call compiles.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_InsertMultiple(pConexion As String, ByVal pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer) As String
    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Factura_Observacion
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_Update(pConexion As String, ByVal pDatos As TRegFacturaObservacion) As String
    ''' <summary>
    ''' Same extra role and user arguments as InsertMultiple, spelled pRol_Id and pUsuario_id in the
    ''' message.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_UpdateMultiple(pConexion As String, ByVal pDatos As TRegFacturaObservacion, pRol_Id As Integer, pUsuario_id As Integer) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Factura_observacion
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_Delete(pConexion As String, pObserv_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Factura_Observacion
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_ListKey(pConexion As String, pObserv_Id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaObservacion

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Factura_Observacion  con enfoque de grupos
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_Lista(pConexion As String, pParam As ParamFilter, pObservaciones As String) As DataSet

    ''' <summary>
    '''     Funcion que lista todos los tipos de grupos de cliente
    ''' </summary>
    ''' <returns>Lista de tipos de Observaciones x Grupos </returns>
    <OperationContract()>
    Function GetListFacturaObservacion_Grupo(pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegObservacionGrupo)

    ''' <summary>
    ''' Función que carga las observaciones por cada grupo
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_ListKey_x_Grupo(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegObservacionXGrupos) As System.Data.DataSet

    ''' <summary>
    ''' Factura_Observacion rows are addressed by pObserv_Id alone, as in Delete and ListKey, with
    ''' no company id. pOrden and pObserv_Id are both Integer, so a swapped positional call
    ''' compiles.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_VerificarOrden(ByVal pConexion As String, pOrden As Integer, pObserv_Id As Integer) As Boolean

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Factura_Observacion por cliente
    ''' </summary>
    <OperationContract()>
    Function Cliente_TipoObservacionGrupo(pConexion As String, pParam As ParamFilter) As Integer
    ''' <summary>
    ''' Takes only a ParamFilter. FacturaObservacion_Lista takes an additional pObservaciones
    ''' string. Both return a DataSet.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Actualiza un conjunto registros de una factura Observacion
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion As String, ByVal pDatos As Data.DataSet, pRolId As Integer, pUsuarioId As Integer) As String

    ''' <summary>
    ''' Returns a DataSet built from a ParamFilter, like Especificacion_ListMenu. The table shape is
    ''' not described by the contract.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_ListMenu(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

#End Region

#Region "Caja"

    ''' <summary>
    ''' A caja is addressed by three values: pEmp_Id, pSuc_Id and pCaja_Id. A caja id alone is not
    ''' enough to call this. All three are Integer, so their order must be kept by positional
    ''' callers.
    ''' </summary>
    <OperationContract()>
    Function Caja_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As WELVAVEX.AccesoTablas.TRegCaja

#End Region

#Region "Factura_Observacion_Columna"

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Factura_Observacion_Columna
    ''' </summary> 
    <OperationContract()>
    Function FacturaObservacionColumna_List(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region " FACTURA OBSERVACION CUSTOM "


    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Factura_Observacion_Custom
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_Insert(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Factura_Observacion_Custom
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_Update(pConexion As String, pDatos As TRegFacturaObservacionCustom) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Factura_Observacion_Custom
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_Delete(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Factura_Observacion_Custom
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_ListKey(pConexion As String, pEmp_Id As Integer, pObserv_Id As Integer, pObserv_Custom_Id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaObservacionCustom

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Factura_Observacion_Custom
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_List(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region " FACTURA_OBSERVACION_COLUMNA "

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Factura_Observacion_Columna
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionColumna_Insert(pConexion As String, pDatos As TRegFacturaObservacionColumna) As String


    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Factura_Observacion_Columna
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionColumna_Update(pConexion As String, pDatos As TRegFacturaObservacionColumna) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Factura_Observacion_Columna
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionColumna_Delete(pConexion As String, pObserv_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Factura_Observacion_Columna
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionColumna_ListKey(pConexion As String, pObserv_Id As Integer, pObserv_Columna_Id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaObservacionColumna

#End Region

#Region " ESPECIFICACION_CUSTOM "

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Especificacion_Custom
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_Insert(pConexion As String, pDatos As TRegEspecificacionCustom) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Especificacion_Custom
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_Update(pConexion As String, pDatos As TRegEspecificacionCustom) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Especificacion_custom
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_Delete(pConexion As String, pEmp_Id As Integer, pEspec_Id As Integer, pEspec_Custom_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Especificacion_Custom
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_ListKey(pConexion As String, pEmp_Id As Integer, pEspec_Id As Integer, pEspec_Custom_Id As Integer) As WELVAVEX.AccesoTablas.TRegEspecificacionCustom

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Especificacion_Custom
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEspecificacionCustom)

#End Region

#Region " ESPECIFICACIONES GRUPOS "
    ''' <summary>
    ''' Guarda un grupo de Especificaciones
    ''' </summary>
    <OperationContract()>
    Function EspecificacionGrupo_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEspecificacionGrupo) As String

    ''' <summary>
    '''  Actualizar un grupo de Especificaciones
    ''' </summary>
    <OperationContract()>
    Function EspecificacionGrupo_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEspecificacionGrupo) As String

    ''' <summary>
    ''' Eliminar un grupo de especificaiones 
    ''' </summary>
    <OperationContract()>
    Function EspecificacionGrupo_Delete(pConexion As String, pEmp_Id As Integer, pGrupoEspec_Id As Integer) As String

    ''' <summary>
    ''' Obtener un Registro
    ''' </summary>
    <OperationContract()>
    Function EspecificacionGrupo_ListKey(pConexion As String, pEmp_Id As Integer, pGrupoEspec_Id As Integer) As WELVAVEX.AccesoTablas.TRegEspecificacionGrupo

    ''' <summary>
    ''' Lista los grupos de especificaiones
    ''' </summary>
    <OperationContract()>
    Function EspecificacionGrupo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEspecificacionesXGrupos)


#End Region

#Region " ESPECIFICACIONES"
    ''' <summary>
    ''' Guardar una sola especificacion en Grupo
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupos_UpdateOneRow(pConexion As String, pDatos As TRegEspecificacionesXGrupos, pAsociado As String) As String

    ''' <summary>
    ''' Eliminar una especificacion x grupo 
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupos_Delete(pConexion As String, pEmpId As Integer, pEspecificaion_Id As Integer, pGrupoEspecificaiones_Id As Integer) As String

    ''' <summary>
    ''' Guardar especificaciones
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupos_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Guardar Especificacion x Grupo 
    ''' </summary>
    <OperationContract()>
    Function EspecificacionxGrupo_Insert(pConexion As String, pDatos As TRegEspecificacionesXGrupos) As String

    ''' <summary>
    ''' Lista de las Especificaciones x grupo 
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupos_List(pConexion As String, pParam As ParamFilter) As DataSet

#End Region


    ''' <summary>
    ''' Consulta las especificaciones controladoras de costo y/o asincronizas para el artículo especificado
    ''' </summary>
    <OperationContract()>
    Function EspecificacionArticulo_Lista(pConexion As String, pEmpresa As Integer, pArticulo As String) As Data.DataSet

    ''' <summary>
    ''' Takes exactly the same inputs as EspecificacionArticulo_Lista, so only the operation name
    ''' tells the two apart. pArticulo is a String, so article ids are sent as text, not converted
    ''' to a number.
    ''' </summary>
    <OperationContract()>
    Function EspecificacionArticulo_ListaCA(pConexion As String, pEmpresa As Integer, pArticulo As String) As Data.DataSet

    ''' <summary>
    ''' Consulta de saldos para las especificaciones CU, CA y Custom, para un articulo, empresa
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_Lista(pConexion As String, pEmpresa As Integer, pGrupo As Integer, pEspecificacion As Integer, pCustom As String) As Data.DataSet

    ''' <summary>
    ''' Consulta de saldos para las especificaciones CU, CA y Custom, para un articulo, empresa
    ''' </summary>
    <OperationContract()>
    Function EspecificacionCustom_ListaSuc(pConexion As String, pEmpresa As Integer, pSucursal As Integer, pGrupo As Integer, pEspecificacion As Integer, pCustom As String) As Data.DataSet


    ''' <summary>
    ''' Takes a ParamFilter and returns a DataSet, unlike EspecificacionesxGrupo_Articulo_List
    ''' below, which takes explicit ids and returns a typed list.
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxArticulo_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Especificaciones x Grupo 
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupo_Articulo_List(pConexion As String, pEmp_id As Integer, pArt_Id As String) As List(Of TRegArticuloEspecificacion)

    ''' <summary>
    ''' Inserta las especificaciones por grupos para un articulo
    ''' </summary>
    <OperationContract()>
    Function EspecificacionesxGrupo_Articulo_Insert(pConexion As String, pEmp_id As Integer, pArt_Id As String, pdatos As DataSet) As Boolean

    ''' <summary>
    ''' Guarda las caracteristicas de un articulo
    ''' </summary>
    <OperationContract()>
    Function ArticuloCaracteristicas_Update(pConexion As String, pParam As ParamFilter, ByVal pDatos As DataSet) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla ArticuloCaracteristicas
    ''' </summary>
    <OperationContract()>
    Function ArticuloCaracteristicas_ListKey(pConexion As String, pEmp_Id As Integer, pArticuloId As String, pCaract_Id As Integer) As TRegArticuloCaracteristicas

    ''' <summary>
    ''' carga todos los registros de la tabla ArticuloCaracteristicas
    ''' </summary>
    <OperationContract()>
    Function ArticuloCaracteristicas_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloCaracteristicas)

    ''' <summary>
    ''' Guarda los datos de articulo_preguntas_frecuentes
    ''' </summary>
    <OperationContract()>
    Function ArticuloPregFrecuentes_Update(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String
    ''' <summary>
    ''' Obtiene un registro de preguntas frecuentes
    ''' </summary>
    <OperationContract()>
    Function ArticuloPregFrecuentes_ListKey(pConexion As String, pEmp_Id As Integer, pArticuloId As String, pPregFrec_Id As Integer) As TRegArticuloPregFrecuentes

    ''' <summary>
    ''' Lista de preguntas frecuentes x articulo
    ''' </summary>
    <OperationContract()>
    Function ArticuloPregFrecuentes_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloPregFrecuentes)

#Region "TEMPORADA"
    ''' <summary>
    ''' Guarda un registro de la tabla Temporada
    ''' </summary>
    <OperationContract()>
    Function Temporada_Insert(pConexion As String, pDatos As TRegTemporada) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Temporada
    ''' </summary>
    <OperationContract()>
    Function Temporada_Update(pConexion As String, pDatos As TRegTemporada) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Temporada
    ''' </summary>
    <OperationContract()>
    Function Temporada_Delete(pConexion As String, pEmp_Id As Integer, pTemporada_Id As Integer) As String

    ''' <summary>
    ''' Consulta un registro de la tabla Temporada
    ''' </summary>
    <OperationContract()>
    Function Temporada_ListKey(pConexion As String, pEmp_Id As Integer, pTemporada_Id As Integer) As WELVAVEX.AccesoTablas.TRegTemporada

    ''' <summary>
    ''' Consulta un listado de registros de la tabla Temporada
    ''' </summary>
    <OperationContract()>
    Function Temporada_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegTemporada)

    ''' <summary>
    ''' Returns the per-article season data as a DataSet. Temporada_GuardarListaXArticulo takes a
    ''' DataSet back.
    ''' </summary>
    <OperationContract()>
    Function Temporada_ObtenerListaXArticulo(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The DataSet parameter carries no schema in the contract. A table or column name mismatch
    ''' with what the service reads surfaces only at run time, not at compile time.
    ''' </summary>
    <OperationContract()>
    Function Temporada_GuardarListaXArticulo(pConexion As String, pData As DataSet) As String
#End Region

#Region "ARTICULO_X_TEMPORADA"

    ''' <summary>
    ''' Guarda un registro de la tabla Articulo_x_Temporada
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Temporada_Insert(pConexion As String, pDatos As TRegArticuloXTemporada) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Articulo_x_Temporada
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Temporada_Update(pConexion As String, pDatos As TRegArticuloXTemporada) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Articulo_x_Temporada
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Temporada_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pTemporada_Id As Integer) As String

    ''' <summary>
    ''' Consulta un registro de la tabla Articulo_x_Temporada
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Temporada_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pTemporada_Id As Integer) As WELVAVEX.AccesoTablas.TRegArticuloXTemporada

    ''' <summary>
    ''' Consulta un listado de registros de la tabla Articulo_x_Temporada
    ''' </summary>
    <OperationContract()>
    Function Articulo_x_Temporada_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXTemporada)

#End Region

#Region " Caja_Lector "
    ''' <summary>
    ''' Inserta la caja lector
    ''' </summary>
    <OperationContract()>
    Function CajaLector_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCajaLector) As String

    ''' <summary>
    ''' Actualizar
    ''' </summary>
    <OperationContract()>
    Function CajaLector_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCajaLector) As String

    ''' <summary>
    ''' Eliminar Caja Lector
    ''' </summary>
    <OperationContract()>
    Function CajaLector_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As String

    ''' <summary>
    ''' Obtener caja Lector
    ''' </summary>
    <OperationContract()>
    Function CajaLector_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As WELVAVEX.AccesoTablas.TRegCajaLector

    ''' <summary>
    ''' Listar caja Lector
    ''' </summary>
    <OperationContract()>
    Function CajaLector_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' No pConexion: the caller has no argument here to select a connection. pFecha is a Date, and
    ''' one sent with Kind Local is written with the client's UTC offset, so a service in another
    ''' time zone may read a different local time. The three String parameters are adjacent, so
    ''' swapping them in a positional call compiles. Msg_Message_Save takes the same eight
    ''' parameters but returns a String instead of a Boolean.
    ''' </summary>
    <OperationContract()>
    Function Indicar_Mensaje_Error(ByVal pEmp_ID As Integer,
                                   ByVal pSuc_ID As Integer,
                                   ByVal pCaja_ID As Integer,
                                   ByVal pModulo_Id As Integer,
                                   ByVal pFecha As Date,
                                   ByVal pCodigo As String,
                                   ByVal pDescripcion As String,
                                   ByVal pDescripcion_Full As String) As Boolean

#End Region

#Region "PV_Barra_Opcion"

    ''' <summary>
    ''' Procedimiento que carga los botones de la barra de POS
    ''' </summary>
    <OperationContract()>
    Function PV_Barra_Opcion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que actualiza las coordenadas de un objeto de la barra 
    ''' </summary> 
    <OperationContract()>
    Function PV_Barra_Actualizar_Posiciones(pConexion As String, pDatos As Data.DataSet) As String
#End Region

#Region "Preventa_Barra_Opcion"

    ''' <summary>
    ''' Procedimiento que carga los botones de la barra de Preventa
    ''' </summary>
    <OperationContract()>
    Function Preventa_Barra_Opcion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que actualiza las coordenadas de un objeto de la barra 
    ''' </summary> 
    <OperationContract()>
    Function Preventa_Barra_Actualizar_Posiciones(pConexion As String, pDatos As Data.DataSet) As String
#End Region

#Region "Tipo_Gasto"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Tipo_Gasto
    ''' </summary>
    <OperationContract()>
    Function TipoGasto_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoGasto) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Tipo_Gasto
    ''' </summary>
    <OperationContract()>
    Function TipoGasto_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoGasto) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Tipo_Gasto
    ''' </summary>
    <OperationContract()>
    Function TipoGasto_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Tipo_Gasto
    ''' </summary>
    <OperationContract()>
    Function TipoGasto_ListKey(pConexion As String, pEmp_id As Integer, pTipoGasto_id As Integer) As WELVAVEX.AccesoTablas.TRegTipoGasto

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Tipo_Gasto
    ''' </summary>
    <OperationContract()>
    Function TipoGasto_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegTipoGasto)

#End Region


#Region "Cliente_Frecuente_Tarjeta_Activa"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Cliente_Frecuente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_Activa_Insert(pConexion As String, pDatos As TRegCFTarjetaActiva) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Cliente_Frecuente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_Activa_ListKey(pConexion As String, pEmp_Id As Integer, pCFTA_Id As Integer) As WELVAVEX.AccesoTablas.TRegCFTarjetaActiva

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Cliente_Frecuente_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_Activa_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "Cliente_Frecuente_Tarjeta"

    ''' <summary>
    ''' Takes the whole TRegCFTarjeta. Its key, pCF_Tarjeta_Id in the ListKey calls, is a String, so
    ''' card ids are sent as text.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_Update(pConexion As String, pDatos As TRegCFTarjeta) As String

    ''' <summary>
    ''' pCF_Tarjeta_Id is a String. Cliente_Frecuente_ListKeyTarjeta below has the same parameters
    ''' and return type, so only the operation name tells the two apart.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta

    ''' <summary>
    ''' Identical signature to Cliente_Frecuente_Tarjeta_ListKey. Choosing between them is done by
    ''' name alone.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_ListKeyTarjeta(pConexion As String, pEmp_Id As Integer, pCF_Tarjeta_Id As String) As TRegCFTarjeta

    ''' <summary>
    ''' Returns a DataSet, while the ListKey calls in this region return a typed TRegCFTarjeta.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Tarjeta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "TipoGastoXSucursal"

    ''' <summary>
    ''' Procedimiento que guarda un conjunto de registros de la tabla Tipo_Gasto_X_Sucursal para un periodo particular
    ''' </summary>
    <OperationContract()>
    Function TipoGastoXSucursal_Insert(pConexion As String, pEmpresa As Integer, pSucursal As Integer, pDatos As DataSet) As String

    ''' <summary>
    ''' Procedimiento que elimina todos los registros de la tabla Tipo_Gasto_X_Sucursal de un periodo para una empresa y sucursal.
    ''' </summary>
    <OperationContract()>
    Function TipoGastoXSucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As String

    ''' <summary>
    ''' Procedimiento que obtiene un registro de la tabla Tipo_Gasto_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function TipoGastoXSucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoGasto_Id As Integer) As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursal

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Tipo_Gasto_X_Sucursal por periodo
    ''' </summary>
    <OperationContract()>
    Function TipoGastoXSucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegTipoGastoXSucursal)

#End Region

#Region "Tipo_Gasto_X_Sucursal_Acumulado"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla de acumulados para los gastos de servicio y mantenimiento de cada sucursal
    ''' </summary> 
    <OperationContract()>
    Function Tipo_Gasto_X_Sucursal_Acumulado_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla de acumulados para los gastos de servicio y mantenimiento de cada sucursal
    ''' </summary>
    <OperationContract()>
    Function Tipo_Gasto_X_Sucursal_Acumulado_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado) As String

    ''' <summary>
    ''' Procedimiento que elimina para un tipo de gasto, empresa, sucursal y periodo
    ''' </summary>
    <OperationContract()>
    Function Tipo_Gasto_X_Sucursal_Acumulado_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As String

    ''' <summary>
    ''' Procedimiento que lista un registro de la tabla de acumulados para los gastos de servicio y mantenimiento de cada sucursal
    ''' </summary>
    <OperationContract()>
    Function Tipo_Gasto_X_Sucursal_Acumulado_ListKey(pConexion As String, pEmp_id As Integer, pTipoGasto_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla de acumulados para los gastos de servicio y mantenimiento de cada sucursal
    ''' </summary>
    <OperationContract()>
    Function Tipo_Gasto_X_Sucursal_Acumulado_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region " Comision "

    ''' <summary>
    ''' Takes the whole header record. The pEmp_Id and pComision_id values later used by Delete and
    ''' ListKey must be set inside it.
    ''' </summary>
    <OperationContract()>
    Function Comision_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComision_Encabezado) As String

    ''' <summary>
    ''' Key fields inside pDatos select the header to change.
    ''' </summary>
    <OperationContract()>
    Function Comision_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComision_Encabezado) As String

    ''' <summary>
    ''' Takes the full header record rather than just its key, so any values the service reads
    ''' beyond the key must be filled in before the call.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rechazar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComision_Encabezado) As String

    ''' <summary>
    ''' Like Rechazar, takes the full header record, not only pEmp_Id and pComision_id.
    ''' </summary>
    <OperationContract()>
    Function Comision_Aplicar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComision_Encabezado) As String

    ''' <summary>
    ''' A commission header is addressed by pEmp_Id and pComision_id. Both are Integer, so swapped
    ''' positional arguments compile.
    ''' </summary>
    <OperationContract()>
    Function Comision_Delete(pConexion As String, pEmp_Id As Integer, pComision_id As Integer) As String

    ''' <summary>
    ''' Same key pair and order as Delete.
    ''' </summary>
    <OperationContract()>
    Function Comision_ListKey(pConexion As String, pEmp_Id As Integer, pComision_id As Integer) As WELVAVEX.AccesoTablas.TRegComision_Encabezado

    ''' <summary>
    ''' Returns a DataSet, while ListKey returns a typed TRegComision_Encabezado.
    ''' </summary>
    <OperationContract()>
    Function Comision_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

#End Region

#Region "Cliente_Frecuente_Sorteo"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Cliente_Frecuente_Sorteo
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_Insert(pConexion As String, pDatos As TRegCFSorteo) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Cliente_Frecuente_Sorteo
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_Update(pConexion As String, pDatos As TRegCFSorteo) As String
    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Cliente_Frecuente_Sorteo
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_Delete(pConexion As String, pEmp_Id As Integer, pSorteo_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Cliente_Frecuente_Sorteo
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_ListKey(pConexion As String, pEmp_Id As Integer, pSorteo_Id As Long) As WELVAVEX.AccesoTablas.TRegCFSorteo

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Cliente_Frecuente_Sorteo
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que se encarga de marcar los tiquetes de los clientes y asignar un numero de acciones ligadas a un sorteo.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Asignar_Acciones(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pSorteo_Id As Long) As String

    ''' <summary>
    ''' Procedimiento que carga los sorteos vigentes para un usuario de la empresa desde la pantalla general
    ''' (Tambien cabe aclarar que se jala para la sucursal en la que ya esta en la factura) 
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Sorteo_Lista_General(pConexion As String, pEmp_Id As Integer) As System.Data.DataSet

#End Region

#Region "Cliente_x_Usuario"
    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Cliente_x_Usuario
    ''' </summary>
    <OperationContract()>
    Function Cliente_x_Usuario_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClientexUsuario) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Cliente_x_Usuario
    ''' </summary>
    <OperationContract()>
    Function Cliente_x_Usuario_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClientexUsuario) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Cliente_x_Usuario
    ''' </summary>
    <OperationContract()>
    Function Cliente_x_Usuario_Delete(pConexion As String, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Cliente_x_Usuario
    ''' </summary>
    <OperationContract()>
    Function Cliente_x_Usuario_ListKey(pConexion As String, pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegClientexUsuario

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Cliente_x_Usuario
    ''' </summary>
    <OperationContract()>
    Function Cliente_x_Usuario_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet
#End Region


#Region "DEPOSITO_ENCARGADO"

    ''' <summary>
    ''' Guarda un registro de la tabla Encargado_depósito
    ''' </summary>
    <OperationContract()>
    Function DepositoEncargado_Insert(pConexion As String, ByVal pDatos As TRegDepositoEncargado) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Encargado_depósito
    ''' </summary>
    <OperationContract()>
    Function DepositoEncargado_Update(pConexion As String, ByVal pDatos As TRegDepositoEncargado) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Encargado_depósito
    ''' </summary>
    <OperationContract()>
    Function DepositoEncargado_Delete(pConexion As String, pEmp_Id As Integer, pEncargado_Id As Integer) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla Encargado_depósito
    ''' </summary>
    <OperationContract()>
    Function DepositoEncargado_ListKey(pConexion As String, pEmp_Id As Integer, pEncargado_Id As Integer) As WELVAVEX.AccesoTablas.TRegDepositoEncargado

    ''' <summary>
    ''' Carga todos los registros de la tabla Encargado_depósito
    ''' </summary>
    <OperationContract()>
    Function DepositoEncargado_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDepositoEncargado)

#End Region

#Region "Cola_Documento"

    ''' <summary>
    ''' Carga las empresas y los documentos que no se han enviado a la casa matriz
    ''' </summary>
    <OperationContract()>
    Function Cola_Documento_Lista_Pendientes(pConexion As String) As Data.DataSet

    ''' <summary>
    ''' Consulta los documentos CXC por ID en una empresa especifica para el envío a casa matriz
    ''' </summary>
    <OperationContract()>
    Function Cola_Documento_Consultar_Detalle_CXC(pConexion As String, pData As Data.DataSet) As Data.DataSet

    ''' <summary>
    ''' Envia una solcitud para notificar que se envio un documento a la casa matriz
    ''' </summary> 
    <OperationContract()>
    Function Cola_Documento_Registrar_Doc_Enviado(pConexion As String, pData As Data.DataSet) As String

#End Region

#Region "Sucursal_Meta"

    ''' <summary>
    ''' Actualiza las metas de sucursal para el período especificado
    ''' </summary> 
    <OperationContract()>
    Function Sucursal_Meta_Guardar(pConexion As String, pEmp_Id As Integer, pPeriodo As String, pDato As System.Data.DataTable) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Sucursal_Meta
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Meta_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPeriodo As String) As WELVAVEX.AccesoTablas.TRegSucursalMeta

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Sucursal_Meta por periodo
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Meta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Sucursal_Meta por periodo
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Meta_Listar_X_Periodo(pConexion As String, pEmpresa As Integer, pPeriodo As String, pUsuario As Integer) As System.Data.DataTable

#End Region

#Region "Promocion_Cupon"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Promoción_Cupón
    ''' </summary> 
    <OperationContract()>
    Function Promocion_Cupon_Insert(pConexion As String, pDatos As TRegPromocionCupon) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Promoción_Cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Update(pConexion As String, pDatos As TRegPromocionCupon) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Promoción_Cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Cupon_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Promoción_Cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Cupon_Id As Integer) As WELVAVEX.AccesoTablas.TRegPromocionCupon

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Promocion_Cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPromocionCupon)

    ''' <summary>
    ''' Procedimiento que carga la asociación de las localizaciones de promoción_cupón asignadas a una promoción existente
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' Actualiza o Inserta las asignaciones de las sucursales a las promociones vigentes
    ''' </summary> 
    <OperationContract()>
    Function Promocion_Cupon_Salvar_Localizacion(pConexion As String, pData As Data.DataSet) As String

    ''' <summary>
    ''' Consulta los articulos por asociar a una promocion cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Consultar_Articulos_x_Asociar(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegArticulo)

    ''' <summary>
    ''' Asocia un grupo de articulos/tarjetas/preguntas a un promocion cupón
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer,
                                              pArticulos As Data.DataSet, pDescuento As Double, pPorcentaje As Double, pMonto As Double, pPiezasBase As Integer,
                                              pPiezasNoCobrar As Integer, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Lista todos los articulos asociados a una promocion
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Consulta_Articulos_Asociados(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' Actualiza los datos de un articulo asociado a una promocion
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Actualizar_Datos_Articulos_Asociados(pConexion As String, pDatos As TRegPromoCuponArticulo) As String

    ''' <summary>
    ''' The record passed here must carry the same company, promotion and article values that
    ''' Promocion_Cupon_Quitar_Articulo_Especifico uses later to remove it.
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Agregar_Articulo_Especifico(pConexion As String, pDato As WELVAVEX.AccesoTablas.TRegPromoCuponArticulo) As String

    ''' <summary>
    ''' An associated article is addressed by pEmp_Id, pPromocion_Id and pArticulo_Id. The article
    ''' id is a String, so it is sent as text.
    ''' </summary>
    <OperationContract()>
    Function Promocion_Cupon_Quitar_Articulo_Especifico(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticulo_Id As String) As String

#End Region

#Region "NOTICIAS"

    ''' <summary>
    ''' Actualiza o Inserta las asignaciones de las sucursales a las noticias vigentes
    ''' </summary> 
    <OperationContract()>
    Function Noticias_Salvar_Localizaciones(pConexion As String, pData As Data.DataSet) As String

    ''' <summary>
    ''' Procedimiento que carga la asociación de las localizaciones asignadas a una noticia existente
    ''' </summary>
    <OperationContract()>
    Function Noticias_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegNoticiaSucursal)

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_ListKey(pConexion As String, pEmp_id As Integer, pNoticia_id As Integer) As WELVAVEX.AccesoTablas.TRegNoticias

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNoticias) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNoticias) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_Delete(pConexion As String, pEmp_id As Integer, pNoticias_id As Long) As String

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNoticias)

    ''' <summary>
    ''' Carga el listado de noticias
    ''' </summary>
    <OperationContract()>
    Function Noticias_Listado() As Data.DataSet

    ''' <summary>
    ''' Carga el listado de noticias por sucursal
    ''' </summary>
    <OperationContract()>
    Function Noticias_Listado_X_Sucursal(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' Carga el listado de todas las noticias por sucursal
    ''' </summary>
    <OperationContract()>
    Function Noticias_Listado_X_Sucursal_Todas(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

#End Region

#Region "Despacho"

    ''' <summary>
    ''' Actualizar el estado de impresión de las facturas que se imprimio el documento de entregado
    ''' </summary> 
    <OperationContract()>
    Function Despacho_Inserta_Documentos_Entregados(pConexion As String, pDatos As Data.DataSet) As String

    ''' <summary>
    ''' Carga del detalle de una factura para la confirmación de entrega
    ''' </summary>
    <OperationContract()>
    Function Despacho_Detalle_Factura_Entregar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As Data.DataSet

    ''' <summary>
    ''' Carga de la lista de facturas pendientes por imprimir de la cola para impresión
    ''' </summary>
    <OperationContract()>
    Function Despacho_Lista_Facturas_Cola(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFecha As Date) As Data.DataSet

    ''' <summary>
    ''' Eliminación de factura de la cola e impresión
    ''' </summary>
    <OperationContract()>
    Function Despacho_Eliminar_Factura_Cola(pConexion As String, pConsecutivo As Long) As String

    ''' <summary>
    ''' Consulta los apartados facturados para imprimir el comprobante de entrega de un apartado
    ''' </summary>
    <OperationContract()>
    Function Despacho_Lista_Apartados(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFechaInicio As Date, pFechaFinal As Date) As Data.DataSet

    ''' <summary>
    ''' Consulta el apartado facturado para imprimir el comprobante de entrega de un apartado
    ''' </summary>
    <OperationContract()>
    Function Despacho_Imprimir_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As Data.DataSet

    ''' <summary>
    ''' Actualiza el estado de impreso del comprobante cuando se hizo la salida de mercaderia de un apartado 
    ''' </summary>
    <OperationContract()>
    Function Despacho_EstadoImpreso_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As String


#End Region

#Region "EVENTO"
    ''' <summary>
    ''' Guarda un registro de la tabla Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_Insert(pConexion As String, ByVal pDatos As TRegEvento) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_Update(pConexion As String, ByVal pDatos As TRegEvento) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_Delete(pConexion As String, pEmp_id As Integer, pEvento_id As Long) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_ListKey(pConexion As String, pEmp_id As Integer, pEvento_id As Long) As WELVAVEX.AccesoTablas.TRegEvento

    ''' <summary>
    ''' Carga todos los registros de la tabla Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Lista los registros de la tabla Evento según permisos del usuario
    ''' </summary>
    <OperationContract()>
    Function Evento_ListCombo(pUsuario As TRegSegUsuario, pEmp_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes a TRegSegUsuario instead of pConexion, like Evento_ListCombo. pEvento_Id is Integer
    ''' here, but Evento_ListKey and Evento_Delete take it as Long, so ids above 2,147,483,647
    ''' cannot be passed here.
    ''' </summary>
    <OperationContract()>
    Function Evento_x_Id(pUsuario As TRegSegUsuario, pEmp_Id As Integer, pEvento_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes a TRegSegUsuario instead of pConexion. pDescripcion is a String passed as is.
    ''' </summary>
    <OperationContract()>
    Function Evento_ListaDescripcion(pUsuario As TRegSegUsuario, pEmp_Id As Integer, pDescripcion As String) As DataSet
#End Region

#Region " EVENTO TIPO "
    ''' <summary>
    ''' Guarda un registro de la tabla Evento Tipo
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_Insert(pConexion As String, ByVal pDatos As TRegEventoTipo) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Evento Tipo
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_Update(pConexion As String, ByVal pDatos As TRegEventoTipo) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Evento Tipo
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_Delete(pConexion As String, pEmp_id As Integer, pEvento_Tipo_id As Integer) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla Evento Tipo
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_ListKey(pConexion As String, pEmp_id As Integer, pEvento_Tipo_id As Integer) As WELVAVEX.AccesoTablas.TRegEventoTipo

    ''' <summary>
    ''' Carga todos los registros de la tabla Evento Tipo
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Lista todos los registros de la tabla Tipo Evento
    ''' </summary>
    <OperationContract()>
    Function Evento_Tipo_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet
#End Region

#Region "ESTADÍSTICA MARGEN BRUTO"

    ''' <summary>
    ''' Guarda un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Estadistica_Valuacion_Inventario_Insert(pConexion As String, ByVal pDatos As TRegValuacion_Inventario) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Estadistica_Valuacion_Inventario_Update(pConexion As String, ByVal pDatos As TRegValuacion_Inventario) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Estadistica_Valuacion_Inventario_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Estadistica_Valuacion_Inventario_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As WELVAVEX.AccesoTablas.TRegValuacion_Inventario

    ''' <summary>
    ''' Carga todos los registros de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Estadistica_Valuacion_Inventario_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Guarda un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Valuacion_Inventario_Resumen_Insert(pConexion As String, ByVal pDatos As TRegValuacion_Inventario_Resumen) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Valuacion_Inventario_Resumen_Update(pConexion As String, ByVal pDatos As TRegValuacion_Inventario_Resumen) As String

    ''' <summary>
    ''' Elimina un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Valuacion_Inventario_Resumen_Delete(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Valuacion_Inventario_Resumen_ListKey(pConexion As String, pEmp_id As Integer, pPeriodo_id As String, pSuc_id As Integer, pArticulo_id As String, pBodega_id As Integer) As WELVAVEX.AccesoTablas.TRegValuacion_Inventario_Resumen

    ''' <summary>
    ''' Carga todos los registros de la tabla Valuacion_Inventario
    ''' </summary>
    <OperationContract()>
    Function Valuacion_Inventario_Resumen_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "Message Save"

    ''' <summary>
    ''' Same eight parameters, in the same order, as Indicar_Mensaje_Error, but this one returns a
    ''' String. The same Date time-zone rule applies to pFecha, and the three String parameters can
    ''' be swapped without a compile error.
    ''' </summary>
    <OperationContract()>
    Function Msg_Message_Save(ByVal pEmp_ID As Integer,
                                   ByVal pSuc_ID As Integer,
                                   ByVal pCaja_ID As Integer,
                                   ByVal pModulo_Id As Integer,
                                   ByVal pFecha As Date,
                                   ByVal pCodigo As String,
                                   ByVal pDescripcion As String,
                                   ByVal pDescripcion_Full As String) As String

#End Region

#Region "COMISION_DEFINICION"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Comision_Definicion
    ''' </summary>
    <OperationContract()>
    Function Comision_Definicion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComisionDefinicion) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Comision_Definicion
    ''' </summary>
    <OperationContract()>
    Function Comision_Definicion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComisionDefinicion) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Comision_Definicion
    ''' </summary>
    <OperationContract()>
    Function Comision_Definicion_Delete(pConexion As String, pEmp_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Comision_Definicion
    ''' </summary>
    <OperationContract()>
    Function Comision_Definicion_ListKey(pConexion As String, pEmp_Id As Integer) As WELVAVEX.AccesoTablas.TRegComisionDefinicion

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Comision_Definicion
    ''' </summary>
    <OperationContract()>
    Function Comision_Definicion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "COMISION_FORMA_PAGO"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Comision_Forma_Pago
    ''' </summary>
    <OperationContract()>
    Function Comision_Forma_Pago_Insert(pConexion As String, pEmp_Id As Integer, pDatos As System.Data.DataSet) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Comision_Forma_Pago
    ''' </summary>
    <OperationContract()>
    Function Comision_Forma_Pago_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComisionFormaPago) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Comision_Forma_Pago
    ''' </summary>
    <OperationContract()>
    Function Comision_Forma_Pago_Delete(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Comision_Forma_Pago
    ''' </summary>
    <OperationContract()>
    Function Comision_Forma_Pago_ListKey(pConexion As String, pEmp_Id As Integer, pFP_Id As Integer) As WELVAVEX.AccesoTablas.TRegComisionFormaPago

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Comision_Forma_Pago
    ''' </summary>
    <OperationContract()>
    Function Comision_Forma_Pago_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "COMISION_RANGO"

    ''' <summary>
    ''' Insert takes a DataSet of ranges for one pEmp_Id, while Update takes a single
    ''' TRegComisionRango. Callers therefore add in batches and change one row at a time.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_Insert(pConexion As String, pEmp_Id As Integer, pDatos As System.Data.DataSet) As String

    ''' <summary>
    ''' Key fields inside the single record select the range to change.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComisionRango) As String

    ''' <summary>
    ''' A range is addressed by pEmp_Id and pRango_Id. Both are Integer, so a swapped positional
    ''' call compiles.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_Delete(pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As String

    ''' <summary>
    ''' Same key pair and order as Delete.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_ListKey(pConexion As String, pEmp_Id As Integer, pRango_Id As Integer) As WELVAVEX.AccesoTablas.TRegComisionRango

    ''' <summary>
    ''' Returns a DataSet, while ListKey returns a typed TRegComisionRango.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Takes a DataSet for one pEmp_Id. The tables it must contain are not described by the
    ''' contract, so a mismatch shows only at run time.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_Agregar_Utilidad(pConexion As String, pEmp_Id As Integer, pData As System.Data.DataSet) As String

    ''' <summary>
    ''' Takes only the company id. The result is a DataSet whose shape the contract does not
    ''' describe.
    ''' </summary>
    <OperationContract()>
    Function Comision_Rango_Lista_Utilidad(pConexion As String, pEmp_Id As Integer) As System.Data.DataSet

#End Region

#Region "AUTORIZADOR_TARJETA"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Autorizador_Tarjeta
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_Tarjeta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Autorizador_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Autorizador_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Autorizador_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Autorizador_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)

    ''' <summary>
    ''' Filters by company, branch, till and card, all Integer and in that order. A swapped
    ''' positional call compiles.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_Lista(pConexion As String, ByVal pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pTarjeta_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)

    ''' <summary>
    ''' Returns a Boolean computed from a ParamFilter. The filter fields the service reads are not
    ''' visible in the contract.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_PanelBasico(ByVal pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    ''' <summary>
    ''' Same as Autorizador_Tarjeta_Lista without the till id: the order is company, branch, card.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_Lista_INV(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarjeta_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)

    ''' <summary>
    ''' Returns List(Of ListaAutorizadorTarjetaErrores). Default proxy settings turn this into an
    ''' array on the client.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Tarjeta_Obtiene_Errores(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As List(Of WELVAVEX.AccesoTablas.ListaAutorizadorTarjetaErrores)

#End Region

#Region "AUTORIZADOR_X_TARJETA"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Autorizador_X_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Autorizador_X_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Autorizador_X_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pTarjera_Id As Integer, pAutorizador As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Autorizador_X_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pTarjeta_id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Autorizador_X_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta)

    ''' <summary>
    ''' In this region Delete takes the card id before the authorizer id, while ListKey takes the
    ''' authorizer id before the card id. All are Integer, so copying arguments from one call to the
    ''' other swaps them without a compile error.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Tarjeta_ListTodos(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorXTarjeta)

#End Region

#Region "AUTORIZADOR_X_SUCURSAL"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Autorizador_X_Sucursal
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Sucursal_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXSucursal) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Autorizador_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Sucursal_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXSucursal) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Autorizador_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Autorizador_X_Sucursal
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorXSucursal

    ''' <summary>
    ''' Returns a typed list. ListKey in this region needs pSuc_id, while Delete takes only pEmp_Id
    ''' and pAutorizador_Id.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Sucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorXSucursal)

#End Region

#Region "Autorizador_x_Caja "

    ''' <summary>
    ''' Guarda un nuevo registro de la tabla autorizador_x_caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXCaja) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla autorizador_x_caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorXCaja) As String

    ''' <summary>
    ''' Elimina un registro de la tabla autorizador_x_caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As String

    ''' <summary>
    ''' Obtener registro de la tabla autorizador_x_caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer, pId As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorXCaja

    ''' <summary>
    ''' Carga todos los registros de la tabla autorizador_x_caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Six Integer arguments in the order company, branch, till, authorizer, card, operation. The
    ''' same order is used by Autorizador_X_Caja_Datos_Terminal_Verificacion, and any swap compiles.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Caja_Datos_Terminal(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pAutorizador_id As Integer, pTarjeta_id As Integer, pOperacion_id As Integer) As System.Data.DataSet

    ''' <summary>
    ''' The same first four arguments as Datos_Terminal, without card and operation.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Caja_Terminal_x_Autorizador(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pAutorizador_id As Integer) As System.Data.DataSet

    ''' <summary>
    ''' Identical parameter list to Autorizador_X_Caja_Datos_Terminal. The parameter names here
    ''' differ in letter case, and those names are what appear in the message.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_X_Caja_Datos_Terminal_Verificacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pAutorizador_Id As Integer, pTarjeta_Id As Integer, pOperacion_Id As Integer) As System.Data.DataSet

    ''' <summary>
    ''' Carga todos los registros de la tabla autorizador_x_caja inner con caja
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_Terminal_Caja_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' Carga todos los registros de la tabla autorizador_x_caja inner con caja_x_terminal
    ''' </summary> 
    <OperationContract()>
    Function Autorizador_X_Caja_Terminal_Operacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

#Region "AUTORIZADOR_OPERACION"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Autorizador_Operacion
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Operacion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaOperacion) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Autorizador_Operacion
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Operacion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaOperacion) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Autorizador_Operacion
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Operacion_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Autorizador_Operacion
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Operacion_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaOperacion

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Autorizador_Operacion
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Operacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaOperacion)

#End Region

#Region "AUTORIZADOR_RESPUESTA"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla Autorizador_Respuesta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Respuesta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaRespuesta) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla Autorizador_Respuesta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Respuesta_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaRespuesta) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla Autorizador_Respuesta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Respuesta_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla Autorizador_Respuesta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Respuesta_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegAutorizadorTarjetaRespuesta

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Autorizador_Respuesta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Respuesta_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

#End Region

#Region "CLIENTE_AFILIADO"

    ''' <summary>
    ''' Guarda un registro de la tabla cliente_afiliado
    ''' </summary>
    <OperationContract()>
    Function Cliente_Afiliado_Insert(pConexion As String, ByVal pDatos As TRegClienteAfiliado) As String

    ''' <summary>
    ''' Actualiza un registro de la tabla cliente_afiliado
    ''' </summary>
    <OperationContract()>
    Function Cliente_Afiliado_Update(pConexion As String, ByVal pDatos As TRegClienteAfiliado) As String

    ''' <summary>
    ''' Elimina un registro de la tabla cliente_afiliado
    ''' </summary>
    <OperationContract()>
    Function Cliente_Afiliado_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pAfiliado As Integer) As String

    ''' <summary>
    ''' Obtiene un registro de la tabla cliente_afiliado
    ''' </summary>
    <OperationContract()>
    Function Cliente_Afiliado_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_id As Integer, pAfiliado_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteAfiliado

    ''' <summary>
    ''' Carga el listado de afiliados por cliente
    ''' </summary>
    <OperationContract()>
    Function Cliente_Afiliado_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteAfiliado)

    ''' <summary>
    ''' Takes only pConexion. No company id is passed, so the result is not scoped by pEmp_Id in the
    ''' call.
    ''' </summary>
    <OperationContract()>
    Function ClienteAfiliado_ListaParentesco(pConexion As String) As Data.DataSet

    ''' <summary>
    ''' Takes the same company and client pair as ClienteAfiliado_CargaArchivoFinal. These are
    ''' separate calls, so nothing in the contract ties a start to its matching final call besides
    ''' these values. pCliente_id is Long here, but Cliente_Afiliado_ListKey takes it as Integer.
    ''' </summary>
    <OperationContract()>
    Function ClienteAfiliado_CargaArchivoInicio(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String

    ''' <summary>
    ''' Same company and client pair as CargaArchivoInicio, with pCliente_id as Long.
    ''' </summary>
    <OperationContract()>
    Function ClienteAfiliado_CargaArchivoFinal(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String

#End Region

#Region "CLIENTEXARTICULO"

    ''' <summary>
    ''' Procedimiento que guarda un nuevo registro de la tabla ClienteXArticulo
    ''' </summary> 
    <OperationContract()>
    Function ClienteXArticulo_Insert(pConexion As String, pDatos As TRegClienteXArticulo) As String

    ''' <summary>
    ''' Procedimiento que actualiza un registro de la tabla ClienteXArticulo
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_Update(pConexion As String, pDatos As TRegClienteXArticulo) As String

    ''' <summary>
    ''' Procedimiento que elimina un registro de la tabla ClienteXArticulo
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_id As String) As String

    ''' <summary>
    ''' Procedimiento que obtine un registro de la tabla ClienteXArticulo
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, pArticulo_Id As String) As TRegClienteXArticulo

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla ClienteXArticulo
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of TRegClienteXArticulo)

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla ClienteXArticulo
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_List_Cliente(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of TRegClienteXArticulo)

    ''' <summary>
    ''' pCliente_id is Long here, but ClienteXArticulo_Delete and ClienteXArticulo_ListKey take
    ''' pCliente_Id as Integer. Client ids above 2,147,483,647 fit here but not there.
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_CargaArchivoInicio(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String

    ''' <summary>
    ''' Pairs with ClienteXArticulo_CargaArchivoInicio through the same company and client values.
    ''' </summary>
    <OperationContract()>
    Function ClienteXArticulo_CargaArchivoFinal(pConexion As String, pEmp_Id As Integer, pCliente_id As Long) As String

#End Region

#Region "CADENA_IMAGEN"

    ''' <summary>
    ''' Takes the whole TRegCadenaImagen, so its cadena and image key values must be set inside it.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Imagen_Insert(pConexion As String, ByVal pDatos As TRegCadenaImagen) As String

    ''' <summary>
    ''' Key fields inside pDatos select the image row to change.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Imagen_Update(pConexion As String, ByVal pDatos As TRegCadenaImagen) As String

    ''' <summary>
    ''' Takes only company and cadena, with no image id, while ListKey also needs pImagen_Id.
    ''' pCadena_Id is a String here, but Parametro_Cadena_List takes pCadena_id as Integer.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Imagen_Delete(pConexion As String, pEmp_Id As Integer, pCadena_Id As String) As String

    ''' <summary>
    ''' A single image needs three values: pEmp_Id, the String pCadena_Id and the Long pImagen_Id.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Imagen_ListKey(pConexion As String, pEmp_Id As Integer, pCadena_Id As String, pImagen_Id As Long) As WELVAVEX.AccesoTablas.TRegCadenaImagen

    ''' <summary>
    ''' Returns a DataSet, while ListKey returns a typed TRegCadenaImagen.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Imagen_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

    ''' <summary>
    ''' pCadena_id is Integer here, whereas the Cadena_Imagen operations take it as a String.
    ''' </summary>
    <OperationContract()>
    Function Parametro_Cadena_List(pConexion As String, pEmp_id As Integer, pCadena_id As Integer) As WELVAVEX.AccesoTablas.TRegParamCadena

#End Region

#Region " Reportes - Niveles Reporte "

    ''' <summary>
    ''' Takes pLlave instead of pConexion. That parameter name is part of the message, so it cannot
    ''' be renamed to match the others without breaking callers.
    ''' </summary>
    <OperationContract()>
    Function Bodega_ListXNivelesReporte(pLlave As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' Like Bodega_ListXNivelesReporte it takes pLlave, and it adds pEmp_Id after the filter.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_ListXNivelesReporte(pLlave As String, pParam As WELVAVEX.AccesoTablas.ParamFilter, pEmp_Id As Integer) As Data.DataSet

#End Region

#Region "TARJETA_X_AUTORIZADOR_Y_CAJA"
    ''' <summary>
    ''' The last parameter is named Autorizador_id, without the p prefix used elsewhere. The name is
    ''' part of the message, so renaming it breaks existing clients.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_X_Autorizador_Lista(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, Autorizador_id As Integer) As Data.DataSet
#End Region

#Region "AUTORIZADOR_LISTA"

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Autorizador_Tarjeta
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Lista(pConexion As String, ByVal pEmp_id As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegAutorizadorTarjeta)
#End Region

#Region "AUXILIAR PARSER HAND HELD"

    ''' <summary>
    ''' No pConexion. Takes a single String and returns a String. Nothing else about the input or
    ''' result is described by the contract.
    ''' </summary>
    <OperationContract()>
    Function AXB_ListKey_HandHeld(ByVal pCadena As String) As String

#End Region

#Region "FormatoIdentificacion"

    ''' <summary>
    ''' Procedimiento que carga todos los registros de la tabla Formato_Identificacion
    ''' </summary>
    <OperationContract()>
    Function FormatoIdent_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegFormatoIdentificacion)

    ''' <summary>
    ''' Returns a DataSet for the same kind of filter for which FormatoIdent_List returns List(Of
    ''' TRegFormatoIdentificacion).
    ''' </summary>
    <OperationContract()>
    Function FormatoIdent_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' A format is addressed by pEmp_id and pFormato_id. Both are Integer, so a swapped positional
    ''' call compiles.
    ''' </summary>
    <OperationContract()>
    Function FormatoIdent_ListKey(pConexion As String, pEmp_id As Integer, pFormato_id As Integer) As WELVAVEX.AccesoTablas.TRegFormatoIdentificacion

#End Region

#Region "Sucursal_resolucion"

    ''' <summary>
    ''' Takes the whole TRegSucursalResolucion. Company, branch and pSubDoc_Tipo_Consecutivo, which
    ''' the lookups below use, must be set inside it.
    ''' </summary>
    <OperationContract()>
    Function SucursalResolucion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegSucursalResolucion) As String

    ''' <summary>
    ''' Has the same parameters as SucursalResolucionPendiente_ListKey, so only the operation name
    ''' chooses between the two. pSubDoc_Tipo_Consecutivo is a String.
    ''' </summary>
    <OperationContract()>
    Function SucursalResolucionActiva_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As WELVAVEX.AccesoTablas.TRegSucursalResolucion

    ''' <summary>
    ''' Identical signature to SucursalResolucionActiva_ListKey.
    ''' </summary>
    <OperationContract()>
    Function SucursalResolucionPendiente_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As WELVAVEX.AccesoTablas.TRegSucursalResolucion

    ''' <summary>
    ''' Identical signature to SucursalResolucion_InicializaVencida; only the name chooses between
    ''' them. pDetalle_id is Long while the other ids are Integer.
    ''' </summary>
    <OperationContract()>
    Function SucursalResolucion_Inicializa(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean

    ''' <summary>
    ''' Same inputs as SucursalResolucion_Inicializa, also returning a Boolean.
    ''' </summary>
    <OperationContract()>
    Function SucursalResolucion_InicializaVencida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDetalle_id As Long) As Boolean

#End Region

#Region "MONEDERO_PLAN_X_CADENA"

    ''' <summary>
    ''' Takes no company id. A record is addressed by pMonedero_Id and pCadena_Id, both Integer, so
    ''' swapping them compiles.
    ''' </summary>
    <OperationContract()>
    Function MonederoXCadena_ListKey_Cliente(pConexion As String, ByVal pMonedero_Id As Integer, ByVal pCadena_Id As Integer) As TRegMonederoPlanXCadena

#End Region

#Region "CEDI_TIPO_INTERFAZ"

    ''' <summary>
    ''' Returns a typed list for one company and branch. Default proxy settings turn it into an
    ''' array on the client.
    ''' </summary>
    <OperationContract()>
    Function Cedi_TipoInterfaz_List(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegCediTipoInterfaz)

    ''' <summary>
    ''' pTipo is an enum. A value that is not one of its declared members fails to serialize, so
    ''' only defined members can be sent.
    ''' </summary>
    <OperationContract()>
    Function Cedi_TipoInterfaz_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_ID As Integer, pTipo As WELVAVEX.AccesoTablas.ListaTipoInterfazCedi) As WELVAVEX.AccesoTablas.TRegCediTipoInterfaz

#End Region

#Region "REPORTE TRANSFERENCIAS PO"

    ''' <summary>
    ''' Returns a String, not a DataSet or a list, even though the name says Lista. Callers get one
    ''' text value.
    ''' </summary>
    <OperationContract()>
    Function TransferenciaBancaria_Lista_Por_Orden_Express(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As String

#End Region

    ''' <summary>
    ''' Takes the whole TRegCredomaticBitacora record, so every value to be logged must be set
    ''' inside it before the call.
    ''' </summary>
    <OperationContract()>
    Function Credomatic_Bitacora_Insertar_DLL(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCredomaticBitacora) As String

#Region "Exp_Enviar_Email_Ubicacion_Cliente"

    ''' <summary>
    ''' Six String arguments in the order: client email, sender alias, company name, client, address
    ''' alias, location URL. Every one is a String, so any swap compiles and is sent as is.
    ''' </summary>
    <OperationContract()>
    Function Exp_Enviar_Email_Localizacion_Cliente(pConexion As String, pEmail_Cliente As String, pAlias_From As String, pEmp_Nombre As String, pCliente As String, pAlias_Direccion As String, pUrl_Localizacion As String) As String


#Region "Exp_Ubicacion_Util"

    ''' <summary>
    ''' Takes the whole TRegExp_Ubicacion_Util record. It is nested in the email region, but it is a
    ''' separate operation and is called on its own.
    ''' </summary>
    <OperationContract()>
    Function Insertar_Exp_Ubicacion_Util(pConexion As String, pReg As WELVAVEX.AccesoTablas.TRegExp_Ubicacion_Util) As String

#End Region

#End Region

    ''' <summary>
    ''' Returns an Integer for a company and user pair. Both inputs are Integer, so a swapped
    ''' positional call compiles.
    ''' </summary>
    <OperationContract()>
    Function Consultar_Vendedor_x_Usuario(pConexion As String, pEmp_Id As Integer, pUsuario_Id As Integer) As Integer

#Region "TIPO FORMA PAGO"

    ''' <summary>
    ''' Takes the whole record, which must carry the pTipo_Id later used by Delete and ListKey.
    ''' </summary>
    <OperationContract()>
    Function TipoForma_Pago_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoForma_Pago) As String

    ''' <summary>
    ''' The key field inside pDatos selects the row to change.
    ''' </summary>
    <OperationContract()>
    Function TipoForma_Pago_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoForma_Pago) As String

    ''' <summary>
    ''' Rows in this region are addressed by pTipo_Id alone, with no company id.
    ''' </summary>
    <OperationContract()>
    Function TipoForma_Pago_Delete(pConexion As String, pTipo_Id As Integer) As String

    ''' <summary>
    ''' Same single key as Delete.
    ''' </summary>
    <OperationContract()>
    Function TipoForma_Pago_ListKey(pConexion As String, pTipo_Id As Integer) As WELVAVEX.AccesoTablas.TRegTipoForma_Pago

    ''' <summary>
    ''' Returns a DataSet, while ListKey returns a typed TRegTipoForma_Pago.
    ''' </summary>
    <OperationContract()>
    Function TipoForma_Pago_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

#End Region

End Interface
