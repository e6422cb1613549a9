' Turns a third-party delivery control record into an applied warehouse dispatch for the order it
' refers to. The control row supplies the branch, the delivery number and the order id, plus the
' expected line and item totals. The method checks the interface log for an already processed
' delivery, loads the order header and detail into pInterfazMasiva, and loads the delivery lines
' into pInterfaz. Each delivery line is matched to an order detail line and to warehouse stock to
' build the dispatch detail table. When every line passes, one transaction inserts the dispatch,
' sets its units from configuration and applies it; afterwards the success is logged and the
' control record deleted.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.Facturacion
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.InterfazConta

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

    ''' <summary>
    ''' Returns True after the dispatch is committed and the control record removed. Most rejections
    ''' write their reason to the control row or to the failing delivery line before returning
    ''' False. The caller must have set ColsPedido's company and warehouse, because the duplicate
    ''' check reads them before the order is loaded.
    ''' </summary>
    Private Function Proceso_Recepcion_Pedido_SQL(ByVal pInterfazMasiva As TCediInterfazMasiva, ByVal pInterfaz As TCediInterfaz, ByVal pDrControl As DataRow) As Boolean
        Dim TransaccionAbierta As Boolean = False
        Try
            Dim Bit As New TBitacoraInterfaz(_Transaccion.Conexion)
            Dim Productos_Existencia_Cero As Integer = 0

            'Validar si la entrega ya fue procesada
            '====================================================================================================================================
            Dim Fil_Validar_Entrega As New ParamFilter
            ' The filter uses the company and warehouse held in ColsPedido on entry, before the
            ' order for this record is loaded below, and the branch of this control record.
            Fil_Validar_Entrega.Empresa = pInterfazMasiva.ColsPedido.Emp_Id
            Fil_Validar_Entrega.Sucursal = pDrControl.Item("Referencia1")
            Fil_Validar_Entrega.Bodega = pInterfazMasiva.ColsPedido.Bodega_Cedi
            Fil_Validar_Entrega.TipoFiltro = TParam.CEFA_ENTREGA
            Fil_Validar_Entrega.Estado = TEstadoEntrega.Procesada
            Fil_Validar_Entrega.Filtrar_x_Tipo = True
            Fil_Validar_Entrega.Nombre = TEstadoEntrega.Despachado
            Fil_Validar_Entrega.Filtro = TCampos.Documento_Referencia
            Fil_Validar_Entrega.Referencia = pDrControl.Item("Referencia2")

            ' A log entry for this delivery reference in processed state means the delivery was
            ' already dispatched. The control record is deleted so it is not retried, and False is
            ' returned without writing an error message.
            If Bit.List(Fil_Validar_Entrega) = True Then
                pInterfaz.Remove_Control_Entrega_SQL(pDrControl)
                Return False
            End If
            '====================================================================================================================================


            ' Obtiene la información del encabezado y del detalle del pedido.
            '======================================================================================================
            pInterfazMasiva.ColsPedido.Suc_Id = pDrControl.Item("Referencia1")
            pInterfazMasiva.ColsPedido.Pedido_Id = pDrControl.Item("Referencia3")
            ' The order is loaded by the company already in ColsPedido plus the branch and order
            ' id just taken from the control row. A load failure, or a header that comes back as
            ' Nothing, is recorded on the control row.
            If pInterfazMasiva.Obtener_Pedido_Encabezado = False Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            If IsNothing(pInterfazMasiva.ColsPedido) Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            '======================================================================================================


            ' Obtiene el detalle del pedido.
            '======================================================================================================
            If pInterfazMasiva.Obtener_Pedido_Detalle(pInterfazMasiva.ColsPedido.Emp_Id, pInterfazMasiva.ColsPedido.Suc_Id, pInterfazMasiva.ColsPedido.Pedido_Id) = False Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            ' An order with no detail rows is rejected here. This check also guarantees that row 0
            ' exists for the Original totals and for the item comparison further down.
            If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                _MsgError = "El pedido no tiene detalle, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            '======================================================================================================


            ' Prepara encabezado y detalle tanto de TRegDespacho como de Tabla de DataTbale.
            '======================================================================================================
            pInterfazMasiva.ColsDespacho = New TRegDespacho
            ' Initialize runs before the fields are set. The Detalle DataSet stays empty until the
            ' detail table is added just before the insert.
            pInterfazMasiva.ColsDespacho.Initialize()
            pInterfazMasiva.ColsDespacho.Detalle = New DataSet
            Dim Mt_Tabla_Detalle As DataTable = pInterfazMasiva.GenerarTablaDetalle_Despacho

            With pInterfazMasiva.ColsDespacho
                .Cliente_Id = pInterfazMasiva.ColsPedido.Cliente_Id
                .Emp_Id = pInterfazMasiva.ColsPedido.Emp_Id
                .Bodega_CEDI = pInterfazMasiva.ColsPedido.Bodega_Cedi
                .CEDI_Id = pInterfazMasiva.ColsPedido.CEDI_Id
                .Suc_Id = pInterfazMasiva.ColsPedido.Suc_Id
                .Pedido_Id = pInterfazMasiva.ColsPedido.Pedido_Id
                ' Each dispatch built here is sub-order 1 of its order.
                .SubPedido_Id = 1
                .Tipo = pInterfazMasiva.ColsPedido.Tipo
                .Comentario = "Despacho generado por interfaz tercero: " & pInterfazMasiva.TipoInterfaz
                ' Dispatched totals come from the control record, while the Original totals come
                ' from the first order detail row. For example, control 5 lines / 40 items against
                ' an order of 6 lines / 50 items stores both pairs side by side.
                .Despachado_Lineas = pDrControl.Item("Cantidad_Lineas")
                .Despachado_Cantidad = pDrControl.Item("Cantidad_Items")
                .Original_Lineas = pInterfazMasiva.Data.Tables("Detalle").Rows(0).Item("Cantidad_Lineas")
                .Original_Cantidad = pInterfazMasiva.Data.Tables("Detalle").Rows(0).Item("Cantidad_Items")
                .Fecha_Prepara = Now
                .Fecha_Transporte = Now
                ' The dispatch starts in Preparado state; Aplicar is what applies it later.
                .Estado = TEstadoDespacho.Preparado
                .Usuario_Prepara = pInterfaz.UsuarioDefault
                .Usuario_Aplica = pInterfaz.UsuarioDefault
                .Usuario_Auditoria = pInterfaz.UsuarioDefault
            End With
            '======================================================================================================


            ' Prepara el detalle de entrega
            ' _______________________________________________________________________________________
            Dim Mt_Table As DataTable = pInterfaz.GenerarTablaEntrega
            ' This row only carries the key values that List_Entrega_SQL uses to fetch the
            ' delivery lines: delivery number, branch, article type and order id.
            Dim Mt_Row As DataRow = Mt_Table.NewRow
            Mt_Row.Item("Numero_Entrega") = pDrControl.Item("Referencia2")
            Mt_Row.Item("ID_Farmacia") = pDrControl.Item("Referencia1")
            Mt_Row.Item("Tipo_Pedido") = pInterfazMasiva.ColsPedido.TipoArticulo_Id
            Mt_Row.Item("Numero_Solicitud") = pDrControl.Item("Referencia3")
            ' _______________________________________________________________________________________


            ' Obtiene los datos para procesar la entrega
            '======================================================================================================
            If pInterfaz.List_Entrega_SQL(Mt_Row, False) = False Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Return False
            End If
            ' The number of delivery lines fetched must equal the control record's
            ' Cantidad_Lineas. For example, 4 fetched rows against a control value of 5 is
            ' rejected.
            If pInterfaz.Data.Tables(TCediTabla.CEFA_SELTAVEX_ENV_ENTREGA).Rows.Count <> pDrControl.Item("Cantidad_Lineas") Then
                _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            ' Cantidad_Items is read from the first delivery row and must equal the control
            ' record's item total.
            If Not pInterfaz.Data.Tables(TCediTabla.CEFA_SELTAVEX_ENV_ENTREGA).Rows(0).Item("Cantidad_Items") = pDrControl.Item("Cantidad_Items") Then
                _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            ' The order's item total must be at least the delivery's item total. An order of 100
            ' against a delivery of 100 passes; an order of 100 against a delivery of 120 is
            ' rejected.
            If Not pInterfazMasiva.Data.Tables("Detalle").Rows(0).Item("Cantidad_Items") >= pInterfaz.Data.Tables(TCediTabla.CEFA_SELTAVEX_ENV_ENTREGA).Rows(0).Item("Cantidad_Items") Then
                _MsgError = "La cantidad de items de la entrega no puede ser mayor a la cantidad solicitada del pedido, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            ' The loop walks a copy of the delivery table. The copy's row count is also what the
            ' dispatch row count is compared against after the loop.
            Mt_Table = pInterfaz.Data.Tables(TCediTabla.CEFA_SELTAVEX_ENV_ENTREGA).Copy
            For Each dr As DataRow In Mt_Table.Rows
                ' The delivery line is matched to the order detail by article id. Only the first
                ' match supplies the order-side values copied into the dispatch line.
                Dim drDetalle As DataRow() = pInterfazMasiva.Data.Tables("Detalle").Select("Articulo_Id = '" & dr.Item("ID_Producto") & "'")
                If drDetalle.Length = 0 Then
                    ' A delivery article missing from the order gets an error on its delivery line
                    ' and adds no dispatch row. It does not bump the zero-stock counter, but the
                    ' row-count check after the loop still stops the dispatch.
                    pInterfaz.Modify_Mensaja_Error_Entrega_SQL("El Artículo no existe en el detalle", dr)
                Else
                    Dim Fil As New ParamFilter
                    Fil.Empresa = pInterfazMasiva.ColsPedido.Emp_Id
                    Fil.Sucursal = pInterfazMasiva.ColsPedido.CEDI_Id
                    Fil.Articulo = dr.Item("ID_Producto")
                    Fil.Bodega = pInterfazMasiva.ColsPedido.Bodega_Cedi

                    Dim mCols_Bodega As TRegAXBXS = Nothing
                    ' Stock is looked up per article in the CEDI branch and warehouse of the
                    ' order. A Nothing result is treated like a stock shortage.
                    mCols_Bodega = Articulo_ListKey(Fil)
                    If IsNothing(mCols_Bodega) Then
                        _MsgError = "Hubo un error al obtener el artículo: " & dr.Item("ID_Producto").ToString
                        pInterfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, dr)
                        Productos_Existencia_Cero += 1
                    ElseIf mCols_Bodega.Existencia - mCols_Bodega.Comprometido - dr.Item("Cantidad_Entregada") < 0 Then
                        _MsgError = "La existencia es menor a la cantidad del pedido"
                        pInterfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, dr)
                        Productos_Existencia_Cero += 1
                    Else
                        ' Agrega línea al despacho
                        '================================================================================================================================
                        Dim drDespacho As DataRow = Mt_Tabla_Detalle.NewRow
                        drDespacho.Item("Emp_Id") = pInterfazMasiva.ColsDespacho.Emp_Id
                        drDespacho.Item("CEDI_Id") = pInterfazMasiva.ColsDespacho.CEDI_Id
                        drDespacho.Item("Suc_Id") = pInterfazMasiva.ColsDespacho.Suc_Id
                        drDespacho.Item("Bodega_CEDI") = pInterfazMasiva.ColsDespacho.Bodega_CEDI
                        drDespacho.Item("Pedido_Id") = pInterfazMasiva.ColsDespacho.Pedido_Id
                        drDespacho.Item("SubPedido_Id") = pInterfazMasiva.ColsDespacho.SubPedido_Id
                        drDespacho.Item("Articulo_Id") = dr.Item("ID_Producto")
                        drDespacho.Item("Detalle_Fecha") = Now
                        ' The audited quantity is taken from Sum_Cantidad_Entregada, while the
                        ' stock check above used Cantidad_Entregada.
                        drDespacho.Item("Detalle_Cantidad_Auditada") = dr.Item("Sum_Cantidad_Entregada")
                        drDespacho.Item("Detalle_Bulto") = 1
                        ' Order-side ids, quantities, costs, tax and price are copied from the
                        ' matched order detail line. Discount is set to 0, each line counts as one
                        ' package, and the line state is "AP".
                        drDespacho.Item("Detalle_Id") = drDetalle(0).Item("Detalle_Id")
                        drDespacho.Item("Detalle_Cantidad_Pedida") = drDetalle(0).Item("Detalle_Cantidad")
                        drDespacho.Item("Detalle_Costo_Bruto_Ped") = drDetalle(0).Item("Detalle_Costo_Bruto")
                        drDespacho.Item("Detalle_Descuento_Ped") = 0
                        drDespacho.Item("Detalle_Impuesto_Ped") = drDetalle(0).Item("Detalle_Impuesto")
                        drDespacho.Item("Detalle_Costo_Neto_Ped") = drDetalle(0).Item("Detalle_Costo_Neto")
                        drDespacho.Item("Detalle_Precio_Ped") = drDetalle(0).Item("Detalle_Precio_Unitario")
                        drDespacho.Item("Detalle_Comprometido") = drDetalle(0).Item("Detalle_Comprometido")
                        drDespacho.Item("Detalle_Estado") = "AP"
                        Mt_Tabla_Detalle.Rows.Add(drDespacho)
                        '================================================================================================================================
                    End If
                End If
            Next
            ' When any delivery line was rejected, the dispatch has fewer rows than the delivery.
            ' The method stops here with the per-line errors already written, and nothing has been
            ' inserted.
            If Mt_Tabla_Detalle.Rows.Count <> Mt_Table.Rows.Count Then
                Return False
            End If
            ' Productos encontrados, procede a realizar el despacho.
            '==============================================================================================================================
            If Mt_Tabla_Detalle.Rows.Count > 0 Then
                If Productos_Existencia_Cero = 0 Then '- Todos los productos tienen comprometido, se hace despacho

                    ' Inserta despacho
                    ' ------------------------------------------------------------------------------------------------------------------
                    pInterfazMasiva.ColsDespacho.Detalle.Tables.Add(Mt_Tabla_Detalle)
                    ' The dispatch insert, both unit lookups, the unit updates and the apply share
                    ' one transaction. Any failure among them rolls back the insert.
                    _Transaccion.BeginTransaction()
                    ' The flag tells the Catch block whether a rollback is needed. It is set right
                    ' after BeginTransaction so that an exception in any later step undoes the
                    ' insert.
                    TransaccionAbierta = True
                    If pInterfazMasiva.Insert_Despacho = False Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If
                    ' ------------------------------------------------------------------------------------------------------------------


                    ' Obtiene la cantidad de unidad caja configurada para el CEDI
                    ' ----------------------------------------------------------------------------------------------------
                    Dim Cantidad_Piezas As Integer = 0
                    Dim Cantidad_Bultos As Integer = 0
                    ' The two configured unit quantities are read into Cantidad_Piezas and
                    ' Cantidad_Bultos. A failed lookup rolls back the dispatch that was already
                    ' inserted.
                    If pInterfazMasiva.Obtener_Unidad_Default(3, Cantidad_Piezas) = False Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If
                    If pInterfazMasiva.Obtener_Unidad_Default(4, Cantidad_Bultos) = False Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If
                    ' ----------------------------------------------------------------------------------------------------


                    ' Actualiza la unidad caja del CEDI obtenida de la configuración
                    ' ----------------------------------------------------------------------------------------------------
                    If Cantidad_Piezas > 0 Then
                        If pInterfazMasiva.Actualizar_Unidad_Despacho_Detalle(Cantidad_Piezas, TTipo_Unidad_Medida.Piezas) = False Then
                            pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If
                        If pInterfazMasiva.Actualizar_Unidad_Despacho_Encabezado(Cantidad_Piezas, TTipo_Unidad_Medida.Piezas) = False Then
                            pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If
                    End If
                    If Cantidad_Bultos > 0 Then
                        If pInterfazMasiva.Actualizar_Unidad_Despacho_Detalle(Cantidad_Bultos, TTipo_Unidad_Medida.Bultos) = False Then
                            pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If
                        If pInterfazMasiva.Actualizar_Unidad_Despacho_Encabezado(Cantidad_Bultos, TTipo_Unidad_Medida.Bultos) = False Then
                            pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If
                    End If
                    ' ----------------------------------------------------------------------------------------------------


                    ' Aplica el despacho
                    ' ----------------------------------------------------------------------------------------------------
                    Dim Dspho As New TDespacho(_Transaccion.Conexion)
                    ' TDespacho is built on the same connection and given the dispatch just
                    ' inserted. Aplicar therefore runs inside the open transaction, and its
                    ' failure rolls back the insert and the unit updates.
                    Dspho.Col = pInterfazMasiva.ColsDespacho
                    If Dspho.Aplicar(0) = False Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(Dspho.MSG_Error, pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If
                    _Transaccion.Commit()
                    ' After the commit the flag is cleared, so a later exception can no longer try
                    ' to roll back committed work.
                    TransaccionAbierta = False
                    ' ----------------------------------------------------------------------------------------------------


                    ' Guarda registro en bitácoras
                    ' ----------------------------------------------------------------------------------------------------
                    Fil_Validar_Entrega.Id = pInterfazMasiva.ColsPedido.Pedido_Id
                    Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el pedido desde interfaz tercero de manera exitosa.", TEstadoBitacoraInterfaz.Exito, Fil_Validar_Entrega)
                    ' ----------------------------------------------------------------------------------------------------


                    ' Remueve archivo de control
                    ' ----------------------------------------------------------------------------------------------------
                    If pInterfaz.Remove_Control_Entrega_SQL(pDrControl) = False Then
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If
                    ' ----------------------------------------------------------------------------------------------------


                Else '- Existen productos que no tienen comprometido, no se hace despacho
                    ' This branch marks the control row without creating a dispatch when some line
                    ' had missing or insufficient stock.
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", pDrControl)
                End If
                Productos_Existencia_Cero = 0
            End If
            '==============================================================================================================================

            Return True
        Catch ex As Exception
            ' Unexpected errors roll back only an open transaction. The message is then saved
            ' through Save_Msg and kept in _MsgError, and the control row is not updated here.
            If TransaccionAbierta Then _Transaccion.RollBack()
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
