' Part of a class that turns a third-party delivery into an applied inventory count, and pushes
' queued documents out to the third-party interface. Creacion_Conteo_SELTAVEX checks the delivered
' lines against the order's Detalle table, builds count detail rows, inserts the count and may
' remove the control record. Interfaz_Tercero_Enviar_Masivo_SQL reads the send queue and opens one
' transaction per entry. It dispatches each entry by document type to EnviarOrdenLocal_SQL,
' EnviarPedido_SQL or EnviarTraslado_SQL. Each of those writes a control row plus line rows
' through the interface's own transaction, marks the document "EN", moves the queue entry to
' history, removes it and logs the outcome. Failures pass between the methods through the shared
' _MsgError field and Boolean results.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

#Region "Conteo"

    ''' <summary>
    ''' Returns True when the count is built, or when there is nothing to build. On any failure it
    ''' stores the message in _MsgError and returns False instead of throwing. pOrdenRegular decides
    ''' whether the control entry is removed after a successful insert.
    ''' </summary>
    Private Function Creacion_Conteo_SELTAVEX(pInterfazMasiva As TCediInterfazMasiva, pInterfaz As TCediInterfaz,
                                         pDrControl As DataRow, pOrdenRegular As Boolean) As Boolean
        Try
            ' Counts rejected lines. Each rejected line gets its own error message on its delivery
            ' row, so every line is checked instead of stopping at the first bad one.
            Dim pErrores As Integer = 0
            ' The count is built on the same connection that _Transaccion holds.
            Dim pConteo As New WELVAVEX.Inventario.TConteoEntrada(Me._Transaccion.Conexion)
            With pConteo.Col
                .Emp_id = pInterfazMasiva.ColsOrden.Emp_Id
                .Suc_id = pInterfazMasiva.ColsOrden.Suc_Id
                .Conteo_Documento = pInterfazMasiva.ColsOrden.Orden_Id
                .Conteo_Tipo = 0
                ' Every detail row copies these fixed keys (type 0, id 1), with the order id as
                ' the document, so the header and its details always match.
                .Conteo_id = 1
                .Conteo_Fecha = Now()
                .Conteo_Estado = "AP"
                .Conteo_Fecha_Aplica = Now()
                .Conteo_Usuario_Aplica = pInterfaz.UsuarioDefault
                .Conteo_Usuario_Crea = pInterfaz.UsuarioDefault
            End With

            Dim pDtDel = pConteo.GenerarTablaDetalle()
            ' Only delivery rows with Tipo_linea 'N' are validated and counted. Rows of any other
            ' line type are ignored here.
            Dim pLineas As DataRow() = pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Select("Tipo_linea = 'N'")
            For Each dr As DataRow In pLineas
                ' The delivered product must exist in the order's Detalle table, matched by
                ' Articulo_Id, or the line is rejected.
                If pInterfazMasiva.Data.Tables("Detalle").Select("Articulo_Id = '" & dr("ID_Producto") & "'").Length = 0 Then
                    pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("El Artículo no existe en el detalle", dr)
                    pErrores += 1
                Else
                    ' Rejects over-delivery. Requested 10 and delivered 12 fails, while delivered
                    ' 10 or less passes. A DBNull in either column makes CInt throw, and the outer
                    ' Catch turns that into False.
                    If CInt(dr("Cantidad_Solicitada")) < CInt(dr("Cantidad_Entregada")) Then
                        pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("La cantidad entregada es mayor a la solicitada", dr)
                        pErrores += 1
                    Else
                        Dim drConteo As DataRow = pDtDel.NewRow
                        drConteo("Emp_id") = pConteo.Col.Emp_id
                        drConteo("Suc_id") = pConteo.Col.Suc_id

                        drConteo("Conteo_Tipo") = pConteo.Col.Conteo_Tipo
                        drConteo("Conteo_Documento") = pConteo.Col.Conteo_Documento
                        drConteo("Conteo_id") = pConteo.Col.Conteo_id

                        drConteo("Articulo_id") = dr("ID_Producto")
                        ' The quantity stored is taken from Sum_Cantidad_Entregada, not from the
                        ' Cantidad_Entregada column compared above.
                        drConteo("Detalle_Cantidad_Conteo") = dr("Sum_Cantidad_Entregada")
                        drConteo("Detalle_Estado") = "AP"
                        ' A null invoice becomes an empty string and a null cost becomes 0, so the
                        ' detail columns never receive DBNull from these fields.
                        drConteo("Detalle_Factura") = IIf(IsDBNull(dr("Factura")), String.Empty, dr("Factura"))
                        drConteo("Detalle_Costo") = IIf(IsDBNull(dr("Costo")), 0, dr("Costo"))
                        pDtDel.Rows.Add(drConteo)
                    End If
                End If


            Next
            ' The count is inserted only if no line was rejected. Otherwise nothing is written for
            ' this order.
            If pErrores = 0 Then
                ' Checks that each 'N' line produced exactly one detail row before anything is
                ' inserted.
                If pDtDel.Rows.Count <> pLineas.Length Then
                    _MsgError = "La cantidad de artículos difiere entre la orden de interfaz tercero y la orden de LDCOM"
                    Throw New Exception(_MsgError)
                End If
                ' If there are no 'N' lines, nothing is inserted, ColsConteo is left unchanged,
                ' the control entry stays, and the function still returns True.
                If pDtDel.Rows.Count > 0 Then
                    ' The detail table has to be attached to the count's Detalle set before
                    ' Insert, so the header and its lines are written together.
                    pConteo.Col.Detalle.Tables.Add(pDtDel)
                    If Not pConteo.Insert Then
                        ' The control row is marked with the insert error before throwing, so the
                        ' failure can be seen on the control record as well as in _MsgError.
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pConteo.MSG_Error, pDrControl)
                        Throw New Exception(pConteo.MSG_Error)
                    End If
                    ' Hands the inserted count's columns to the mass-interface object so later
                    ' steps can use them.
                    pInterfazMasiva.ColsConteo = pConteo.Col
                    ' Only regular orders remove their control entry. For other orders the entry
                    ' is kept after the count is created.
                    If pOrdenRegular Then
                        If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                            Throw New Exception(pInterfaz.MSG_Error)
                        End If
                    End If


                End If
            Else
                ' The individual delivery rows already carry their specific messages. The control
                ' row only gets this generic message.
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", pDrControl)
                Throw New Exception("Detalle con errores")
            End If
            pErrores = 0
            Creacion_Conteo_SELTAVEX = True
        Catch ex As Exception
            ' Callers read _MsgError after a False result to learn why the count failed.
            _MsgError = ex.Message
            Creacion_Conteo_SELTAVEX = False
        End Try
    End Function

#End Region

#Region "Envío"

    ''' <summary>
    ''' Returns an empty string when the whole queue is processed, or the message of the first
    ''' failure. The Catch sits outside the loop, so processing stops at that entry, while entries
    ''' committed earlier stay committed.
    ''' </summary>
    Private Function Interfaz_Tercero_Enviar_Masivo_SQL() As String
        Dim pResult = ""
        Dim pCola As New TCediInterfazColaEnvio(_Transaccion.Conexion)
        ' This check runs before the Try. A failure to load the queue is thrown to the caller
        ' instead of being returned as text.
        If Not pCola.ListParametros() Then
            pResult = pCola.MSG_Error
            Throw New Exception(pCola.MSG_Error)
        End If
        Try
            For Each dr As DataRow In pCola.Data.Tables(0).Rows
                ' The current row is copied into pCola.Cols because Insert_Hist, Remove, the log
                ' entries and Actualizar_Cola_Envio all work on Cols as the current entry.
                With pCola.Cols
                    .Cola_Id = dr("Cola_Id")
                    .Emp_Id = dr("Emp_Id")
                    .Suc_Id = dr("Suc_Id")
                    .Bodega_Id = dr("Bodega_Id")
                    .Documento_Id = dr("Documento_Id")
                    .Documento_Tipo = dr("Documento_Tipo")
                    .Cola_Fecha = dr("Cola_Fecha")
                End With
                ' Each queue entry runs in its own transaction, committed after its case
                ' completes.
                _Transaccion.BeginTransaction()
                ' Documento_Tipo selects the document class to load. An unrecognised type falls
                ' into Case Else: nothing is done, the empty transaction is committed, and the
                ' entry stays in the queue.
                Select Case pCola.Cols.Documento_Tipo
                    Case "LOC"
                        Dim pOrden As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
                        With pOrden
                            .Col.Emp_Id = pCola.Cols.Emp_Id
                            .Col.Suc_Id = pCola.Cols.Suc_Id
                            .Col.Bodega_Id = pCola.Cols.Bodega_Id
                            .Col.Orden_Id = pCola.Cols.Documento_Id
                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                        ' Only a document whose interface state is "PE" is sent. Any other state
                        ' just moves the queue entry to history and removes it, without contacting
                        ' the interface.
                        If pOrden.Col.Estado_Interfaz = "PE" Then
                            ' The send methods report failure by returning False. Throwing here
                            ' routes the failure into the rollback and queue update in the Catch
                            ' below.
                            If Not Me.EnviarOrdenLocal_SQL(pOrden, pCola) Then
                                Throw New Exception(Me._MsgError)
                            End If
                        Else
                            If Not pCola.Insert_Hist Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                            If Not pCola.Remove Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                        End If
                    Case "PED"
                        Dim pPedido As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                        With pPedido
                            .Col.Emp_Id = pCola.Cols.Emp_Id
                            .Col.Suc_Id = pCola.Cols.Suc_Id
                            .Col.Pedido_Id = pCola.Cols.Documento_Id
                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                        If pPedido.Col.Estado_Interfaz = "PE" Then
                            If Not Me.EnviarPedido_SQL(pPedido, pCola) Then
                                Throw New Exception(Me._MsgError)
                            End If
                        Else
                            If Not pCola.Insert_Hist Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                            If Not pCola.Remove Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                        End If
                    Case "MTR"
                        ' Tipo_Ajuste is set to 3 before ListKey, so the movement is loaded with
                        ' that adjustment type.
                        Dim pMov As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
                        With pMov
                            .Col.Emp_Id = pCola.Cols.Emp_Id
                            .Col.Suc_Id = pCola.Cols.Suc_Id
                            .Col.Bodega_Id = pCola.Cols.Bodega_Id
                            .Col.Mov_Id = pCola.Cols.Documento_Id
                            .Col.Tipo_Ajuste = 3
                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        With pMov.Col
                            ' The interface state and destination branch are read from the loaded
                            ' header into Col. EnviarTraslado_SQL needs Suc_Destino to pick the
                            ' target interface.
                            .Estado_Interfaz = pMov.Data.Tables("Encabezado").Rows(0)("Mov_Estado_Interfaz")
                            .Suc_Destino = pMov.Data.Tables("Encabezado").Rows(0)("Suc_Destino")
                        End With
                        If pMov.Col.Estado_Interfaz = "PE" Then
                            If Not Me.EnviarTraslado_SQL(pMov, pCola) Then
                                Throw New Exception(Me._MsgError)
                            End If
                        Else
                            If Not pCola.Insert_Hist Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                            If Not pCola.Remove Then
                                Throw New Exception(pCola.MSG_Error)
                            End If
                        End If
                    Case Else
                End Select

                _Transaccion.Commit()
            Next
        Catch ex As Exception
            ' The exception is saved, the current entry's transaction is rolled back, and
            ' Actualizar_Cola_Envio receives pCola, whose Cols still describe the entry that
            ' failed.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            pResult = ex.Message
            _Transaccion.Conexion.RollBack()
            Me.Actualizar_Cola_Envio(pCola)
        End Try

        Return pResult
    End Function

    ''' <summary>
    ''' The result starts as True. If the interface does not apply to the branch, nothing is sent,
    ''' the queue entry is not removed, and the Finally block still writes a log entry.
    ''' </summary>
    Private Function EnviarOrdenLocal_SQL(pOrden As WELVAVEX.Inventario.TOrdenLocal, pCola As TCediInterfazColaEnvio) As Boolean
        EnviarOrdenLocal_SQL = True
        ' The interface is selected by the order's own company and branch.
        Dim pInterfaz As New TCediInterfaz(_Transaccion.Conexion, pOrden.Col.Emp_Id, pOrden.Col.Suc_Id)
        Try
            If pInterfaz.Aplica_Interfaz Then
                If Not pInterfaz.Conexion_Valida Then
                    Throw New Exception(pInterfaz.MSG_Error)
                End If

                Dim pDtCtl As DataTable = pInterfaz.GenerarTablaControl()
                Dim drCtl As DataRow
                drCtl = pDtCtl.NewRow

                ' Control header for the order. Referencia3 prefixes the provider id with "T-", so
                ' provider 45 becomes "T-45".
                drCtl("Tipo") = "P"
                drCtl("Referencia1") = 0
                drCtl("Referencia2") = pOrden.Col.Orden_Id
                drCtl("Referencia3") = "T-" & pOrden.Col.Prov_Id.ToString
                drCtl("Referencia4") = String.Empty
                drCtl("Referencia5") = String.Empty
                ' Cantidad_Lineas is the number of detail rows, while Cantidad_Items, set after
                ' the loop, sums the quantities.
                drCtl("Cantidad_Lineas") = pOrden.Data.Tables("Detalle").Rows.Count
                drCtl("Modo") = "R"
                drCtl("Observacion") = "Envío de orden"
                drCtl("FechaPublicacion") = Now

                Dim pCantidadItems As Double = 0
                Dim pDtPed As DataTable = pInterfaz.GenerarTablaPedido()
                For Each drPed As DataRow In pOrden.Data.Tables("Detalle").Rows
                    Dim dr As DataRow = pDtPed.NewRow

                    dr("Cliente_Sucursal") = 0
                    dr("Numero_Solicitud") = pOrden.Col.Orden_Id
                    dr("Codigo_Barra") = drPed("Articulo_Id")
                    dr("Cantidad_Bonificada") = drPed("Detalle_Bonifica")
                    dr("Cantidad_Solicitada") = drPed("Detalle_Cantidad")
                    dr("ID_Proveedor") = pOrden.Col.Prov_Id
                    ' Each line adds its ordered and bonus quantities. Lines of 10+2 and 5+0 give
                    ' Cantidad_Items 17.
                    pCantidadItems += drPed("Detalle_Cantidad") + drPed("Detalle_Bonifica")
                    pDtPed.Rows.Add(dr)
                Next

                drCtl("Cantidad_Items") = pCantidadItems
                pDtCtl.Rows.Add(drCtl)
                'Agregar las tablas temporales
                With pInterfaz.Cols.Tables
                    .Add(pDtCtl)
                    .Add(pDtPed)
                End With

                ' The steps run in this order inside the interface transaction: send, mark the
                ' document "EN", copy the entry to history, remove it, then commit. A failure at
                ' any step skips the commit.
                With pInterfaz.Transaccion_Interfaz
                    .BeginTransaction()
                    If Not pInterfaz.Enviar_Control_Pedido_SQL() Then
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If
                    If Not pOrden.Modificar_Estado_Interfaz("EN") Then
                        Throw New Exception(pOrden.MSG_Error)
                    End If
                    If Not pCola.Insert_Hist Then
                        Throw New Exception(pCola.MSG_Error)
                    End If

                    If Not pCola.Remove() Then
                        Throw New Exception(pCola.MSG_Error)
                    End If
                    .Commit()
                End With
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            EnviarOrdenLocal_SQL = False
            ' Rolls back only when the interface transaction exists, the connection is valid and
            ' its DataConnection is set.
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) AndAlso (pInterfaz.Conexion_Valida And Not IsNothing(pInterfaz.Transaccion_Interfaz.Conexion.DataConnection)) Then
                pInterfaz.Transaccion_Interfaz.Conexion.RollBack()
            End If
        Finally
            ' The interface connection is closed on both success and failure.
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) And pInterfaz.Conexion_Valida Then
                pInterfaz.Transaccion_Interfaz.Conexion.Close()
            End If
            ' The log result depends on the shared _MsgError field: "EX" when it is empty,
            ' otherwise "FA" with the message appended.
            If String.IsNullOrEmpty(_MsgError) Then
                Me.Insertar_Bitacora_Interfaz_Envio("Se ha enviado la orden a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Me.Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Works like EnviarOrdenLocal_SQL, with these differences: the interface is chosen by the
    ''' order's CEDI_Id, Referencia1 carries the requesting branch, Referencia3 carries
    ''' TipoArticulo_Id, and no bonus quantity is sent.
    ''' </summary>
    Private Function EnviarPedido_SQL(pPedido As WELVAVEX.Inventario.TPedido, pCola As TCediInterfazColaEnvio) As Boolean
        EnviarPedido_SQL = True
        Dim pInterfaz As New TCediInterfaz(_Transaccion.Conexion, pPedido.Col.Emp_Id, pPedido.Col.CEDI_Id)
        Try
            Dim pCantidadItems As Double = 0
            If pInterfaz.Aplica_Interfaz Then
                If Not pInterfaz.Conexion_Valida Then
                    Throw New Exception(pInterfaz.MSG_Error)
                End If

                Dim pDtCtl As DataTable = pInterfaz.GenerarTablaControl()
                Dim drCtl As DataRow
                drCtl = pDtCtl.NewRow

                ' The control header uses Tipo "P", the same as for local orders, so both go
                ' through Enviar_Control_Pedido_SQL.
                drCtl("Tipo") = "P"
                drCtl("Referencia1") = pPedido.Col.Suc_Id
                drCtl("Referencia2") = pPedido.Col.Pedido_Id
                drCtl("Referencia3") = pPedido.Col.TipoArticulo_Id
                drCtl("Referencia4") = String.Empty
                drCtl("Referencia5") = String.Empty
                drCtl("Cantidad_Lineas") = pPedido.Data.Tables("Detalle").Rows.Count
                drCtl("Modo") = "R"
                drCtl("Observacion") = "Envío de pedido"
                drCtl("FechaPublicacion") = Now

                Dim pDtPed As DataTable = pInterfaz.GenerarTablaPedido()
                For Each drPed As DataRow In pPedido.Data.Tables("Detalle").Rows
                    Dim dr As DataRow = pDtPed.NewRow

                    ' Each line is tagged with the requesting branch as Cliente_Sucursal, and
                    ' ID_Proveedor is left empty.
                    dr("Cliente_Sucursal") = pPedido.Col.Suc_Id
                    dr("Numero_Solicitud") = pPedido.Col.Pedido_Id
                    dr("Codigo_Barra") = drPed("Articulo_Id")
                    dr("Cantidad_Bonificada") = 0
                    dr("Cantidad_Solicitada") = drPed("Detalle_Cantidad")
                    dr("ID_Proveedor") = String.Empty
                    ' Only the ordered quantity is summed. Lines of 5 and 3 give Cantidad_Items 8.
                    pCantidadItems += drPed("Detalle_Cantidad")
                    pDtPed.Rows.Add(dr)
                Next

                drCtl("Cantidad_Items") = pCantidadItems
                pDtCtl.Rows.Add(drCtl)
                'Agregar las tablas temporales
                With pInterfaz.Cols.Tables
                    .Add(pDtCtl)
                    .Add(pDtPed)
                End With

                ' The same send, mark "EN", history, remove and commit sequence as for local
                ' orders, all inside the interface transaction.
                With pInterfaz.Transaccion_Interfaz
                    .BeginTransaction()
                    If Not pInterfaz.Enviar_Control_Pedido_SQL() Then
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If
                    If Not pPedido.Modificar_Estado_Interfaz("EN") Then
                        Throw New Exception(pPedido.MSG_Error)
                    End If
                    If Not pCola.Insert_Hist Then
                        Throw New Exception(pCola.MSG_Error)
                    End If
                    If Not pCola.Remove() Then
                        Throw New Exception(pCola.MSG_Error)
                    End If
                    .Commit()
                End With
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            EnviarPedido_SQL = False
            ' Rollback uses the same guards as for local orders: the transaction must exist, the
            ' connection must be valid and DataConnection must be set.
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) AndAlso (pInterfaz.Conexion_Valida And Not IsNothing(pInterfaz.Transaccion_Interfaz.Conexion.DataConnection)) Then
                pInterfaz.Transaccion_Interfaz.Conexion.RollBack()
            End If
        Finally
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) And pInterfaz.Conexion_Valida Then
                pInterfaz.Transaccion_Interfaz.Conexion.Close()
            End If
            ' As with local orders, "EX" or "FA" is chosen from _MsgError, and the log entry
            ' carries the queue entry's Cols.
            If String.IsNullOrEmpty(_MsgError) Then
                Me.Insertar_Bitacora_Interfaz_Envio("Se ha enviado el pedido a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Me.Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Sends a transfer as a return document. The interface is chosen by the destination branch
    ''' that was copied from the movement header before this call.
    ''' </summary>
    Private Function EnviarTraslado_SQL(pMov As WELVAVEX.Inventario.TMovimiento, pCola As TCediInterfazColaEnvio) As Boolean
        EnviarTraslado_SQL = True
        Dim pInterfaz As New TCediInterfaz(_Transaccion.Conexion, pMov.Col.Emp_Id, pMov.Col.Suc_Destino)
        Try
            Dim pCantidadItems As Double = 0
            If pInterfaz.Aplica_Interfaz Then
                If Not pInterfaz.Conexion_Valida Then
                    Throw New Exception(pInterfaz.MSG_Error)
                End If

                Dim pDtCtl As DataTable = pInterfaz.GenerarTablaControl()
                Dim drCtl As DataRow
                drCtl = pDtCtl.NewRow

                ' Tipo "D" marks the control row as a return, paired with the return table built
                ' below.
                drCtl("Tipo") = "D"
                drCtl("Referencia1") = pMov.Col.Suc_Id
                drCtl("Referencia2") = pMov.Col.Mov_Id
                drCtl("Referencia3") = String.Empty
                drCtl("Referencia4") = String.Empty
                drCtl("Referencia5") = String.Empty
                drCtl("Cantidad_Lineas") = pMov.Data.Tables("Detalle").Rows.Count
                drCtl("Modo") = "R"
                drCtl("Observacion") = "Envío de traslado"
                drCtl("FechaPublicacion") = Now

                ' Return rows are used instead of order rows, with the source branch as
                ' ID_Farmacia and the movement id as the return number.
                Dim pDtDev As DataTable = pInterfaz.GenerarTablaDevolucion()
                For Each drDev As DataRow In pMov.Data.Tables("Detalle").Rows
                    Dim dr As DataRow = pDtDev.NewRow

                    dr("ID_Farmacia") = pMov.Col.Suc_Id
                    ' Every line is sent with return type "DC" and an empty observation.
                    dr("Tipo") = "DC"
                    dr("Numero_Devolucion") = pMov.Col.Mov_Id
                    dr("ID_Producto") = drDev("Articulo_Id")
                    dr("Cantidad") = drDev("Detalle_Cantidad")
                    dr("Observacion") = String.Empty
                    ' Cantidad_Items sums the line quantities. Lines of 4 and 6 give 10.
                    pCantidadItems += drDev("Detalle_Cantidad")
                    pDtDev.Rows.Add(dr)
                Next

                drCtl("Cantidad_Items") = pCantidadItems
                pDtCtl.Rows.Add(drCtl)
                'Agregar las tablas temporales
                With pInterfaz.Cols.Tables
                    .Add(pDtCtl)
                    .Add(pDtDev)
                End With

                With pInterfaz.Transaccion_Interfaz
                    .BeginTransaction()
                    ' The return table is sent through Enviar_Control_Devolucion_SQL instead of
                    ' the order path. The rest of the sequence matches the other send methods.
                    If Not pInterfaz.Enviar_Control_Devolucion_SQL() Then
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If
                    If Not pMov.Modificar_Estado_Interfaz("EN") Then
                        Throw New Exception(pMov.MSG_Error)
                    End If
                    If Not pCola.Insert_Hist Then
                        Throw New Exception(pCola.MSG_Error)
                    End If
                    If Not pCola.Remove() Then
                        Throw New Exception(pCola.MSG_Error)
                    End If
                    .Commit()
                End With
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            EnviarTraslado_SQL = False
            ' Rolls back the interface transaction under the same conditions as the other send
            ' methods.
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) AndAlso (pInterfaz.Conexion_Valida And Not IsNothing(pInterfaz.Transaccion_Interfaz.Conexion.DataConnection)) Then
                pInterfaz.Transaccion_Interfaz.Conexion.RollBack()
            End If
        Finally
            If (Not IsNothing(pInterfaz.Transaccion_Interfaz)) And pInterfaz.Conexion_Valida Then
                pInterfaz.Transaccion_Interfaz.Conexion.Close()
            End If
            ' The outcome is logged as "EX" or "FA" from _MsgError, exactly as in the other send
            ' methods.
            If String.IsNullOrEmpty(_MsgError) Then
                Me.Insertar_Bitacora_Interfaz_Envio("Se ha enviado el traslado a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Me.Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
    End Function
#End Region

End Class
