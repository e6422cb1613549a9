' Declares the WCF service contract for the dashboard service: every member carries
' OperationContract, so each is exposed as a request-reply operation whose signature clients are
' generated from. The operations fall into the three groups marked by the banner comments.
' Analytics records are written as lists and read back by period. Administration catalogs are each
' read whole and written as a list. Consolidation reads return the analytics record types. Writes
' take the connection argument first and return a String, while the parameterless reads take none,
' so where they read from is left to the implementing class. The same record types travel both
' ways; for example, TRegMetasDashboard goes in through RegistroMeta and comes back from
' ConsultaMetasXML and Consultar_Metas_Dashboard.
Imports System.ServiceModel
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

''' <summary>
''' ServiceContract makes this interface the endpoint contract. Operation and parameter names become
''' element names in the messages, so renaming either changes the wire format and clients built from
''' the old contract stop matching.
''' </summary>
<ServiceContract()>
Public Interface IWCFDashboard

    ''' <summary>
    ''' DoWork has no parameters and returns nothing, but without IsOneWay it still completes a full
    ''' request-reply round trip, so a fault in the service reaches the caller.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

    '---------------------------------------------------ANALYTICS--------------------------------------------------------------

    <OperationContract()>
    Function RegistroDiario(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegDiarioDashboard)) As String

    ''' <summary>
    ''' Each Registro operation sends a whole list in one message together with the connection
    ''' argument. The element type alone decides which kind of record is written, here
    ''' TRegMermasDashboard.
    ''' </summary>
    <OperationContract()>
    Function RegistroMermas(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegMermasDashboard)) As String

    <OperationContract()>
    Function RegistroMeta(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegMetasDashboard)) As String

    <OperationContract()>
    Function RegistroTicketPromedio(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegTicketPromedioDashboard)) As String

    <OperationContract()>
    Function RegistroVentas(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegVentasDashboard)) As String

    ''' <summary>
    ''' The Consulta...XML reads filter by a period passed as a String plus pEmp_Id, pRol_Id and
    ''' pUsuario_Id. All three ids are Integer, so ConsultaMetasXML(conn, period, 3, 2, 10) means
    ''' pEmp_Id 3, pRol_Id 2, pUsuario_Id 10, and a call with the ids swapped still compiles but
    ''' sends the wrong values.
    ''' </summary>
    <OperationContract()>
    Function ConsultaMetasXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegMetasDashboard)

    <OperationContract()>
    Function ConsultaMermasXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegMermasDashboard)

    <OperationContract()>
    Function ConsultaTicketPromedioXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegTicketPromedioDashboard)

    <OperationContract()>
    Function ConsultaDiarioXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegDiarioDashboard)

    ''' <summary>
    ''' Regitros takes a single TRegVentasDashboard and no connection argument, unlike the
    ''' list-based RegistroVentas that carries the same type.
    ''' </summary>
    <OperationContract()>
    Function Regitros(ByVal pRegVentasDashboard As TRegVentasDashboard) As String


    '------------------------------------------------------ADMINISTRACION-------------------------------------------

    <OperationContract()>
    Function Empresa_ListaDashboard() As List(Of TRegEmpresaDash)

    ''' <summary>
    ''' Each administration catalog comes as a pair. X_ListaDashboard returns the full list with no
    ''' arguments, and X_Insert takes the connection argument plus a list of the same element type,
    ''' so a list read from one side fits the other's parameter unchanged.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Insert(ByVal pConexion As String, ByVal pListaEmpresa As List(Of TRegEmpresaDash)) As String

    <OperationContract()>
    Function Zona_ListaDashboard() As List(Of TRegZonaDash)

    <OperationContract()>
    Function Zona_Insert(ByVal pConexion As String, ByVal pListaZonas As List(Of TRegZonaDash)) As String

    <OperationContract()>
    Function TipoSucursal_ListaDashboard() As List(Of TRegTipoSucursalDash)

    ''' <summary>
    ''' The list parameter is named pListaEmpresa although its element type is TRegTipoSucursalDash.
    ''' Because the name is part of the message, renaming it requires regenerating every client.
    ''' </summary>
    <OperationContract()>
    Function TipoSucursal_Insert(ByVal pConexion As String, ByVal pListaEmpresa As List(Of TRegTipoSucursalDash)) As String

    <OperationContract()>
    Function Nivel1_ListaDashboard() As List(Of TRegNivel1Dash)

    <OperationContract()>
    Function Nivel1_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel1Dash)) As String

    <OperationContract()>
    Function Nivel2_ListaDashboard() As List(Of TRegNivel2Dash)

    <OperationContract()>
    Function Nivel2_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel2Dash)) As String

    <OperationContract()>
    Function Nivel3_ListaDashboard() As List(Of TRegNivel3Dash)

    <OperationContract()>
    Function Nivel3_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel3Dash)) As String

    <OperationContract()>
    Function Sucursal_ListaDashboard() As List(Of TRegSucursalDash)

    <OperationContract()>
    Function Sucursal_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSucursalDash)) As String

    <OperationContract()>
    Function ParamSeguridad_ListaDashboard() As List(Of TRegParamSeguridadDash)

    <OperationContract()>
    Function ParamSeguridad_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegParamSeguridadDash)) As String

    <OperationContract()>
    Function SegHorario_ListaDashboard() As List(Of TRegSegHorarioDash)

    <OperationContract()>
    Function SegHorario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioDash)) As String

    <OperationContract()>
    Function SegHorarioDetalle_ListaDashboard() As List(Of TRegSegHorarioDetalleDash)

    <OperationContract()>
    Function SegHorarioDetalle_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioDetalleDash)) As String

    <OperationContract()>
    Function SegModulo_ListaDashboard() As List(Of TRegSegModuloDash)

    <OperationContract()>
    Function SegModulo_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegModuloDash)) As String

    <OperationContract()>
    Function SegMenu_ListaDashboard() As List(Of TRegSegMenuDash)

    <OperationContract()>
    Function SegMenu_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuDash)) As String

    <OperationContract()>
    Function SegRol_ListaDashboard() As List(Of TRegSegRolDash)

    <OperationContract()>
    Function SegRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegRolDash)) As String

    ''' <summary>
    ''' The user pair uses TRegUsuarioDash, without the Seg prefix that the other security record
    ''' types carry.
    ''' </summary>
    <OperationContract()>
    Function SegUsuario_ListaDashboard() As List(Of TRegUsuarioDash)

    <OperationContract()>
    Function SegUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegUsuarioDash)) As String

    <OperationContract()>
    Function SegHorarioXUsuario_ListaDashboard() As List(Of TRegSegHorarioXUsuarioDash)

    <OperationContract()>
    Function SegHorarioXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioXUsuarioDash)) As String

    <OperationContract()>
    Function SegEmpresaXRol_ListaDashboard() As List(Of TRegSegEmpresaXRolDash)

    <OperationContract()>
    Function SegEmpresaXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegEmpresaXRolDash)) As String

    <OperationContract()>
    Function SegEmpresaXUsuario_ListaDashboard() As List(Of TRegSegEmpresaXUsuarioDash)

    <OperationContract()>
    Function SegEmpresaXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegEmpresaXUsuarioDash)) As String

    <OperationContract()>
    Function SegSucursalXRol_ListaDashboard() As List(Of TRegSegSucursalXRolDash)

    <OperationContract()>
    Function SegSucursalXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegSucursalXRolDash)) As String

    <OperationContract()>
    Function SegSucursalXUsuario_ListaDashboard() As List(Of TRegSegSucursalXUsuarioDash)

    <OperationContract()>
    Function SegSucursalXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegSucursalXUsuarioDash)) As String

    <OperationContract()>
    Function SegMenuXRol_ListaDashboard() As List(Of TRegSegMenuXRolDash)

    <OperationContract()>
    Function SegMenuXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuXRolDash)) As String

    <OperationContract()>
    Function SegMenuXUsuario_ListaDashboard() As List(Of TRegSegMenuXUsuarioDash)

    <OperationContract()>
    Function SegMenuXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuXUsuarioDash)) As String

    '--------------------------------------------CONSILIDACION------------------------------------------------------------

    <OperationContract()>
    Function Consultar_Ventas_Dashboard() As List(Of TRegVentasDashboard)

    ''' <summary>
    ''' The consolidation reads take no arguments and return the same record types the analytics
    ''' operations accept; for example, Consultar_Metas_Dashboard returns List(Of
    ''' TRegMetasDashboard), the type RegistroMeta takes.
    ''' </summary>
    <OperationContract()>
    Function Consultar_Metas_Dashboard() As List(Of TRegMetasDashboard)

    <OperationContract()>
    Function Consultar_Mermas_Dashboard() As List(Of TRegMermasDashboard)

    <OperationContract()>
    Function Consultar_Ticket_Promedio_Dashboard() As List(Of TRegTicketPromedioDashboard)

    ''' <summary>
    ''' Consultar_Lista_Diario returns TRegDiarioDashboard, the type shared with RegistroDiario and
    ''' ConsultaDiarioXML.
    ''' </summary>
    <OperationContract()>
    Function Consultar_Lista_Diario() As List(Of TRegDiarioDashboard)

End Interface
