' Exposes the preventa operations as a WCF service by forwarding each call to a new TPreventas
' instance created for that call. No field or other state is kept between calls, so each request
' depends only on the connection string and arguments it carries. None of the methods catch
' exceptions, so any failure raised in TPreventas or the database goes back to the client as a
' service fault. DoWork and Preventa_Eco are the only members that do not call TPreventas.
Imports System
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required compatibility means the service activates only where the host turns on ASP.NET
''' compatibility mode; under a host without it, activation fails.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFPreventa
    Implements IWCFPreventa

    ''' <summary>
    ''' Empty body; it exists only to satisfy IWCFPreventa and has no effect when called.
    ''' </summary>
    Public Sub DoWork() Implements IWCFPreventa.DoWork

    End Sub

    Public Function List_Preventas(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFPreventa.List_Preventas
        ' A new TPreventas is built on every call, so nothing is cached or shared between
        ' requests; pParam goes through as the filter unchanged.
        Return (New TPreventas).List_Preventas(pConexion, pParam)
    End Function

    Public Function List_PreventasXTipo(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFPreventa.List_PreventasXTipo
        Return (New TPreventas).List_PreventasXTipo(pConexion, pParam)
    End Function

    Public Function List_Preventas_Tipificadas(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFPreventa.List_Preventas_Tipificadas
        Return (New TPreventas).List_Preventas_Tipificadas(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Delegates to TPreventas.Factura_Insert, and Preventa_Anula below to Factura_Anular. The
    ''' returned string is whatever those routines produce, with no checks here.
    ''' </summary>
    Public Function Preventa_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFPreventa.Preventa_Insert
        Return (New TPreventas).Factura_Insert(pConexion, pDatos)
    End Function

    Public Function Preventa_Anula(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String Implements IWCFPreventa.Preventa_Anula
        Return (New TPreventas).Factura_Anular(pConexion, pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
    End Function

    Public Function Preventa_Desbloquear(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String Implements IWCFPreventa.Preventa_Desbloquear
        Return (New TPreventas).Preventa_Desbloquear(pConexion, pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
    End Function

    Public Function Preventa_Cambiar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long, pEstado As Integer) As String Implements IWCFPreventa.Preventa_Cambiar_Estado
        ' Forwards to TPreventas.Preveta_Cambiar_Estado under that exact name; pEstado is passed
        ' as given, with no range check here.
        Return (New TPreventas).Preveta_Cambiar_Estado(pConexion, pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id, pEstado)
    End Function

    Public Function Obtener_Preventa_Id(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, LLave As String) As Integer Implements IWCFPreventa.Obtener_Preventa_Id
        Return (New TPreventas).Obtener_Preventa_ID(pConexion, pEmp_Id, pSuc_Id, LLave)
    End Function

    ''' <summary>
    ''' Arguments are reordered on the way in: this method receives empresa, sucursal, tipo doc, but
    ''' TPreventas gets empresa, tipo doc, sucursal. Keep this swap in step with the TPreventas
    ''' signature when changing either side.
    ''' </summary>
    Public Function Preventas_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFPreventa.Preventas_Detalle_List
        Return (New TPreventas).Preventas_Detalle_List(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pFactura_Id)
    End Function

    ''' <summary>
    ''' Same reordering of sucursal and tipo doc as Preventas_Detalle_List.
    ''' </summary>
    Public Function Preventas_Cargar_Detalle_Facturar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFPreventa.Preventas_Cargar_Detalle_Facturar
        Return (New TPreventas).Preventas_Cargar_Detalle_Facturar(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pFactura_Id)
    End Function

    ''' <summary>
    ''' Requires pEncabezado to hold a table named Encabezado with at least one row. Only row 0 is
    ''' passed on and any further rows are ignored. A missing table makes the lookup return Nothing,
    ''' and an empty table makes Rows(0) throw; either failure reaches the client as a fault.
    ''' </summary>
    Public Function Actualizar_Estado_Preventa(pConexion As String, pEncabezado As DataSet, pPreven As TRegFactura) As Boolean Implements IWCFPreventa.Actualizar_Estado_Preventa
        Return (New TPreventas).Act_Estado_Preventa(pConexion, pEncabezado.Tables("Encabezado").Rows(0), pPreven)
    End Function

    ''' <summary>
    ''' These monitor queries already take tipo doc before sucursal, so the arguments pass through
    ''' in their own order.
    ''' </summary>
    Function Preventa_ListKey_Monitor(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet Implements IWCFPreventa.Preventa_ListKey_Monitor
        Return (New TPreventas).Preventa_ListKey_Monitor(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pPreventa_Id)
    End Function

    Function Preventa_List_Monitor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFPreventa.Preventa_List_Monitor
        Return (New TPreventas).Preventa_List_Monitor(pConexion, pEmp_Id, pSuc_Id)
    End Function

    Function Preventa_ListKey_Monitor_Preventa(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet Implements IWCFPreventa.Preventa_ListKey_Monitor_Preventa
        Return (New TPreventas).Preventa_ListKey_Monitor_Preventa(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pPreventa_Id)
    End Function

    Function Preventa_ListKey_Numero_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pNumero As String) As DataSet Implements IWCFPreventa.Preventa_ListKey_Numero_Sucursal
        Return (New TPreventas).Preventa_ListKey_Numero_Sucursal(pConexion, pEmp_Id, pSuc_Id, pNumero)
    End Function


    Public Function Preventa_Consultar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As Integer Implements IWCFPreventa.Preventa_Consultar_Estado
        Return (New TPreventas).Preventa_Consultar_Estado(pConexion, pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
    End Function

    Public Function PrevenProforma_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProforma_Id As Integer, ByVal pInformacionJuridicaSucursal As Boolean) As DataSet Implements IWCFPreventa.PrevenProforma_Imprimir
        Return (New TPreventas).PrevenProforma_Imprimir(pConexion, pEmp_Id, pSuc_Id, pProforma_Id, pInformacionJuridicaSucursal)
    End Function

    Public Function PV_Preventa_Barra_Opcion_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFPreventa.PV_Preventa_Barra_Opcion_List
        Return (New TPreventas).PV_Preventa_Barra_Opcion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' pTipoDoc_Id is typed TTipoDoc here, not Integer as in the other methods of this class.
    ''' </summary>
    Public Function Preventa_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As TTipoDoc, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa Implements IWCFPreventa.Preventa_Reimprimir
        Return (New TPreventas).Preventa_Reimprimir(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pPreventa_Id)
    End Function

    Public Function Preventa_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa Implements IWCFPreventa.Preventa_Credito_Reimprimir
        Return (New TPreventas).Preventa_Credito_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pPreventa_Id)
    End Function

    ''' <summary>
    ''' Returns True without touching TPreventas or a database, so a successful call shows only that
    ''' the endpoint answers.
    ''' </summary>
    Public Function Preventa_Eco() As Boolean Implements IWCFPreventa.Preventa_Eco
        Return True
    End Function
End Class
