' Sends local orders and stock moves to the third-party warehouse interface, and receives order
' deliveries back from it. For each outgoing document, one control row and one detail row per line
' are built, then handed to TCediInterfaz to send, and the result is written to the interface log.
' The receiving routine checks an incoming control row against the local order and the interface
' delivery, then creates a count and, when invoiced, a receipt. _MsgError is shared: each step
' leaves its failure text there for the caller and for the log.
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.InterfazCedi.Models
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas
Partial Public Class TInterfazCedi
    Inherits TControlBusiness

#Region "ENVIA"

#Region "pedido"
    ''' <summary>
    ''' Returns True only if the send, the status change to "EN", the history insert and the queue
    ''' removal all succeed, in that order; the first failure skips the later steps but does not
    ''' undo earlier ones.
    ''' </summary>
    Private Function EnviarPedido_SELTAVEX(ByVal pCredenciales As CredencialesOracle, ByVal pPedido As TPedido, ByVal pCola As TCediInterfazColaEnvio) As Boolean
        Dim flag As Boolean = True
        ' The interface object uses this transaction's connection plus the Oracle credentials, so
        ' its queries run alongside the local ones.
        Dim mInterfaz As New TCediInterfaz(_Transaccion.Conexion, pCredenciales)

        Try

            ' Sum of requested quantities over all detail lines, stored later as Cantidad_Items.
            Dim mTotalItems As Double = 0.0
            '----------------------------------------------
            'GENERACION DEL CONTROL
            '----------------------------------------------
            Dim mDTControl As DataTable = mInterfaz.GenerarTablaControl
            Dim mDRControl As DataRow
            mDRControl = mDTControl.NewRow
            ' "P" marks the control row as an order; the matching Referencia values let the
            ' receiving side tie the lines back to this order.
            mDRControl.Item("Tipo") = "P"
            mDRControl.Item("Referencia1") = pPedido.Col.Suc_Id
            mDRControl.Item("Referencia2") = pPedido.Col.Pedido_Id
            mDRControl.Item("Referencia3") = pPedido.Col.TipoArticulo_Id
            mDRControl.Item("Referencia4") = String.Empty
            mDRControl.Item("Referencia5") = String.Empty
            ' Line count and item total together let the receiver check completeness: two lines of
            ' 5 and 3 units give Cantidad_Lineas 2 and Cantidad_Items 8.
            mDRControl.Item("Cantidad_Lineas") = pPedido.Data.Tables("Detalle").Rows.Count
            mDRControl.Item("Modo") = "R"
            mDRControl.Item("Observacion") = pPedido.Col.Observacion
            mDRControl.Item("FechaPublicacion") = Now
            '-----------------------------------------------
            'GENERACION DEL PEDIDO
            '-----------------------------------------------
            Dim mDTPedido As DataTable = mInterfaz.GenerarTablaPedido
            Dim mDRPedido As DataRow

            ' One interface row per local detail line, keyed by branch and order id, with no bonus
            ' quantity and no supplier.
            For Each mDrPrepedido As DataRow In pPedido.Data.Tables("Detalle").Rows
                mDRPedido = mDTPedido.NewRow
                mDRPedido.Item("Cliente_Sucursal") = pPedido.Col.Suc_Id
                mDRPedido.Item("Numero_Solicitud") = pPedido.Col.Pedido_Id
                mDRPedido.Item("Codigo_Barra") = mDrPrepedido.Item("Articulo_Id")
                mDRPedido.Item("Cantidad_Bonificada") = 0
                mDRPedido.Item("Cantidad_Solicitada") = mDrPrepedido.Item("Detalle_Cantidad")
                mDRPedido.Item("ID_Proveedor") = String.Empty
                ' Adds the line quantity as Double, so fractional quantities are kept in the
                ' total.
                mTotalItems += mDrPrepedido.Item("Detalle_Cantidad")

                mDTPedido.Rows.Add(mDRPedido)
            Next
            ' Set only after the loop because it needs every line's quantity.
            mDRControl.Item("Cantidad_Items") = mTotalItems

            ' The control table is added before the detail table in the interface's table
            ' collection.
            mDTControl.Rows.Add(mDRControl)
            With mInterfaz.Cols.Tables
                .Add(mDTControl)
                .Add(mDTPedido)
            End With
            If Not mInterfaz.Enviar_Control_Pedido_SELTAVEX Then Throw New Exception(mInterfaz.MSG_Error)
            If Not pPedido.Modificar_Estado_Interfaz("EN") Then Throw New Exception(pPedido.MSG_Error)
            If Not pCola.Insert_Hist Then
                Throw New Exception(pCola.MSG_Error)
            End If
            If Not pCola.Remove Then Throw New Exception(pCola.MSG_Error)
        Catch ex As Exception
            ' The message stays in _MsgError so the Finally block can log it and the caller can
            ' read it.
            _MsgError = ex.Message
            flag = False
        Finally
            ' The log status follows flag. A failed send is logged with the text in _MsgError.
            If flag Then
                ' Logging runs on success and failure alike, with status "EX" or "FA" and the
                ' queue entry's keys.
                Insertar_Bitacora_Interfaz_Envio("Se ha enviado el pedido a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
        Return flag
    End Function
#End Region

#Region "TRASLADO"
    ''' <summary>
    ''' Same flow as the order send, but the document is a stock move sent as a return, and the move
    ''' type name fills the control's Observacion.
    ''' </summary>
    Private Function EnviarTraslado_SELTAVEX(ByVal pCredenciales As CredencialesOracle, ByVal pMov As TMovimiento, ByVal pCola As TCediInterfazColaEnvio) As Boolean
        Dim flag As Boolean = True
        Dim mInterfaz As New TCediInterfaz(_Transaccion.Conexion, pCredenciales)

        Try

            Dim mTotalItems As Double = 0.0
            '----------------------------------------------
            'GENERACION DEL CONTROL
            '----------------------------------------------
            Dim mDTControl As DataTable = mInterfaz.GenerarTablaControl
            Dim mDRControl As DataRow
            mDRControl = mDTControl.NewRow
            ' Looks up the readable name of the move type for this company; it goes into
            ' Observacion instead of a user note.
            Dim mTipoMov As String = New WELVAVEX.Catalogos.TTipoMovimiento(_Transaccion.Conexion).Tipo_Mov_Nombre(pMov.Col.Emp_Id, pMov.Col.Tipo_Id)
            ' "D" tags the control row as a return; only branch and move id are filled as
            ' references.
            mDRControl.Item("Tipo") = "D"
            mDRControl.Item("Referencia1") = pMov.Col.Suc_Id
            mDRControl.Item("Referencia2") = pMov.Col.Mov_Id
            mDRControl.Item("Referencia3") = String.Empty
            mDRControl.Item("Referencia4") = String.Empty
            mDRControl.Item("Referencia5") = String.Empty
            mDRControl.Item("Cantidad_Lineas") = pMov.Data.Tables("Detalle").Rows.Count
            mDRControl.Item("Modo") = "R"
            mDRControl.Item("Observacion") = mTipoMov
            mDRControl.Item("FechaPublicacion") = Now
            '-----------------------------------------------
            'GENERACION DE LA DEVOLUCION
            '-----------------------------------------------
            Dim mDTDevolucion As DataTable = mInterfaz.GenerarTablaDevolucion
            Dim mDRDevolucion As DataRow

            ' One row per detail line, each typed "DC" and numbered with the move id.
            For Each drDev As DataRow In pMov.Data.Tables("Detalle").Rows
                mDRDevolucion = mDTDevolucion.NewRow
                mDRDevolucion.Item("ID_Farmacia") = pMov.Col.Suc_Id
                mDRDevolucion.Item("Tipo") = "DC"
                mDRDevolucion.Item("Numero_Devolucion") = pMov.Col.Mov_Id
                mDRDevolucion.Item("ID_Producto") = drDev("Articulo_Id")
                mDRDevolucion.Item("Cantidad") = drDev.Item("Detalle_Cantidad")
                mDRDevolucion.Item("Observacion") = String.Empty

                ' As in the order send, the total is the sum of line quantities: lines of 4 and 6
                ' give 10.
                mTotalItems += drDev.Item("Detalle_Cantidad")
                mDTDevolucion.Rows.Add(mDRDevolucion)
            Next
            mDRControl.Item("Cantidad_Items") = mTotalItems

            mDTControl.Rows.Add(mDRControl)
            With mInterfaz.Cols.Tables
                .Add(mDTControl)
                .Add(mDTDevolucion)
            End With
            ' Same four-step order as the order send: send, mark "EN", write history, remove from
            ' queue.
            If Not mInterfaz.Enviar_Control_Devolucion_SELTAVEX Then Throw New Exception(mInterfaz.MSG_Error)
            If Not pMov.Modificar_Estado_Interfaz("EN") Then Throw New Exception(pMov.MSG_Error)
            If Not pCola.Insert_Hist Then
                Throw New Exception(pCola.MSG_Error)
            End If
            If Not pCola.Remove Then Throw New Exception(pCola.MSG_Error)
        Catch ex As Exception
            _MsgError = ex.Message
            flag = False
        Finally
            If flag Then
                Insertar_Bitacora_Interfaz_Envio("Se ha enviado el traslado a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
        Return flag
    End Function
#End Region

    ''' <summary>
    ''' Writes one log row for a queued document, copying branch, company, warehouse and document
    ''' keys from the queue record, with a fixed Usuario_Actualiza.
    ''' </summary>
    Private Sub Insertar_Bitacora_Interfaz_Envio(ByVal pDescripcion As String, ByVal pEstado As String, ByVal pCola As TRegCediInterfazColaEnvio)
        Dim mBit As New TBitacoraInterfaz(_Transaccion.Conexion)

        Try
            With mBit
                .Col.Suc_Id = pCola.Suc_Id
                .Col.Emp_Id = pCola.Emp_Id
                .Col.Bodega_Id = pCola.Bodega_Id
                .Col.Descripcion = pDescripcion
                .Col.Estado = pEstado
                .Col.Documento_Tipo = pCola.Documento_Tipo
                .Col.Documento_Id = pCola.Documento_Id
                .Col.Usuario_Actualiza = 3
            End With
            ' Any error here is swallowed so a logging failure never turns a finished send into a
            ' failure.
            mBit.Insert()
        Catch ex As Exception
            ' nada, no propago error por la bitacora
        Finally
            ' The log uses its own transaction connection, closed here whether or not the insert
            ' worked.
            mBit.Transaccion_Bitacora.Conexion.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same as the send log, but the keys come from a filter object, and the filter's Nombre and
    ''' Referencia become the document type and reference.
    ''' </summary>
    Private Sub Insertar_CEDI_Bitacora_Interfaz(ByVal pDescripcion As String, ByVal pEstado As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter)
        Dim mBit As New TBitacoraInterfaz(_Transaccion.Conexion)

        Try
            With mBit
                .Col.Suc_Id = pParam.Sucursal
                .Col.Emp_Id = pParam.Empresa
                .Col.Bodega_Id = pParam.Bodega
                .Col.Descripcion = pDescripcion
                .Col.Estado = pEstado
                .Col.Documento_Id = pParam.Id
                .Col.Documento_Tipo = pParam.Nombre
                .Col.Documento_Id_Referencia = pParam.Referencia
                .Col.Usuario_Actualiza = 3
            End With
            mBit.Insert()
        Catch ex As Exception
            ' nada, no propago error por la bitacora
        Finally
            mBit.Transaccion_Bitacora.Conexion.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Asks the queue record to update itself and ignores any exception, so callers continue even
    ''' if this fails.
    ''' </summary>
    Private Sub Actualizar_Cola_Envio(ByVal pCola As TCediInterfazColaEnvio)
        Try
            pCola.Actualizar_Cola_Envio()
        Catch ex As Exception
            ' nada, no propago error por la cola
        End Try
    End Sub

    ''' <summary>
    ''' Processes one delivery control row for an order: it skips deliveries already logged, checks
    ''' the order and the delivery totals, creates the count and, when invoiced, the receipt, then
    ''' logs success. Each check failure writes its message into the control row and returns False.
    ''' </summary>
    Private Function Proceso_Recepcion_Orden_SELTAVEX(ByVal pInterfazMasiva As TCediInterfazMasiva,
                                            ByVal pInterfaz As TCediInterfaz,
                                            ByVal pDrControl As DataRow) As Boolean
        Try
            Dim flagPasoEntrega As Boolean = True
            Dim mBitacoraLoc As New TBitacoraInterfaz(_Transaccion.Conexion)
            ' Filter over the interface log for this company, branch and warehouse, for entries
            ' named "LOC" whose document reference equals the delivery number in Referencia2.
            Dim mLstParam As New AccesoTablas.ParamFilter
            mLstParam.Empresa = pInterfazMasiva.ColsOrden.Emp_Id
            mLstParam.Sucursal = pInterfazMasiva.ColsOrden.Suc_Id
            mLstParam.Bodega = pInterfazMasiva.ColsOrden.Bodega_Id
            mLstParam.TipoFiltro = AccesoTablas.TParam.ITF_SELTAVEX
            mLstParam.Estado = 1
            mLstParam.Filtrar_x_Tipo = True
            mLstParam.Nombre = "LOC"
            mLstParam.Filtro = "Documento_Referencia"
            mLstParam.Referencia = pDrControl("Referencia2")

            ' When the log search reports True for that delivery, the control row is removed and
            ' the row is not processed again; the removal result is not checked.
            If mBitacoraLoc.List(mLstParam) Then
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "")
                Return False
            End If
            ' Referencia3 holds the order number; CInt throws on a non-numeric value, which falls
            ' to the Catch and returns False.
            pInterfazMasiva.ColsOrden.Orden_Id = CInt(pDrControl("Referencia3"))

            'OBTENER ENCABEZADO DE LA TABLA ORDEN
            If Not pInterfazMasiva.Obtener_Orden_Local_Encabezado() Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            ' Guards against the header load leaving ColsOrden empty even though it reported
            ' success.
            If IsNothing(pInterfazMasiva.ColsOrden) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            'OBTENER DETALLE DEL PEDIDO
            If Not pInterfazMasiva.Obtener_Orden_Local_Detalle(pInterfazMasiva.ColsOrden.Emp_Id, pInterfazMasiva.ColsOrden.Suc_Id, pInterfazMasiva.ColsOrden.Orden_Id) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If

            ' An order with no detail lines cannot be received; the message passed on is whatever
            ' MSG_Error holds at this point.
            If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If

            'recuperar datos de entrega
            Dim mDtEntrega As DataTable = pInterfaz.GenerarTablaEntrega
            ' Query row for the delivery: delivery number from Referencia2, order number from
            ' Referencia3, pharmacy 0.
            Dim mDrEntrega As DataRow = mDtEntrega.NewRow
            mDrEntrega.Item("Numero_Entrega") = pDrControl("Referencia2")
            mDrEntrega.Item("ID_Farmacia") = 0
            mDrEntrega.Item("Numero_Solicitud") = pDrControl("Referencia3")
            mDtEntrega.Rows.Add(mDrEntrega)
            pInterfaz.Cols.Tables.Add(mDtEntrega)

            If Not pInterfaz.List_Entrega_SELTAVEX() Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                Return False
            End If

            ' Works on a copy of the first returned delivery row; the totals below must match the
            ' control row exactly.
            mDtEntrega = pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Copy
            If Not mDtEntrega.Rows(0).Item("Cantidad_Lineas") = pDrControl("Cantidad_Lineas") Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("La cantidad de líneas del detalle no concuerda con la interfaz, no se puede procesar.", pDrControl)
                Return False
            End If

            If Not mDtEntrega.Rows(0).Item("Cantidad_Items") = pDrControl("Cantidad_Items") Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("La cantidad de items del detalle no concuerda con la interfaz, no se puede procesar.", pDrControl)
                Return False
            End If

            ' Reads Cantidad_Items from the order's first detail row and requires it to be at
            ' least the delivery's item count; delivering 12 against 10 ordered is rejected.
            If Not pInterfazMasiva.Data.Tables("Detalle").Rows(0).Item("Cantidad_Items") >= pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items") Then
                _MsgError = "La cantidad de items de la entrega no puede ser mayor a la cantidad solicitada de la orden, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Return False
            End If

            ' The flag is True when Factura is empty and Costo is 0, or when either is DBNull; an
            ' invoice number or a non-zero cost makes it False.
            If Not IsDBNull(mDtEntrega.Rows(0).Item("Factura")) And Not IsDBNull(mDtEntrega.Rows(0).Item("Costo")) Then
                flagPasoEntrega = String.IsNullOrEmpty(mDtEntrega.Rows(0).Item("Factura")) And mDtEntrega.Rows(0).Item("Costo") = 0
            Else
                flagPasoEntrega = True
            End If

            ' A count failure is written to the control row and thrown, so the Catch records it
            ' through Save_Msg.
            If Not Creacion_Conteo_SELTAVEX(pInterfazMasiva, pInterfaz, pDrControl, flagPasoEntrega) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            If Not IsDBNull(mDtEntrega.Rows(0).Item("Factura")) And Not IsDBNull(mDtEntrega.Rows(0).Item("Costo")) Then
                ' A receipt is created only when both Factura is non-empty and Costo is non-zero;
                ' an empty invoice with a cost gives neither a receipt nor a True flag.
                If Not String.IsNullOrEmpty(mDtEntrega.Rows(0).Item("Factura")) And mDtEntrega.Rows(0).Item("Costo") <> 0 Then
                    ' If the receipt fails, the count just created from ColsConteo is removed
                    ' before the error is thrown.
                    If Not Creacion_Boleta_Local_X_Interfaz(pInterfazMasiva, pInterfaz, pDrControl) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                        Dim mConteo As New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)
                        mConteo.Col = pInterfazMasiva.ColsConteo
                        mConteo.Remove()
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            ' The delivery control row is removed only when the flag is False, that is, when
            ' invoice or cost data was present.
            If Not flagPasoEntrega Then
                If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") Then
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                    Throw New Exception(pInterfaz.MSG_Error)
                End If
            End If

            ' The success log reuses the filter from the first check, keeping Nombre "LOC" and the
            ' delivery reference, and adds the order id; this is the same kind of entry the first
            ' check searches for.
            mLstParam.Id = pInterfazMasiva.ColsOrden.Orden_Id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la orden desde interfaz tercero de manera exitosa.", "EX", mLstParam)
            Return True


        Catch ex As Exception
            ' Errors are saved through the shared message routine as well as kept in _MsgError
            ' before returning False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
