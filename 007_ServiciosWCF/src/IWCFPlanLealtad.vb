' Declares the WCF contract for the loyalty-plan service; it holds no logic, only operation
' signatures grouped by prefix: Socio_Frecuente, General_HTML_Correo, Monedero_Tarjeta,
' MonederoPlan, Filtro1 to Filtro5 and ParametroGeneral. Most operations take a pConexion string
' first. The three Registro operations, Socio_Frecuente_Ingreso, Socio_Frecuente_ListKey,
' Socio_Frecuente_ReiniciarClave and the three General_HTML_Correo operations do not. The
' Bonifica, Pago and Reverso operations and Monedero_Tarjeta_Reinicio return a
' TRegMonederoTarjetasMov, while most other writes answer with a String. The interface keeps no
' state, so every call must send all its keys, such as company, branch, register, plan and card.
Imports WELVAVEX.AccesoTablas
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFPlanLealtad

    ''' <summary>
    ''' The three Registro operations take the same four strings. The first two answer with a
    ''' String, while Socio_Frecuente_Registro_ID returns a whole TRegSocioFrecuente record instead.
    ''' </summary>
    <OperationContract()>
    Function Socio_Frecuente_Registro(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As String

    <OperationContract()>
    Function Socio_Frecuente_Registro_Ecommerce(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As String

    <OperationContract()>
    Function Socio_Frecuente_Registro_ID(ByVal pTarjeta As String, ByVal pNombre As String, ByVal pClave As String, ByVal pCorreo As String) As TRegSocioFrecuente

    <OperationContract()>
    Function Socio_Frecuente_CambiarClave(ByVal pConexion As String, ByVal pSocio_Id As Long, ByVal pClaveNueva As String) As String

    <OperationContract()>
    Function Socio_Frecuente_ValidaClave(ByVal pConexion As String, ByVal pSocio_Id As Long, ByVal pClave As String) As String

    ''' <summary>
    ''' This parameter is named Socio_Id, without the p prefix used elsewhere. It is the message
    ''' element name, so it must stay as is for existing clients.
    ''' </summary>
    <OperationContract()>
    Function Socio_Frecuente_ListKey(ByVal Socio_Id As Long) As TRegSocioFrecuente

    ''' <summary>
    ''' Socio_Frecuente_Ingreso takes no pConexion, while the _Ecommerce variant below takes one.
    ''' Both take pID_Ingreso and pClave and return a TRegSocioFrecuente.
    ''' </summary>
    <OperationContract()>
    Function Socio_Frecuente_Ingreso(ByVal pID_Ingreso As String, ByVal pClave As String) As TRegSocioFrecuente

    <OperationContract()>
    Function Socio_Frecuente_Ingreso_Ecommerce(ByVal pConexion As String, ByVal pID_Ingreso As String, ByVal pClave As String) As TRegSocioFrecuente

    <OperationContract()>
    Function Socio_Frecuente_ReiniciarClave(ByVal pCorreo As String) As TRegSocioFrecuente

    <OperationContract()>
    Function Socio_Frecuente_ConsultaTarjeta(ByVal pConexion As String, ByVal pSocio_Id As Long) As List(Of TRegSocioFrecuenteXTarjeta)

    <OperationContract()>
    Function Socio_Frecuente_TarjetaAdicional(ByVal pConexion As String, ByVal pSocio_Id As Long, ByVal pTarjeta As String) As List(Of TRegMonederoTarjetaPlanLealtad)

    <OperationContract()>
    Function Socio_Frecuente_ConsultaPrincipal(ByVal pConexion As String, ByVal pSocio_Id As Long) As TRegSocioFrecuenteXTarjeta

    <OperationContract()>
    Function Socio_Frecuente_Modify(ByVal pConexion As String, ByVal pDatos As TRegSocioFrecuente) As String

    ''' <summary>
    ''' Here pSocio_Id is an Integer, while the other Socio_Frecuente operations use Long.
    ''' pFecNacDia, pFecNacMes and pFecNacAno arrive as three separate Integers, and pNommbre is the
    ''' parameter name on the wire.
    ''' </summary>
    <OperationContract()>
    Function Socio_Frecuente_ActualizaDatosApp(ByVal pConexion As String, ByVal pSocio_Id As Integer, ByVal pNommbre As String, ByVal pFecNacDia As Integer, ByVal pFecNacMes As Integer, ByVal pFecNacAno As Integer, ByVal pFiltro1 As Integer, ByVal pFiltro2 As Integer) As String

    ''' <summary>
    ''' The three General_HTML_Correo operations take an Integer pTipoEmail and return a String.
    ''' Only Contactenos takes pNombre and pCorreo directly; the other two take pSocio_Id instead.
    ''' </summary>
    <OperationContract()>
    Function General_HTML_Correo_Contactenos(ByVal pTipoEmail As Integer, ByVal pNombre As String, ByVal pAsunto As String, ByVal pCorreo As String, ByVal pMensaje As String) As String

    <OperationContract()>
    Function General_HTML_Correo_Reiniciar(ByVal pTipoEmail As Integer, ByVal pSocio_Id As Long, ByVal pMensaje As String) As String

    <OperationContract()>
    Function General_HTML_Correo_Registro(ByVal pTipoEmail As Integer, ByVal pSocio_Id As Long, ByVal pMensaje As String, ByVal pAsunto As String) As String

    <OperationContract()>
    Function Monedero_Tarjeta_ListKey(ByVal pConexion As String, ByVal pTarjeta_Id As String) As TRegMonederoTarjetaPlanLealtad

    <OperationContract()>
    Function Monedero_Tarjeta_ConsultaGifsCard(ByVal pConexion As String, ByVal pTarjeta_Id As String) As TRegMonederoTarjetaPlanLealtad

    <OperationContract()>
    Function Monedero_Tarjeta_RecargaGifsCard(ByVal pConexion As String, ByVal pTarjeta_Id As String, ByVal pMonto As Double) As String

    ''' <summary>
    ''' Activacion works on an Integer range, pRangoInicial to pRangoFinal, rather than on the
    ''' String card ids used by the other Monedero_Tarjeta operations. The _Monto variant adds an
    ''' Integer pMonto, whereas pMonto is a Double in RecargaGifsCard and in the Pago operations.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_Activacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pRangoInicial As Integer, ByVal pRangoFinal As Integer, ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As String

    <OperationContract()>
    Function Monedero_Tarjeta_Activacion_Monto(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pRangoInicial As Integer, ByVal pRangoFinal As Integer, ByVal pMonto As Integer, ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As String

    ''' <summary>
    ''' Monedero_Tarjeta_Bonifica, Consulta_Descuento_Monedero and Monedero_Tarjeta_Reverso_Bonifica
    ''' have identical parameter lists, including the List(Of ClsProducto), and the same
    ''' TRegMonederoTarjetasMov result. The same arguments can therefore be passed to each of them.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_Bonifica(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function Consulta_Descuento_Monedero(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function Monedero_Tarjeta_Reverso_Bonifica(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As TRegMonederoTarjetasMov

    ''' <summary>
    ''' Pago, PagoOC and Reverso_Pago share one signature. Here pTicket comes right after pCaja_Id,
    ''' but in the Bonifica group it comes after pTarjeta, so positional callers must not reuse
    ''' argument order between the two groups.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_Pago(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pReferencia As String, ByVal pMonto As Double, ByVal pUsuario As Integer) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function Monedero_Tarjeta_PagoOC(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pReferencia As String, ByVal pMonto As Double, ByVal pUsuario As Integer) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function Monedero_Tarjeta_Reverso_Pago(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pReferencia As String, ByVal pMonto As Double, ByVal pUsuario As Integer) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function Monedero_Tarjeta_Lista_x_Plan(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMonedero_Id As Integer) As List(Of TRegMonederoTarjetaPlanLealtad)

    ''' <summary>
    ''' Both bulk operations take a List(Of String) of cards plus monedero ids. Trasladar_Tarjetas
    ''' names an origin and a destination monedero and, unlike Reinicia_Tarjetas, takes no pUsuario.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_Reinicia_Tarjetas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMonedero_Id As Integer, ByVal pListaTarjeta As List(Of String), ByVal pUsuario As Integer) As String

    <OperationContract()>
    Function Monedero_Tarjeta_Trasladar_Tarjetas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMonedero_Origen_Id As Integer, ByVal pMonedero_Destino_Id As Integer, ByVal pListaTarjeta As List(Of String)) As String

    <OperationContract()>
    Function Monedero_Tarjeta_Reinicio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pUsuario As Integer) As TRegMonederoTarjetasMov

    <OperationContract()>
    Function MonederoPlan_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegMonederoPlanLealtad)

    <OperationContract()>
    Function MonederoPlan_Lista_x_TipoPLan(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoPLan_Id As Integer, ByVal pConArticulos As Boolean) As List(Of TRegMonederoPlanLealtad)

    <OperationContract()>
    Function MonederoPlan_Anular(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoPLan_Id As Integer) As String

    <OperationContract()>
    Function MonederoPlan_Vence(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoPLan_Id As Integer) As String

    ''' <summary>
    ''' Filtro_Lista returns one TRegListaFiltro for all five sets. The Insert, Update and Delete
    ''' operations below all use the same TRegFiltro record and an Integer id, so the set written is
    ''' chosen only by which operation is called, not by the record.
    ''' </summary>
    <OperationContract()>
    Function Filtro_Lista(ByVal pConexion As String) As TRegListaFiltro

    <OperationContract()>
    Function Filtro1_Insert(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro1_Update(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro1_Delete(ByVal pConexion As String, ByVal pFiltro_Id As Integer) As String

    <OperationContract()>
    Function Filtro2_Insert(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro2_Update(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro2_Delete(ByVal pConexion As String, ByVal pFiltro_Id As Integer) As String

    <OperationContract()>
    Function Filtro3_Insert(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro3_Update(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro3_Delete(ByVal pConexion As String, ByVal pFiltro_Id As Integer) As String

    <OperationContract()>
    Function Filtro4_Insert(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro4_Update(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro4_Delete(ByVal pConexion As String, ByVal pFiltro_Id As Integer) As String

    <OperationContract()>
    Function Filtro5_Insert(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro5_Update(ByVal pConexion As String, ByVal pDatos As TRegFiltro) As String

    <OperationContract()>
    Function Filtro5_Delete(ByVal pConexion As String, ByVal pFiltro_Id As Integer) As String

    <OperationContract()>
    Function ParametroGeneral_Save(ByVal pConexion As String, ByVal pDatos As TRegParamGeneralesPL) As String

    <OperationContract()>
    Function ParametroGeneral_List(ByVal pConexion As String) As TRegParamGeneralesPL

    ''' <summary>
    ''' Takes two strings, pFiltro and pFiltroMenu, in place of a full TRegParamGeneralesPL record.
    ''' </summary>
    <OperationContract()>
    Function ParametroGeneral_SetFiltroMenu(ByVal pConexion As String, ByVal pFiltro As String, ByVal pFiltroMenu As String) As String

    <OperationContract()>
    Function Aumento_Documento(ByVal pConexion As String) As String

End Interface
