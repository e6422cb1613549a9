' Exposes the purchasing "Sugerido" workflow as a WCF service: suggestion headers, their detail
' lines, and a bulk min/max load by branch. Every operation creates a new TCompras, passes its
' arguments straight to it and returns that object's DataSet, typed record, Integer or String
' unchanged. All querying, calculation and saving therefore happen inside TCompras. The class has
' no fields, so nothing is carried from one call to the next. Each call names its database through
' pConexion, and this class enforces no call order.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports System.ServiceModel.Activation

''' <summary>
''' Required means the host must run with ASP.NET compatibility mode switched on; if it is off, WCF
''' refuses to open the service.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFCompras
    Implements IWCFCompras

    ''' <summary>
    ''' Contract member with an empty body; calling it has no effect and returns nothing.
    ''' </summary>
    Public Sub DoWork() Implements IWCFCompras.DoWork
        ' Add your operation implementation here
    End Sub

#Region "COMPRAS"

#Region "SUGERIDO"
    ''' <summary>
    ''' The list is filtered only by the contents of the ParamFilter; this method adds no criteria
    ''' of its own.
    ''' </summary>
    Public Function Sugerido_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCompras.Sugerido_List
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The company id and XML string pass through as given; any parsing of the XML happens in
    ''' TCompras.
    ''' </summary>
    Public Function Sugerido_FiltrosPrimarios(pConexion As String, pEmpId As Integer, pXML As String) As DataSet Implements IWCFCompras.Sugerido_FiltrosPrimarios
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_FiltrosPrimarios(pConexion, pEmpId, pXML)
    End Function

    ''' <summary>
    ''' Scoped by company and category id, with the same XML parameter as Sugerido_FiltrosPrimarios.
    ''' </summary>
    Public Function Sugerido_Subcategorias(pConexion As String, pXML As String, pEmpId As Integer, pCatId As Integer) As DataSet Implements IWCFCompras.Sugerido_Subcategorias
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Subcategorias(pConexion, pXML, pEmpId, pCatId)
    End Function

    ''' <summary>
    ''' The String result is returned as TCompras produced it. No exception handling is added here,
    ''' so any exception thrown by TCompras goes back to the caller as a WCF fault.
    ''' </summary>
    Public Function Sugerido_Insert(pConexion As String, pDatos As TRegSugeridoEncabezado) As String Implements IWCFCompras.Sugerido_Insert
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Uses the same TRegSugeridoEncabezado header type as Sugerido_Insert and Sugerido_Aplicar, so
    ''' one header object can be sent to all three.
    ''' </summary>
    Public Function Sugerido_Calcular(pConexion As String, pDatos As TRegSugeridoEncabezado) As String Implements IWCFCompras.Sugerido_Calcular
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Calcular(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Customs, transport and incoterm ids are all Integers. Swapping two of them against the
    ''' TCompras.Sugerido_Aplicar signature would still compile, so keep the argument order aligned
    ''' when either side changes.
    ''' </summary>
    Public Function Sugerido_Aplicar(pConexion As String, pDatos As TRegSugeridoEncabezado, pAduana_Id As Integer, pTrasporte_Id As Integer, pIncoterm_Id As Integer, pFecha_Entrega As Date, pCEDI As Integer) As String Implements IWCFCompras.Sugerido_Aplicar
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Aplicar(pConexion, pDatos, pAduana_Id, pTrasporte_Id, pIncoterm_Id, pFecha_Entrega)
    End Function

    ''' <summary>
    ''' The per-supplier negotiation list is passed to TCompras as one List; an empty list is
    ''' forwarded as is.
    ''' </summary>
    Public Function Sugerido_AplicarNegociacion(pConexion As String, pDatos As TRegSugeridoEncabezado, pNegociacion As List(Of TRegSugeridoNegociacionProveedor)) As String Implements IWCFCompras.Sugerido_AplicarNegociacion
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_AplicarNegociacion(pConexion, pDatos, pNegociacion)
    End Function

    ''' <summary>
    ''' Deletes by company and suggestion id. Single detail lines have their own delete,
    ''' SugeridoDetalle_Delete, keyed one level deeper by line id.
    ''' </summary>
    Public Function Sugerido_Delete(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer) As String Implements IWCFCompras.Sugerido_Delete
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Delete(pConexion, pEmp_ID, pSugerido_ID)
    End Function

    ''' <summary>
    ''' Returns the header as a typed record instead of a DataSet. It is looked up by the same
    ''' company and suggestion key that Sugerido_Delete uses.
    ''' </summary>
    Public Function Sugerido_ListKey(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer) As TRegSugeridoEncabezado Implements IWCFCompras.Sugerido_ListKey
        Dim tComp As New TCompras
        Return tComp.Sugerido_ListKey(pConexion, pEmp_ID, pSugerido_ID)
    End Function

    Public Function Sugerido_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCompras.Sugerido_Obtener_Localizacion
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This method only relays the observations text, the suggestion key and the address DataSet,
    ''' then returns the String result; all email work happens in TCompras.
    ''' </summary>
    Public Function Sugerido_EnviarEmailProveedor(pConexion As String, pObservaciones As String, pEmp_Id As Integer, pSugerido_Id As Integer, pDatosDir As DataSet) As String Implements IWCFCompras.Sugerido_EnviarEmailProveedor
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_EnviarEmailProveedor(pConexion, pObservaciones, pEmp_Id, pSugerido_Id, pDatosDir)
    End Function

    ''' <summary>
    ''' The contract name differs from its target, TCompras.Sugerido_Obtener_Descuentos_Asociados,
    ''' so searching for the contract name will not find the implementation. The article id is a
    ''' String, unlike the Integer company and suggestion ids.
    ''' </summary>
    Public Function Sugerido_Lista_Descuentos_Asociados(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCompras.Sugerido_Lista_Descuentos_Asociados
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Obtener_Descuentos_Asociados(pConexion, pEmp_Id, pSugerido_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Forwards to TCompras.Sugerido_Actualizar_Descuento_Articulo, whose name lacks "Costo"; the
    ''' supplier id is passed between the suggestion id and the article id.
    ''' </summary>
    Public Function Sugerido_Actualizar_Costo_Descuento_Articulo(pconexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As String Implements IWCFCompras.Sugerido_Actualizar_Costo_Descuento_Articulo
        Dim tCompra As New TCompras
        Return tCompra.Sugerido_Actualizar_Descuento_Articulo(pconexion, pEmp_Id, pSugerido_Id, pProv_Id, pArticulo_Id)
    End Function

#End Region

#Region "SUGERIDO DETALLE"
    ''' <summary>
    ''' Inserts one detail line per call from a TRegSugeridoDetalle record; bulk quantity changes go
    ''' through SugeridoDetalle_UpdateCantidadMasivo instead.
    ''' </summary>
    Public Function SugeridoDetalle_Insert(pConexion As String, pDatos As TRegSugeridoDetalle) As String Implements IWCFCompras.SugeridoDetalle_Insert
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_Insert(pConexion, pDatos)
    End Function

    Public Function SugeridoDetalle_Update(pConexion As String, pDatos As TRegSugeridoDetalle) As String Implements IWCFCompras.SugeridoDetalle_Update
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Keyed by company, suggestion and line id, one level below the header key used by
    ''' Sugerido_Delete.
    ''' </summary>
    Public Function SugeridoDetalle_Delete(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer, pLinea_ID As Integer) As String Implements IWCFCompras.SugeridoDetalle_Delete
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_Delete(pConexion, pEmp_ID, pSugerido_ID, pLinea_ID)
    End Function

    Public Function SugeridoDetalle_ListKey(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer, pLinea_ID As Integer) As TRegSugeridoDetalle Implements IWCFCompras.SugeridoDetalle_ListKey
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ListKey(pConexion, pEmp_ID, pSugerido_ID, pLinea_ID)
    End Function

    Public Function SugeridoDetalle_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCompras.SugeridoDetalle_List
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' pTipoFiltro and pEsTipoCedi pass through untouched; which statistics they select is decided
    ''' in TCompras.
    ''' </summary>
    Public Function SugeridoDetalle_Estadisticas(pConexion As String, pDatos As TRegSugeridoDetalle, pTipoFiltro As String, pEsTipoCedi As Boolean) As DataSet Implements IWCFCompras.SugeridoDetalle_Estadisticas
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_Estadisticas(pConexion, pDatos, pTipoFiltro, pEsTipoCedi)
    End Function

    Public Function SugeridoDetalle_ListResumida(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCompras.SugeridoDetalle_ListResumida
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ListResumida(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Differs from SugeridoDetalle_UpdateCantidadMasivo only by also passing an article id; both
    ''' send the quantities over as a DataSet.
    ''' </summary>
    Public Function SugeridoDetalle_UpdateCantidad(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String Implements IWCFCompras.SugeridoDetalle_UpdateCantidad
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_UpdateCantidad(pConexion, pEmp_Id, pSugerido_Id, pArticulo_Id, pDatos)
    End Function

    Public Function SugeridoDetalle_UpdateCantidadMasivo(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pDatos As DataSet) As String Implements IWCFCompras.SugeridoDetalle_UpdateCantidadMasivo
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_UpdateCantidadMasivo(pConexion, pEmp_Id, pSugerido_Id, pDatos)
    End Function

    Public Function SugeridoDetalle_ObtenerProveedoresPorLinea(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCompras.SugeridoDetalle_ObtenerProveedoresPorLinea
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ObtenerProveedoresPorLinea(pConexion, pEmp_Id, pSugerido_Id, pArticulo_Id)
    End Function

    Public Function SugeridoDetalle_ObtenerProveedoresExterioresXSugerido(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer) As DataSet Implements IWCFCompras.SugeridoDetalle_ObtenerProveedoresExterioresXSugerido
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ObtenerProveedoresExterioresXSugerido(pConexion, pEmp_Id, pSugerido_Id)
    End Function

    ''' <summary>
    ''' Returns the current supplier as a bare Integer id rather than a set of rows.
    ''' </summary>
    Public Function SugeridoDetalle_ObtenerProveedorActual(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As Integer Implements IWCFCompras.SugeridoDetalle_ObtenerProveedorActual
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ObtenerProveedorActual(pConexion, pEmp_Id, pSugerido_Id, pArticulo_Id)
    End Function

    Public Function SugeridoDetalle_ObtenerBonificaciones(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFCompras.SugeridoDetalle_ObtenerBonificaciones
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_ObtenerBonificaciones(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Also takes the branch id (pSuc_Id). The six arguments are forwarded in contract order, and
    ''' the Integer ids in it can be swapped without a compile error.
    ''' </summary>
    Public Function SugeridoDetalle_CambiarProveedor(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As String Implements IWCFCompras.SugeridoDetalle_CambiarProveedor
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_CambiarProveedor(pConexion, pEmp_Id, pSugerido_Id, pSuc_Id, pProv_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Unlike SugeridoDetalle_Delete, which takes an explicit key, this call is driven only by a
    ''' ParamFilter.
    ''' </summary>
    Public Function SugeridoDetalle_Eliminar(pConexion As String, pParam As ParamFilter) As String Implements IWCFCompras.SugeridoDetalle_Eliminar
        Dim tCompra As New TCompras
        Return tCompra.SugeridoDetalle_Eliminar(pConexion, pParam)
    End Function
#End Region

#Region "CARGA MASIVA MIN MAX X SUCURSAL"
    ''' <summary>
    ''' The three AXC calls are independent in this class: nothing here makes a caller run
    ''' AXC_ValidacionCargaMasivaMinMax before AXC_ActualizarMinMax.
    ''' </summary>
    Public Function AXC_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFCompras.AXC_Sucursal
        Dim tComp As New TCompras
        Return tComp.AXC_Sucursal(pConexion, pParam)
    End Function

    ''' <summary>
    ''' If the caller omits pUsuarioModifica, 0 is forwarded as the modifying user.
    ''' </summary>
    Public Function AXC_ActualizarMinMax(pConexion As String, pDatos As DataTable, Optional pUsuarioModifica As Integer = 0) As String Implements IWCFCompras.AXC_ActualizarMinMax
        Dim tComp As New TCompras
        Return tComp.AXC_ActualizarMinMax(pConexion, pDatos, pUsuarioModifica)
    End Function

    ''' <summary>
    ''' Input and output are both DataSets, and this method inspects neither.
    ''' </summary>
    Public Function AXC_ValidacionCargaMasivaMinMax(pConexion As String, pDsArticulos As DataSet) As DataSet Implements IWCFCompras.AXC_ValidacionCargaMasivaMinMax
        Dim tComp As New TCompras
        Return tComp.AXC_ValidacionCargaMasivaMinMax(pConexion, pDsArticulos)
    End Function
#End Region
#End Region

End Class
