' Declares the WCF service contract for guía and despacho operations, list lookups, movimiento
' operations, login and posición lists. Every parameter except the Integer pUsuario is a String
' and every function returns a String. Request and reply content therefore travels as plain text,
' and the contract itself fixes no format for those strings. Insert, update, aplicar and recibir
' for movimientos, and insert and update for guías, split their input into two strings, while the
' other operations take a single argument.
Imports System.ServiceModel

''' <summary>
''' ServiceContract makes the interface usable as a WCF endpoint contract; its name and namespace
''' default from the interface, so renaming it changes what existing clients bind to.
''' </summary>
<ServiceContract()>
Public Interface IWCFHandheld

        ''' <summary>
        ''' DoWork takes and returns nothing, but as a default request-reply operation the caller
        ''' still waits for the service to finish and receives any fault it raises.
        ''' </summary>
        <OperationContract()>
        Sub DoWork()

        ''' <summary>
        ''' Operation names default to the method names and parameter names become message element
        ''' names, so renaming either breaks already generated clients; WCF also rejects overloaded
        ''' operations without an explicit Name, so every member name here must stay distinct.
        ''' </summary>
        <OperationContract()>
        Function Guia_Insert_HandHeld(pCadena As String, pDetalle As String) As String

        ''' <summary>
        ''' Insert and Update share the same pair of strings, so detail content travels in pDetalle
        ''' rather than inside pCadena.
        ''' </summary>
        <OperationContract()>
        Function Guia_Update_HandHeld(pCadena As String, pDetalle As String) As String

        ''' <summary>
        ''' Delete, Aplicar and the list operations for guías need only the single pCadena string.
        ''' </summary>
        <OperationContract()>
        Function Guia_Delete_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Guia_Aplicar_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Guia_Lista_x_Fechas_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Guia_ListKey_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Despacho_Update_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Despacho_Update_Encabezado_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Despacho_Lista_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Despacho_ListKey_Auditoria_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Despacho_Aplicar_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function DespachoXRuta_HandHeld(pCadena As String) As String
        '- Listas
        <OperationContract()>
        Function Camion_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Chofer_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Ruta_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Cliente_Lista_Nombre_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Articulo_ListKey_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Articulo_List_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Proveedor_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_Proveedor_ListKey_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function AXS_ListKey_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function AXB_ListKey_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_ListKey_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Bodega_ListKey_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Bodega_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Transporte_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Tipo_Mov_Inventario_List_TipoSuma_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_Obtener_Cedis_X_Sucursal_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function ParametroSucursal_List_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_Consultar_Cliente_x_Cedi_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_ListSucCEDI_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Sucursal_List_x_Tipo_Traslado_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Movimiento_ListaXFechas_HandHeld(pCadena As String) As String

        <OperationContract()>
        Function Movimiento_ListaXFechasRecepcion_HandHeld(pCadena As String) As String

        ''' <summary>
        ''' The Movimiento write operations use the same two-string shape as the Guia insert and
        ''' update, named pEncabezado and pDetalle here.
        ''' </summary>
        <OperationContract()>
        Function Movimiento_Aplicar_HandHeld(ByVal pEncabezado As String, ByVal pDetalle As String) As String

        <OperationContract()>
        Function Movimiento_Recibir_HandHeld(ByVal pEncabezado As String, ByVal pDetalle As String) As String

        <OperationContract()>
        Function Movimiento_Insert_HandHeld(ByVal pEncabezado As String, ByVal pDetalle As String) As String

        <OperationContract()>
        Function Movimiento_Update_HandHeld(ByVal pEncabezado As String, ByVal pDetalle As String) As String

        ''' <summary>
        ''' Delete breaks the two-string pattern of this group and takes only one string.
        ''' </summary>
        <OperationContract()>
        Function Movimiento_Delete_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Movimiento_ListKey_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Movimiento_ListKeyRecepcion_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Seg_Usuario_Login_HandHeld(pCadena As String) As String

        ''' <summary>
        ''' This is the only operation whose argument is not a String; as an Integer it cannot be
        ''' Nothing, so there is no null case to handle.
        ''' </summary>
        <OperationContract()>
        Function Seg_Usuario_Consultar_Nombre_HandHeld(pUsuario As Integer) As String

        ''' <summary>
        ''' The three axis lists below share the single-string signature used by the other list
        ''' operations.
        ''' </summary>
        <OperationContract()>
        Function Posicion_Z_List_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Posicion_Y_List_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function Posicion_X_List_HandHeld(ByVal pCadena As String) As String

        <OperationContract()>
        Function List_Posicion_Articulo_HandHeld(ByVal pCadena As String) As String

    End Interface
