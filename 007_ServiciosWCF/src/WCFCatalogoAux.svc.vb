' Serves catalog maintenance and lookup operations over WCF by handing each call to the TCatalogo
' business class, with records and filters typed by WELVAVEX.AccesoTablas. Each delegating
' operation creates its own TCatalogo, passes the connection string (where one is taken) and the
' remaining arguments in the order received, and returns the business result untouched. The class
' has no fields, so it keeps no state between requests and imposes no call order; any sequencing
' lives in TCatalogo or the caller. Results go back to clients as strings, numbers, dates, typed
' records, lists or DataSet objects, serialized by WCF.
Imports System.ServiceModel.Activation
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required mode makes WCF insist that the host runs with ASP.NET compatibility enabled
''' (aspNetCompatibilityEnabled in serviceHostingEnvironment); if that setting is off, the service
''' fails to activate instead of running without an HttpContext.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCatalogoAux
    Implements IWCFCatalogoAux

    Public Sub DoWork() Implements IWCFCatalogoAux.DoWork
    End Sub


#Region "TRegLDControlDBLocal"

    ''' <summary>
    ''' Forwards the whole TRegLDControlDBLocal record. WCF sends back only the function result, so
    ''' any change TCatalogo makes to pDatos never reaches the client; the returned String is the
    ''' caller's only feedback.
    ''' </summary>
    Public Function LDControlDBLocal_Insert(ByVal pConexion As String, ByVal pDatos As TRegLDControlDBLocal) As String Implements IWCFCatalogoAux.LDControlDBLocal_Insert
        ' A new TCatalogo is built for every call in this class, so no business-layer instance is
        ' reused across requests or threads from here.
        Dim blCat As New TCatalogo
        ' There is no Try/Catch in any operation of this class, so an exception raised in
        ' TCatalogo leaves the operation and WCF reports it to the client as a fault rather than
        ' as a returned message.
        Return blCat.LDControlDBLocal_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The update takes no separate key argument, so whatever identifies the row has to travel
    ''' inside pDatos.
    ''' </summary>
    Public Function LDControlDBLocal_Update(ByVal pConexion As String, ByVal pDatos As TRegLDControlDBLocal) As String Implements IWCFCatalogoAux.LDControlDBLocal_Update
        Dim blCat As New TCatalogo
        Return blCat.LDControlDBLocal_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Unlike most catalogs in this class, this key is a single Integer with no pEmp_Id, so the
    ''' record is addressed by pLDControlDBLocal_Id alone at this layer.
    ''' </summary>
    Public Function LDControlDBLocal_Delete(ByVal pConexion As String, ByVal pLDControlDBLocal_Id As Integer) As String Implements IWCFCatalogoAux.LDControlDBLocal_Delete
        Dim blCat As New TCatalogo
        Return blCat.LDControlDBLocal_Delete(pConexion, pLDControlDBLocal_Id)
    End Function

    ''' <summary>
    ''' Uses the same single-Integer key as the delete and returns the TRegLDControlDBLocal instance
    ''' produced by TCatalogo.
    ''' </summary>
    Public Function LDControlDBLocal_ListKey(ByVal pConexion As String, ByVal pLDControlDBLocal_Id As Integer) As TRegLDControlDBLocal Implements IWCFCatalogoAux.LDControlDBLocal_ListKey
        Dim blCat As New TCatalogo
        Return blCat.LDControlDBLocal_ListKey(pConexion, pLDControlDBLocal_Id)
    End Function

    ''' <summary>
    ''' All filtering is carried by pParam; the result is a DataSet rather than a typed list, so
    ''' clients read it by the table and column names the business layer builds.
    ''' </summary>
    Public Function LDControlDBLocal_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.LDControlDBLocal_List
        Dim blCat As New TCatalogo
        Return blCat.LDControlDBLocal_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same ParamFilter input and DataSet output as LDControlDBLocal_List, but it calls a separate
    ''' business method, LDControlDBLocalAutomatico_List, so the two can yield different rows for
    ''' the same filter.
    ''' </summary>
    Public Function LDControlDBLocalAutomatico_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.LDControlDBLocalAutomatico_List
        Dim blCat As New TCatalogo
        Return blCat.LDControlDBLocalAutomatico_List(pConexion, pParam)
    End Function


#End Region


#Region "Server_Online"

    ''' <summary>
    ''' Takes only the connection string, with no filter or key, and returns whatever DataSet
    ''' Obtener_Server_Online builds.
    ''' </summary>
    Public Function Obtener_Server_Online(ByVal pConexion As String) As DataSet Implements IWCFCatalogoAux.Obtener_Server_Online
        Dim blCat As New TCatalogo
        Return blCat.Obtener_Server_Online(pConexion)
    End Function


#End Region

#Region "TRegCamion"

    ''' <summary>
    ''' Record-based insert: the caller fills TRegCamion before the call, and the String from
    ''' TCatalogo.Camion_Insert comes back unchanged.
    ''' </summary>
    Public Function Camion_Insert(ByVal pConexion As String, ByVal pDatos As TRegCamion) As String Implements IWCFCatalogoAux.Camion_Insert
        Dim blCat As New TCatalogo
        Return blCat.Camion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Mirrors Camion_Insert but reaches Camion_Update; the row's identity is inside pDatos since
    ''' no key arguments are taken.
    ''' </summary>
    Public Function Camion_Update(ByVal pConexion As String, ByVal pDatos As TRegCamion) As String Implements IWCFCatalogoAux.Camion_Update
        Dim blCat As New TCatalogo
        Return blCat.Camion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Composite key forwarded in declaration order: a call with pEmp_Id 2 and pCamion_Id 15
    ''' reaches TCatalogo.Camion_Delete as (pConexion, 2, 15), nothing reordered.
    ''' </summary>
    Public Function Camion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCamion_Id As Integer) As String Implements IWCFCatalogoAux.Camion_Delete
        Dim blCat As New TCatalogo
        Return blCat.Camion_Delete(pConexion, pEmp_Id, pCamion_Id)
    End Function

    ''' <summary>
    ''' Looks up by the same two-part key as Camion_Delete and returns a single TRegCamion.
    ''' </summary>
    Public Function Camion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCamion_Id As Integer) As TRegCamion Implements IWCFCatalogoAux.Camion_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Camion_ListKey(pConexion, pEmp_Id, pCamion_Id)
    End Function

    ''' <summary>
    ''' The contract name ends in List but the business method is Camion_Lista; renaming either side
    ''' must keep this mapping intact.
    ''' </summary>
    Public Function Camion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCamion) Implements IWCFCatalogoAux.Camion_List
        Dim blCat As New TCatalogo
        Return blCat.Camion_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegChofer"

    ''' <summary>
    ''' Forwards a complete TRegChofer; the returned String is passed through exactly as TCatalogo
    ''' produced it.
    ''' </summary>
    Public Function Chofer_Insert(ByVal pConexion As String, ByVal pDatos As TRegChofer) As String Implements IWCFCatalogoAux.Chofer_Insert
        Dim blCat As New TCatalogo
        Return blCat.Chofer_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Chofer_Insert, with the record carrying its own identity.
    ''' </summary>
    Public Function Chofer_Update(ByVal pConexion As String, ByVal pDatos As TRegChofer) As String Implements IWCFCatalogoAux.Chofer_Update
        Dim blCat As New TCatalogo
        Return blCat.Chofer_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pChofer_Id, passed in the same order to Chofer_Delete.
    ''' </summary>
    Public Function Chofer_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pChofer_Id As Integer) As String Implements IWCFCatalogoAux.Chofer_Delete
        Dim blCat As New TCatalogo
        Return blCat.Chofer_Delete(pConexion, pEmp_Id, pChofer_Id)
    End Function

    ''' <summary>
    ''' Same two-part key as the delete; returns one TRegChofer.
    ''' </summary>
    Public Function Chofer_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pChofer_Id As Integer) As TRegChofer Implements IWCFCatalogoAux.Chofer_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Chofer_ListKey(pConexion, pEmp_Id, pChofer_Id)
    End Function

    ''' <summary>
    ''' Maps the List contract onto TCatalogo.Chofer_Lista and returns its typed List(Of
    ''' TRegChofer).
    ''' </summary>
    Public Function Chofer_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegChofer) Implements IWCFCatalogoAux.Chofer_List
        Dim blCat As New TCatalogo
        Return blCat.Chofer_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegMoneda"

    ''' <summary>
    ''' Forwards a TRegMoneda record to Moneda_Insert and returns its String result.
    ''' </summary>
    Public Function Moneda_Insert(ByVal pConexion As String, ByVal pDatos As TRegMoneda) As String Implements IWCFCatalogoAux.Moneda_Insert
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Moneda_Insert; no separate key argument is taken.
    ''' </summary>
    Public Function Moneda_Update(ByVal pConexion As String, ByVal pDatos As TRegMoneda) As String Implements IWCFCatalogoAux.Moneda_Update
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key order is pEmp_Id then pMoneda_Id, passed to Moneda_Delete unchanged.
    ''' </summary>
    Public Function Moneda_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As String Implements IWCFCatalogoAux.Moneda_Delete
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Delete(pConexion, pEmp_Id, pMoneda_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegMoneda for the same two-part key used by Moneda_Delete.
    ''' </summary>
    Public Function Moneda_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As TRegMoneda Implements IWCFCatalogoAux.Moneda_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Moneda_ListKey(pConexion, pEmp_Id, pMoneda_Id)
    End Function

    ''' <summary>
    ''' Maps onto TCatalogo.Moneda_Lista and returns the full typed list for pParam.
    ''' </summary>
    Public Function Moneda_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMoneda) Implements IWCFCatalogoAux.Moneda_List
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same ParamFilter input and list type as Moneda_List, but served by Moneda_ListNoLocal, a
    ''' distinct business query.
    ''' </summary>
    Public Function Moneda_ListNoLocal(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMoneda) Implements IWCFCatalogoAux.Moneda_ListNoLocal
        Dim blCat As New TCatalogo
        Return blCat.Moneda_ListNoLocal(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes only the company id, no currency id, and returns a single TRegMoneda chosen by
    ''' Moneda_ListBase.
    ''' </summary>
    Public Function Moneda_ListBase(ByVal pConexion As String, ByVal pEmp_Id As Integer) As TRegMoneda Implements IWCFCatalogoAux.Moneda_ListBase
        Dim blCat As New TCatalogo
        Return blCat.Moneda_ListBase(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' The extra key pId is a Long here, unlike the Integer pMoneda_Id used by the other currency
    ''' lookups; it is forwarded as received.
    ''' </summary>
    Public Function Moneda_ListExtranjera(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pId As Long) As TRegMoneda Implements IWCFCatalogoAux.Moneda_ListExtranjera
        Dim blCat As New TCatalogo
        Return blCat.Moneda_ListExtranjera(pConexion, pEmp_Id, pId)
    End Function

    ''' <summary>
    ''' Works on TRegMonedaCambio records rather than TRegMoneda, sent whole to
    ''' Moneda_Cambio_Insert.
    ''' </summary>
    Public Function Moneda_Cambio_Insert(ByVal pConexion As String, ByVal pDatos As TRegMonedaCambio) As String Implements IWCFCatalogoAux.Moneda_Cambio_Insert
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Moneda_Cambio_Insert using the same record type.
    ''' </summary>
    Public Function Moneda_Cambio_Update(ByVal pConexion As String, ByVal pDatos As TRegMonedaCambio) As String Implements IWCFCatalogoAux.Moneda_Cambio_Update
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The second key parameter is named Id, without the p prefix; it goes to Moneda_Cambio_Delete
    ''' after pEmp_Id in that order.
    ''' </summary>
    Public Function Moneda_Cambio_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal Id As Integer) As String Implements IWCFCatalogoAux.Moneda_Cambio_Delete
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Delete(pConexion, pEmp_Id, Id)
    End Function

    ''' <summary>
    ''' The connection, company id, currency id and date are passed to the business layer.
    ''' </summary>
    Public Function Moneda_Cambio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer, ByVal pFecha As Date) As TRegMonedaCambio Implements IWCFCatalogoAux.Moneda_Cambio_ListKey
        ' The lookup result is a TRegMonedaCambio, unlike the neighbouring Moneda_Cambio list
        ' operations, which return TRegMoneda lists.
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_ListKey(pConexion, pEmp_Id, pMoneda_Id, pFecha)
    End Function

    ''' <summary>
    ''' Maps onto Moneda_Cambio_Lista and returns List(Of TRegMonedaCambio) for the filter.
    ''' </summary>
    Public Function Moneda_Cambio_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMonedaCambio) Implements IWCFCatalogoAux.Moneda_Cambio_List
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Despite the Cambio prefix, this returns List(Of TRegMoneda) and takes only pEmp_id instead
    ''' of a ParamFilter.
    ''' </summary>
    Public Function Moneda_Cambio_ListNoLocal(ByVal pConexion As String, ByVal pEmp_id As Integer) As List(Of TRegMoneda) Implements IWCFCatalogoAux.Moneda_Cambio_ListNoLocal
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_ListNoLocal(pConexion, pEmp_id)
    End Function

    ''' <summary>
    ''' Returns a Double straight from Moneda_Cambio_Ultimo for the company and currency pair given.
    ''' </summary>
    Public Function Moneda_Cambio_Ultimo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pMoneda_Id As Integer) As Double Implements IWCFCatalogoAux.Moneda_Cambio_Ultimo
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Ultimo(pConexion, pEmp_id, pMoneda_Id)
    End Function

    ''' <summary>
    ''' Arguments keep their order: a call with pMoneda_Origen 1, pMoneda_Destino 2 and pMonto 100
    ''' reaches Moneda_Cambio_Convertir as (pConexion, pEmp_id, 1, 2, pFecha, 100), so any rate
    ''' lookup and arithmetic happen in TCatalogo and the Double it returns comes back unchanged.
    ''' </summary>
    Public Function Moneda_Cambio_Convertir(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pMoneda_Origen As Integer, ByVal pMoneda_Destino As Integer, ByVal pFecha As Date, ByVal pMonto As Double) As Double Implements IWCFCatalogoAux.Moneda_Cambio_Convertir
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_Convertir(pConexion, pEmp_id, pMoneda_Origen, pMoneda_Destino, pFecha, pMonto)
    End Function

    ''' <summary>
    ''' Takes a currency id alongside the company and returns List(Of TRegMoneda), not exchange-rate
    ''' records.
    ''' </summary>
    Public Function Moneda_Cambio_ListMoneda(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMoneda_Id As Integer) As List(Of TRegMoneda) Implements IWCFCatalogoAux.Moneda_Cambio_ListMoneda
        Dim blCat As New TCatalogo
        Return blCat.Moneda_Cambio_ListMoneda(pConexion, pEmp_Id, pMoneda_Id)
    End Function

