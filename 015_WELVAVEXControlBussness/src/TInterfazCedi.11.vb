' Takes third-party inventory adjustments and physical counts that arrive as control rows carrying
' a delivery reference, and posts them as inventory documents on the shared transaction
' connection. Each routine checks the CEDI interface log for the reference in Referencia2. It then
' loads the delivery lines through TCediInterfaz into the Data table LORLEREN_SELTAVEX_ENV_ENTREGA
' and compares their line and item counts with the control row. Adjustments become a TMovimiento
' header plus detail that is inserted and then applied; counts become a TConteoProducto header
' with one detail per line and are then applied. Errors are written back to the control row or the
' failing line, and a processed document removes its control row and writes a success entry to the
' log.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Compras
Imports WELVAVEX.Indicadores
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports WELVAVEX.Reportes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Policy

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

#Region "Recepcion Ajuste SQL "
    ''' <summary>
    ''' Returns True when the adjustment was posted, or when the lookup produced no delivery table.
    ''' Returns False when the reference is already in the log, and after any error, because every
    ''' Throw below ends in the Catch.
    ''' </summary>
    Private Function Proceso_Recepcion_Ajuste_SQL(pInterfazMasiva As TCediInterfazMasiva, pInterfaz As TCediInterfaz, pDrControl As DataRow) As Boolean
        Try
            Dim Int_CantErrores As Integer = 0
            Dim __Conteo As New TConteoEntrada(_Transaccion.Conexion)

            Dim __BitacoraInterfaz As New WELVAVEX.InterfazCedi.TBitacoraInterfaz(_Transaccion.Conexion)
            ' This filter is built once and reused at the end, with the new Mov_Id added, to write
            ' the success entry for the same reference.
            Dim Filtro As New WELVAVEX.AccesoTablas.ParamFilter
            Filtro.Empresa = pInterfazMasiva.ColsAjuste.Emp_Id
            Filtro.Sucursal = pInterfazMasiva.ColsAjuste.Suc_Id
            Filtro.Bodega = pInterfazMasiva.ColsAjuste.Bodega_Id
            Filtro.TipoFiltro = TParam.BITACORA_CEDI
            Filtro.Estado = CStr(1)
            Filtro.Filtrar_x_Tipo = True
            Filtro.Nombre = "MIN"
            Filtro.Filtro = "Documento_Referencia"
            Filtro.Referencia = pDrControl("Referencia2")
            ' When the log lookup for Referencia2 returns True, the control row is removed and
            ' nothing is posted. The result of the removal is not checked here.
            If __BitacoraInterfaz.List(Filtro) Then
                pInterfaz.Remove_Control_Entrega_SQL(pDrControl)
                Return False
            End If

            pInterfazMasiva.ColsTipoMovimiento.Emp_Id = pInterfazMasiva.ColsAjuste.Emp_Id
            ' Referencia3 carries the movement type id. The same value is sent below as
            ' Numero_Solicitud in the delivery request.
            pInterfazMasiva.ColsTipoMovimiento.Tipo_Id = pDrControl("Referencia3")
            If Not pInterfazMasiva.Obtener_Tipo_Movimiento() Then
                _MsgError = pInterfazMasiva.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            If IsNothing(pInterfazMasiva.ColsTipoMovimiento) Then
                _MsgError = "Hubo un error al obtener el tipo de movimiento para la empresa: " + pInterfazMasiva.ColsAjuste.Emp_Id.ToString
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' Only Suma and Resta are accepted, because the loop below signs each quantity and
            ' checks stock from these two cases alone.
            If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento <> Tipo_Mov_Clasificacion.Suma And pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento <> Tipo_Mov_Clasificacion.Resta Then
                _MsgError = "Hubo un error, el tipo de movimiento no es el aceptado, movimiento: " + pInterfazMasiva.ColsTipoMovimiento.Tipo_Id.ToString
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If
            ' A one-row request table built from the control row's references. List_Entrega_SQL
            ' uses it to fill pInterfaz.Data with the delivery lines.
            Dim __DtEntrega As DataTable = pInterfaz.GenerarTablaEntrega
            Dim __DrNew = __DtEntrega.NewRow
            __DrNew.Item("Numero_Entrega") = pDrControl("Referencia2")
            __DrNew.Item("ID_Farmacia") = 0
            __DrNew.Item("Numero_Solicitud") = pDrControl("Referencia3")
            __DrNew.Item("Tipo_Pedido") = "A"
            __DtEntrega.Rows.Add(__DrNew)
            If Not pInterfaz.List_Entrega_SQL(__DrNew, False) Then
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' When the lookup yields no delivery table, the method falls through to Return True
            ' without posting anything or touching the control row.
            If pInterfaz.Data.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") Then
                ' The number of delivery rows must equal Cantidad_Lineas exactly. For example, 5
                ' rows against a control value of 6 rejects the whole delivery.
                If pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count <> pDrControl("Cantidad_Lineas") Then
                    _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                ' Only the first row's Cantidad_Items is compared, and it may not exceed the
                ' control value. 12 against 12 passes, while 13 against 12 is rejected.
                If Not (pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items") <= pDrControl("Cantidad_Items")) Then
                    _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                Dim __DtDetalle As DataTable = GenerarTablaMovimientoDetalle()
                Dim __Total As Double = 0
                Dim __PrecioTotal As Double = 0
                ' A bad line is marked and skipped rather than aborting the loop. Every faulty
                ' line therefore gets its own message before the control row is flagged below.
                For Each Dr As DataRow In pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows
                    Dim Filtro2 As New WELVAVEX.AccesoTablas.ParamFilter
                    Filtro2.Empresa = pInterfazMasiva.ColsAjuste.Emp_Id
                    Filtro2.Sucursal = pInterfazMasiva.ColsAjuste.Suc_Id
                    Filtro2.Articulo = Dr.Item("ID_Producto")
                    Filtro2.Bodega = pInterfazMasiva.ColsAjuste.Bodega_Id

                    Dim __Libro As TRegAXBXS = Nothing
                    __Libro = Articulo_ListKey(Filtro2)

                    If IsNothing(__Libro) Then
                        _MsgError = "Hubo un error al obtener el artículo: " + Dr.Item("ID_Producto").ToString
                        pInterfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, Dr)
                        Int_CantErrores += 1
                        Continue For
                    End If
                    If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Resta Then
                        ' Stock is checked net of committed quantity. With Existencia 10 and
                        ' Comprometido 3, a quantity of 7 leaves 0 and passes, while 8 leaves -1
                        ' and the line is rejected.
                        If __Libro.Existencia - __Libro.Comprometido - Dr.Item("Cantidad_Entregada") < 0 Then
                            _MsgError = "La existencia es menor a la cantidad del ajuste"
                            pInterfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, Dr)
                            Int_CantErrores += 1
                            Continue For
                        End If
                    End If

                    Dim __DdMovDetalle As DataRow = __DtDetalle.NewRow
                    ' Format rounds the cost to two decimals before it is converted back to
                    ' Double, so 12.3456 becomes 12.35. The unrounded cost is kept separately in
                    ' the bruto and anterior columns.
                    Dim __Costo_Actual As Double = Format(__Libro.Costo_Actual, "###,##0.00")
                    __DdMovDetalle.Item("Emp_Id") = pInterfazMasiva.ColsAjuste.Emp_Id
                    __DdMovDetalle.Item("Suc_Id") = pInterfazMasiva.ColsAjuste.Suc_Id
                    __DdMovDetalle.Item("Bodega_Id") = pInterfazMasiva.ColsAjuste.Bodega_Id
                    __DdMovDetalle.Item("Mov_Id") = 0
                    __DdMovDetalle.Item("Detalle_Id") = 0
                    __DdMovDetalle.Item("Articulo_Id") = Dr.Item("ID_Producto")
                    __DdMovDetalle.Item("Articulo_Nombre") = __Libro.Articulo_Nombre
                    __DdMovDetalle.Item("Detalle_Fecha") = Now
                    __DdMovDetalle.Item("Detalle_Bulto") = 0
                    ' The stored quantity carries the direction. Delivering 4 gives 4 for Suma and
                    ' -4 for Resta, while the received and firme columns below keep the unsigned
                    ' 4.
                    __DdMovDetalle.Item("Detalle_Cantidad") = IIf(pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Suma, Dr.Item("Cantidad_Entregada"), (Dr.Item("Cantidad_Entregada") * (-1)))
                    __DdMovDetalle.Item("Detalle_Cantidad_Rec") = Dr.Item("Cantidad_Entregada")
                    __DdMovDetalle.Item("Detalle_Cantidad_Consignacion") = 0
                    __DdMovDetalle.Item("Detalle_Cantidad_Firme") = Dr.Item("Cantidad_Entregada")
                    __DdMovDetalle.Item("Detalle_Costo_Bruto_Unitario") = __Libro.Costo_Actual
                    __DdMovDetalle.Item("Detalle_Costo_Unitario") = __Costo_Actual
                    __DdMovDetalle.Item("Detalle_Precio_Unitario") = __Libro.Precio
                    ' The subtotal uses the rounded cost and the unsigned delivered quantity, so
                    ' it is positive for both Suma and Resta.
                    __DdMovDetalle.Item("Detalle_SubTotal") = (__Costo_Actual * Dr.Item("Cantidad_Entregada"))
                    __DdMovDetalle.Item("Detalle_Costo_Unitario_Ant") = __Libro.Costo_Actual
                    __DdMovDetalle.Item("Detalle_Costo_Bruto_Anterior") = 0.0
                    __DdMovDetalle.Item("Detalle_Estado") = "GU"
                    __DdMovDetalle.Item("Articulo_Codigo_Principal") = __Libro.Codigo_Principal
                    __DdMovDetalle.Item("Articulo_Decimales") = __Libro.Articulo_Decimales
                    __DdMovDetalle.Item("Detalle_Exceso") = 0
                    __DtDetalle.Rows.Add(__DdMovDetalle)

                    __PrecioTotal += (__Libro.Precio * Dr.Item("Cantidad_Entregada"))
                    ' The cost total adds rounded cost times the absolute quantity. Lines of 12.35
                    ' x 4 and 5.00 x 2 give 49.40 + 10.00 = 59.40, which becomes both Mov_Subtotal
                    ' and Mov_Total.
                    __Total += __Costo_Actual * Math.Abs(Dr.Item("Cantidad_Entregada"))
                Next
                ' The total is rounded to two decimals once more through Format before it is
                ' stored on the header.
                __Total = Format(__Total, "###,##0.00")
                Dim __DtMovimiento As DataTable = GenerarTablaMovimientoEncabezado()
                Dim __DrMovimiento = __DtMovimiento.NewRow
                __DrMovimiento.Item("Emp_Id") = pInterfazMasiva.ColsAjuste.Emp_Id
                __DrMovimiento.Item("Suc_Id") = pInterfazMasiva.ColsAjuste.Suc_Id
                __DrMovimiento.Item("Bodega_Id") = pInterfazMasiva.ColsAjuste.Bodega_Id
                __DrMovimiento.Item("Mov_Id") = 0
                __DrMovimiento.Item("Tipo_Id") = pInterfazMasiva.ColsTipoMovimiento.Tipo_Id
                __DrMovimiento.Item("Usuario_Id") = 3
                __DrMovimiento.Item("Suc_Destino") = 0
                __DrMovimiento.Item("Bodega_Destino") = 0
                __DrMovimiento.Item("Mov_Tipo_Ajuste") = 1
                __DrMovimiento.Item("Mov_Subtotal") = __Total
                __DrMovimiento.Item("Mov_Total") = __Total
                __DrMovimiento.Item("Mov_Precio_Total") = __PrecioTotal
                __DrMovimiento.Item("Mov_Comentario") = "Creado a partir de Interfaz Tercero"
                __DrMovimiento.Item("Mov_Utilizado") = 0
                __DrMovimiento.Item("Mov_Interbodega") = 0
                __DrMovimiento.Item("Mov_Aplicar_Consignacion") = 0
                __DrMovimiento.Item("Mov_Usuario_Aplica") = 3
                __DrMovimiento.Item("Mov_Usuario_Anula") = 0
                __DrMovimiento.Item("Mov_Usuario_Recibe") = 0
                __DrMovimiento.Item("Mov_Estado") = "GU"
                __DrMovimiento.Item("Mov_Fecha") = Now
                __DrMovimiento.Item("Mov_Fecha_Aplicado") = Now
                ' Dates for events that have not happened yet are filled with 1900-01-01 rather
                ' than left empty.
                __DrMovimiento.Item("Mov_Fecha_Anulado") = CDate("1900-01-01")
                __DrMovimiento.Item("Mov_Fecha_Despachado") = CDate("1900-01-01")
                __DrMovimiento.Item("Mov_Fecha_Impreso") = CDate("1900-01-01")
                __DrMovimiento.Item("Mov_Fecha_Ingreso") = CDate("1900-01-01")
                __DrMovimiento.Item("Mov_Fecha_Recibido") = CDate("1900-01-01")
                __DrMovimiento.Item("Mov_Origen") = ""
                __DtMovimiento.Rows.Clear()
                __DtMovimiento.Rows.Add(__DrMovimiento)
                Dim __Movimiento As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
                Dim __DsMovimiento As Object = New DataSet
                ' The header table is added first and the detail table second, and the whole
                ' DataSet becomes the movement's Data for Insert and Aplicar.
                __DsMovimiento.Tables.Add(__DtMovimiento)
                __DsMovimiento.Tables.Add(__DtDetalle)
                __Movimiento.Data = __DsMovimiento

                ' Posting is all or nothing. A single rejected line means no movement is inserted,
                ' and the control row is kept with the message "Detalle con errores".
                If Int_CantErrores = 0 Then
                    If Not __Movimiento.Insert Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(__Movimiento.MSG_Error, pDrControl)
                        Throw New Exception(__Movimiento.MSG_Error)
                    Else
                        ' After a successful Insert, the header row is switched from GU to AP and
                        ' the change is accepted. Aplicar then works on the same Data.
                        __DrMovimiento.Item("Mov_Estado") = "AP"
                        __DrMovimiento.AcceptChanges()
                        If Not __Movimiento.Aplicar Then
                            pInterfaz.Modify_Mensaja_Error_Control_SQL(__Movimiento.MSG_Error, pDrControl)
                            Throw New Exception(__Movimiento.MSG_Error)
                        End If
                    End If

                    ' The control row is removed only after Insert and Aplicar both succeeded.
                    If Not pInterfaz.Remove_Control_Entrega_SQL(pDrControl) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If
                Else
                    ' The thrown exception is caught below, so the method returns False and the
                    ' control row stays for a later run.
                    pInterfaz.Modify_Mensaja_Error_Control_SQL("Detalle con errores", pDrControl)
                    Throw New Exception("Detalle con errores")
                End If

                Int_CantErrores = 0
                ' The Mov_Id read here comes from the movement's Col after Insert. It is added to
                ' the filter so the success log entry points to the created movement.
                Filtro.Id = __Movimiento.Col.Mov_Id
                Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el ajuste desde interfaz tercero de manera exitosa.", "EX", Filtro)
            End If
            Return True
        Catch ex As Exception
            ' Every failure path ends here. The message is saved and kept in _MsgError, and False
            ' is returned to the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Recepcion Toma Fisica SQL "
    ''' <summary>
    ''' Returns True when the count was applied. It also returns True when some lines had unknown
    ''' articles, in which case Aplicar is skipped. It returns False when the reference is already
    ''' logged, when the header insert fails, or after any thrown error.
    ''' </summary>
    Private Function Proceso_Recepcion_TomaFisica_SQL(pInterfazMasiva As TCediInterfazMasiva, pInterfaz As TCediInterfaz, pDrControl As DataRow) As Boolean
        Try
            Dim __Conteo As New TConteoProducto(_Transaccion.Conexion)
            Dim cantError As Integer = 0
            Dim Int_EmpId As Integer = pInterfazMasiva.ColsAjuste.Emp_Id
            Dim Int_SucId As Integer = pInterfazMasiva.ColsAjuste.Suc_Id
            Dim Int_BodegaId As Integer = pInterfazMasiva.ColsAjuste.Bodega_Id

            Dim __BitacoraInterfaz As New WELVAVEX.InterfazCedi.TBitacoraInterfaz(_Transaccion.Conexion)
            Dim Filtro As New WELVAVEX.AccesoTablas.ParamFilter
            Filtro.Empresa = Int_EmpId
            Filtro.Sucursal = Int_SucId
            Filtro.Bodega = Int_BodegaId
            Filtro.TipoFiltro = TParam.BITACORA_CEDI
            Filtro.Estado = CStr(1)
            Filtro.Filtrar_x_Tipo = True
            Filtro.Nombre = "MIN"
            Filtro.Filtro = "Documento_Referencia"
            Filtro.Referencia = pDrControl("Referencia2")
            ' Same duplicate check as for adjustments: a log match removes the control row and
            ' stops before anything is created.
            If __BitacoraInterfaz.List(Filtro) Then
                pInterfaz.Remove_Control_Entrega_SQL(pDrControl)
                Return False
            End If

            Dim __DtEntrega As DataTable = pInterfaz.GenerarTablaEntrega
            Dim __DrNew = __DtEntrega.NewRow
            __DrNew.Item("Numero_Entrega") = pDrControl("Referencia2")
            __DrNew.Item("ID_Farmacia") = 0
            ' For a physical count the request carries only the delivery number and the type TF,
            ' with no Numero_Solicitud.
            __DrNew.Item("Tipo_Pedido") = "TF"
            __DtEntrega.Rows.Add(__DrNew)
            If Not pInterfaz.List_Entrega_SQL(__DrNew, False) Then
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            If pInterfaz.Data.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") Then
                ' The same exact line-count check and first-row item-count check are applied as
                ' for adjustments.
                If pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count <> pDrControl("Cantidad_Lineas") Then
                    _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                If Not (pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items") <= pDrControl("Cantidad_Items")) Then
                    _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                Dim __Articulo As New TArticulo(_Transaccion.Conexion)
                ' The count header is filled with state GU and Tipo_TF set to 1 before any line is
                ' validated.
                With __Conteo.Col
                    .Emp_id = Int_EmpId
                    .Suc_id = Int_SucId
                    .Bodega_id = Int_BodegaId
                    .Tipo = 0
                    .Conteo_id = 0
                    .Fecha_Inicio = Now
                    .Fecha = Now
                    .Estado = "GU"
                    .Fecha_Aplica = CDate("1900-01-01")
                    .Usuario_Aplica = 0
                    .Tipo_TF = 1
                End With

                ' A failed header insert marks the control row and returns False directly, without
                ' going through the Catch.
                If Not __Conteo.Insert Then
                    pInterfaz.Modify_Mensaja_Error_Control_SQL(__Conteo.MSG_Error, pDrControl)
                    Return False
                End If

                For Each Dr As DataRow In pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows
                    Dim Filtro2 As New WELVAVEX.AccesoTablas.ParamFilter
                    Filtro2.Empresa = Int_EmpId
                    Filtro2.Sucursal = Int_SucId
                    Filtro2.Articulo = Dr.Item("ID_Producto")
                    Filtro2.Bodega = Int_BodegaId

                    Dim __Libro As TRegAXBXS = Nothing
                    __Libro = Articulo_ListKey(Filtro2)

                    ' An unknown article marks both its line and the control row. The count is
                    ' then not applied and the control row is kept for a later run.
                    If IsNothing(__Libro) Then
                        _MsgError = "Hubo un error al obtener el artículo: " + Dr.Item("ID_Producto").ToString
                        pInterfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, Dr)
                        pInterfaz.Modify_Mensaja_Error_Control_SQL("Detalle con errores", pDrControl)
                        cantError += 1
                        Continue For
                    End If

                    ' Each detail is tied to its header through the Conteo_id that Insert left in
                    ' __Conteo.Col.
                    With __Conteo.ColDetalle
                        .Emp_id = Int_EmpId
                        .Suc_id = Int_SucId
                        .Bodega_id = Int_BodegaId
                        .Tipo = 0
                        .Conteo_id = __Conteo.Col.Conteo_id
                        .Articulo_id = Dr.Item("ID_Producto")
                        .Existencia_Inicio = 0
                        ' The delivered quantity is stored as the counted stock. The starting and
                        ' final stock are written as 0 here.
                        .Existencia_Conteo = Dr.Item("Cantidad_Entregada")
                        .Existencia_Final = 0
                        .Costo_Actual = __Libro.Costo_Actual
                        .Estado = "GU"
                        .Mov_id = 0
                    End With

                    ' A failed line insert aborts the whole count through the Catch. This differs
                    ' from an unknown article, which only skips its own line.
                    If Not __Conteo.InsertDetalle Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(__Conteo.MSG_Error, pDrControl)
                        Throw New Exception(__Conteo.MSG_Error)
                    End If
                Next
                ' With any rejected line, the lines already inserted stay in an unapplied GU
                ' count. Aplicar, the control-row removal and the log entry are all skipped, yet
                ' True is returned.
                If cantError > 0 Then
                    Return True
                End If
            End If

            ' Applying the count happens only after all lines were inserted without error, and it
            ' must succeed before the control row is removed.
            If Not __Conteo.Aplicar Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(__Conteo.MSG_Error, pDrControl)
                Throw New Exception(__Conteo.MSG_Error)
            End If

            If Not pInterfaz.Remove_Control_Entrega_SQL(pDrControl) Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' The success entry reuses the duplicate-check filter with the count's id, under the
            ' same Referencia2.
            Filtro.Id = __Conteo.Col.Conteo_id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la toma física desde interfaz tercero de manera exitosa.", "EX", Filtro)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
