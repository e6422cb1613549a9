' Serves the purchasing module: one public method per operation on suggested orders (sugeridos),
' their detail lines and per-branch min/max item settings, plus validation of spreadsheets used
' for bulk loads. Each public method checks the connection string with ValidarConexion, builds a
' fresh TSugerido, TSugeridoDetalle or TArticuloXCompra on the shared _Transaccion connection, and
' calls one operation. It then turns that operation's Boolean result and MSG_Error into the return
' value. String results are empty on success and hold the error text otherwise; DataSet results
' hold the data or a DataSet built by GenereDSError. Each public method except
' ValidaProveedorActivo closes _Transaccion.Conexion in its Finally block. The private
' ValidaFormato* helpers record messages through RegistrarErrorGrid into _Errores, and
' ValidaFormatoArticulo also collects provider numbers in _Proveedores.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras

Public Class TCompras
    Inherits TControlBusiness

    ''' <summary>
    ''' Error messages collected by RegistrarErrorGrid during spreadsheet validation. The table
    ''' starts with no columns, so ConstruirTableErrores must run before any message is added, or
    ''' NewRow(0) has no column to write to.
    ''' </summary>
    Private _Errores As New DataTable
    ''' <summary>
    ''' Provider numbers found while validating articles, each kept once. The table also starts
    ''' without columns, so ConstruirTableProveedores must run before RegistrarProveedorGrid or
    ''' ProveedorExiste use it.
    ''' </summary>
    Private _Proveedores As New DataTable

    ''' <summary>
    ''' Only forwards the module value to the base class; every operation below works through the
    ''' _Transaccion connection.
    ''' </summary>
    Public Sub New()
        MyBase.New(GalvoVel.Compras)
    End Sub

    '*****************************************************
    '********* MANEJO DE TABLA ENCABEZADO SUGERIDO ********
    '*****************************************************
    Public Function Sugerido_List(pConexion As String, pParam As ParamFilter) As DataSet
        ' The result starts as Nothing and stays Nothing when ValidarConexion fails, because this
        ' method has no Else branch. Callers therefore receive either Nothing, the list, or an
        ' error DataSet.
        Sugerido_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' On success List leaves its rows in oControl.Data. On failure its MSG_Error text
                ' is wrapped by GenereDSError, so a failed query still comes back as a DataSet
                ' rather than as an exception.
                If oControl.List(pParam) Then
                    Sugerido_List = oControl.Data
                Else
                    Sugerido_List = GenereDSError(oControl.MSG_Error)
                End If
            End If

        Catch ex As Exception
            Sugerido_List = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including an invalid connection string and a thrown exception,
            ' so no path leaves the connection open after the call.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_ListXEstado_Monitoreo(pConexion As String, pParam As ParamFilter) As DataSet
        ' Same contract as Sugerido_List: the list, an error DataSet on failure or exception, and
        ' Nothing when the connection string is rejected.
        Sugerido_ListXEstado_Monitoreo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                If oControl.ListarSugeridosXEstado_Monitoreo(pParam) Then
                    Sugerido_ListXEstado_Monitoreo = oControl.Data
                Else
                    Sugerido_ListXEstado_Monitoreo = GenereDSError(oControl.MSG_Error)
                End If
            End If

        Catch ex As Exception
            Sugerido_ListXEstado_Monitoreo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_ListMonitoreoDetalle(pConexion As String, pParam As ParamFilter) As DataSet
        Sugerido_ListMonitoreoDetalle = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' The second argument is fixed to False here, so callers of this wrapper cannot
                ' pass True to ListarSugeridosMonitoreoDetalle.
                If oControl.ListarSugeridosMonitoreoDetalle(pParam, False) Then
                    Sugerido_ListMonitoreoDetalle = oControl.Data
                Else
                    Sugerido_ListMonitoreoDetalle = GenereDSError(oControl.MSG_Error)
                End If
            End If

        Catch ex As Exception
            Sugerido_ListMonitoreoDetalle = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_MonitoreoEntradaPendiente(pConexion As String, pParam As ParamFilter) As Boolean
        Sugerido_MonitoreoEntradaPendiente = False
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' The answer comes straight from TieneSugeridoMonitorDetalleSinReferencia. An
                ' invalid connection and an exception both leave False, so False does not tell
                ' "nothing pending" apart from a failure.
                Sugerido_MonitoreoEntradaPendiente = oControl.TieneSugeridoMonitorDetalleSinReferencia(pParam)
            End If

        Catch ex As Exception
            Sugerido_MonitoreoEntradaPendiente = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_AnularSugeridoDistribucionProveedor(pConexion As String, pParam As ParamFilter) As String
        Sugerido_AnularSugeridoDistribucionProveedor = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Success leaves the empty string assigned above. Only a False result puts
                ' MSG_Error into the result, so "" is the success signal for callers.
                If Not oControl.Anular_SugeridoDistribucionProveedor(pParam) Then
                    Sugerido_AnularSugeridoDistribucionProveedor = oControl.MSG_Error
                End If
            Else
                Sugerido_AnularSugeridoDistribucionProveedor = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_AnularSugeridoDistribucionProveedor = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    Public Function Sugerido_AplicarSugeridoDistribucionProveedor(pConexion As String, pParam As ParamFilter) As String
        Sugerido_AplicarSugeridoDistribucionProveedor = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Same convention as the annulment above: empty string on success, MSG_Error on a
                ' False result, a fixed message for a rejected connection, and ex.Message on any
                ' exception.
                If Not oControl.Aplica_SugeridoDistribucionProveedor(pParam) Then
                    Sugerido_AplicarSugeridoDistribucionProveedor = oControl.MSG_Error
                End If
            Else
                Sugerido_AplicarSugeridoDistribucionProveedor = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_AplicarSugeridoDistribucionProveedor = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_FiltrosPrimarios(pConexion As String, pEmpId As Integer, pXML As String) As DataSet
        Sugerido_FiltrosPrimarios = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oCXC As New TSugerido(_Transaccion.Conexion)
                ' The XML parameters and the company go onto Col before the call because
                ' ObtenerListaFiltrosDetalle takes no arguments; these assignments are its only
                ' input from this method.
                oCXC.Col.Parametros = pXML
                oCXC.Col.Emp_ID = pEmpId
                If oCXC.ObtenerListaFiltrosDetalle() Then
                    Sugerido_FiltrosPrimarios = oCXC.Data
                Else
                    Sugerido_FiltrosPrimarios = GenereDSError(oCXC.MSG_Error)
                End If
            Else
                Sugerido_FiltrosPrimarios = GenereDSError("Conexión invalida")
            End If
        Catch ex As Exception
            Sugerido_FiltrosPrimarios = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Subcategorias(pConexion As String, pXML As String, pEmpId As Integer, pCatId As Integer) As DataSet
        Sugerido_Subcategorias = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oSugerido As New TSugerido(_Transaccion.Conexion)
                ' Same order as in Sugerido_FiltrosPrimarios: company and XML parameters go onto
                ' Col first, and the category id travels as the call's argument.
                oSugerido.Col.Emp_ID = pEmpId
                oSugerido.Col.Parametros = pXML
                If oSugerido.ObtenerListaSubCategorias(pCatId) Then
                    Sugerido_Subcategorias = oSugerido.Data
                Else
                    Sugerido_Subcategorias = GenereDSError(oSugerido.MSG_Error)
                End If
            Else
                Sugerido_Subcategorias = GenereDSError("Conexión invalida")
            End If
        Catch ex As Exception
            Sugerido_Subcategorias = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Insert(pConexion As String, pDatos As TRegSugeridoEncabezado) As String
        Sugerido_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' The caller's header record replaces Col wholesale, so every field the insert
                ' needs must already be set in pDatos.
                oControl.Col = pDatos
                ' The Boolean result of Insert is not checked. The result is whatever MSG_Error
                ' holds afterwards, so success is signalled only by MSG_Error being empty.
                oControl.Insert()
                Sugerido_Insert = oControl.MSG_Error
            Else
                Sugerido_Insert = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Calcular(pConexion As String, pDatos As TRegSugeridoEncabezado) As String
        Sugerido_Calcular = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' Calcular works on the header just assigned to Col. Only a False result exposes
                ' MSG_Error, so a successful calculation returns "".
                If Not oControl.Calcular() Then
                    Sugerido_Calcular = oControl.MSG_Error
                End If
            Else
                Sugerido_Calcular = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_Calcular = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Aplicar(pConexion As String, pDatos As TRegSugeridoEncabezado, pAduana_Id As Integer, pTrasporte_Id As Integer, pIncoterm_Id As Integer, pFecha_Entrega As Date) As String
        Sugerido_Aplicar = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' Customs, transport, incoterm and delivery date are passed as arguments rather
                ' than through Col. This method applies no range or date check to them before
                ' handing them on.
                If Not oControl.Aplicar(pAduana_Id, pTrasporte_Id, pIncoterm_Id, pFecha_Entrega) Then
                    Sugerido_Aplicar = oControl.MSG_Error
                End If
            Else
                Sugerido_Aplicar = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_Aplicar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_AplicarNegociacion(pConexion As String, pDatos As TRegSugeridoEncabezado, pNegociacion As List(Of TRegSugeridoNegociacionProveedor)) As String
        Sugerido_AplicarNegociacion = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' The negotiation list is forwarded as received. How Nothing or an empty list is
                ' treated is decided inside AplicarConNegociacion.
                If Not oControl.AplicarConNegociacion(pNegociacion) Then
                    Sugerido_AplicarNegociacion = oControl.MSG_Error
                End If
            Else
                Sugerido_AplicarNegociacion = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_AplicarNegociacion = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Delete(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer) As String
        Sugerido_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Only the two key fields are set on the new control's Col before Remove, so the
                ' delete is keyed by company and suggestion id alone.
                oControl.Col.Emp_ID = pEmp_ID
                oControl.Col.Sugerido_ID = pSugerido_ID
                If Not oControl.Remove Then
                    Sugerido_Delete = oControl.MSG_Error
                End If
            Else
                Sugerido_Delete = "Conexión inválida"
            End If

        Catch ex As Exception
            Sugerido_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_ListKey(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer) As TRegSugeridoEncabezado
        Sugerido_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_ID
                oControl.Col.Sugerido_ID = pSugerido_ID
                ' On True the control's Col, addressed by the key set above, becomes the result. A
                ' False result, a rejected connection and an exception all leave Nothing, so
                ' Nothing means either "not found" or "failed".
                If oControl.ListKey Then
                    Sugerido_ListKey = oControl.Col
                End If

            End If
        Catch ex As Exception
            Sugerido_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet
        Sugerido_Obtener_Localizacion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Unlike Sugerido_List, a rejected connection here returns an error DataSet with a
                ' fixed message instead of Nothing.
                If oControl.ObtenerLocSugerido(pParam) Then
                    Sugerido_Obtener_Localizacion = oControl.Data
                Else
                    Sugerido_Obtener_Localizacion = GenereDSError(oControl.MSG_Error)
                End If
            Else
                Sugerido_Obtener_Localizacion = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            Sugerido_Obtener_Localizacion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_EnviarEmailProveedor(pConexion As String, pObservaciones As String, pEmp_Id As Integer, pSugerido_Id As Integer, pDatosDir As DataSet) As String
        Sugerido_EnviarEmailProveedor = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                ' Data is used as input here: the caller's address DataSet is placed on the
                ' control, together with the suggestion key, before EnviarEmailProveedor runs with
                ' the observations text.
                oControl.Data = pDatosDir

                If Not oControl.EnviarEmailProveedor(pObservaciones) Then
                    Sugerido_EnviarEmailProveedor = oControl.MSG_Error
                End If

            Else
                Sugerido_EnviarEmailProveedor = "Conexion invalida!"
            End If

        Catch ex As Exception
            Sugerido_EnviarEmailProveedor = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Obtener_Descuentos_Asociados(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As DataSet
        Sugerido_Obtener_Descuentos_Asociados = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Company, suggestion and article travel as arguments, not through Col. A rejected
                ' connection leaves Nothing, while a failed query gives an error DataSet.
                If oControl.Obtener_Descuentos_Asociados(pEmp_Id, pSugerido_Id, pArticulo_Id) Then
                    Sugerido_Obtener_Descuentos_Asociados = oControl.Data
                Else
                    Sugerido_Obtener_Descuentos_Asociados = GenereDSError(oControl.MSG_Error)
                End If
            End If

        Catch ex As Exception
            Sugerido_Obtener_Descuentos_Asociados = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_Actualizar_Descuento_Articulo(pconexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As String
        Sugerido_Actualizar_Descuento_Articulo = ""
        Try
            If ValidarConexion(pconexion) Then

                Dim oControl As New TSugerido(_Transaccion.Conexion)
                ' Discount update for one article and provider of one suggestion, all passed as
                ' arguments; "" on success, MSG_Error otherwise.
                If Not oControl.Actualizar_Descuento_Articulo_Sugerido(pEmp_Id, pSugerido_Id, pProv_Id, pArticulo_Id) Then
                    Sugerido_Actualizar_Descuento_Articulo = oControl.MSG_Error
                End If
            Else
                Sugerido_Actualizar_Descuento_Articulo = "Conexión invalida"
            End If

        Catch ex As Exception
            Sugerido_Actualizar_Descuento_Articulo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_ConsultarCola(pconexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long) As String
        Sugerido_ConsultarCola = ""
        Try
            If ValidarConexion(pconexion) Then

                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                ' The purchasing-centre id goes into Col.Centro_Compras, while branch and order
                ' ids travel as arguments. pPedido_Id is a Long, so order numbers above the
                ' Integer range pass through unchanged.
                oControl.Col.Centro_Compras = pCEDI_Id
                If Not oControl.Consultar_Cola_Sugerido(pSuc_Id, pPedido_Id) Then
                    Sugerido_ConsultarCola = oControl.MSG_Error
                End If
            Else
                Sugerido_ConsultarCola = "Conexión invalida"
            End If

        Catch ex As Exception
            Sugerido_ConsultarCola = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Sugerido_InsertExcel(pConexion As String, pDataTable As DataTable, pDatos As TRegSugeridoEncabezado) As String
        Sugerido_InsertExcel = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' Both table names start empty. The same variables are passed to the create call,
                ' the bulk detail insert and the drop call, so all three work on the same
                ' temporary tables.
                Dim TablaEncabezado As String = String.Empty
                Dim TablaDetalle As String = String.Empty

                ' The temporary tables are created (last argument False) before any transaction
                ' starts. If that fails, nothing is written and the result is MSG_Error.
                If oControl.CreaBorraTablasTemporales(pDataTable, TablaEncabezado, TablaDetalle, False) Then
                    ' Header and detail are written in one transaction. A failed header skips the
                    ' detail, and a failed detail rolls the header back too, so this path never
                    ' commits a header without its lines.
                    _Transaccion.BeginTransaction()
                    If oControl.InsertEncabezadoExcel() Then
                        If oControl.InsertDetalleExcelMasivo(pDataTable, TablaDetalle) Then
                            _Transaccion.Commit()
                        Else
                            _Transaccion.RollBack()
                        End If
                    Else
                        _Transaccion.RollBack()
                    End If
                    ' Called with True after either commit or rollback to remove the temporary
                    ' tables. It sits inside the Try, so an exception thrown earlier skips it and
                    ' only the connection close in Finally runs.
                    oControl.CreaBorraTablasTemporales(pDataTable, TablaEncabezado, TablaDetalle, True)
                End If
                ' The result is MSG_Error whether the transaction committed or rolled back, so an
                ' empty string is the only success signal.
                Sugerido_InsertExcel = oControl.MSG_Error
            Else
                Sugerido_InsertExcel = "Conexión inválida"
            End If
        Catch ex As Exception
            Sugerido_InsertExcel = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    '*****************************************************
    '********* MANEJO DE TABLA DETALLE SUGERIDO ***********
    '*****************************************************

    Public Function SugeridoDetalle_Insert(pConexion As String, pDatos As TRegSugeridoDetalle) As String
        SugeridoDetalle_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' Detail operations use TSugeridoDetalle but keep the same contract: "" on
                ' success, MSG_Error on a False result, ex.Message on an exception.
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col = pDatos
                If Not oControl.Insert() Then
                    SugeridoDetalle_Insert = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_Insert = "Conexión inválida"
            End If

        Catch ex As Exception
            SugeridoDetalle_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_Update(pConexion As String, pDatos As TRegSugeridoDetalle) As String
        SugeridoDetalle_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' The whole record in pDatos is handed to Modify, so fields the caller left unset
                ' reach Modify exactly as they are.
                If Not oControl.Modify() Then
                    SugeridoDetalle_Update = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_Update = "Conexión inválida"
            End If

        Catch ex As Exception
            SugeridoDetalle_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_Delete(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer, pLinea_ID As Integer) As String
        SugeridoDetalle_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                ' Company, suggestion and line together identify one detail row; all three must be
                ' set on Col before Remove.
                oControl.Col.Emp_ID = pEmp_ID
                oControl.Col.Sugerido_ID = pSugerido_ID
                oControl.Col.Linea_ID = pLinea_ID
                If Not oControl.Remove Then
                    SugeridoDetalle_Delete = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_Delete = "Conexión inválida"
            End If

        Catch ex As Exception
            SugeridoDetalle_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ListKey(pConexion As String, pEmp_ID As Integer, pSugerido_ID As Integer, pLinea_ID As Integer) As TRegSugeridoDetalle
        SugeridoDetalle_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_ID
                oControl.Col.Sugerido_ID = pSugerido_ID
                oControl.Col.Linea_ID = pLinea_ID
                ' As in Sugerido_ListKey, Nothing stands for both "line not found" and "lookup
                ' failed".
                If oControl.ListKey Then
                    SugeridoDetalle_ListKey = oControl.Col
                End If
            End If
        Catch ex As Exception
            SugeridoDetalle_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_List(pConexion As String, pParam As ParamFilter) As DataSet
        SugeridoDetalle_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                If oControl.List(pParam) Then
                    SugeridoDetalle_List = oControl.Data
                Else
                    SugeridoDetalle_List = GenereDSError(oControl.MSG_Error)
                End If
            Else
                SugeridoDetalle_List = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            SugeridoDetalle_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_Estadisticas(pConexion As String, pDatos As TRegSugeridoDetalle, pTipoFiltro As String, pEsTipoCEDI As Boolean) As DataSet
        SugeridoDetalle_Estadisticas = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col = pDatos
                ' pTipoFiltro arrives as text and is converted with CInt: "2" becomes 2, while
                ' "abc" throws InvalidCastException and comes back as an error DataSet. A False
                ' from Estadisticas, like a rejected connection, leaves Nothing with no message.
                If oControl.Estadisticas(CInt(pTipoFiltro), pEsTipoCEDI) Then
                    SugeridoDetalle_Estadisticas = oControl.Data
                End If
            End If

        Catch ex As Exception
            SugeridoDetalle_Estadisticas = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ListResumida(pConexion As String, pParam As ParamFilter) As DataSet
        SugeridoDetalle_ListResumida = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                ' Summarised variant of SugeridoDetalle_List with the same error handling,
                ' including an error DataSet for a rejected connection.
                If oControl.ListResumido(pParam) Then
                    SugeridoDetalle_ListResumida = oControl.Data
                Else
                    SugeridoDetalle_ListResumida = GenereDSError(oControl.MSG_Error)
                End If
            Else
                SugeridoDetalle_ListResumida = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            SugeridoDetalle_ListResumida = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_UpdateCantidad(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String
        SugeridoDetalle_UpdateCantidad = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                oControl.Col.Articulo_ID = pArticulo_Id
                ' Only the first table of pDatos is sent. A Nothing DataSet or one without tables
                ' throws, and the Catch turns that into ex.Message. The article id on Col limits
                ' the change to one article of the suggestion.
                If Not oControl.ModificarCantidades(pDatos.Tables(0)) Then
                    SugeridoDetalle_UpdateCantidad = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_UpdateCantidad = "Conexión inválida"
            End If

        Catch ex As Exception
            SugeridoDetalle_UpdateCantidad = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_UpdateCantidadMasivo(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pDatos As DataSet) As String
        SugeridoDetalle_UpdateCantidadMasivo = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                ' Same as SugeridoDetalle_UpdateCantidad, but no article is set on Col; only
                ' company and suggestion scope the quantities in Tables(0).
                If Not oControl.ModificarCantidadesMasivo(pDatos.Tables(0)) Then
                    SugeridoDetalle_UpdateCantidadMasivo = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_UpdateCantidadMasivo = "Conexión inválida"
            End If

        Catch ex As Exception
            SugeridoDetalle_UpdateCantidadMasivo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ObtenerProveedoresPorLinea(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As DataSet
        SugeridoDetalle_ObtenerProveedoresPorLinea = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                oControl.Col.Articulo_ID = pArticulo_Id

                ' Company, suggestion and article on Col are the query's only input, since
                ' ObtenerProveedoresXSugerido takes no arguments.
                If oControl.ObtenerProveedoresXSugerido() Then
                    SugeridoDetalle_ObtenerProveedoresPorLinea = oControl.Data
                Else
                    SugeridoDetalle_ObtenerProveedoresPorLinea = GenereDSError(oControl.MSG_Error)
                End If
            Else
                SugeridoDetalle_ObtenerProveedoresPorLinea = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            SugeridoDetalle_ObtenerProveedoresPorLinea = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ObtenerProveedoresExterioresXSugerido(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer) As DataSet
        SugeridoDetalle_ObtenerProveedoresExterioresXSugerido = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id

                ' Keyed by company and suggestion only, so the result covers the whole suggestion
                ' rather than one article.
                If oControl.ObtenerProveedoresExterioresXSugerido() Then
                    SugeridoDetalle_ObtenerProveedoresExterioresXSugerido = oControl.Data
                Else
                    SugeridoDetalle_ObtenerProveedoresExterioresXSugerido = GenereDSError(oControl.MSG_Error)
                End If
            Else
                SugeridoDetalle_ObtenerProveedoresExterioresXSugerido = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            SugeridoDetalle_ObtenerProveedoresExterioresXSugerido = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ObtenerProveedorActual(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pArticulo_Id As String) As Integer
        SugeridoDetalle_ObtenerProveedorActual = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                oControl.Col.Articulo_ID = pArticulo_Id

                ' On True the provider id is read back from the same Col. A False result, a
                ' rejected connection and an exception all return 0, so 0 stands for both "not
                ' found" and "failed".
                If oControl.ObtenerProveedorLineaSugerido Then
                    SugeridoDetalle_ObtenerProveedorActual = oControl.Col.Proveedor_ID
                End If

            End If

        Catch ex As Exception
            SugeridoDetalle_ObtenerProveedorActual = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_ObtenerBonificaciones(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet
        SugeridoDetalle_ObtenerBonificaciones = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Articulo_ID = pArticulo_Id
                ' Bonuses are looked up by company and article only; no suggestion id is set.
                If oControl.ObtenerBonificaciones() Then
                    SugeridoDetalle_ObtenerBonificaciones = oControl.Data
                Else
                    SugeridoDetalle_ObtenerBonificaciones = GenereDSError(oControl.MSG_Error)
                End If
            Else
                SugeridoDetalle_ObtenerBonificaciones = GenereDSError("Conexión invalida")
            End If

        Catch ex As Exception
            SugeridoDetalle_ObtenerBonificaciones = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_CambiarProveedor(pConexion As String, pEmp_Id As Integer, pSugerido_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As String
        SugeridoDetalle_CambiarProveedor = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                ' All five fields go onto Col because CambiarProveedor takes no arguments; a field
                ' left unset would reach it with its default value.
                oControl.Col.Emp_ID = pEmp_Id
                oControl.Col.Suc_ID = pSuc_Id
                oControl.Col.Sugerido_ID = pSugerido_Id
                oControl.Col.Articulo_ID = pArticulo_Id
                oControl.Col.Proveedor_ID = pProv_Id
                If Not oControl.CambiarProveedor() Then
                    SugeridoDetalle_CambiarProveedor = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_CambiarProveedor = "Conexión invalida"
            End If
        Catch ex As Exception
            SugeridoDetalle_CambiarProveedor = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function SugeridoDetalle_Eliminar(pconexion As String, pParam As ParamFilter) As String
        SugeridoDetalle_Eliminar = ""
        Try
            If ValidarConexion(pconexion) Then
                Dim oControl As New TSugeridoDetalle(_Transaccion.Conexion)
                ' Deletion is driven entirely by the filter in pParam; the keys are not set on Col
                ' here.
                If Not oControl.EliminarDetalle(pParam) Then
                    SugeridoDetalle_Eliminar = oControl.MSG_Error
                End If
            Else
                SugeridoDetalle_Eliminar = "Conexión invalida"
            End If

        Catch ex As Exception
            SugeridoDetalle_Eliminar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function AXC_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet
        AXC_Sucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The AXC methods use the catalogue class TArticuloXCompra but keep the same
                ' connection check, result convention and closing in Finally.
                Dim oControl As New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)
                If oControl.ObtenerNivelesLocalizacion(pParam) Then
                    AXC_Sucursal = oControl.Data
                Else
                    AXC_Sucursal = GenereDSError(oControl.MSG_Error)
                End If
            Else
                AXC_Sucursal = GenereDSError("Conexión invalida")
            End If
        Catch ex As Exception
            AXC_Sucursal = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function AXC_ActualizarMinMax(pConexion As String, pDatos As DataTable, pUsuarioModifica As Integer) As String
        AXC_ActualizarMinMax = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oControl As New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)
                If Not oControl.ActualizarMinMax(pDatos) Then
                    AXC_ActualizarMinMax = oControl.MSG_Error
                End If
            Else
                AXC_ActualizarMinMax = "Conexión invalida"
            End If

        Catch ex As Exception
            AXC_ActualizarMinMax = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function AXC_ValidacionCargaMasivaMinMax(pConexion As String, pDsArticulos As DataSet) As DataSet
        AXC_ValidacionCargaMasivaMinMax = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim oArticulo As New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)

                ' On True the validation result in oArticulo.Data is returned. A False result or a
                ' rejected connection leaves Nothing, and the control reference is released right
                ' after.
                If oArticulo.Validacion_Carga_Masiva(pDsArticulos) Then
                    AXC_ValidacionCargaMasivaMinMax = oArticulo.Data
                End If
                oArticulo = Nothing
            End If

        Catch ex As Exception
            AXC_ValidacionCargaMasivaMinMax = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function AXC_ActualizarMasivaMinMax(pConexion As String, pDsArticulos As DataSet, pUsuarioModifica As Integer) As String
        AXC_ActualizarMasivaMinMax = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oArticulo As New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)

                ' Here the modifying user id is forwarded together with the articles DataSet.
                If Not oArticulo.ActualizarMasivaMinMax(pDsArticulos, pUsuarioModifica) Then
                    AXC_ActualizarMasivaMinMax = oArticulo.MSG_Error
                End If
            Else
                AXC_ActualizarMasivaMinMax = "Conexión invalida"
            End If

        Catch ex As Exception
            AXC_ActualizarMasivaMinMax = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces _Errores with a fresh table holding one untyped column, "Errores". This discards
    ''' messages from any earlier run; RegistrarErrorGrid writes to column 0.
    ''' </summary>
    Private Sub ConstruirTableErrores()
        _Errores = New DataTable
        _Errores.Columns.Add("Errores")
    End Sub

    ''' <summary>
    ''' Replaces _Proveedores with a fresh one-column table. A column added without a type is a
    ''' String column, so provider numbers are stored as text.
    ''' </summary>
    Private Sub ConstruirTableProveedores()
        _Proveedores = New DataTable
        _Proveedores.Columns.Add("Proveedor")
    End Sub

    Public Function ValidaExcel(pConexion As String, pEmpId As Integer, pTipoProv As Integer, pCedi_Id As Integer, pDataTableExcel As DataTable, pProveedores As String) As DataSet
        ' A fresh DataSet is built on each call. When ValidaExcelMasivo returns False, or the
        ' connection is rejected, it is returned with no tables at all.
        ValidaExcel = New DataSet()
        Try
            ValidaExcel.Tables.Clear()
            ' Rebuilding both shared tables first keeps messages and providers from a previous
            ' call on this instance from carrying over.
            ConstruirTableErrores()
            ConstruirTableProveedores()

            If ValidarConexion(pConexion) Then
                Dim oControl As New TSugerido(_Transaccion.Conexion)

                ' The validation itself is done by TSugerido.ValidaExcelMasivo, which leaves its
                ' outcome as named tables in oControl.Data.
                If oControl.ValidaExcelMasivo(pEmpId, pTipoProv, pCedi_Id, pDataTableExcel, pProveedores) Then

                    With ValidaExcel
                        ' The "Error" table takes precedence: when it exists only the errors are
                        ' returned, renamed "Errores". Otherwise the "Proveedor" table is returned
                        ' as "Proveedores". If neither exists, Tables("Proveedor") yields Nothing,
                        ' Copy throws, and the Catch returns an error DataSet.
                        If oControl.Data.Tables.Contains("Error") Then
                            ' Copy is required because a DataTable can belong to only one DataSet;
                            ' adding the control's own table would throw ArgumentException.
                            .Tables.Add(oControl.Data.Tables("Error").Copy)
                            .Tables(0).TableName = "Errores"
                        Else
                            .Tables.Add(oControl.Data.Tables("Proveedor").Copy)
                            .Tables(0).TableName = "Proveedores"
                        End If

                    End With
                End If
            End If
        Catch ex As Exception
            ValidaExcel = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks the branch columns of a sheet and returns True when any error was found, so True
    ''' means invalid. Each caption must look like "Suc(n)" in any case, where n is a positive
    ''' number of an existing branch whose "Bodega_RecepcionMercaderia" parameter is not 0.
    ''' </summary>
    Private Function ValidaFormatoSucursal(pConexion As String, pEmpId As Integer, pDataTableSucursal As DataTable) As Boolean
        ValidaFormatoSucursal = False
        Dim BodegaError = ""
        ' Starts at 1 because column 0 holds the article codes. A table with only that column
        ' checks nothing and returns False.
        For i = 1 To pDataTableSucursal.Columns.Count - 1
            Dim ColSucursalCaption = pDataTableSucursal.Columns(i).Caption.ToLower
            ' A format failure only records a message; the split below still runs, so one bad
            ' caption can record more than one message.
            If Not ColSucursalCaption.StartsWith("suc(") Then
                RegistrarErrorGrid("Error de Formato Sucursal: " & pDataTableSucursal.Columns(i).Caption)
                ValidaFormatoSucursal = True
            ElseIf Not ColSucursalCaption.EndsWith(")") Then
                RegistrarErrorGrid("Error de Formato Sucursal: " & pDataTableSucursal.Columns(i).Caption)
                ValidaFormatoSucursal = True
            End If
            Dim arSepra As Char() = {"("c, ")"c}
            ' Splitting on both parentheses turns "suc(12)" into "suc", "12" and a trailing empty
            ' string, so Split(1) is the branch number.
            Dim Split() As String = ColSucursalCaption.Split(arSepra)

            Try
                ' And evaluates all three operands, so Split(1) > 0 runs even when IsNumeric is
                ' False. For "suc(abc)" the string-to-number conversion throws and the Catch
                ' reports "abc" as not an integer. For a caption without "(" Split(1) is out of
                ' range and the Catch reports Split(0).
                If Split(0).ToUpper = "SUC" And IsNumeric(Split(1)) And Split(1) > 0 Then
                    Dim pCatalogo As New TCatalogo
                    ' A Nothing from Sucursal_ListKey is treated as the branch number not
                    ' existing, and the warehouse check is skipped.
                    If IsNothing(pCatalogo.Sucursal_ListKey(pConexion, pEmpId, Split(1))) Then
                        RegistrarErrorGrid("Error: Sucursal No Existe, Número: " & Split(1))
                        ValidaFormatoSucursal = True
                    Else
                        ' A parameter value of 0 is treated as the branch having no goods-receipt
                        ' warehouse, which ValidaFormatoArticulo also looks up per branch.
                        If pCatalogo.ObtieneParametroSucursal(pConexion, pEmpId, Split(1), "Bodega_RecepcionMercaderia") = 0 Then
                            RegistrarErrorGrid("Error: En la Sucursal " & Split(1).ToString & " no existe la Bodega de Recepción de Mercadería")
                            ValidaFormatoSucursal = True
                        End If
                    End If
                Else
                    ' Reached for "suc(0)", which records "menor a 0. (0)". It is also reached for
                    ' another prefix with a positive number, such as "x(3)", which sets the flag
                    ' with only the earlier format message.
                    If Split(1) <= 0 Then
                        RegistrarErrorGrid("Error: Sucursal menor a 0. (" & Split(1) & ")")
                    End If
                    ValidaFormatoSucursal = True
                End If

            Catch
                ' Example "sucursal": StartsWith fails and records a format message. Split then
                ' gives the single element "sucursal", Split(1) throws, and this branch records
                ' "no es un entero. (sucursal)".
                If Split.Length = 1 Then
                    BodegaError = Split(0).ToString
                Else
                    BodegaError = Split(1).ToString
                End If

                RegistrarErrorGrid("Error: Número de Sucursal no es un entero. (" & BodegaError & ")")
                ValidaFormatoSucursal = True
            End Try

        Next

    End Function

    ''' <summary>
    ''' Validates the article column and then checks each code for purchase status, for stock in
    ''' each branch column's goods-receipt warehouse, and for a provider with a positive cost. It
    ''' returns True when any error was recorded, and it fills _Proveedores with the providers
    ''' found. A pProveedor of 0 is labelled "Local" in messages and any other value "Extranjero".
    ''' </summary>
    Private Function ValidaFormatoArticulo(pConexion As String, pEmpId As Integer, pProveedor As Integer, pDataTableArticulo As DataTable) As Boolean
        ValidaFormatoArticulo = False


        Try
            Dim Catalogo As New TCatalogo
            Dim DsArtActivosCompra As New DataSet
            Dim DtGrupoArticulo As New DataTable
            Dim DsArtXProv As New DataSet
            Dim pParamFilter As New ParamFilter
            Dim ArtExisteEnSucursal As Boolean = False
            Dim BodegaRecepcionMercaderia As Integer = 0
            Dim ArticuloEquivalente As String = ""
            Dim ArticulosCaptura As String = ""

            ' Each code is mapped through Determina_Equivalente before comparison, so an article
            ' and its equivalent count as the same code.
            Dim ArticulosBDControl As New TArticulo(_Transaccion.Conexion)

            For x As Integer = 0 To pDataTableArticulo.Rows.Count - 1
                ArticuloEquivalente = ArticulosBDControl.Determina_Equivalente(pEmpId, pDataTableArticulo.Rows(x)(0).ToString)

                ' Duplicates are found by searching the quoted list built so far. For rows "A",
                ' "B", "A", the list is "'A','B'" when x = 2, so "'A'" matches and the message
                ' names row 4 (x + 2).
                If ArticulosCaptura.Contains("'" & ArticuloEquivalente & "'") Then
                    RegistrarErrorGrid("Error: El código: " & ArticuloEquivalente & " o su equivalente en la fila " & x + 2 & " está duplicado.")
                    ValidaFormatoArticulo = True
                End If
                ' An empty equivalent is reported but still appended as "''", so a second empty
                ' row is also reported as a duplicate.
                If ArticuloEquivalente = "" Then
                    RegistrarErrorGrid("Error: En la fila " & x + 2 & " el código de artículo está vacío.")
                    ValidaFormatoArticulo = True
                End If

                ' ArticulosCaptura becomes a comma list of quoted codes, such as "'A','B'", which
                ' every later lookup receives.
                If x = 0 Then
                    ArticulosCaptura = "'" & ArticuloEquivalente & "'"
                Else
                    ArticulosCaptura = ArticulosCaptura & ",'" & ArticuloEquivalente & "'"
                End If

            Next


            ' A wrong header on column 0 records a message but leaves the result flag unchanged.
            If pDataTableArticulo.Columns(0).Caption <> "Articulo" Then
                RegistrarErrorGrid("Error de Formato en Columna: " & pDataTableArticulo.Columns(0).Caption)
            End If

            Dim DatosControl As New TSugerido(_Transaccion.Conexion)

            ' Each returned row holds the code in column 0 and the purchase-active flag in column
            ' 1. Each sheet row is matched by a linear scan over them.
            If DatosControl.VerificaArticuloActivoCompra(pEmpId, ArticulosCaptura) Then

                DsArtActivosCompra = DatosControl.Data

                For Each DatosLineaExcel As DataRow In pDataTableArticulo.Rows
                    ArticuloEquivalente = ArticulosBDControl.Determina_Equivalente(pEmpId, DatosLineaExcel(0).ToString)

                    If ArticuloEquivalente <> "" Then
                        For Each DatosArt As DataRow In DsArtActivosCompra.Tables(0).Rows
                            If ArticuloEquivalente = DatosArt(0) Then
                                ArtExisteEnSucursal = True
                                If CBool(DatosArt(1)) = False Then '---> No es un artículo de compra Activo
                                    RegistrarErrorGrid("Artículo está Inactivo para la compra , Código: " & DatosLineaExcel(0).ToString)
                                    ValidaFormatoArticulo = True
                                End If

                                Exit For
                            End If
                        Next
                        If Not ArtExisteEnSucursal Then
                            RegistrarErrorGrid("Artículo no existe, Código: " & DatosLineaExcel(0).ToString)
                            ValidaFormatoArticulo = True
                        End If
                        ' The existence flag is shared by all three loops, so it must be reset
                        ' after each row or one match would hide later misses.
                        ArtExisteEnSucursal = False
                    End If
                Next

            End If

            For j As Integer = 1 To pDataTableArticulo.Columns.Count - 1
                Dim CaptionArrayParent As String = pDataTableArticulo.Columns(j).Caption
                Dim arSepra As Char() = {"("c, ")"c}
                Dim SplitParent() As String = CaptionArrayParent.Split(arSepra)

                ' SplitParent(1) is the text between the parentheses, e.g. "7" from "Suc(7)". A
                ' caption without "(" throws here and ends the whole validation through the Catch.
                BodegaRecepcionMercaderia = Catalogo.ObtieneParametroSucursal(pConexion, pEmpId, SplitParent(1), "Bodega_RecepcionMercaderia")
                ' A missing warehouse is recorded, but the lookup below still runs with warehouse
                ' 0.
                If BodegaRecepcionMercaderia = 0 Then
                    RegistrarErrorGrid("Error: En la Sucursal " & SplitParent(1).ToString & " no existe la Bodega de Recepción de Mercadería")
                    ValidaFormatoArticulo = True
                End If

                Dim objDefault As New TSugerido(_Transaccion.Conexion)
                ' The per-warehouse rows add column 2, where 0 means the article is not present in
                ' that warehouse.
                If objDefault.VerificaArticuloActivoxBodega(pEmpId, SplitParent(1), BodegaRecepcionMercaderia, ArticulosCaptura) Then

                    DsArtActivosCompra = objDefault.Data

                    For Each DatosLineaExcel As DataRow In pDataTableArticulo.Rows
                        ArticuloEquivalente = ArticulosBDControl.Determina_Equivalente(pEmpId, DatosLineaExcel(0).ToString)

                        ' Rows whose code appears twice or more in column 0 are skipped, since
                        ' they were already reported as duplicates. The check compares the
                        ' equivalent with the raw cell text, so it only matches when the two are
                        ' equal.
                        If Me.ArticuloEstaHojaExcel(pDataTableArticulo, ArticuloEquivalente) = False Then
                            If ArticuloEquivalente <> "" Then
                                For Each DatosArt As DataRow In DsArtActivosCompra.Tables(0).Rows
                                    If ArticuloEquivalente = DatosArt(0) Then
                                        ArtExisteEnSucursal = True
                                        If CBool(DatosArt(1)) = False Then
                                            RegistrarErrorGrid("Error: Artículo está Inactivo en la Sucursal " & SplitParent(1).ToString & ", Código: " & DatosLineaExcel(0).ToString)
                                            ValidaFormatoArticulo = True
                                        End If
                                        If CInt(DatosArt(2)) = 0 Then
                                            RegistrarErrorGrid("Error: Artículo " & DatosLineaExcel(0).ToString & " no existe en esta bodega: " & BodegaRecepcionMercaderia & " para la Sucursal: " & SplitParent(1).ToString)
                                            ValidaFormatoArticulo = True
                                        End If

                                        Exit For
                                    End If
                                Next
                                If Not ArtExisteEnSucursal Then
                                    RegistrarErrorGrid("Error: Artículo No Existe en la Sucursal " & SplitParent(1).ToString & ", Código: " & DatosLineaExcel(0).ToString)
                                    ValidaFormatoArticulo = True
                                End If
                                ArtExisteEnSucursal = False
                            End If
                        End If

                    Next
                Else
                    ' A False result from the warehouse query is reported as an empty warehouse
                    ' and marks the sheet invalid.
                    RegistrarErrorGrid("Error: No Existen Artículos en esta Bodega: " & BodegaRecepcionMercaderia)
                    ValidaFormatoArticulo = True
                End If


            Next

            Dim BdArticulosXProv = New TArticuloXProveedor(_Transaccion.Conexion)

            ' Rows of the provider lookup hold code, provider id and cost in columns 0, 1 and 2.
            If BdArticulosXProv.PrimerProveedorxArticulo(pEmpId, pProveedor, ArticulosCaptura) Then
                DsArtXProv = BdArticulosXProv.Data

                For Each DatosExcel As DataRow In pDataTableArticulo.Rows
                    ArticuloEquivalente = ArticulosBDControl.Determina_Equivalente(pEmpId, DatosExcel(0).ToString)

                    For Each DatosAXP As DataRow In DsArtXProv.Tables(0).Rows
                        If ArticuloEquivalente = DatosAXP(0) Then
                            ArtExisteEnSucursal = True
                            ' A cost of zero or less is reported, and Exit For skips provider
                            ' registration for that article. The existence flag is already True,
                            ' so no "not associated" message follows.
                            If CDbl(DatosAXP(2)) <= 0 Then
                                RegistrarErrorGrid("Error: Artículo " & DatosExcel(0).ToString & " con costo menor o igual a 0")
                                ValidaFormatoArticulo = True
                                Exit For
                            End If
                            ' Each provider number is added only once, so _Proveedores lists
                            ' distinct providers in the order first met.
                            If Not ProveedorExiste(_Proveedores, CInt(DatosAXP(1))) Then
                                RegistrarProveedorGrid(CInt(DatosAXP(1)))
                            End If
                            Exit For
                        End If
                    Next

                    ' Empty codes are not skipped in this loop, so they are reported as not
                    ' associated with any provider.
                    If Not ArtExisteEnSucursal Then
                        RegistrarErrorGrid("Error: Artículo " & DatosExcel(0).ToString & " no está asociado a ningún Proveedor " & IIf(pProveedor = 0, "Local", "Extranjero"))
                        ValidaFormatoArticulo = True
                    End If
                    ArtExisteEnSucursal = False
                Next
            End If

        Catch ex As Exception
            ' Any exception ends the whole check with one message and marks the sheet invalid;
            ' messages recorded before it are kept.
            RegistrarErrorGrid("Error al validar artículos. (" & ex.Message & ")")
            ValidaFormatoArticulo = True
        Finally
            ' Closes the shared connection itself, so the connection is closed when this helper
            ' returns, whatever the caller does next.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks every quantity cell in the columns after the first, and returns True when any cell is
    ''' negative, blank or not a number.
    ''' </summary>
    Private Function ValidaFormatoCantidad(pDataTableCantidad As DataTable) As Boolean
        ValidaFormatoCantidad = False
        For R As Integer = 0 To pDataTableCantidad.Rows.Count - 1
            ' The first row whose article cell is DBNull ends the scan, so rows after a blank
            ' article row are never checked.
            If IsDBNull(pDataTableCantidad.Rows(R)(0)) Then
                Exit For
            End If
            For C As Integer = 1 To pDataTableCantidad.Columns.Count - 1
                Try
                    ' CDbl converts text using the current culture. "5" passes, while "-3" records
                    ' a negative-quantity message.
                    If CDbl(pDataTableCantidad.Rows(R)(C)) < 0 Then
                        RegistrarErrorGrid("Error: Artículo con cantidad menor a 0, Artículo: " & pDataTableCantidad.Rows(R)(0).ToString & ", Cantidad: " & pDataTableCantidad.Rows(R)(C).ToString)
                        ValidaFormatoCantidad = True
                        ' Continue For applies to the column loop here, moving on to the next cell
                        ' of the same row.
                        Continue For
                    End If
                Catch ex As Exception
                    ' CDbl throws on DBNull and on text such as "abc", and the two cases get
                    ' different messages. An empty string is not DBNull, so it is reported as
                    ' erroneous rather than blank.
                    If IsDBNull(pDataTableCantidad.Rows(R)(C)) Then
                        RegistrarErrorGrid("Error: Artículo con cantidad en blanco, Artículo: " & pDataTableCantidad.Rows(R)(0).ToString)
                    Else
                        RegistrarErrorGrid("Error: Artículo con cantidad errónea, Artículo: " & pDataTableCantidad.Rows(R)(0).ToString & ", Cantidad: " & pDataTableCantidad.Rows(R)(C).ToString)
                    End If
                    ValidaFormatoCantidad = True
                End Try
            Next

        Next
    End Function

    ''' <summary>
    ''' Returns True when Articulo appears in column 0 at least twice, stopping at the second match.
    ''' Empty cells never count, and a single occurrence returns False.
    ''' </summary>
    Private Function ArticuloEstaHojaExcel(DataTableArticulo As DataTable, Articulo As String) As Boolean
        ArticuloEstaHojaExcel = False
        Dim Contador = 0
        For row As Integer = 0 To DataTableArticulo.Rows.Count - 1
            If Articulo = DataTableArticulo.Rows(row)(0).ToString And Not String.IsNullOrEmpty(DataTableArticulo.Rows(row)(0).ToString) Then
                Contador = Contador + 1
                If Contador = 2 Then
                    ArticuloEstaHojaExcel = True
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Scans every row without stopping at a match. Values come back from the String column, e.g.
    ''' "17" is read as 17 by CInt.
    ''' </summary>
    Private Function ProveedorExiste(ListaProveedores As DataTable, ProveedorNuevo As Integer) As Boolean
        ProveedorExiste = False
        For i As Integer = 0 To ListaProveedores.Rows.Count - 1
            If ProveedorNuevo = CInt(ListaProveedores.Rows(i)(0)) Then
                ProveedorExiste = True
            End If
        Next
    End Function

    ''' <summary>
    ''' Skips the catalogue lookup and returns False when Prov_Id is empty. Non-numeric ids make
    ''' CInt throw, and nothing here catches it. It neither calls ValidarConexion nor closes the
    ''' connection.
    ''' </summary>
    Public Function ValidaProveedorActivo(pConexion As String, Emp_Id As String, Prov_Id As String) As Boolean
        ValidaProveedorActivo = False
        Dim Catalogo As New TCatalogo
        If Prov_Id <> "" Then
            ValidaProveedorActivo = Catalogo.Proveedor_Validar_Activo(pConexion, CInt(Emp_Id), CInt(Prov_Id))
        End If
    End Function

    ''' <summary>
    ''' Appends one message to column 0 of _Errores, which ConstruirTableErrores must have created.
    ''' </summary>
    Private Sub RegistrarErrorGrid(GridError As String)
        Dim NewRow As DataRow = _Errores.NewRow()
        NewRow(0) = GridError
        _Errores.Rows.Add(NewRow)
    End Sub

    ''' <summary>
    ''' The integer is written into the String column, so it is stored in its text form, e.g. 17 as
    ''' "17".
    ''' </summary>
    Private Sub RegistrarProveedorGrid(GridProveedor As Integer)
        Dim NewRow As DataRow = _Proveedores.NewRow()
        NewRow(0) = GridProveedor
        _Proveedores.Rows.Add(NewRow)
    End Sub

End Class