#End Region

#Region "TRegVideo"

    ''' <summary>
    ''' Forwards TRegVideo to Video_Insert and returns its String.
    ''' </summary>
    Public Function Video_Insert(ByVal pConexion As String, ByVal pDatos As TRegVideo) As String Implements IWCFCatalogoAux.Video_Insert
        Dim blCat As New TCatalogo
        Return blCat.Video_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Video_Insert with the same record type.
    ''' </summary>
    Public Function Video_Update(ByVal pConexion As String, ByVal pDatos As TRegVideo) As String Implements IWCFCatalogoAux.Video_Update
        Dim blCat As New TCatalogo
        Return blCat.Video_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pVideo_Id, in that order.
    ''' </summary>
    Public Function Video_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVideo_Id As Integer) As String Implements IWCFCatalogoAux.Video_Delete
        Dim blCat As New TCatalogo
        Return blCat.Video_Delete(pConexion, pEmp_Id, pVideo_Id)
    End Function

    ''' <summary>
    ''' Returns a TRegVideo for the same key as Video_Delete.
    ''' </summary>
    Public Function Video_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVideo_Id As Integer) As TRegVideo Implements IWCFCatalogoAux.Video_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Video_ListKey(pConexion, pEmp_Id, pVideo_Id)
    End Function

    ''' <summary>
    ''' Maps onto Video_Lista and returns List(Of TRegVideo).
    ''' </summary>
    Public Function Video_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegVideo) Implements IWCFCatalogoAux.Video_List
        Dim blCat As New TCatalogo
        Return blCat.Video_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same key as Video_ListKey but returns a TRegVideoFS from a separate business method;
    ''' parameters without ByVal are still passed by value in VB.
    ''' </summary>
    Public Function VideoFS_ListKey(pConexion As String, pEmp_Id As Integer, pVideo_Id As Integer) As TRegVideoFS Implements IWCFCatalogoAux.VideoFS_ListKey
        Dim blCat As New TCatalogo
        Return blCat.VideoFS_ListKey(pConexion, pEmp_Id, pVideo_Id)
    End Function

#End Region

#Region "TRegCaja"

    ''' <summary>
    ''' Forwards a TRegCaja record to Caja_Insert and returns the String produced there.
    ''' </summary>
    Public Function Caja_Insert(ByVal pConexion As String, ByVal pDatos As TRegCaja) As String Implements IWCFCatalogoAux.Caja_Insert
        Dim blCat As New TCatalogo
        Return blCat.Caja_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Caja_Insert; the record carries its identity.
    ''' </summary>
    Public Function Caja_Update(ByVal pConexion As String, ByVal pDatos As TRegCaja) As String Implements IWCFCatalogoAux.Caja_Update
        Dim blCat As New TCatalogo
        Return blCat.Caja_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Three-part key in the order pEmp_Id, pSuc_Id, pCaja_Id; for example (conn, 1, 3, 2) arrives
    ''' at Caja_Delete as company 1, pSuc_Id 3, pCaja_Id 2.
    ''' </summary>
    Public Function Caja_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer) As String Implements IWCFCatalogoAux.Caja_Delete
        Dim blCat As New TCatalogo
        Return blCat.Caja_Delete(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegCaja for the same three-part key as Caja_Delete.
    ''' </summary>
    Public Function Caja_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer) As TRegCaja Implements IWCFCatalogoAux.Caja_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Caja_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    ''' <summary>
    ''' Unlike most catalogs here, the Caja list comes back as a DataSet rather than a typed list.
    ''' </summary>
    Public Function Caja_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Caja_List
        Dim blCat As New TCatalogo
        Return blCat.Caja_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Sends the three-part key plus a Long pApartado_Id to Caja_Actualizar_Consecutivo_Apartado
    ''' and returns its String.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Apartado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pApartado_Id As Long) As String Implements IWCFCatalogoAux.Caja_Actualizar_Consecutivo_Apartado
        Dim blCat As New TCatalogo
        Return blCat.Caja_Actualizar_Consecutivo_Apartado(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pApartado_Id)
    End Function

    ''' <summary>
    ''' Same shape as the Apartado variant, carrying a Long pFactura_Id to the Factura business
    ''' method.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Factura(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As String Implements IWCFCatalogoAux.Caja_Actualizar_Consecutivo_Factura
        Dim blCat As New TCatalogo
        Return blCat.Caja_Actualizar_Consecutivo_Factura(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function

    ''' <summary>
    ''' Same shape again, carrying a Long pDevolucion_Id to the Devolucion business method.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Devolucion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pDevolucion_Id As Long) As String Implements IWCFCatalogoAux.Caja_Actualizar_Consecutivo_Devolucion
        Dim blCat As New TCatalogo
        Return blCat.Caja_Actualizar_Consecutivo_Devolucion(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pDevolucion_Id)
    End Function

    ''' <summary>
    ''' Uses the three-part key and returns a TRegCaja from Caja_ListKey_FecCierre, a separate query
    ''' from Caja_ListKey.
    ''' </summary>
    Public Function Caja_ListKey_FecCierre(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegCaja Implements IWCFCatalogoAux.Caja_ListKey_FecCierre
        Dim blCat As New TCatalogo
        Return blCat.Caja_ListKey_FecCierre(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    ''' <summary>
    ''' Returns the Boolean from Caja_FechaCierreZ for the given register key.
    ''' </summary>
    Public Function Caja_FechaCierreZ(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean Implements IWCFCatalogoAux.Caja_FechaCierreZ
        Dim blCat As New TCatalogo
        Return blCat.Caja_FechaCierreZ(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    ''' <summary>
    ''' Same key and Boolean result as Caja_FechaCierreZ, but calls the Mensual business method.
    ''' </summary>
    Public Function Caja_FechaCierreZMensual(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean Implements IWCFCatalogoAux.Caja_FechaCierreZMensual
        Dim blCat As New TCatalogo
        Return blCat.Caja_FechaCierreZMensual(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    ''' <summary>
    ''' Adds a string pSubDoc_Tipo_Consecutivo to the register key and returns the Long computed by
    ''' Caja_Obtener_FacturaNumero.
    ''' </summary>
    Public Function Caja_Obtener_FacturaNumero(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As Long Implements IWCFCatalogoAux.Caja_Obtener_FacturaNumero
        Dim blCat As New TCatalogo
        Return blCat.Caja_Obtener_FacturaNumero(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo)
    End Function

    ''' <summary>
    ''' Same inputs as Caja_Obtener_FacturaNumero, but returns the Boolean from
    ''' Caja_Actualiza_NumeroTipoConsecutivo.
    ''' </summary>
    Public Function Caja_Actualiza_NumeroTipoConsecutivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As Boolean Implements IWCFCatalogoAux.Caja_Actualiza_NumeroTipoConsecutivo
        Dim blCat As New TCatalogo
        Return blCat.Caja_Actualiza_NumeroTipoConsecutivo(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo)
    End Function

    ''' <summary>
    ''' Same inputs plus a Long pDoc_Inicio, forwarded last, with the Boolean result returned as is.
    ''' </summary>
    Public Function Caja_InicializaNum_TipoConsecutivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDoc_Inicio As Long) As Boolean Implements IWCFCatalogoAux.Caja_InicializaNum_TipoConsecutivo
        Dim blCat As New TCatalogo
        Return blCat.Caja_InicializaNum_TipoConsecutivo(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pSubDoc_Tipo_Consecutivo, pDoc_Inicio)
    End Function

#End Region

#Region "TRegTipoCliente"

    ''' <summary>
    ''' Forwards TRegTipoCliente to TipoCliente_Insert.
    ''' </summary>
    Public Function TipoCliente_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoCliente) As String Implements IWCFCatalogoAux.TipoCliente_Insert
        Dim blCat As New TCatalogo
        Return blCat.TipoCliente_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of TipoCliente_Insert.
    ''' </summary>
    Public Function TipoCliente_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoCliente) As String Implements IWCFCatalogoAux.TipoCliente_Update
        Dim blCat As New TCatalogo
        Return blCat.TipoCliente_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pTipo_Id.
    ''' </summary>
    Public Function TipoCliente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As String Implements IWCFCatalogoAux.TipoCliente_Delete
        Dim blCat As New TCatalogo
        Return blCat.TipoCliente_Delete(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegTipoCliente for the same key as the delete.
    ''' </summary>
    Public Function TipoCliente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As TRegTipoCliente Implements IWCFCatalogoAux.TipoCliente_ListKey
        Dim blCat As New TCatalogo
        Return blCat.TipoCliente_ListKey(pConexion, pEmp_Id, pTipo_Id)
    End Function

    ''' <summary>
    ''' Here the contract and business names match (TipoCliente_Lista); the result is a typed list.
    ''' </summary>
    Public Function TipoCliente_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoCliente) Implements IWCFCatalogoAux.TipoCliente_Lista
        Dim blCat As New TCatalogo
        Return blCat.TipoCliente_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegCliente"

    ''' <summary>
    ''' Forwards TRegCliente to Cliente_Insert and returns the String message; see Cliente_Insert_ID
    ''' for the variant that returns an Integer.
    ''' </summary>
    Public Function Cliente_Insert(ByVal pConexion As String, ByVal pDatos As TRegCliente) As String Implements IWCFCatalogoAux.Cliente_Insert
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Cliente_Insert using the same record type.
    ''' </summary>
    Public Function Cliente_Update(ByVal pConexion As String, ByVal pDatos As TRegCliente) As String Implements IWCFCatalogoAux.Cliente_Update
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete key has two parts, pEmp_Id and pCliente_Id, with no pCadena_Id.
    ''' </summary>
    Public Function Cliente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As String Implements IWCFCatalogoAux.Cliente_Delete
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Delete(pConexion, pEmp_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' The lookup key has three parts, with pCadena_Id placed between pEmp_Id and pCliente_Id;
    ''' callers must keep that order, since all three are Integers and a swap would not be caught by
    ''' the compiler.
    ''' </summary>
    Public Function Cliente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pCliente_Id As Integer) As TRegCliente Implements IWCFCatalogoAux.Cliente_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ListKey(pConexion, pEmp_Id, pCadena_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' Same company and pCadena_Id as Cliente_ListKey, but the client is found by a String
    ''' pIdentificacion_Id instead of the Integer id.
    ''' </summary>
    Public Function Cliente_ListKey_Identificacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pIdentificacion_Id As String) As TRegCliente Implements IWCFCatalogoAux.Cliente_ListKey_Identificacion
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ListKey_Identificacion(pConexion, pEmp_Id, pCadena_Id, pIdentificacion_Id)
    End Function

    ''' <summary>
    ''' Returns a single TRegCliente although its only criteria arrive in a ParamFilter.
    ''' </summary>
    Public Function Cliente_ListKeyMayoreo(pConexion As String, pParam As ParamFilter) As TRegCliente Implements IWCFCatalogoAux.Cliente_ListKeyMayoreo
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ListKeyMayoreo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The parameter type is written fully qualified, but it is the same ParamFilter imported at
    ''' the top; the result is a DataSet.
    ''' </summary>
    Public Function Cliente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_List
        Dim blCat As New TCatalogo
        Return blCat.Cliente_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same filter and DataSet shape as Cliente_List, served by Cliente_Lista_Sin_Cadena.
    ''' </summary>
    Public Function Cliente_Lista_Sin_Cadena(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Lista_Sin_Cadena
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Lista_Sin_Cadena(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The parameters are named _EmpId and _ClienteId here, yet they are forwarded in the same
    ''' company-then-client order as elsewhere.
    ''' </summary>
    Public Function Cliente_Consulta(pConexion As String, _EmpId As Integer, _ClienteId As Integer) As DataSet Implements IWCFCatalogoAux.Cliente_Consulta
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Consulta(pConexion, _EmpId, _ClienteId)
    End Function

    ''' <summary>
    ''' Thirteen arguments are forwarded positionally to ConsultaEnvioCorreos; several share a type
    ''' (four Strings after pEmp_Id, two Dates, two Doubles, two Booleans), so a reordering in
    ''' either signature would compile and silently mix up filters.
    ''' </summary>
    Public Function ConsultaEnvioCorreos(pConexion As String, pEmp_Id As Integer, pEstado_Civil As String, pSexo As String, pTipoCliente As String, pProfesion As String, pMes As String, ByVal pFiltroMonto As Boolean, pFechaDesde As Date, pFechaHasta As Date, pMontoDesde As Double, pMontoHasta As Double, pRecibeCorreos As Boolean) As DataSet Implements IWCFCatalogoAux.ConsultaEnvioCorreos
        Dim blCat As New TCatalogo
        Return blCat.ConsultaEnvioCorreos(pConexion, pEmp_Id, pEstado_Civil, pSexo, pTipoCliente, pProfesion, pMes, pFiltroMonto, pFechaDesde, pFechaHasta, pMontoDesde, pMontoHasta, pRecibeCorreos)
    End Function

    ''' <summary>
    ''' Returns the Integer produced by Cliente_Insert_ID instead of a String, so callers get a
    ''' number back.
    ''' </summary>
    Public Function Cliente_Insert_ID(ByVal pConexion As String, ByVal pDatos As TRegCliente) As Integer Implements IWCFCatalogoAux.Cliente_Insert_ID
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Insert_ID(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Looks up by String pIdentificacion_Id and passes pCargar_Art_Puntos through to decide, in
    ''' TCatalogo, what is loaded with the TRegCliente.
    ''' </summary>
    Public Function Cliente_ListFrecuenteKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pIdentificacion_Id As String, ByVal pCargar_Art_Puntos As Boolean) As TRegCliente Implements IWCFCatalogoAux.Cliente_ListFrecuenteKey
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ListFrecuenteKey(pConexion, pEmp_Id, pCadena_Id, pIdentificacion_Id, pCargar_Art_Puntos)
    End Function

    ''' <summary>
    ''' Keyed by pCliente_Id instead of an identification string, with the same pCargar_Art_Puntos
    ''' flag forwarded last.
    ''' </summary>
    Public Function Cliente_ListCliente(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer, ByVal pCargar_Art_Puntos As Boolean) As TRegCliente Implements IWCFCatalogoAux.Cliente_ListCliente
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ListCliente(pConexion, pEmp_Id, pCliente_Id, pCargar_Art_Puntos)
    End Function

    ''' <summary>
    ''' Filter-driven query returning a DataSet from Cliente_ObtenerCFActivosXCliente.
    ''' </summary>
    Public Function Cliente_ObtenerCFActivosXCliente(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_ObtenerCFActivosXCliente
        Dim blCat As New TCatalogo
        Return blCat.Cliente_ObtenerCFActivosXCliente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes a DataSet as input instead of a record; its tables and columns are interpreted by
    ''' Cliente_AsociarCFCliente.
    ''' </summary>
    Public Function Cliente_AsociarCFCliente(ByVal pConexion As String, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.Cliente_AsociarCFCliente
        Dim blCat As New TCatalogo
        Return blCat.Cliente_AsociarCFCliente(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Forwards pEmp_Id, pSuc_Id and a free String pValor, returning a DataSet.
    ''' </summary>
    Public Function Cliente_Lista_x_Id_Nombre(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor As String) As DataSet Implements IWCFCatalogoAux.Cliente_Lista_x_Id_Nombre
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Lista_x_Id_Nombre(pConexion, pEmp_Id, pSuc_Id, pValor)
    End Function

#End Region

#Region "Cliente Frecuente"

    ''' <summary>
    ''' Forwards TRegClienteFrecuente to Cliente_Frecuente_Insert.
    ''' </summary>
    Public Function Cliente_Frecuente_Insert(ByVal pConexion As String, ByVal pDatos As TRegClienteFrecuente) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Insert
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Cliente_Frecuente_Insert.
    ''' </summary>
    Public Function Cliente_Frecuente_Update(ByVal pConexion As String, ByVal pDatos As TRegClienteFrecuente) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Update
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pCF_Id.
    ''' </summary>
    Public Function Cliente_Frecuente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Delete
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Delete(pConexion, pEmp_Id, pCF_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegClienteFrecuente for the same key as the delete.
    ''' </summary>
    Public Function Cliente_Frecuente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer) As TRegClienteFrecuente Implements IWCFCatalogoAux.Cliente_Frecuente_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_ListKey(pConexion, pEmp_Id, pCF_Id)
    End Function

    ''' <summary>
    ''' The list holds TRegClienteAfiliado items, not TRegClienteFrecuente, as returned by
    ''' Cliente_Frecuente_Lista.
    ''' </summary>
    Public Function Cliente_Frecuente_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegClienteAfiliado) Implements IWCFCatalogoAux.Cliente_Frecuente_List
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Keyed by pCliente_Id rather than pCF_Id, yet returns a TRegClienteFrecuente.
    ''' </summary>
    Public Function Cliente_Frecuente_Plan_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As TRegClienteFrecuente Implements IWCFCatalogoAux.Cliente_Frecuente_Plan_List
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Plan_List(pConexion, pEmp_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query from Cliente_Frecuente_ObtenerClientesActivosXCF.
    ''' </summary>
    Public Function Cliente_Frecuente_ObtenerClientesActivosXCF(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Frecuente_ObtenerClientesActivosXCF
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_ObtenerClientesActivosXCF(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input handed to Cliente_Frecuente_AsociarClienteCF, which reads its layout.
    ''' </summary>
    Public Function Cliente_Frecuente_AsociarClienteCF(ByVal pConexion As String, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.Cliente_Frecuente_AsociarClienteCF
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_AsociarClienteCF(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Returns a DataSet from Cliente_Frecuente_Obtener_Sucursales.
    ''' </summary>
    Public Function Cliente_Frecuente_Obtener_Sucursales(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Frecuente_Obtener_Sucursales
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Obtener_Sucursales(pConexion, pParam)
    End Function

    ''' <summary>
    ''' A save operation whose only data input is a ParamFilter; the String result comes from
    ''' Cliente_Frecuente_Salvar_Sucursales.
    ''' </summary>
    Public Function Cliente_Frecuente_Salvar_Sucursales(ByVal pConexion As String, ByVal pParam As ParamFilter) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Salvar_Sucursales
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Salvar_Sucursales(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards pEmp_Id, pCF_Id, an Integer pTipo and a DataSet of articles, in that order.
    ''' </summary>
    Public Function Cliente_Frecuente_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pTipo As Integer, pArticulos As DataSet) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Salvar_Articulos
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Salvar_Articulos(pConexion, pEmp_Id, pCF_Id, pTipo, pArticulos)
    End Function

    ''' <summary>
    ''' Returns a DataSet from Cliente_Frecuente_Consultar_Articulos_x_Asociar.
    ''' </summary>
    Public Function Cliente_Frecuente_Consultar_Articulos_x_Asociar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Frecuente_Consultar_Articulos_x_Asociar
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Consultar_Articulos_x_Asociar(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a DataSet from Cliente_Frecuente_ConsultaArticulosAsociados.
    ''' </summary>
    Public Function Cliente_Frecuente_ConsultaArticulosAsociados(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Frecuente_ConsultaArticulosAsociados
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_ConsultaArticulosAsociados(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Keyed by company, pCF_Id and a String article id; returns a String.
    ''' </summary>
    Public Function Cliente_Frecuente_Articulo_Asociado(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Articulo_Asociado
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Articulo_Asociado(pConexion, pEmp_Id, pCF_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' The contract name is singular but the business method is Cliente_Frecuente_ActualizarTipos.
    ''' </summary>
    Public Function Cliente_Frecuente_ActualizarTipo(ByVal pConexion As String, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.Cliente_Frecuente_ActualizarTipo
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_ActualizarTipos(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The contract spells Aticulo while the business method is Cliente_Frecuente_DeleteArticulo;
    ''' pMonedero_id is passed as the second key and pArticuloId as the third.
    ''' </summary>
    Public Function Cliente_Frecuente_DeleteAticulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pMonedero_id As Integer, ByVal pArticuloId As String) As String Implements IWCFCatalogoAux.Cliente_Frecuente_DeleteAticulo
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_DeleteArticulo(pConexion, pEmp_id, pMonedero_id, pArticuloId)
    End Function

#End Region

#Region "Cliente_TipoObservacion"

    ''' <summary>
    ''' Contract names use Cliente_TipoObservacion_ while every business method in this region is
    ''' ClienteTipoObservacion_ without the underscore.
    ''' </summary>
    Public Function Cliente_TipoObservacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegClienteTipoObservacion) As String Implements IWCFCatalogoAux.Cliente_TipoObservacion_Insert
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Cliente_TipoObservacion_Insert.
    ''' </summary>
    Public Function Cliente_TipoObservacion_Update(ByVal pConexion As String, ByVal pDatos As TRegClienteTipoObservacion) As String Implements IWCFCatalogoAux.Cliente_TipoObservacion_Update
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pCliente_Id.
    ''' </summary>
    Public Function Cliente_TipoObservacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As String Implements IWCFCatalogoAux.Cliente_TipoObservacion_Delete
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_Delete(pConexion, pEmp_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' Three-part key, pEmp_Id, pCliente_id, pTipo_Id, passed in that order.
    ''' </summary>
    Public Function Cliente_TipoObservacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_id As Integer, ByVal pTipo_Id As Integer) As TRegClienteTipoObservacion Implements IWCFCatalogoAux.Cliente_TipoObservacion_ListKey
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_ListKey(pConexion, pEmp_Id, pCliente_id, pTipo_Id)
    End Function

    ''' <summary>
    ''' Maps onto ClienteTipoObservacion_Lista and returns a typed list.
    ''' </summary>
    Public Function Cliente_TipoObservacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegClienteTipoObservacion) Implements IWCFCatalogoAux.Cliente_TipoObservacion_List
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a TTipoRestriccionFacturaObservacion rather than a record or DataSet.
    ''' </summary>
    Public Function Cliente_TipoObservacion_Obtener_Restriccion(ByVal pConexion As String, ByVal pParam As ParamFilter) As TTipoRestriccionFacturaObservacion Implements IWCFCatalogoAux.Cliente_TipoObservacion_Obtener_Restriccion
        Dim blCat As New TCatalogo
        Return blCat.ClienteTipoObservacion_Obtener_Restriccion(pConexion, pParam)
    End Function

#End Region


#Region "TRegClienteFrecuenteCanje"

    ''' <summary>
    ''' Unlike the update, the insert takes pEmp_Id, pCF_Id and a DataSet instead of a single
    ''' TRegClienteFrecuenteCanje.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Insert(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer, pDatos As DataSet) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Canje_Insert
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Canje_Insert(pConexion, pEmp_Id, pCF_Id, pDatos)
    End Function

    ''' <summary>
    ''' Takes one TRegClienteFrecuenteCanje record, unlike the DataSet-based insert.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Update(ByVal pConexion As String, ByVal pDatos As TRegClienteFrecuenteCanje) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Canje_Update
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Canje_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Three-part key ending in a String pArticulo_Canje_Id.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer, ByVal pArticulo_Canje_Id As String) As String Implements IWCFCatalogoAux.Cliente_Frecuente_Canje_Delete
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Canje_Delete(pConexion, pEmp_Id, pCF_Id, pArticulo_Canje_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegClienteFrecuenteCanje for the same key as the delete.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCF_Id As Integer, ByVal pArticulo_Canje_Id As String) As TRegClienteFrecuenteCanje Implements IWCFCatalogoAux.Cliente_Frecuente_Canje_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Canje_ListKey(pConexion, pEmp_Id, pCF_Id, pArticulo_Canje_Id)
    End Function

    ''' <summary>
    ''' Returns a DataSet from Cliente_Frecuente_Canje_List.
    ''' </summary>
    Public Function Cliente_Frecuente_Canje_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Cliente_Frecuente_Canje_List
        Dim blCat As New TCatalogo
        Return blCat.Cliente_Frecuente_Canje_List(pConexion, pParam)
    End Function
#End Region

#Region "TRegMarca"

    ''' <summary>
    ''' Forwards TRegMarca to Marca_Insert.
    ''' </summary>
    Public Function Marca_Insert(ByVal pConexion As String, ByVal pDatos As TRegMarca) As String Implements IWCFCatalogoAux.Marca_Insert
        Dim blCat As New TCatalogo
        Return blCat.Marca_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Marca_Insert.
    ''' </summary>
    Public Function Marca_Update(ByVal pConexion As String, ByVal pDatos As TRegMarca) As String Implements IWCFCatalogoAux.Marca_Update
        Dim blCat As New TCatalogo
        Return blCat.Marca_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pMarca_Id.
    ''' </summary>
    Public Function Marca_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As String Implements IWCFCatalogoAux.Marca_Delete
        Dim blCat As New TCatalogo
        Return blCat.Marca_Delete(pConexion, pEmp_Id, pMarca_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegMarca for that key.
    ''' </summary>
    Public Function Marca_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As TRegMarca Implements IWCFCatalogoAux.Marca_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Marca_ListKey(pConexion, pEmp_Id, pMarca_Id)
    End Function

    ''' <summary>
    ''' Maps onto Marca_Lista and returns List(Of TRegMarca).
    ''' </summary>
    Public Function Marca_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegMarca) Implements IWCFCatalogoAux.Marca_List
        Dim blCat As New TCatalogo
        Return blCat.Marca_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegNauca"

    ''' <summary>
    ''' Forwards TRegNauca to Nauca_Insert.
    ''' </summary>
    Public Function Nauca_Insert(ByVal pConexion As String, ByVal pDatos As TRegNauca) As String Implements IWCFCatalogoAux.Nauca_Insert
        Dim blCat As New TCatalogo
        Return blCat.Nauca_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Nauca_Insert.
    ''' </summary>
    Public Function Nauca_Update(ByVal pConexion As String, ByVal pDatos As TRegNauca) As String Implements IWCFCatalogoAux.Nauca_Update
        Dim blCat As New TCatalogo
        Return blCat.Nauca_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The second key part, pNauca_Id, is a String, not an Integer.
    ''' </summary>
    Public Function Nauca_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNauca_Id As String) As String Implements IWCFCatalogoAux.Nauca_Delete
        Dim blCat As New TCatalogo
        Return blCat.Nauca_Delete(pConexion, pEmp_Id, pNauca_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegNauca for the company and String key.
    ''' </summary>
    Public Function Nauca_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNauca_Id As String) As TRegNauca Implements IWCFCatalogoAux.Nauca_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Nauca_ListKey(pConexion, pEmp_Id, pNauca_Id)
    End Function

    ''' <summary>
    ''' Same key as Nauca_ListKey but maps onto Nauca_ListKeyCalculo and returns a DataSet.
    ''' </summary>
    Public Function Nauca_ListCalculo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNauca_Id As String) As DataSet Implements IWCFCatalogoAux.Nauca_ListCalculo
        Dim blCat As New TCatalogo
        Return blCat.Nauca_ListKeyCalculo(pConexion, pEmp_Id, pNauca_Id)
    End Function

    ''' <summary>
    ''' Maps onto Nauca_ListKeyCalculoNombre; the String parameter is named pNauca here and is
    ''' forwarded in the same position as pNauca_Id.
    ''' </summary>
    Public Function Nauca_ListCalculoNombre(pConexion As String, pEmp_Id As Integer, pNauca As String) As DataSet Implements IWCFCatalogoAux.Nauca_ListCalculoNombre
        Dim blCat As New TCatalogo
        Return blCat.Nauca_ListKeyCalculoNombre(pConexion, pEmp_Id, pNauca)
    End Function

    ''' <summary>
    ''' Maps onto Nauca_Lista and returns a typed list.
    ''' </summary>
    Public Function Nauca_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNauca) Implements IWCFCatalogoAux.Nauca_List
        Dim blCat As New TCatalogo
        Return blCat.Nauca_Lista(pConexion, pParam)
    End Function
#End Region

#Region "TRegCampoCustom"

    ''' <summary>
    ''' Forwards TRegCampoCustom to Custom_Insert.
    ''' </summary>
    Public Function Custom_Insert(pConexion As String, pDatos As TRegCampoCustom) As String Implements IWCFCatalogoAux.Custom_Insert
        Dim blCat As New TCatalogo
        Return blCat.Custom_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Custom_Insert.
    ''' </summary>
    Public Function Custom_Update(pConexion As String, pDatos As TRegCampoCustom) As String Implements IWCFCatalogoAux.Custom_Update
        Dim blCat As New TCatalogo
        Return blCat.Custom_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Three Integer key parts in the order pEmpId, pTabla, pCampo.
    ''' </summary>
    Public Function Custom_Delete(pConexion As String, pEmpId As Integer, pTabla As Integer, pCampo As Integer) As String Implements IWCFCatalogoAux.Custom_Delete
        Dim blCat As New TCatalogo
        Return blCat.Custom_Delete(pConexion, pEmpId, pTabla, pCampo)
    End Function

    ''' <summary>
    ''' The key is carried by a TRegCampoCustom argument, and the result is another TRegCampoCustom
    ''' from Custom_ListKey.
    ''' </summary>
    Public Function Custom_ListKey(ByVal pConexion As String, ByVal pReg As TRegCampoCustom) As TRegCampoCustom Implements IWCFCatalogoAux.Custom_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Custom_ListKey(pConexion, pReg)
    End Function

    ''' <summary>
    ''' Maps onto Custom_ListaItems and returns a typed list.
    ''' </summary>
    Public Function Custom_ListItems(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCampoCustom) Implements IWCFCatalogoAux.Custom_ListItems
        Dim blCat As New TCatalogo
        Return blCat.Custom_ListaItems(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards a DataSet followed by pModulo_Id, pRolId and pUsuarioId; three Integers in a row,
    ''' so their order must match the business method.
    ''' </summary>
    Public Function Custom_ActualizarCamposCustom(pConexion As String, pDatos As DataSet, pModulo_Id As Integer, pRolId As Integer, pUsuarioId As Integer) As String Implements IWCFCatalogoAux.Custom_ActualizarCamposCustom
        Dim blCat As New TCatalogo
        Return blCat.Custom_ActualizarCamposCustom(pConexion, pDatos, pModulo_Id, pRolId, pUsuarioId)
    End Function

    ''' <summary>
    ''' Takes a TRegCampoCustom plus pModulo_Id and returns the String from
    ''' Custom_LimpiarCampoCustom.
    ''' </summary>
    Public Function Custom_LimpiarCampoCustom(pConexion As String, pReg As TRegCampoCustom, pModulo_Id As Integer) As String Implements IWCFCatalogoAux.Custom_LimpiarCampoCustom
        Dim blCat As New TCatalogo
        Return blCat.Custom_LimpiarCampoCustom(pConexion, pReg, pModulo_Id)
    End Function

#End Region

#Region "TRegCampoCustomPredefinido"

    ''' <summary>
    ''' Forwards TRegCampoCustomPredefinido to Custom_Predefinido_Insert.
    ''' </summary>
    Public Function Custom_Predefinido_Insert(ByVal pConexion As String, ByVal pDatos As TRegCampoCustomPredefinido) As String Implements IWCFCatalogoAux.Custom_Predefinido_Insert
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Custom_Predefinido_Insert.
    ''' </summary>
    Public Function Custom_Predefinido_Update(ByVal pConexion As String, ByVal pDatos As TRegCampoCustomPredefinido) As String Implements IWCFCatalogoAux.Custom_Predefinido_Update
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Four-part Integer key: pEmp_Id, pTabla_Id, pCampo_Id, pPredefinido_Id.
    ''' </summary>
    Public Function Custom_Predefinido_Delete(pConexion As String, pEmp_Id As Integer, pTabla_Id As Integer, pCampo_Id As Integer, pPredefinido_Id As Integer) As String Implements IWCFCatalogoAux.Custom_Predefinido_Delete
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_Delete(pConexion, pEmp_Id, pTabla_Id, pCampo_Id, pPredefinido_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegCampoCustomPredefinido for the same four-part key.
    ''' </summary>
    Public Function Custom_Predefinido_ListKey(pConexion As String, pEmp_Id As Integer, pTabla_Id As Integer, pCampo_Id As Integer, pPredefinido_Id As Integer) As TRegCampoCustomPredefinido Implements IWCFCatalogoAux.Custom_Predefinido_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_ListKey(pConexion, pEmp_Id, pTabla_Id, pCampo_Id, pPredefinido_Id)
    End Function

    ''' <summary>
    ''' Filter-driven query returning a DataSet.
    ''' </summary>
    Public Function Custom_Predefinido_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Custom_Predefinido_List
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Maps onto Custom_Predefinido_Lista_Por_Tabla, keyed by company and table only.
    ''' </summary>
    Public Function Custom_Predefinido_List_Por_Tabla(pConexion As String, pEmp_Id As Integer, pTabla_Id As Integer) As DataSet Implements IWCFCatalogoAux.Custom_Predefinido_List_Por_Tabla
        Dim blCat As New TCatalogo
        Return blCat.Custom_Predefinido_Lista_Por_Tabla(pConexion, pEmp_Id, pTabla_Id)
    End Function

#End Region

#Region "TRegImpuesto"

    ''' <summary>
    ''' Forwards TRegImpuesto to Impuesto_Insert.
    ''' </summary>
    Public Function Impuesto_Insert(ByVal pConexion As String, ByVal pDatos As TRegImpuesto) As String Implements IWCFCatalogoAux.Impuesto_Insert
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Impuesto_Insert.
    ''' </summary>
    Public Function Impuesto_Update(ByVal pConexion As String, ByVal pDatos As TRegImpuesto) As String Implements IWCFCatalogoAux.Impuesto_Update
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pImpuesto_Id.
    ''' </summary>
    Public Function Impuesto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer) As String Implements IWCFCatalogoAux.Impuesto_Delete
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Delete(pConexion, pEmp_Id, pImpuesto_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegImpuesto for that key.
    ''' </summary>
    Public Function Impuesto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer) As TRegImpuesto Implements IWCFCatalogoAux.Impuesto_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ListKey(pConexion, pEmp_Id, pImpuesto_Id)
    End Function

    ''' <summary>
    ''' Maps onto Impuesto_Lista and returns List(Of TRegImpuesto).
    ''' </summary>
    Public Function Impuesto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegImpuesto) Implements IWCFCatalogoAux.Impuesto_List
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a typed list via Impuesto_Lista_SoloVenta; not to be confused with
    ''' Impuesto_ListaSoloVenta further down, which calls a different method and returns a DataSet.
    ''' </summary>
    Public Function Impuesto_List_SoloVenta(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegImpuesto) Implements IWCFCatalogoAux.Impuesto_List_SoloVenta
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Lista_SoloVenta(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns List(Of TRegImpuesto) filtered through pParam.
    ''' </summary>
    Public Function Impuesto_ObtenerListaXCliente(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegImpuesto) Implements IWCFCatalogoAux.Impuesto_ObtenerListaXCliente
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerListaXCliente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Same filter input as the client variant but returns a DataSet.
    ''' </summary>
    Public Function Impuesto_ObtenerListaXTipoCliente(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerListaXTipoCliente
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerListaXTipoCliente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to Impuesto_GuardarListaXCliente, which reads its layout.
    ''' </summary>
    Public Function Impuesto_GuardarListaXCliente(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.Impuesto_GuardarListaXCliente
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_GuardarListaXCliente(pConexion, pData)
    End Function

    ''' <summary>
    ''' DataSet input passed to Impuesto_GuardarListaXTipoCliente.
    ''' </summary>
    Public Function Impuesto_GuardarListaXTipoCliente(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.Impuesto_GuardarListaXTipoCliente
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_GuardarListaXTipoCliente(pConexion, pData)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query for articles.
    ''' </summary>
    Public Function Impuesto_ObtenerListaXArticulo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerListaXArticulo
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerListaXArticulo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query for services.
    ''' </summary>
    Public Function Impuesto_ObtenerListaXServicio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerListaXServicio
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerListaXServicio(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query for expenses.
    ''' </summary>
    Public Function Impuesto_ObtenerListaXGasto(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerListaXGasto
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerListaXGasto(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Keyed by pEmpId, pSuc_Id and a String pArticuloId; returns a Double from
    ''' Impuesto_ObtenerPorcentajeXArticulo.
    ''' </summary>
    Public Function Impuesto_ObtenerPorcentajeXArticulo(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As Double Implements IWCFCatalogoAux.Impuesto_ObtenerPorcentajeXArticulo
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerPorcentajeXArticulo(pConexion, pEmpId, pSuc_Id, pArticuloId)
    End Function

    ''' <summary>
    ''' Same key as the percentage lookup, but returns a DataSet of taxes.
    ''' </summary>
    Public Function Impuesto_ObtenerImpuestosXArticulo(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerImpuestosXArticulo
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerImpuestosXArticulo(pConexion, pEmpId, pSuc_Id, pArticuloId)
    End Function


    ''' <summary>
    ''' DataSet input passed to Impuesto_GuardarListaXArticulo.
    ''' </summary>
    Public Function Impuesto_GuardarListaXArticulo(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.Impuesto_GuardarListaXArticulo
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_GuardarListaXArticulo(pConexion, pData)
    End Function

    ''' <summary>
    ''' Takes only the company id and returns the Double from Impuesto_Obtener_Porcentaje_General.
    ''' </summary>
    Public Function Impuesto_Obtener_Porcentaje_General(pConexion As String, pEmp_Id As Integer) As Double Implements IWCFCatalogoAux.Impuesto_Obtener_Porcentaje_General
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_Obtener_Porcentaje_General(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' Same key as Impuesto_ObtenerImpuestosXArticulo but calls the purchase-side business method.
    ''' </summary>
    Public Function Impuesto_ObtenerImpuestoArticuloCompra(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloId As String) As DataSet Implements IWCFCatalogoAux.Impuesto_ObtenerImpuestoArticuloCompra
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ObtenerImpuestoArticuloCompra(pConexion, pEmpId, pSuc_Id, pArticuloId)
    End Function

    ''' <summary>
    ''' Takes a whole TRegImpuesto and returns the String from Impuesto_VerificaExiste.
    ''' </summary>
    Public Function Impuesto_VerificaExiste(ByVal pConexion As String, ByVal pDatos As TRegImpuesto) As String Implements IWCFCatalogoAux.Impuesto_VerificaExiste
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_VerificaExiste(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' DataSet counterpart of Impuesto_List_SoloVenta, served by Impuesto_ListaSoloVenta.
    ''' </summary>
    Public Function Impuesto_ListaSoloVenta(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impuesto_ListaSoloVenta
        Dim blCat As New TCatalogo
        Return blCat.Impuesto_ListaSoloVenta(pConexion, pParam)
    End Function

#End Region

#Region "TRegImpresor_PickinList"

    ''' <summary>
    ''' Forwards TRegImpresor_PickinList to Impresor_PickinList_Insert.
    ''' </summary>
    Public Function Impresor_PickinList_Insert(ByVal pConexion As String, ByVal pDatos As TRegImpresor_PickinList) As String Implements IWCFCatalogoAux.Impresor_PickinList_Insert
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Impresor_PickinList_Insert.
    ''' </summary>
    Public Function Impresor_PickinList_Update(ByVal pConexion As String, ByVal pDatos As TRegImpresor_PickinList) As String Implements IWCFCatalogoAux.Impresor_PickinList_Update
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Three-part key, pEmp_Id, pSuc_Id, pImpresor_Id.
    ''' </summary>
    Public Function Impresor_PickinList_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pImpresor_Id As Integer) As String Implements IWCFCatalogoAux.Impresor_PickinList_Delete
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_Delete(pConexion, pEmp_Id, pSuc_Id, pImpresor_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegImpresor_PickinList for that key.
    ''' </summary>
    Public Function Impresor_PickinList_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pImpresor_Id As Integer) As TRegImpresor_PickinList Implements IWCFCatalogoAux.Impresor_PickinList_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_ListKey(pConexion, pEmp_Id, pSuc_Id, pImpresor_Id)
    End Function

    ''' <summary>
    ''' Maps onto Impresor_PickinList_Lista and returns a typed list.
    ''' </summary>
    Public Function Impresor_PickinList_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegImpresor_PickinList) Implements IWCFCatalogoAux.Impresor_PickinList_List
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The only operation here without a connection-string argument; pParam is all that reaches
    ''' TCatalogo.
    ''' </summary>
    Public Function Impresor_PickinList_List_Sin_Ingresar(ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Impresor_PickinList_List_Sin_Ingresar
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_List_Sin_Ingresar(pParam)
    End Function

    ''' <summary>
    ''' The data is a String pDatos, not a record or DataSet, forwarded after company and pSuc_Id.
    ''' </summary>
    Public Function Impresor_PickinList_Salvar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDatos As String) As String Implements IWCFCatalogoAux.Impresor_PickinList_Salvar
        Dim blCat As New TCatalogo
        Return blCat.Impresor_PickinList_Salvar(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

#End Region

#Region "TRegArticuloXSucursal"

    ''' <summary>
    ''' Forwards TRegArticuloXSucursal to AXS_Insert.
    ''' </summary>
    Public Function AXS_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal) As String Implements IWCFCatalogoAux.AXS_Insert
        Dim blCat As New TCatalogo
        Return blCat.AXS_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of AXS_Insert.
    ''' </summary>
    Public Function AXS_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloXSucursal) As String Implements IWCFCatalogoAux.AXS_Update
        Dim blCat As New TCatalogo
        Return blCat.AXS_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key order is pEmp_Id, String pArticulo_Id, then pSuc_Id.
    ''' </summary>
    Public Function AXS_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As String Implements IWCFCatalogoAux.AXS_Delete
        Dim blCat As New TCatalogo
        Return blCat.AXS_Delete(pConexion, pEmp_Id, pArticulo_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloXSucursal for the same key order as AXS_Delete.
    ''' </summary>
    Public Function AXS_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As TRegArticuloXSucursal Implements IWCFCatalogoAux.AXS_ListKey
        Dim blCat As New TCatalogo
        Return blCat.AXS_ListKey(pConexion, pEmp_Id, pArticulo_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Maps onto AXS_Lista and returns a typed list.
    ''' </summary>
    Public Function AXS_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXSucursal) Implements IWCFCatalogoAux.AXS_List
        Dim blCat As New TCatalogo
        Return blCat.AXS_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function AXS_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXS_Obtener_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.AXS_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes the same record type as AXS_Update but calls AXS_UpdatePrecios.
    ''' </summary>
    Public Function AXS_UpdatePrecios(pConexion As String, pDatos As TRegArticuloXSucursal) As String Implements IWCFCatalogoAux.AXS_UpdatePrecios
        Dim blCat As New TCatalogo
        Return blCat.AXS_UpdatePrecios(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes a String pXml and pUsuario_Id and returns the String from
    ''' AXS_ActualizarMargenesPrecios.
    ''' </summary>
    Public Function AXS_ActualizarMargenesPrecios(pConexion As String, pXml As String, pUsuario_Id As Integer) As String Implements IWCFCatalogoAux.AXS_ActualizarMargenesPrecios
        Dim blCat As New TCatalogo
        Return blCat.AXS_ActualizarMargenesPrecios(pConexion, pXml, pUsuario_Id)
    End Function


    ''' <summary>
    ''' The articles arrive as one String pArticulos, forwarded after pEmpId and pSuc_Id.
    ''' </summary>
    Public Function AxS_Datos_Articulos(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pArticulos As String) As DataSet Implements IWCFCatalogoAux.AxS_Datos_Articulos
        Dim blCat As New TCatalogo
        Return blCat.AxS_Datos_Articulos(pConexion, pEmpId, pSuc_Id, pArticulos)
    End Function

    ''' <summary>
    ''' Same argument shape as AxS_Datos_Articulos.
    ''' </summary>
    Public Function AXS_Verifica_Articulos_Ajuste_Costos(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pArticulos As String) As DataSet Implements IWCFCatalogoAux.AXS_Verifica_Articulos_Ajuste_Costos
        Dim blCat As New TCatalogo
        Return blCat.AXS_Verifica_Articulos_Ajuste_Costos(pConexion, pEmpId, pSuc_Id, pArticulos)
    End Function


    ''' <summary>
    ''' Uses the AXS_ListKey key order: company, article, then branch.
    ''' </summary>
    Public Function AXS_ListKey_Precios(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pSuc_Id As Integer) As TRegArticuloXSucursal Implements IWCFCatalogoAux.AXS_ListKey_Precios
        Dim blCat As New TCatalogo
        Return blCat.AXS_ListKey_Precios(pConexion, pEmp_Id, pArticulo_Id, pSuc_Id)
    End Function


    ''' <summary>
    ''' Forwards pEmp_Id, a String pSucursales, a DataSet of articles, a Double pFactor and a
    ''' ParamFilter, in that order.
    ''' </summary>
    Public Function AXS_Actualizar_Limite_Descuento_Masivo(pConexion As String, pEmp_Id As Integer, pSucursales As String, pArticulos As DataSet, pFactor As Double, pParam As ParamFilter) As String Implements IWCFCatalogoAux.AXS_Actualizar_Limite_Descuento_Masivo
        Dim blCat As New TCatalogo
        Return blCat.AXS_Actualizar_Limite_Descuento_Masivo(pConexion, pEmp_Id, pSucursales, pArticulos, pFactor, pParam)
    End Function


    ''' <summary>
    ''' Keyed by company and article only, returning a DataSet.
    ''' </summary>
    Public Function AXS_Lista_Precios_Costo_x_Sucursal(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogoAux.AXS_Lista_Precios_Costo_x_Sucursal
        Dim blCat As New TCatalogo
        Return blCat.AXS_Lista_Precios_Costo_x_Sucursal(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Same company and article key, returning a DataSet from AXS_Detalle_Articulo_Hablador.
    ''' </summary>
    Public Function AXS_Detalle_Articulo_Hablador(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCatalogoAux.AXS_Detalle_Articulo_Hablador
        Dim blCat As New TCatalogo
        Return blCat.AXS_Detalle_Articulo_Hablador(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Key order here is company, branch, article, unlike AXS_ListKey, which puts the article
    ''' before the branch.
    ''' </summary>
    Public Function AXS_ListDetalle_Articulo(pConexion As String, pEmpresa_Id As Integer, pSucusal_Id As Integer, pArticulo_Id As String) As TRegArticuloXSucursal Implements IWCFCatalogoAux.AXS_ListDetalle_Articulo
        Dim blCat As New TCatalogo
        Return blCat.AXS_ListDetalle_Articulo(pConexion, pEmpresa_Id, pSucusal_Id, pArticulo_Id)
    End Function


    ''' <summary>
    ''' Takes a DataSet of articles and returns a DataSet from Verifica_Articulos_Ajuste_Costos.
    ''' </summary>
    Public Function Verifica_Articulos_Ajuste_Costos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDsArticulos_Ajuste_Costo As DataSet) As DataSet Implements IWCFCatalogoAux.Verifica_Articulos_Ajuste_Costos
        Dim blCat As New TCatalogo
        Return blCat.Verifica_Articulos_Ajuste_Costos(pConexion, pEmp_Id, pSuc_Id, pDsArticulos_Ajuste_Costo)
    End Function

    ''' <summary>
    ''' Key order is pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id, with the article last, unlike
    ''' AXS_ListKey.
    ''' </summary>
    Public Function AXS_ListKey_Precios_Etiquetas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String) As TRegArticuloXSucursal Implements IWCFCatalogoAux.AXS_ListKey_Precios_Etiquetas
        Dim blCat As New TCatalogo
        Return blCat.AXS_ListKey_Precios_Etiquetas(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Maps onto Buscar_Lote_Fecha_Vencimiento and returns a Date for the article and String pLote.
    ''' </summary>
    Public Function Datamatrix_Buscar_Lote_Fecha_Vencimiento(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pLote As String) As Date Implements IWCFCatalogoAux.Datamatrix_Buscar_Lote_Fecha_Vencimiento
        Dim blCat As New TCatalogo
        Return blCat.Buscar_Lote_Fecha_Vencimiento(pConexion, pEmp_Id, pArticulo_Id, pLote)
    End Function

#End Region

#Region "TRegArticuloXBodega"

    ''' <summary>
    ''' Forwards TRegArticuloXBodega to AXB_Insert.
    ''' </summary>
    Public Function AXB_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloXBodega) As String Implements IWCFCatalogoAux.AXB_Insert
        Dim blCat As New TCatalogo
        Return blCat.AXB_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of AXB_Insert.
    ''' </summary>
    Public Function AXB_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloXBodega) As String Implements IWCFCatalogoAux.AXB_Update
        Dim blCat As New TCatalogo
        Return blCat.AXB_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Four-part key: pEmp_Id, pSuc_Id, pBodega_Id, then String pArticulo_Id.
    ''' </summary>
    Public Function AXB_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String) As String Implements IWCFCatalogoAux.AXB_Delete
        Dim blCat As New TCatalogo
        Return blCat.AXB_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloXBodega for the same four-part key.
    ''' </summary>
    Public Function AXB_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String) As TRegArticuloXBodega Implements IWCFCatalogoAux.AXB_ListKey
        Dim blCat As New TCatalogo
        Return blCat.AXB_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Maps onto AXB_Lista and returns a typed list.
    ''' </summary>
    Public Function AXB_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXBodega) Implements IWCFCatalogoAux.AXB_List
        Dim blCat As New TCatalogo
        Return blCat.AXB_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function AXB_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXB_Obtener_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.AXB_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to AXB_Salvar_LocalizacionXArt.
    ''' </summary>
    Public Function AXB_Salvar_LocalizacionXArt(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.AXB_Salvar_LocalizacionXArt
        Dim blCat As New TCatalogo
        Return blCat.AXB_Salvar_LocalizacionXArt(pConexion, pData)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function AXB_ObtenerPosicionesArticulo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXB_ObtenerPosicionesArticulo
        Dim blCat As New TCatalogo
        Return blCat.AXB_ObtenerPosicionesArticulo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to AXB_UpdatePosiciones.
    ''' </summary>
    Public Function AXB_UpdatePosiciones(ByVal pConexion As String, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.AXB_UpdatePosiciones
        Dim blCat As New TCatalogo
        Return blCat.AXB_UpdatePosiciones(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Calls the one-filter overload of AXB_ObtenerPosicionesConjArticulos and returns a
    ''' TRegDataSet.
    ''' </summary>
    Public Function AXB_ObtenerPosicionesConjArticulos(pConexion As String, pParam As ParamFilter) As TRegDataSet Implements IWCFCatalogoAux.AXB_ObtenerPosicionesConjArticulos
        Dim blCat As New TCatalogo
        Return blCat.AXB_ObtenerPosicionesConjArticulos(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Calls the two-filter overload of the same business method, passing pParamS1 then pParamS2.
    ''' </summary>
    Public Function AXB_ObtenerPosConjArt_DistSuc(pConexion As String, pParamS1 As ParamFilter, pParamS2 As ParamFilter) As TRegDataSet Implements IWCFCatalogoAux.AXB_ObtenerPosConjArt_DistSuc
        Dim blCat As New TCatalogo
        Return blCat.AXB_ObtenerPosicionesConjArticulos(pConexion, pParamS1, pParamS2)
    End Function

    ''' <summary>
    ''' The contract name uses AxB while the business method is AXB_ExisteArticulo; the result is a
    ''' Boolean.
    ''' </summary>
    Public Function AxB_ExisteArticulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String) As Boolean Implements IWCFCatalogoAux.AxB_ExisteArticulo
        Dim blCat As New TCatalogo
        Return blCat.AXB_ExisteArticulo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Forwards the origin key, the String pArticulos, then destination branch and warehouse ids.
    ''' </summary>
    Public Function AxB_Datos_Articulos(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulos As String, pSuc_Id_Destino As Integer, pBodega_Id_Destino As Integer) As DataSet Implements IWCFCatalogoAux.AxB_Datos_Articulos
        Dim blCat As New TCatalogo
        Return blCat.AxB_Datos_Articulos(pConexion, pEmpId, pSuc_Id, pBodega_Id, pArticulos, pSuc_Id_Destino, pBodega_Id_Destino)
    End Function

#End Region

#Region "TRegArticuloXProveedor"

    ''' <summary>
    ''' Forwards TRegArticuloXProveedor to AXP_Insert.
    ''' </summary>
    Public Function AXP_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloXProveedor) As String Implements IWCFCatalogoAux.AXP_Insert
        Dim blCat As New TCatalogo
        Return blCat.AXP_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Unlike other updates in this class, it carries a DataSet of discounts alongside the record.
    ''' </summary>
    Public Function AXP_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloXProveedor, ByVal pDsDescuentos As DataSet) As String Implements IWCFCatalogoAux.AXP_Update
        Dim blCat As New TCatalogo
        Return blCat.AXP_Update(pConexion, pDatos, pDsDescuentos)
    End Function

    ''' <summary>
    ''' Same inputs as AXP_Update plus pModificar_Agencias, forwarded last.
    ''' </summary>
    Public Function AXP_Modificar_Completo(pConexion As String, pDatos As TRegArticuloXProveedor, pDsDescuentos As DataSet, pModificar_Agencias As Boolean) As String Implements IWCFCatalogoAux.AXP_Modificar_Completo
        Dim blCat As New TCatalogo
        Return blCat.AXP_Modificar_Completo(pConexion, pDatos, pDsDescuentos, pModificar_Agencias)
    End Function

    ''' <summary>
    ''' Key order is pEmp_Id, String pArticulo_Id, Integer pProv_Id.
    ''' </summary>
    Public Function AXP_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Integer) As String Implements IWCFCatalogoAux.AXP_Delete
        Dim blCat As New TCatalogo
        Return blCat.AXP_Delete(pConexion, pEmp_Id, pArticulo_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloXProveedor for that key.
    ''' </summary>
    Public Function AXP_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Integer) As TRegArticuloXProveedor Implements IWCFCatalogoAux.AXP_ListKey
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListKey(pConexion, pEmp_Id, pArticulo_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query from AXP_ListAXP.
    ''' </summary>
    Public Function AXP_ListAXP(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXP_ListAXP
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListAXP(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query from AXP_ListPXA.
    ''' </summary>
    Public Function AXP_ListPXA(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXP_ListPXA
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListPXA(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The contract name is AXP_ListArtPXAXS but the business method is AXP_ListArtXPXAXS.
    ''' </summary>
    Public Function AXP_ListArtPXAXS(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXP_ListArtPXAXS
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListArtXPXAXS(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Maps onto AXP_Lista and returns a typed list.
    ''' </summary>
    Public Function AXP_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloXProveedor) Implements IWCFCatalogoAux.AXP_List
        Dim blCat As New TCatalogo
        Return blCat.AXP_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards the article key, a DataSet, pEsAXP and pAsociar_Agencias, in that order.
    ''' </summary>
    Public Function AXP_Asociar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pData As DataSet, ByVal pEsAXP As Boolean, pAsociar_Agencias As Boolean) As String Implements IWCFCatalogoAux.AXP_Asociar
        Dim blCat As New TCatalogo
        Return blCat.AXP_Asociar(pConexion, pEmp_Id, pArticulo_Id, pData, pEsAXP, pAsociar_Agencias)
    End Function

    ''' <summary>
    ''' Here pProv_Id is a Long, while AXP_Delete takes it as an Integer.
    ''' </summary>
    Public Function AXP_Eliminar_Articulo_Proveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Long) As String Implements IWCFCatalogoAux.AXP_Eliminar_Articulo_Proveedor
        Dim blCat As New TCatalogo
        Return blCat.AXP_Eliminar_Articulo_Proveedor(pConexion, pEmp_Id, pArticulo_Id, pProv_Id)
    End Function

    ''' <summary>
    ''' DataSet input passed to AXP_ActualizarParteFactor.
    ''' </summary>
    Public Function AXP_ActualizarParteFactor(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.AXP_ActualizarParteFactor
        Dim blCat As New TCatalogo
        Return blCat.AXP_ActualizarParteFactor(pConexion, pData)
    End Function

    ''' <summary>
    ''' The contract name and the TCatalogo method name differ; the arguments pass in the same
    ''' order: pEmp_Id, pArticulo_Id, pCliente_Id, pSucBase_Id, pSucCliente_Id.
    ''' </summary>
    Public Function AXP_Obtener_Precio_Pritarix(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_Id As Integer, ByVal pSucBase_Id As Integer, ByVal pSucCliente_Id As Integer) As DataSet Implements IWCFCatalogoAux.AXP_Obtener_Precio_Pritarix
        Dim blCat As New TCatalogo
        Return blCat.AXP_Obtener_Precio_Construred(pConexion, pEmp_Id, pArticulo_Id, pCliente_Id, pSucBase_Id, pSucCliente_Id)
    End Function

    ''' <summary>
    ''' Returns a DataSet rather than a String, with pActualizar forwarded before the articles
    ''' DataSet.
    ''' </summary>
    Public Function AXP_Asociar_Articulos_Masivamente(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pActualizar As Boolean, pArticulos As DataSet) As DataSet Implements IWCFCatalogoAux.AXP_Asociar_Articulos_Masivamente
        Dim blCat As New TCatalogo
        Return blCat.AXP_Asociar_Articulos_Masivamente(pConexion, pEmp_Id, pProv_Id, pActualizar, pArticulos)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function AXP_ListAXPXSXB(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXP_ListAXPXSXB
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListAXPXSXB(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function AXP_ListARXSUCXBOD(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.AXP_ListARXSUCXBOD
        Dim blCat As New TCatalogo
        Return blCat.AXP_ListARXSUCXBOD(pConexion, pParam)
    End Function

#End Region

#Region "TRegArticuloSugerido"

    ''' <summary>
    ''' The insert takes a ParamFilter in addition to the record, both forwarded.
    ''' </summary>
    Public Function Articulo_Sugerido_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloSugerido, ByVal pParam As ParamFilter) As String Implements IWCFCatalogoAux.Articulo_Sugerido_Insert
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_Insert(pConexion, pDatos, pParam)
    End Function

    ''' <summary>
    ''' Update counterpart, taking only the record.
    ''' </summary>
    Public Function Articulo_Sugerido_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloSugerido) As String Implements IWCFCatalogoAux.Articulo_Sugerido_Update
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key is company plus two Strings, pArticulo_Id then pSustituto_Id.
    ''' </summary>
    Public Function Articulo_Sugerido_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSustituto_Id As String) As String Implements IWCFCatalogoAux.Articulo_Sugerido_Delete
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_Delete(pConexion, pEmp_Id, pArticulo_Id, pSustituto_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloSugerido for that key.
    ''' </summary>
    Public Function Articulo_Sugerido_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSustituto_Id As String) As TRegArticuloSugerido Implements IWCFCatalogoAux.Articulo_Sugerido_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_ListKey(pConexion, pEmp_Id, pArticulo_Id, pSustituto_Id)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Articulo_Sugerido_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Articulo_Sugerido_List
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Maps onto Sugerido_ObtenerSugerencia, without the Articulo_ prefix.
    ''' </summary>
    Public Function Articulo_Sugerido_ObtenerSugerencia(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Articulo_Sugerido_ObtenerSugerencia
        Dim blCat As New TCatalogo
        Return blCat.Sugerido_ObtenerSugerencia(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Maps onto Sugerido_ObtenerSugerenciaDetalle.
    ''' </summary>
    Public Function Articulo_Sugerido_ObtenerSugerenciaDetalle(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Articulo_Sugerido_ObtenerSugerenciaDetalle
        Dim blCat As New TCatalogo
        Return blCat.Sugerido_ObtenerSugerenciaDetalle(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards the filter and DataSet to Sugerido_AgregarSugerencia.
    ''' </summary>
    Public Function Articulo_Sugerido_AgregarSugerencia(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.Articulo_Sugerido_AgregarSugerencia
        Dim blCat As New TCatalogo
        Return blCat.Sugerido_AgregarSugerencia(pConexion, pParam, pDatos)
    End Function

    ''' <summary>
    ''' Forwards a String pMensaje after the company and article.
    ''' </summary>
    Public Function Articulo_Sugerido_Actualizar_Sugerencia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pMensaje As String) As String Implements IWCFCatalogoAux.Articulo_Sugerido_Actualizar_Sugerencia
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sugerido_Actualizar_Sugerencia(pConexion, pEmp_Id, pArticulo_Id, pMensaje)
    End Function

#End Region

#Region "TRegArticuloSustituto"

    ''' <summary>
    ''' The insert takes the header record and a TRegArticuloSustitutoDetalle together.
    ''' </summary>
    Public Function Articulo_Sustituto_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloSustituto, pDetalle As TRegArticuloSustitutoDetalle) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Insert
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Insert(pConexion, pDatos, pDetalle)
    End Function

    ''' <summary>
    ''' Update counterpart, taking only the header record.
    ''' </summary>
    Public Function Articulo_Sustituto_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloSustituto) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Update
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key is pEmp_Id and an Integer pSustituto_Id.
    ''' </summary>
    Public Function Articulo_Sustituto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Delete
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Delete(pConexion, pEmp_Id, pSustituto_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloSustituto for that key.
    ''' </summary>
    Public Function Articulo_Sustituto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer) As TRegArticuloSustituto Implements IWCFCatalogoAux.Articulo_Sustituto_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_ListKey(pConexion, pEmp_Id, pSustituto_Id)
    End Function

    ''' <summary>
    ''' Maps onto Articulo_Sustituto_Lista.
    ''' </summary>
    Public Function Articulo_Sustituto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloSustituto) Implements IWCFCatalogoAux.Articulo_Sustituto_List
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegArticuloSustitutoDetalle"

    ''' <summary>
    ''' The detail insert also receives the header record, in the reverse order of
    ''' Articulo_Sustituto_Insert.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloSustitutoDetalle, pArtSustituto As TRegArticuloSustituto) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Detalle_Insert
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Detalle_Insert(pConexion, pDatos, pArtSustituto)
    End Function

    ''' <summary>
    ''' Update counterpart of the detail insert.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloSustitutoDetalle) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Detalle_Update
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Detalle_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Three-part key ending in a String pArticulo_Id.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer, ByVal pArticulo_Id As String) As String Implements IWCFCatalogoAux.Articulo_Sustituto_Detalle_Delete
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Detalle_Delete(pConexion, pEmp_Id, pSustituto_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegArticuloSustitutoDetalle for that key.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer, ByVal pArticulo_Id As String) As TRegArticuloSustitutoDetalle Implements IWCFCatalogoAux.Articulo_Sustituto_Detalle_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Detalle_ListKey(pConexion, pEmp_Id, pSustituto_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Maps onto Articulo_Sustituto_Detalle_Lista.
    ''' </summary>
    Public Function Articulo_Sustituto_Detalle_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloSustitutoDetalle) Implements IWCFCatalogoAux.Articulo_Sustituto_Detalle_List
        Dim blCat As New TCatalogo
        Return blCat.Articulo_Sustituto_Detalle_Lista(pConexion, pParam)
    End Function

#End Region

#Region "TRegDescuento"

    ''' <summary>
    ''' Forwards TRegDescuento to Descuento_Insert.
    ''' </summary>
    Public Function Descuento_Insert(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As String Implements IWCFCatalogoAux.Descuento_Insert
        Dim blCat As New TCatalogo
        Return blCat.Descuento_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Descuento_Insert.
    ''' </summary>
    Public Function Descuento_Update(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As String Implements IWCFCatalogoAux.Descuento_Update
        Dim blCat As New TCatalogo
        Return blCat.Descuento_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pDescuento_Id.
    ''' </summary>
    Public Function Descuento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer) As String Implements IWCFCatalogoAux.Descuento_Delete
        Dim blCat As New TCatalogo
        Return blCat.Descuento_Delete(pConexion, pEmp_Id, pDescuento_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegDescuento for that key.
    ''' </summary>
    Public Function Descuento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDescuento_Id As Integer) As TRegDescuento Implements IWCFCatalogoAux.Descuento_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Descuento_ListKey(pConexion, pEmp_Id, pDescuento_Id)
    End Function

    ''' <summary>
    ''' Adds an Integer pTipoId after the filter, forwarded to Descuento_Lista.
    ''' </summary>
    Public Function Descuento_List(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pTipoId As Integer) As List(Of TRegDescuento) Implements IWCFCatalogoAux.Descuento_List
        Dim blCat As New TCatalogo
        Return blCat.Descuento_Lista(pConexion, pParam, pTipoId)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Descuento_ListXEmpresa(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Descuento_ListXEmpresa
        Dim blCat As New TCatalogo
        Return blCat.Descuento_ListXEmpresa(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes a whole TRegDescuento and returns a DataSet rather than a String.
    ''' </summary>
    Public Function Descuento_Generar_Datos(ByVal pConexion As String, ByVal pDatos As TRegDescuento) As DataSet Implements IWCFCatalogoAux.Descuento_Generar_Datos
        Dim blCat As New TCatalogo
        Return blCat.Descuento_Generar_Datos(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The parameter pDescuendoID is forwarded as the discount id, followed by pTipoId.
    ''' </summary>
    Public Function DescuentoDetails_List(pConexion As String, pEmpId As Integer, pDescuendoID As Integer, pTipoId As Integer) As DataSet Implements IWCFCatalogoAux.DescuentoDetails_List
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetails_List(pConexion, pEmpId, pDescuendoID, pTipoId)
    End Function

    ''' <summary>
    ''' Puts the DataSet first, then company, discount and type ids.
    ''' </summary>
    Public Function DescuentoDetail_Save(pConexion As String, pData As DataSet, pEmpId As Integer, pDescuentoId As Integer, pTipoId As Integer) As String Implements IWCFCatalogoAux.DescuentoDetail_Save
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetail_Save(pConexion, pData, pEmpId, pDescuentoId, pTipoId)
    End Function

    ''' <summary>
    ''' Removes by a String pArticulo_Id.
    ''' </summary>
    Public Function DescuentoDetail_DeleteArticulo(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pArticulo_Id As String) As String Implements IWCFCatalogoAux.DescuentoDetail_DeleteArticulo
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetail_DeleteArticulo(pConexion, pEmp_Id, pDescuento_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Removes by an Integer pId.
    ''' </summary>
    Public Function DescuentoDetail_DeleteDepto(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pId As Integer) As String Implements IWCFCatalogoAux.DescuentoDetail_DeleteDepto
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetail_DeleteDepto(pConexion, pEmp_Id, pDescuento_Id, pId)
    End Function

    ''' <summary>
    ''' Same shape as the Depto variant, calling DescuentoDetail_DeleteCategoria.
    ''' </summary>
    Public Function DescuentoDetail_DeleteCategoria(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pId As Integer) As String Implements IWCFCatalogoAux.DescuentoDetail_DeleteCategoria
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetail_DeleteCategoria(pConexion, pEmp_Id, pDescuento_Id, pId)
    End Function

    ''' <summary>
    ''' Same shape again, calling DescuentoDetail_DeleteProveedor.
    ''' </summary>
    Public Function DescuentoDetail_DeleteProveedor(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer, pId As Integer) As String Implements IWCFCatalogoAux.DescuentoDetail_DeleteProveedor
        Dim blCat As New TCatalogo
        Return blCat.DescuentoDetail_DeleteProveedor(pConexion, pEmp_Id, pDescuento_Id, pId)
    End Function

    ''' <summary>
    ''' Returns List(Of TRegDescVenta_Sucursal).
    ''' </summary>
    Public Function DescuentoSucursal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDescVenta_Sucursal) Implements IWCFCatalogoAux.DescuentoSucursal_List
        Dim blCat As New TCatalogo
        Return blCat.DescuentoSucursal_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards the DataSet, company and discount ids, then the Boolean pEsCedi.
    ''' </summary>
    Public Function DescuentoSucursal_Save(pConexion As String, pData As DataSet, pEmp_Id As Integer, pDescuento_Id As Integer, pEsCedi As Boolean) As String Implements IWCFCatalogoAux.DescuentoSucursal_Save
        Dim blCat As New TCatalogo
        Return blCat.DescuentoSucursal_Save(pConexion, pData, pEmp_Id, pDescuento_Id, pEsCedi)
    End Function

#End Region

#Region "TRegReglamentoPromocion"

    ''' <summary>
    ''' Forwards TRegReglamentoPromocion to Reglamento_Insert.
    ''' </summary>
    Public Function Reglamento_Insert(ByVal pConexion As String, ByVal pDatos As TRegReglamentoPromocion) As String Implements IWCFCatalogoAux.Reglamento_Insert
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_Insert(pConexion, pDatos)
    End Function


    ''' <summary>
    ''' Update counterpart of Reglamento_Insert.
    ''' </summary>
    Public Function Reglamento_Update(ByVal pConexion As String, ByVal pDatos As TRegReglamentoPromocion) As String Implements IWCFCatalogoAux.Reglamento_Update
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_Update(pConexion, pDatos)
    End Function


    ''' <summary>
    ''' Key parameter is pRegla_Id.
    ''' </summary>
    Public Function Reglamento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pRegla_Id As Integer) As String Implements IWCFCatalogoAux.Reglamento_Delete
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_Delete(pConexion, pEmp_Id, pRegla_Id)
    End Function


    ''' <summary>
    ''' Its key parameter is named pPromocion_Id, whereas the delete uses pRegla_Id.
    ''' </summary>
    Public Function Reglamento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegReglamentoPromocion Implements IWCFCatalogoAux.Reglamento_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_ListKey(pConexion, pEmp_Id, pPromocion_Id)
    End Function


    ''' <summary>
    ''' Maps onto Reglamento_General_Lista.
    ''' </summary>
    Public Function Reglamento_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegReglamentoPromocion) Implements IWCFCatalogoAux.Reglamento_Lista
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_General_Lista(pConexion, pParam)
    End Function


    ''' <summary>
    ''' DataSet input passed to Reglamento_InsertarOrdenReglamento.
    ''' </summary>
    Public Function Reglamento_InsertarOrdenReglamento(ByVal pConexion As String, ByVal pDatos As DataSet) As String Implements IWCFCatalogoAux.Reglamento_InsertarOrdenReglamento
        Dim blCat As New TCatalogo
        Return blCat.Reglamento_InsertarOrdenReglamento(pConexion, pDatos)
    End Function

#End Region

#Region "TRegEquivalente"

    ''' <summary>
    ''' Forwards TRegEquivalente to Equivalente_Insert.
    ''' </summary>
    Public Function Equivalente_Insert(ByVal pConexion As String, ByVal pDatos As TRegEquivalente) As String Implements IWCFCatalogoAux.Equivalente_Insert
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Equivalente_Insert.
    ''' </summary>
    Public Function Equivalente_Update(ByVal pConexion As String, ByVal pDatos As TRegEquivalente) As String Implements IWCFCatalogoAux.Equivalente_Update
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key is company plus two Strings, pArticulo_Id then pEquivalente_Id.
    ''' </summary>
    Public Function Equivalente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pEquivalente_Id As String) As String Implements IWCFCatalogoAux.Equivalente_Delete
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_Delete(pConexion, pEmp_Id, pArticulo_Id, pEquivalente_Id)
    End Function

    ''' <summary>
    ''' Looks up by company and pEquivalente_Id only, without the article id the delete uses.
    ''' </summary>
    Public Function Equivalente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEquivalente_Id As String) As TRegEquivalente Implements IWCFCatalogoAux.Equivalente_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_ListKey(pConexion, pEmp_Id, pEquivalente_Id)
    End Function

    ''' <summary>
    ''' Maps onto Equivalente_Lista.
    ''' </summary>
    Public Function Equivalente_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEquivalente) Implements IWCFCatalogoAux.Equivalente_List
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards the article and a DataSet of codes.
    ''' </summary>
    Public Function Equivalente_Guardar_Codigos(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String Implements IWCFCatalogoAux.Equivalente_Guardar_Codigos
        Dim blCat As New TCatalogo
        Return blCat.Equivalente_Guardar_Codigos(pConexion, pEmp_Id, pArticulo_Id, pDatos)
    End Function

#End Region

#Region "TRegComposicion"

    ''' <summary>
    ''' Forwards TRegComposicion to Composicion_Insert.
    ''' </summary>
    Public Function Composicion_Insert(ByVal pConexion As String, ByVal pDatos As TRegComposicion) As String Implements IWCFCatalogoAux.Composicion_Insert
        Dim blCat As New TCatalogo
        Return blCat.Composicion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Composicion_Insert.
    ''' </summary>
    Public Function Composicion_Update(ByVal pConexion As String, ByVal pDatos As TRegComposicion) As String Implements IWCFCatalogoAux.Composicion_Update
        Dim blCat As New TCatalogo
        Return blCat.Composicion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Key is company plus two Strings, pArticulo_Id then pPrimario_Id.
    ''' </summary>
    Public Function Composicion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrimario_Id As String) As String Implements IWCFCatalogoAux.Composicion_Delete
        Dim blCat As New TCatalogo
        Return blCat.Composicion_Delete(pConexion, pEmp_Id, pArticulo_Id, pPrimario_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegComposicion for that key.
    ''' </summary>
    Public Function Composicion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrimario_Id As String) As TRegComposicion Implements IWCFCatalogoAux.Composicion_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Composicion_ListKey(pConexion, pEmp_Id, pArticulo_Id, pPrimario_Id)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Composicion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Composicion_List
        Dim blCat As New TCatalogo
        Return blCat.Composicion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards the article and a DataSet.
    ''' </summary>
    Public Function Composicion_Guardar(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String Implements IWCFCatalogoAux.Composicion_Guardar
        Dim blCat As New TCatalogo
        Return blCat.Composicion_Guardar(pConexion, pEmp_Id, pArticulo_Id, pDatos)
    End Function

#End Region

#Region "TRegPromocionGeneral"

    ''' <summary>
    ''' Forwards TRegPromocionGeneral to Promocion_General_Insert.
    ''' </summary>
    Public Function Promocion_General_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionGeneral) As String Implements IWCFCatalogoAux.Promocion_General_Insert
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Promocion_General_Insert.
    ''' </summary>
    Public Function Promocion_General_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionGeneral) As String Implements IWCFCatalogoAux.Promocion_General_Update
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pPromocion_Id.
    ''' </summary>
    Public Function Promocion_General_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String Implements IWCFCatalogoAux.Promocion_General_Delete
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_Delete(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegPromocionGeneral for that key.
    ''' </summary>
    Public Function Promocion_General_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionGeneral Implements IWCFCatalogoAux.Promocion_General_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_ListKey(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Promocion_General_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Promocion_General_List
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Promocion_General_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Promocion_General_Obtener_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to Promocion_General_Salvar_Localizacion.
    ''' </summary>
    Public Function Promocion_General_Salvar_Localizacion(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux.Promocion_General_Salvar_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_General_Salvar_Localizacion(pConexion, pData)
    End Function

#End Region

#Region "TRegPromocionVolumen"

    ''' <summary>
    ''' Forwards TRegPromocionVolumen to Promocion_Volumen_Insert.
    ''' </summary>
    Public Function Promocion_Volumen_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionVolumen) As String Implements IWCFCatalogoAux.Promocion_Volumen_Insert
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Promocion_Volumen_Insert.
    ''' </summary>
    Public Function Promocion_Volumen_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionVolumen) As String Implements IWCFCatalogoAux.Promocion_Volumen_Update
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pPromocion_Id.
    ''' </summary>
    Public Function Promocion_Volumen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String Implements IWCFCatalogoAux.Promocion_Volumen_Delete
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_Delete(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegPromocionVolumen for that key.
    ''' </summary>
    Public Function Promocion_Volumen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionVolumen Implements IWCFCatalogoAux.Promocion_Volumen_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_ListKey(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Maps onto Promocion_Volumen_Lista.
    ''' </summary>
    Public Function Promocion_Volumen_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionVolumen) Implements IWCFCatalogoAux.Promocion_Volumen_List
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes Long ids, unlike the Integer keys elsewhere in this region, and calls
    ''' PromocionVolumen_ListaSucursal.
    ''' </summary>
    Public Function Promocion_Volumen_Obtener_Localizacion(pConexion As String, pEmpresa_Id As Long, pPromocion_Id As Long) As List(Of TRegPromoVolumenSucursal) Implements IWCFCatalogoAux.Promocion_Volumen_Obtener_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.PromocionVolumen_ListaSucursal(pConexion, pEmpresa_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Passes a typed list to PromocionVolumen_InsertarListaSucursal rather than a DataSet.
    ''' </summary>
    Public Function Promocion_Volumen_Salvar_Localizacion(pConexion As String, pListaSuc As List(Of TRegPromoVolumenSucursal)) As String Implements IWCFCatalogoAux.Promocion_Volumen_Salvar_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.PromocionVolumen_InsertarListaSucursal(pConexion, pListaSuc)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Promocion_Volumen_ListArticulosXPromocion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Promocion_Volumen_ListArticulosXPromocion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_ListArticulosXPromocion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to Promocion_Volumen_AsociarArticulo.
    ''' </summary>
    Public Function Promocion_Volumen_AsociarArticulo(pConexion As String, pData As DataSet) As String Implements IWCFCatalogoAux.Promocion_Volumen_AsociarArticulo
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_AsociarArticulo(pConexion, pData)
    End Function

    ''' <summary>
    ''' Three-part key ending in a String pArticuloId.
    ''' </summary>
    Public Function Promocion_Volumen_BorrarArticulo(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticuloId As String) As String Implements IWCFCatalogoAux.Promocion_Volumen_BorrarArticulo
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Volumen_BorrarArticulo(pConexion, pEmp_Id, pPromocion_Id, pArticuloId)
    End Function

#End Region

#Region "TRegPromocionPatrocinador"

    ''' <summary>
    ''' Forwards TRegPromocionPatrocinador to Promocion_Patrocinador_Insert.
    ''' </summary>
    Public Function Promocion_Patrocinador_Insert(ByVal pConexion As String, ByVal pDatos As TRegPromocionPatrocinador) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_Insert
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Promocion_Patrocinador_Insert.
    ''' </summary>
    Public Function Promocion_Patrocinador_Update(ByVal pConexion As String, ByVal pDatos As TRegPromocionPatrocinador) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_Update
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pPromocion_Id.
    ''' </summary>
    Public Function Promocion_Patrocinador_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_Delete
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Delete(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegPromocionPatrocinador for that key.
    ''' </summary>
    Public Function Promocion_Patrocinador_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPromocionPatrocinador Implements IWCFCatalogoAux.Promocion_Patrocinador_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_ListKey(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Maps onto Promocion_Patrocinador_Lista.
    ''' </summary>
    Public Function Promocion_Patrocinador_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPromocionPatrocinador) Implements IWCFCatalogoAux.Promocion_Patrocinador_List
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Promocion_Patrocinador_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Promocion_Patrocinador_Obtener_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to Promocion_Patrocinador_Salvar_Localizacion.
    ''' </summary>
    Public Function Promocion_Patrocinador_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_Salvar_Localizacion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_Salvar_Localizacion(pConexion, pData)
    End Function

    ''' <summary>
    ''' Three-part key ending in a String pArticuloId.
    ''' </summary>
    Public Function Promocion_Patrocinador_BorrarArticulo(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticuloId As String) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_BorrarArticulo
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_BorrarArticulo(pConexion, pEmp_Id, pPromocion_Id, pArticuloId)
    End Function

    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function Promocion_Patrocinador_ListArticulosXPromocion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.Promocion_Patrocinador_ListArticulosXPromocion
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_ListArticulosXPromocion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' DataSet input passed to Promocion_Patrocinador_AsociarArticulo.
    ''' </summary>
    Public Function Promocion_Patrocinador_AsociarArticulo(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.Promocion_Patrocinador_AsociarArticulo
        Dim blCat As New TCatalogo
        Return blCat.Promocion_Patrocinador_AsociarArticulo(pConexion, pData)
    End Function

#End Region

#Region "Incidencia"
    ''' <summary>
    ''' Forwards a TRegIncidencia to Incidencia_Aplicar.
    ''' </summary>
    Public Function Incidencia_Aplicar(pConexion As String, pDatos As TRegIncidencia) As String Implements IWCFCatalogoAux.Incidencia_Aplicar
        Dim blCat As New TCatalogo
        Return blCat.Incidencia_Aplicar(pConexion, pDatos)
    End Function

#End Region


#Region "TRegEmpleado"

    ''' <summary>
    ''' Forwards TRegEmpleado to Empleado_Insert.
    ''' </summary>
    Public Function Empleado_Insert(ByVal pConexion As String, ByVal pDatos As TRegEmpleado) As String Implements IWCFCatalogoAux.Empleado_Insert
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update counterpart of Empleado_Insert.
    ''' </summary>
    Public Function Empleado_Update(ByVal pConexion As String, ByVal pDatos As TRegEmpleado) As String Implements IWCFCatalogoAux.Empleado_Update
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by pEmpleado_Id alone, with no company id.
    ''' </summary>
    Public Function Empleado_Delete(ByVal pConexion As String, ByVal pEmpleado_Id As Integer) As String Implements IWCFCatalogoAux.Empleado_Delete
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Delete(pConexion, pEmpleado_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegEmpleado for that single key.
    ''' </summary>
    Public Function Empleado_ListKey(ByVal pConexion As String, ByVal pEmpleado_Id As Integer) As TRegEmpleado Implements IWCFCatalogoAux.Empleado_ListKey
        Dim blCat As New TCatalogo
        Return blCat.Empleado_ListKey(pConexion, pEmpleado_Id)
    End Function

    ''' <summary>
    ''' Maps onto Empleado_Lista.
    ''' </summary>
    Public Function Empleado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEmpleado) Implements IWCFCatalogoAux.Empleado_List
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Forwards two Strings, pHuella1 then pHuella2, after the employee id.
    ''' </summary>
    Public Function Empleado_Actualizar_Empleado_Huellas(ByVal pConexion As String, ByVal pEmpleado_Id As Integer, ByVal pHuella1 As String, ByVal pHuella2 As String) As String Implements IWCFCatalogoAux.Empleado_Actualizar_Empleado_Huellas
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Actualizar_Empleado_Huellas(pConexion, pEmpleado_Id, pHuella1, pHuella2)
    End Function

    ''' <summary>
    ''' Takes only the connection string.
    ''' </summary>
    Public Function Empleado_Lista_Empleados_Huella(ByVal pConexion As String) As DataSet Implements IWCFCatalogoAux.Empleado_Lista_Empleados_Huella
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Lista_Empleados_Huella(pConexion)
    End Function

    ''' <summary>
    ''' Forwards a String identifier and returns a DataSet.
    ''' </summary>
    Public Function Empleado_Valida_Existencia(pConexion As String, pEmpleado_Identificador As String) As DataSet Implements IWCFCatalogoAux.Empleado_Valida_Existencia
        Dim blCat As New TCatalogo
        Return blCat.Empleado_Valida_Existencia(pConexion, pEmpleado_Identificador)
    End Function


#End Region

#Region "TRegPVAlerta"

    ''' <summary>
    ''' Forwards TRegPVAlerta to PV_Alerta_Insert.
    ''' </summary>
    Public Function PV_Alerta_Insert(ByVal pConexion As String, ByVal pDatos As TRegPVAlerta) As String Implements IWCFCatalogoAux.PV_Alerta_Insert
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The contract name is PVAlerta_Incentivo_Update but the business method is PV_Alerta_Update.
    ''' </summary>
    Public Function PVAlerta_Incentivo_Update(ByVal pConexion As String, ByVal pDatos As TRegPVAlerta) As String Implements IWCFCatalogoAux.PVAlerta_Incentivo_Update
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Two-part key, pEmp_Id then pPromocion_Id.
    ''' </summary>
    Public Function PV_Alerta_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String Implements IWCFCatalogoAux.PV_Alerta_Delete
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Delete(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Returns one TRegPVAlerta for that key.
    ''' </summary>
    Public Function PV_Alerta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegPVAlerta Implements IWCFCatalogoAux.PV_Alerta_ListKey
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_ListKey(pConexion, pEmp_Id, pPromocion_Id)
    End Function

    ''' <summary>
    ''' Returns a typed list from PV_Alerta_Lista.
    ''' </summary>
    Public Function PV_Alerta_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegPVAlerta) Implements IWCFCatalogoAux.PV_Alerta_Lista
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Lista(pConexion, pParam)
    End Function


    ''' <summary>
    ''' Filter-driven DataSet query.
    ''' </summary>
    Public Function PV_Alerta_ListArticulosXAlerta(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet Implements IWCFCatalogoAux.PV_Alerta_ListArticulosXAlerta
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_ListArticulosXAlerta(pConexion, pParam)
    End Function

    Public Function PV_Alerta_AsociarArticulo(ByVal pConexion As String, ByVal pAlerta_Id As Integer, ByVal pPorcentaje As Double, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.PV_Alerta_AsociarArticulo
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_AsociarArticulo(pConexion, pAlerta_Id, pData)
    End Function

    ''' <summary>
    ''' DataSet input passed to PV_Alerta_Actualizar_Datos_Articulos_Asociados.
    ''' </summary>
    Public Function PV_Alerta_Actualizar_Datos_Articulos_Asociados(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFCatalogoAux.PV_Alerta_Actualizar_Datos_Articulos_Asociados
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Actualizar_Datos_Articulos_Asociados(pConexion, pData)
    End Function


    ''' <summary>
    ''' Keyed by pAlerta_Id and a String article id, with no company id.
    ''' </summary>
    Public Function PV_Alerta_Agregar_Articulo_Especifico(ByVal pConexion As String, ByVal pAlerta_Id As Integer, ByVal pArticulo_Id As String) As String Implements IWCFCatalogoAux.PV_Alerta_Agregar_Articulo_Especifico
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Agregar_Articulo_Especifico(pConexion, pAlerta_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Same key shape as the add, calling PV_Alerta_Quitar_Articulo_Especifico.
    ''' </summary>
    Public Function PV_Alerta_Quitar_Articulo_Especifico(ByVal pConexion As String, ByVal pAlerta_Id As Integer, ByVal pArticulo_Id As String) As String Implements IWCFCatalogoAux.PV_Alerta_Quitar_Articulo_Especifico
        Dim blCat As New TCatalogo
        Return blCat.PV_Alerta_Quitar_Articulo_Especifico(pConexion, pAlerta_Id, pArticulo_Id)
    End Function

#End Region


End Class
