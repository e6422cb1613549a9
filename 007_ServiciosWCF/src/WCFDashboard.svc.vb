' Moves dashboard data in two directions. The Registro* and *_Insert operations take lists of
' dashboard records plus a connection name and write them through TDashboard. The *_ListaDashboard
' operations read through TCatalogo or TSeguridad without a connection name, and each returns the
' same record type its matching *_Insert accepts. The Consulta*XML reads filter by period,
' company, role and user, while the Consultar_* reads return whole lists. A fresh façade object
' serves every call, so no state links one operation to the next.
Imports System.ServiceModel.Activation
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Dashboard service: each operation goes to the façade method that does its work (TDashboard,
''' TCatalogo, TSeguridad; the consolidation reads, TFacturacion).
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFDashboard
    Implements IWCFDashboard

    ''' <summary>
    ''' Empty contract operation; calling it does nothing.
    ''' </summary>
    Public Sub DoWork() Implements IWCFDashboard.DoWork
    End Sub

    ''' <summary>
    ''' Writes a period's daily rows in one call; the string returned is the one Diario_Insert
    ''' gives.
    ''' </summary>
    Public Function RegistroDiario(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegDiarioDashboard)) As String Implements IWCFDashboard.RegistroDiario
        Return New TDashboard().Diario_Insert(pConexion, pPeriodo)
    End Function

    Public Function RegistroMermas(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegMermasDashboard)) As String Implements IWCFDashboard.RegistroMermas
        Return New TDashboard().Mermas_Insert(pConexion, pPeriodo)
    End Function

    ''' <summary>
    ''' Writes the goals that ConsultaMetasXML reads back.
    ''' </summary>
    Public Function RegistroMeta(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegMetasDashboard)) As String Implements IWCFDashboard.RegistroMeta
        Return New TDashboard().Metas_Insert(pConexion, pPeriodo)
    End Function

    Public Function RegistroTicketPromedio(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegTicketPromedioDashboard)) As String Implements IWCFDashboard.RegistroTicketPromedio
        Return New TDashboard().Ticket_Promedio_Insert(pConexion, pPeriodo)
    End Function

    ''' <summary>
    ''' List form of the sales write. Regitros below sends a single record through another
    ''' Ventas_Insert overload.
    ''' </summary>
    Public Function RegistroVentas(ByVal pConexion As String, ByVal pPeriodo As List(Of TRegVentasDashboard)) As String Implements IWCFDashboard.RegistroVentas
        Return New TDashboard().Ventas_Insert(pConexion, pPeriodo)
    End Function

    ''' <summary>
    ''' Filters by the period text, company, role and user. The Mermas, TicketPromedio and Diario
    ''' reads below take the same filters.
    ''' </summary>
    Public Function ConsultaMetasXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegMetasDashboard) Implements IWCFDashboard.ConsultaMetasXML
        Return New TDashboard().ConsultaMetasXML(pConexion, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id)
    End Function

    Public Function ConsultaMermasXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegMermasDashboard) Implements IWCFDashboard.ConsultaMermasXML
        Return New TDashboard().ConsultaMermasXML(pConexion, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id)
    End Function

    Public Function ConsultaTicketPromedioXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegTicketPromedioDashboard) Implements IWCFDashboard.ConsultaTicketPromedioXML
        Return New TDashboard().ConsultaTicketPromedioXML(pConexion, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id)
    End Function

    Public Function ConsultaDiarioXML(ByVal pConexion As String, ByVal pPeriodo As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As List(Of TRegDiarioDashboard) Implements IWCFDashboard.ConsultaDiarioXML
        Return New TDashboard().ConsultaDiarioXML(pConexion, pPeriodo, pEmp_Id, pRol_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Single-record sales write with no pConexion, handled by a one-record overload of
    ''' Ventas_Insert.
    ''' </summary>
    Public Function Regitros(ByVal pRegVentasDashboard As TRegVentasDashboard) As String Implements IWCFDashboard.Regitros
        Return New TDashboard().Ventas_Insert(pRegVentasDashboard)
    End Function

    ''' <summary>
    ''' Read side of the company pair: it comes from TCatalogo with no connection name, and its
    ''' output type matches what Empresa_Insert accepts.
    ''' </summary>
    Public Function Empresa_ListaDashboard() As List(Of TRegEmpresaDash) Implements IWCFDashboard.Empresa_ListaDashboard
        Return New TCatalogo().Empresa_ListaDashboard()
    End Function

    ''' <summary>
    ''' Write side: the list goes to Empresa_Inserta against pConexion. The Zona, TipoSucursal,
    ''' Nivel and Sucursal pairs below follow the same shape.
    ''' </summary>
    Public Function Empresa_Insert(ByVal pConexion As String, ByVal pListaEmpresa As List(Of TRegEmpresaDash)) As String Implements IWCFDashboard.Empresa_Insert
        Return New TDashboard().Empresa_Inserta(pConexion, pListaEmpresa)
    End Function

    Public Function Zona_ListaDashboard() As List(Of TRegZonaDash) Implements IWCFDashboard.Zona_ListaDashboard
        Return New TCatalogo().Zona_ListaDashboard()
    End Function

    Public Function Zona_Insert(ByVal pConexion As String, ByVal pListaZonas As List(Of TRegZonaDash)) As String Implements IWCFDashboard.Zona_Insert
        Return New TDashboard().Zona_Inserta(pConexion, pListaZonas)
    End Function

    ''' <summary>
    ''' Returns the same TRegTipoSucursalDash list type that TipoSucursal_Insert takes.
    ''' </summary>
    Public Function TipoSucursal_ListaDashboard() As List(Of TRegTipoSucursalDash) Implements IWCFDashboard.TipoSucursal_ListaDashboard
        Return New TCatalogo().TipoSucursal_ListaDashboard()
    End Function

    Public Function TipoSucursal_Insert(ByVal pConexion As String, ByVal pListaEmpresa As List(Of TRegTipoSucursalDash)) As String Implements IWCFDashboard.TipoSucursal_Insert
        Return New TDashboard().TipoSucursal_Inserta(pConexion, pListaEmpresa)
    End Function

    ''' <summary>
    ''' Nivel1, Nivel2 and Nivel3 are separate pairs. Each has its own record type, is read from
    ''' TCatalogo and is written by its own Inserta method.
    ''' </summary>
    Public Function Nivel1_ListaDashboard() As List(Of TRegNivel1Dash) Implements IWCFDashboard.Nivel1_ListaDashboard
        Return New TCatalogo().Nivel1_ListaDashboard()
    End Function

    Public Function Nivel1_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel1Dash)) As String Implements IWCFDashboard.Nivel1_Insert
        Return New TDashboard().Nivel1_Inserta(pConexion, pLista)
    End Function

    Public Function Nivel2_ListaDashboard() As List(Of TRegNivel2Dash) Implements IWCFDashboard.Nivel2_ListaDashboard
        Return New TCatalogo().Nivel2_ListaDashboard()
    End Function

    Public Function Nivel2_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel2Dash)) As String Implements IWCFDashboard.Nivel2_Insert
        Return New TDashboard().Nivel2_Inserta(pConexion, pLista)
    End Function

    Public Function Nivel3_ListaDashboard() As List(Of TRegNivel3Dash) Implements IWCFDashboard.Nivel3_ListaDashboard
        Return New TCatalogo().Nivel3_ListaDashboard()
    End Function

    Public Function Nivel3_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegNivel3Dash)) As String Implements IWCFDashboard.Nivel3_Insert
        Return New TDashboard().Nivel3_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' The branch list read here is what Sucursal_Insert writes.
    ''' </summary>
    Public Function Sucursal_ListaDashboard() As List(Of TRegSucursalDash) Implements IWCFDashboard.Sucursal_ListaDashboard
        Return New TCatalogo().Sucursal_ListaDashboard()
    End Function

    Public Function Sucursal_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSucursalDash)) As String Implements IWCFDashboard.Sucursal_Insert
        Return New TDashboard().Sucursal_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Reads through ParametrosSeguridad_ListaDashboard, and the matching write below goes to
    ''' ParametroSeguridad_Inserta.
    ''' </summary>
    Public Function ParamSeguridad_ListaDashboard() As List(Of TRegParamSeguridadDash) Implements IWCFDashboard.ParamSeguridad_ListaDashboard
        Return New TCatalogo().ParametrosSeguridad_ListaDashboard()
    End Function

    Public Function ParamSeguridad_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegParamSeguridadDash)) As String Implements IWCFDashboard.ParamSeguridad_Insert
        Return New TDashboard().ParametroSeguridad_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' From here on the reads come from TSeguridad instead of TCatalogo, while every write still
    ''' goes through TDashboard.
    ''' </summary>
    Public Function SegHorario_ListaDashboard() As List(Of TRegSegHorarioDash) Implements IWCFDashboard.SegHorario_ListaDashboard
        Return New TSeguridad().SegHorario_ListaDashboard()
    End Function

    Public Function SegHorario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioDash)) As String Implements IWCFDashboard.SegHorario_Insert
        Return New TDashboard().SegHorario_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Schedule detail is a pair of its own, separate from the schedule headers above.
    ''' </summary>
    Public Function SegHorarioDetalle_ListaDashboard() As List(Of TRegSegHorarioDetalleDash) Implements IWCFDashboard.SegHorarioDetalle_ListaDashboard
        Return New TSeguridad().SegHorarioDetalle_ListaDashboard()
    End Function

    Public Function SegHorarioDetalle_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioDetalleDash)) As String Implements IWCFDashboard.SegHorarioDetalle_Insert
        Return New TDashboard().SegHorarioDetalle_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Modules, menus and roles follow as separate pairs, each moving its own record list.
    ''' </summary>
    Public Function SegModulo_ListaDashboard() As List(Of TRegSegModuloDash) Implements IWCFDashboard.SegModulo_ListaDashboard
        Return New TSeguridad().SegModulo_ListaDashboard()
    End Function

    Public Function SegModulo_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegModuloDash)) As String Implements IWCFDashboard.SegModulo_Insert
        Return New TDashboard().SegModulo_Inserta(pConexion, pLista)
    End Function

    Public Function SegMenu_ListaDashboard() As List(Of TRegSegMenuDash) Implements IWCFDashboard.SegMenu_ListaDashboard
        Return New TSeguridad().SegMenu_ListaDashboard()
    End Function

    Public Function SegMenu_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuDash)) As String Implements IWCFDashboard.SegMenu_Insert
        Return New TDashboard().SegMenu_Inserta(pConexion, pLista)
    End Function

    Public Function SegRol_ListaDashboard() As List(Of TRegSegRolDash) Implements IWCFDashboard.SegRol_ListaDashboard
        Return New TSeguridad().SegRol_ListaDashboard()
    End Function

    Public Function SegRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegRolDash)) As String Implements IWCFDashboard.SegRol_Insert
        Return New TDashboard().SegRol_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Users travel as TRegUsuarioDash, without the Seg prefix the other security record types
    ''' carry.
    ''' </summary>
    Public Function SegUsuario_ListaDashboard() As List(Of TRegUsuarioDash) Implements IWCFDashboard.SegUsuario_ListaDashboard
        Return New TSeguridad().SegUsuario_ListaDashboard()
    End Function

    Public Function SegUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegUsuarioDash)) As String Implements IWCFDashboard.SegUsuario_Insert
        Return New TDashboard().SegUsuario_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' The X pairs carry assignments: schedules, companies, branches and menus, by user or by role,
    ''' each read and written as its own list.
    ''' </summary>
    Public Function SegHorarioXUsuario_ListaDashboard() As List(Of TRegSegHorarioXUsuarioDash) Implements IWCFDashboard.SegHorarioXUsuario_ListaDashboard
        Return New TSeguridad().SegHorarioXUsuario_ListaDashboard()
    End Function

    Public Function SegHorarioXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegHorarioXUsuarioDash)) As String Implements IWCFDashboard.SegHorarioXUsuario_Insert
        Return New TDashboard().SegHorarioXUsuario_Inserta(pConexion, pLista)
    End Function

    Public Function SegEmpresaXRol_ListaDashboard() As List(Of TRegSegEmpresaXRolDash) Implements IWCFDashboard.SegEmpresaXRol_ListaDashboard
        Return New TSeguridad().SegEmpresaXRol_ListaDashboard()
    End Function

    Public Function SegEmpresaXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegEmpresaXRolDash)) As String Implements IWCFDashboard.SegEmpresaXRol_Insert
        Return New TDashboard().SegEmpresaXRol_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' The company assignments by user sit alongside the ones by role above.
    ''' </summary>
    Public Function SegEmpresaXUsuario_ListaDashboard() As List(Of TRegSegEmpresaXUsuarioDash) Implements IWCFDashboard.SegEmpresaXUsuario_ListaDashboard
        Return New TSeguridad().SegEmpresaXUsuario_ListaDashboard()
    End Function

    Public Function SegEmpresaXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegEmpresaXUsuarioDash)) As String Implements IWCFDashboard.SegEmpresaXUsuario_Insert
        Return New TDashboard().SegEmpresaXUsuario_Inserta(pConexion, pLista)
    End Function

    Public Function SegSucursalXRol_ListaDashboard() As List(Of TRegSegSucursalXRolDash) Implements IWCFDashboard.SegSucursalXRol_ListaDashboard
        Return New TSeguridad().SegSucursalXRol_ListaDashboard()
    End Function

    Public Function SegSucursalXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegSucursalXRolDash)) As String Implements IWCFDashboard.SegSucursalXRol_Insert
        Return New TDashboard().SegSucursalXRol_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Branch assignments by user, paired with the by-role branch assignments just above.
    ''' </summary>
    Public Function SegSucursalXUsuario_ListaDashboard() As List(Of TRegSegSucursalXUsuarioDash) Implements IWCFDashboard.SegSucursalXUsuario_ListaDashboard
        Return New TSeguridad().SegSucursalXUsuario_ListaDashboard()
    End Function

    Public Function SegSucursalXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegSucursalXUsuarioDash)) As String Implements IWCFDashboard.SegSucursalXUsuario_Insert
        Return New TDashboard().SegSucursalXUsuario_Inserta(pConexion, pLista)
    End Function

    Public Function SegMenuXRol_ListaDashboard() As List(Of TRegSegMenuXRolDash) Implements IWCFDashboard.SegMenuXRol_ListaDashboard
        Return New TSeguridad().SegMenuXRol_ListaDashboard()
    End Function

    Public Function SegMenuXRol_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuXRolDash)) As String Implements IWCFDashboard.SegMenuXRol_Insert
        Return New TDashboard().SegMenuXRol_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Menu assignments by user, the last of the security pairs.
    ''' </summary>
    Public Function SegMenuXUsuario_ListaDashboard() As List(Of TRegSegMenuXUsuarioDash) Implements IWCFDashboard.SegMenuXUsuario_ListaDashboard
        Return New TSeguridad().SegMenuXUsuario_ListaDashboard()
    End Function

    Public Function SegMenuXUsuario_Insert(ByVal pConexion As String, ByVal pLista As List(Of TRegSegMenuXUsuarioDash)) As String Implements IWCFDashboard.SegMenuXUsuario_Insert
        Return New TDashboard().SegMenuXUsuario_Inserta(pConexion, pLista)
    End Function

    ''' <summary>
    ''' Sales consolidation read: a whole list from TFacturacion with no filter or connection name,
    ''' of the same type RegistroVentas writes.
    ''' </summary>
    Public Function Consultar_Ventas_Dashboard() As List(Of TRegVentasDashboard) Implements IWCFDashboard.Consultar_Ventas_Dashboard
        Return New TFacturacion().Consultar_Ventas_Dashboard()
    End Function

    ''' <summary>
    ''' Goals list from TFacturacion, of the type RegistroMeta accepts.
    ''' </summary>
    Public Function Consultar_Metas_Dashboard() As List(Of TRegMetasDashboard) Implements IWCFDashboard.Consultar_Metas_Dashboard
        Return New TFacturacion().Consultar_Metas_Dashboard()
    End Function

    ''' <summary>
    ''' Mermas list from TFacturacion, of the type RegistroMermas accepts.
    ''' </summary>
    Public Function Consultar_Mermas_Dashboard() As List(Of TRegMermasDashboard) Implements IWCFDashboard.Consultar_Mermas_Dashboard
        Return New TFacturacion().Consultar_Mermas_Dashboard()
    End Function

    ''' <summary>
    ''' Ticket-average list from TFacturacion, of the type RegistroTicketPromedio accepts.
    ''' </summary>
    Public Function Consultar_Ticket_Promedio_Dashboard() As List(Of TRegTicketPromedioDashboard) Implements IWCFDashboard.Consultar_Ticket_Promedio_Dashboard
        Return New TFacturacion().Consultar_Ticket_Promedio_Dashboard()
    End Function

    ''' <summary>
    ''' Daily list from TFacturacion, of the type RegistroDiario accepts.
    ''' </summary>
    Public Function Consultar_Lista_Diario() As List(Of TRegDiarioDashboard) Implements IWCFDashboard.Consultar_Lista_Diario
        Return New TFacturacion().Consultar_Lista_Diario()
    End Function

End Class
