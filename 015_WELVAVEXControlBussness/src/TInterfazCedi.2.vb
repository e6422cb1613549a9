' Runs the batch exchange of documents between this system and a third-party CEDI interface.
' Interfaz_Tercero_Recibir_Masivo_Nuevo loads the CEDI branch row and checks its interface
' settings. It then hands the row to the SELTAVEX or SQL receiver, chosen by Interfaz_Cedi_Tipo.
' The SELTAVEX receiver builds Oracle credentials from that row, reads the remote control table
' and routes each control row to an order, pedido, adjustment, bonus, physical count or
' intercompany handler. The SELTAVEX sender walks the local send queue one entry at a time, each
' in its own transaction, and either sends a pending document or moves its entry to history. All
' of these share _Transaccion and _MsgError, which helpers set on failure and callers read back.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

    ''' <summary>
    ''' Errors are never thrown to the caller; they come back as the returned string. On success the
    ''' result is whatever the chosen receiver returns, which for SELTAVEX is an empty string when
    ''' every document succeeds.
    ''' </summary>
    Public Function Interfaz_Tercero_Recibir_Masivo_Nuevo(ByVal pConexion As String) As String
        Interfaz_Tercero_Recibir_Masivo_Nuevo = String.Empty
        Try
            Dim DtSucursal As DataRow
            Dim InterfazMasiva As New WELVAVEX.InterfazCedi.TCediInterfazMasiva(_Transaccion.Conexion)

            ' ListKey_Sucursal_Cedi_Nuevo fills InterfazMasiva.Data with the
            ' "Sucursal_Cedi_Interfaz" table that every later check reads.
            If Not InterfazMasiva.ListKey_Sucursal_Cedi_Nuevo Then
                Throw New Exception(InterfazMasiva.MSG_Error)
            End If

            If InterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows.Count <= 0 Then
                Throw New Exception("Error al obtener el CEDI con interfaz tercero")
            Else
                ' Only the first row is used; any further CEDI rows are ignored.
                DtSucursal = InterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)
            End If


            If DtSucursal("Interfaz_Tercero") <> "SI" Then
                Throw New Exception("La sucursal cedi no aplicar interfaz tercero")
            End If

            ' These four values are later copied into the interface credentials without further
            ' checks, so a null in any of them is rejected here.
            If IsDBNull(DtSucursal("Interfaz_Url")) Then
                Throw New Exception("La sucursal cedi no tiene una url definida para la interfaz")
            End If

            If IsDBNull(DtSucursal("Interfaz_Tercero_Base_Datos")) Then
                Throw New Exception("La sucursal cedi no tiene una base de datos definida para la interfaz")
            End If

            If IsDBNull(DtSucursal("Interfaz_Tercero_Usuario")) Then
                Throw New Exception("La sucursal cedi no tiene un usuario definido para la interfaz")
            End If

            If IsDBNull(DtSucursal("Interfaz_Tercero_Contrasena")) Then
                Throw New Exception("La sucursal cedi no tiene una contraseña definida para la interfaz")
            End If

            ' Only SQL and SELTAVEX pass this check, so the Select Case below always finds a matching
            ' branch. Enum ToString gives the member name, so "SELTAVEX" matches
            ' ListaTipoInterfazCedi.SELTAVEX.
            If Not DtSucursal("Interfaz_Cedi_Tipo") = "SQL" And Not DtSucursal("Interfaz_Cedi_Tipo") = "SELTAVEX" Then
                Throw New Exception("El tipo de interfaz tercero para el cedi no aplica")
            End If

            ' The type is read again from row 0 of the table, which is the same row held in
            ' DtSucursal.
            Select Case InterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)("Interfaz_Cedi_Tipo")
                Case ListaTipoInterfazCedi.SELTAVEX.ToString
                    Interfaz_Tercero_Recibir_Masivo_Nuevo = Interfaz_Tercero_Recibir_Masivo_SELTAVEX(DtSucursal, InterfazMasiva)

                Case ListaTipoInterfazCedi.SQL.ToString
                    Interfaz_Tercero_Recibir_Masivo_Nuevo = Interfaz_Tercero_Recibir_Masivo_SQL(DtSucursal, InterfazMasiva)
            End Select
        Catch ex As Exception
            ' Validation failures and receiver exceptions both end up as this message.
            Interfaz_Tercero_Recibir_Masivo_Nuevo = ex.Message
        Finally
            ' The connection is closed whether the receive succeeded or not.
            If Not IsNothing(_Transaccion.Conexion) Then
                _Transaccion.Conexion.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends every queued document to SELTAVEX. Returns an empty string when the whole queue is
    ''' processed, or the message of the first failure. The first failure also stops the loop.
    ''' </summary>
    Private Function Interfaz_Tercero_Enviar_Masivo_SELTAVEX(ByVal pCredenciales As WELVAVEX.InterfazCedi.Models.CredencialesOracle) As String
        Interfaz_Tercero_Enviar_Masivo_SELTAVEX = ""
        Dim InterfazCola As New InterfazCedi.TCediInterfazColaEnvio(_Transaccion.Conexion)

        ' This check sits before the Try, so its exception reaches the caller directly and the
        ' Catch and Finally below do not run for it.
        If Not InterfazCola.ListParametros() Then
            Interfaz_Tercero_Enviar_Masivo_SELTAVEX = InterfazCola.MSG_Error
            Throw New Exception(InterfazCola.MSG_Error)
        End If
        Try
            ' Only the first table of Data is read, and each of its rows is one queued document.
            For Each Datos As DataRow In InterfazCola.Data.Tables.Item(0).Rows
                ' The row is copied into Cols so that Insert_Hist, Remove and the send helpers all
                ' act on this queue entry.
                With InterfazCola.Cols
                    .Cola_Id = Datos.Item("Cola_Id")
                    .Emp_Id = Datos.Item("Emp_Id")
                    .Suc_Id = Datos.Item("Suc_Id")
                    .Bodega_Id = Datos.Item("Bodega_Id")
                    .Documento_Id = Datos.Item("Documento_Id")
                    .Documento_Tipo = Datos.Item("Documento_Tipo")
                    .Cola_Fecha = Datos.Item("Cola_Fecha")
                End With

                ' Each entry gets its own transaction, committed at the end of the iteration.
                ' Entries handled before a failure therefore stay committed.
                _Transaccion.BeginTransaction()

                ' A Documento_Tipo other than LOC, PED or MTR matches no case. Its transaction is
                ' committed with nothing done, and the entry stays in the queue.
                Select Case InterfazCola.Cols.Documento_Tipo
                    Case "LOC"
                        'Revisar si la orden está pendiente para ser enviada a TX
                        Dim OrdenLocal As New TOrdenLocal(_Transaccion.Conexion)
                        With OrdenLocal
                            .Col.Emp_Id = InterfazCola.Cols.Emp_Id
                            .Col.Suc_Id = InterfazCola.Cols.Suc_Id
                            .Col.Bodega_Id = InterfazCola.Cols.Bodega_Id
                            .Col.Orden_Id = InterfazCola.Cols.Documento_Id

                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' "PE" marks a document still pending. Any other state means it no longer
                        ' needs sending, so only its queue entry is cleaned up.
                        If OrdenLocal.Col.Estado_Interfaz = "PE" Then
                            ' The helper sets _MsgError and writes its own log entry on failure.
                            ' Throwing here rolls back this entry and ends the loop.
                            If Not EnviarOrdenLocal_SELTAVEX(pCredenciales, OrdenLocal, InterfazCola) Then
                                Throw New Exception(_MsgError)
                            End If
                        Else
                            'Desmarcar completamente la orden y sacarla de la cola
                            If Not InterfazCola.Insert_Hist Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                            ' Remove runs only after the history insert succeeded, so a failed
                            ' history write leaves the entry in the queue.
                            If Not InterfazCola.Remove Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                        End If

                    ' Unlike LOC and MTR, the pedido is keyed without Bodega_Id.
                    Case "PED"
                        'Revisar si el pedido está pendiente para ser enviado a TX
                        Dim Pedido As New TPedido(_Transaccion.Conexion)
                        With Pedido
                            .Col.Emp_Id = InterfazCola.Cols.Emp_Id
                            .Col.Suc_Id = InterfazCola.Cols.Suc_Id
                            .Col.Pedido_Id = InterfazCola.Cols.Documento_Id
                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        If Pedido.Col.Estado_Interfaz = "PE" Then
                            If Not EnviarPedido_SELTAVEX(pCredenciales, Pedido, InterfazCola) Then
                                Throw New Exception(_MsgError)
                            End If
                        Else
                            'Desmarcar completamente el pedido y sacarlo de la cola
                            If Not InterfazCola.Insert_Hist Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                            If Not InterfazCola.Remove Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                        End If

                    Case "MTR"
                        'Revisar si el traslado está pendiente para ser enviado a TX
                        Dim Traslado As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)

                        With Traslado
                            .Col.Emp_Id = InterfazCola.Cols.Emp_Id
                            .Col.Suc_Id = InterfazCola.Cols.Suc_Id
                            .Col.Bodega_Id = InterfazCola.Cols.Bodega_Id
                            .Col.Mov_Id = InterfazCola.Cols.Documento_Id
                            ' The adjustment type is set before ListKey, together with the key
                            ' fields, so the movement is loaded as a transfer.
                            .Col.Tipo_Ajuste = ListTipoAjuste.Traslados

                            If Not .ListKey Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' The state tested below, plus the destination branch and type, are taken
                        ' from the first row of the Encabezado table and placed in Col.
                        With Traslado.Col
                            .Estado_Interfaz = Traslado.Data.Tables("Encabezado").Rows(0)("Mov_Estado_Interfaz")
                            .Suc_Destino = Traslado.Data.Tables("Encabezado").Rows(0)("Suc_Destino")
                            .Tipo_Id = Traslado.Data.Tables("Encabezado").Rows(0)("Tipo_Id")
                        End With

                        If Traslado.Col.Estado_Interfaz = "PE" Then
                            If Not EnviarTraslado_SELTAVEX(pCredenciales, Traslado, InterfazCola) Then
                                Throw New Exception(_MsgError)
                            End If
                        Else
                            'Desmarcar completamente el traslado y sacarlo de la cola
                            If Not InterfazCola.Insert_Hist Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                            If Not InterfazCola.Remove Then
                                Throw New Exception(InterfazCola.MSG_Error)
                            End If
                        End If

                End Select
                ' Commit covers the send-state update and the queue history and removal done for
                ' this entry.
                _Transaccion.Commit()
            Next

        Catch ex As Exception
            ' The exception is logged, and its message becomes the return value.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            Interfaz_Tercero_Enviar_Masivo_SELTAVEX = ex.Message
            ' Only the current entry's uncommitted work is undone; entries committed earlier in
            ' the loop remain.
            _Transaccion.Conexion.RollBack()
            ' InterfazCola.Cols still holds the entry that failed when the queue update is called.
            Actualizar_Cola_Envio(InterfazCola)
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' A failed document does not stop the loop. Each failure overwrites the return value, so only
    ''' the last message is returned. An exception ends the loop and sets both _MsgError and the
    ''' return value to its message.
    ''' </summary>
    Private Function Interfaz_Tercero_Recibir_Masivo_SELTAVEX(ByVal pDrSucursal As DataRow, ByVal pInterfazMasiva As WELVAVEX.InterfazCedi.TCediInterfazMasiva) As String
        ' The result stays empty unless some document handler fails or an exception occurs.
        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = ""
        Try
            ' These are the same four fields the caller checked for null, read from the same
            ' branch row.
            Dim Credenciales As New WELVAVEX.InterfazCedi.Models.CredencialesOracle()
            Credenciales.Url = pInterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)("Interfaz_Url")
            Credenciales.DataSource = pInterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)("Interfaz_Tercero_Base_Datos")
            Credenciales.User_LORLEREN = pInterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)("Interfaz_Tercero_Usuario")
            Credenciales.Password_LORLEREN = pInterfazMasiva.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)("Interfaz_Tercero_Contrasena")

            Dim InterfazSELTAVEX As New WELVAVEX.InterfazCedi.TCediInterfaz(_Transaccion.Conexion, Credenciales)

            ' List_Control_SELTAVEX fills Data with the "LORLEREN_SELTAVEX_CONTROL" table, where
            ' each row is one document announced by the remote side.
            If Not InterfazSELTAVEX.List_Control_SELTAVEX Then
                Throw New Exception(InterfazSELTAVEX.MSG_Error)
            End If

            Dim dtControlSELTAVEX As DataTable = InterfazSELTAVEX.GenerarTablaControl
            ' A copy is taken because Data is replaced at the end of each iteration. Iterating the
            ' original rows would lose them. The copy also lets nulls be blanked without touching
            ' InterfazSELTAVEX.Data.
            dtControlSELTAVEX = InterfazSELTAVEX.Data.Tables("LORLEREN_SELTAVEX_CONTROL").Copy

            ' Blanking nulls first lets the string comparisons below treat a missing reference as
            ' "".
            For Each Datos As DataRow In dtControlSELTAVEX.Rows
                If IsDBNull(Datos("Referencia1")) Then
                    Datos("Referencia1") = String.Empty
                End If

                If IsDBNull(Datos("Referencia3")) Then
                    Datos("Referencia3") = String.Empty
                End If

                If IsDBNull(Datos("Referencia4")) Then
                    Datos("Referencia4") = String.Empty
                End If

                ' The interface type is reassigned before each document so that every handler sees
                ' the branch's type.
                pInterfazMasiva.TipoInterfaz = pDrSucursal("Interfaz_Cedi_Tipo")

                If Datos("Referencia1") <> "" And Datos("Referencia1") = "0" And Datos("Referencia4") <> "A" And Datos("Referencia4") <> "AB" And Datos("Referencia4") <> "TF" And Datos("Referencia4") <> "I" Then
                    'Es una Orden
                    pInterfazMasiva.ColsOrden = New TRegOrdenLocal
                    ' The branch's company, branch and warehouse ids reach the order handler
                    ' through ColsOrden.
                    pInterfazMasiva.ColsOrden.Emp_Id = pDrSucursal("Emp_Id")
                    pInterfazMasiva.ColsOrden.Suc_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsOrden.Bodega_Id = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_Orden_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If

                ElseIf Datos("Referencia1") <> "" And Datos("Referencia1") <> "0" And Datos("Referencia4") <> "" And Datos("Referencia4") <> "A" And Datos("Referencia4") <> "AB" And Datos("Referencia4") <> "TF" And Datos("Referencia4") <> "I" Then
                    'Es un Pedido
                    pInterfazMasiva.ColsPedido = New TRegPedidoEncabezado
                    pInterfazMasiva.ColsPedido.Emp_Id = pDrSucursal("Emp_Id")
                    ' For a pedido, the branch row's Suc_Id and Bodega_Id go into CEDI_Id and
                    ' Bodega_Cedi.
                    pInterfazMasiva.ColsPedido.CEDI_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsPedido.Bodega_Cedi = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_Pedido_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If

                ElseIf Datos("Referencia1") = "0" And Datos("Referencia3") <> "" And Datos("Referencia4") = "A" Then
                    'Es una toma física
                    pInterfazMasiva.ColsAjuste = New TRegAjuste
                    pInterfazMasiva.ColsAjuste.Emp_Id = pDrSucursal("Emp_Id")
                    pInterfazMasiva.ColsAjuste.Suc_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsAjuste.Bodega_Id = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_Ajuste_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If

                ElseIf Datos("Referencia1") = "0" And Datos("Referencia3") <> "" And Datos("Referencia4") = "AB" Then
                    'Es un ajuste de bonificación
                    pInterfazMasiva.ColsAjuste = New TRegAjuste
                    pInterfazMasiva.ColsAjuste.Emp_Id = pDrSucursal("Emp_Id")
                    pInterfazMasiva.ColsAjuste.Suc_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsAjuste.Bodega_Id = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_Ajuste_Bonificacion_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If

                ElseIf Datos("Referencia1") = "0" And Datos("Referencia4") = "TF" Then
                    'Es un ajuste de Toma Física (El sistema genera el ajuste)
                    pInterfazMasiva.ColsAjuste = New TRegAjuste
                    pInterfazMasiva.ColsAjuste.Emp_Id = pDrSucursal("Emp_Id")
                    pInterfazMasiva.ColsAjuste.Suc_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsAjuste.Bodega_Id = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_TomaFisica_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If

                ElseIf Datos("Referencia1") <> "" And Datos("Referencia1") = "0" And Datos("Referencia4") = "I" Then
                    'Es una Orden intercompany
                    pInterfazMasiva.ColsOrden = New TRegOrdenLocal
                    pInterfazMasiva.ColsOrden.Emp_Id = pDrSucursal("Emp_Id")
                    pInterfazMasiva.ColsOrden.Suc_Id = pDrSucursal("Suc_Id")
                    pInterfazMasiva.ColsOrden.Bodega_Id = pDrSucursal("Bodega_Id")
                    If Not Proceso_Recepcion_Orden_InterCompany_SELTAVEX(pInterfazMasiva, InterfazSELTAVEX, Datos) Then
                        Interfaz_Tercero_Recibir_Masivo_SELTAVEX = _MsgError
                    End If
                End If

                ' Both datasets are reset so that the next document's handler starts from empty
                ' tables.
                InterfazSELTAVEX.Cols = New DataSet()
                InterfazSELTAVEX.Data = New DataSet()
            Next

        Catch ex As Exception
            ' _MsgError is set as well, so callers that read it see the same message as the return
            ' value.
            _MsgError = ex.Message
            Interfaz_Tercero_Recibir_Masivo_SELTAVEX = ex.Message
        Finally
            ' The connection is closed after the loop, whether it finished or stopped on an
            ' exception.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one control row and one detail row per order line, sends them to SELTAVEX, marks the
    ''' order "EN", then moves the queue entry to history. It commits nothing itself, so all local
    ''' changes belong to the caller's transaction. It returns False with _MsgError set on failure.
    ''' </summary>
    Private Function EnviarOrdenLocal_SELTAVEX(ByVal pCredenciales As InterfazCedi.Models.CredencialesOracle, ByVal pOrden As TOrdenLocal, ByVal pCola As InterfazCedi.TCediInterfazColaEnvio) As Boolean
        EnviarOrdenLocal_SELTAVEX = True
        ' _MsgError is cleared first because the Finally block chooses the success or failure log
        ' entry by whether it is empty.
        _MsgError = String.Empty
        Dim InterfazSELTAVEX As New InterfazCedi.TCediInterfaz(_Transaccion.Conexion, pCredenciales)

        Try
            Dim dtControlSELTAVEX As DataTable = InterfazSELTAVEX.GenerarTablaControl()

            Dim drControlSELTAVEX As DataRow = dtControlSELTAVEX.NewRow()
            drControlSELTAVEX("Tipo") = "P"  'Pedido
            ' Referencia1 0 with an empty Referencia4 is the same combination that the receive
            ' loop classifies as an order.
            drControlSELTAVEX("Referencia1") = 0
            drControlSELTAVEX("Referencia2") = pOrden.Col.Orden_Id
            ' The provider id is prefixed, so Prov_Id 45 gives "T-45".
            drControlSELTAVEX("Referencia3") = "T-" & pOrden.Col.Prov_Id.ToString
            drControlSELTAVEX("Referencia4") = String.Empty
            drControlSELTAVEX("Referencia5") = String.Empty
            drControlSELTAVEX("Cantidad_Lineas") = pOrden.Data.Tables("Detalle").Rows.Count
            drControlSELTAVEX("Modo") = "R"
            drControlSELTAVEX("Observacion") = "Envío de orden"
            drControlSELTAVEX("FechaPublicacion") = Now

            Dim suma_items As Double = 0

            Dim dtPedido As DataTable = InterfazSELTAVEX.GenerarTablaPedido()

            For Each Datos As DataRow In pOrden.Data.Tables("Detalle").Rows
                Dim dr As DataRow = dtPedido.NewRow()
                dr("Cliente_Sucursal") = 0
                dr("Numero_Solicitud") = pOrden.Col.Orden_Id
                dr("Codigo_Barra") = Datos("Articulo_Id")
                dr("Cantidad_Bonificada") = Datos("Detalle_Bonifica")
                dr("Cantidad_Solicitada") = Datos("Detalle_Cantidad")
                dr("ID_Proveedor") = pOrden.Col.Prov_Id

                ' Cantidad_Items counts ordered plus bonus units. Lines of 10+2 and 5+0 give 17.
                suma_items += Datos("Detalle_Cantidad") + Datos("Detalle_Bonifica")
                dtPedido.Rows.Add(dr)
            Next

            ' The control row is added only after the loop, once the item total is known.
            drControlSELTAVEX("Cantidad_Items") = suma_items
            dtControlSELTAVEX.Rows.Add(drControlSELTAVEX)

            ' The send call reads both tables from Cols: the control table first, then the detail.
            With InterfazSELTAVEX.Cols.Tables
                .Add(dtControlSELTAVEX)
                .Add(dtPedido)
            End With

            If Not InterfazSELTAVEX.Enviar_Control_Pedido_SELTAVEX Then
                Throw New Exception(InterfazSELTAVEX.MSG_Error)
            End If

            ' The order is marked "EN" only after the remote send succeeded. If this step fails,
            ' the caller rolls back the local changes, but the remote side has already received
            ' the order.
            If Not pOrden.Modificar_Estado_Interfaz("EN") Then
                Throw New Exception(pOrden.MSG_Error)
            End If

            ' Same order as the cleanup branches: history first, then removal.
            If Not pCola.Insert_Hist Then Throw New Exception(pCola.MSG_Error)
            If Not pCola.Remove Then Throw New Exception(pCola.MSG_Error)

        Catch ex As Exception
            _MsgError = ex.Message
            EnviarOrdenLocal_SELTAVEX = False
        Finally
            ' Both outcomes are logged against the queue entry in pCola.Cols, as "EX" on success
            ' and "FA" with the error text on failure.
            If String.IsNullOrEmpty(_MsgError) Then
                Insertar_Bitacora_Interfaz_Envio("Se ha enviado la orden a interfaz tercero de manera exitosa.", "EX", pCola.Cols)
            Else
                Insertar_Bitacora_Interfaz_Envio("No se ha podido enviar la solicitud a interfaz tercero, error= " & _MsgError, "FA", pCola.Cols)
            End If
        End Try
    End Function
End Class
