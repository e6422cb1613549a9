' Turns one pending SELTAVEX control row into an applied CEDI dispatch for its order. It first
' checks the interface log; if the delivery reference is already there, it drops the control row
' and stops. Otherwise it loads the order header and detail and fetches the delivery lines through
' pInterfaz. It checks line and item counts against the control row and the order, then builds one
' dispatch detail row per delivery line that matches an order article. In one transaction it
' inserts the dispatch, sets default units, applies it and marks the order prepared. Only after
' commit does it remove the control row and log success; each failure writes its message to the
' control row.
Option Strict Off
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.Parametros
Imports WELVAVEX.ATRIBUTOS
Imports System.Math
Imports WELVAVEX.Inventario
Imports System.Resources
Imports WELVAVEX.SAP
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Compras
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Indicadores

Partial Public Class TInterfazCedi : Inherits TControlBusiness


#Region "Interfaz SELTAVEX"

    ''' <summary>
    ''' Returns True when the dispatch was applied, when it already existed (primary key violation),
    ''' or when no delivery line matched an order article. Returns False after writing the reason to
    ''' the control row, when the delivery is already logged, or when an exception is caught.
    ''' pInterfazMasiva and pInterfaz carry state between calls: ColsPedido, ColsDespacho, Data and
    ''' Cols are read and overwritten here.
    ''' </summary>
    Private Function Proceso_Recepcion_Pedido_SELTAVEX(ByVal pInterfazMasiva As TCediInterfazMasiva,
                                                  ByVal pInterfaz As TCediInterfaz,
                                                  ByVal pDrControl As DataRow) As Boolean


        ' Tells the catch block whether a rollback is still owed. It is set only after
        ' BeginTransaction and cleared after commit or the primary key rollback.
        Dim TransaccionAbierta As Boolean = False
        Try
            Dim BitacoraInterface As TBitacoraInterfaz
            Dim Cols As ParamFilter
            Dim tblDetalleDespacho As DataTable
            Dim tblEntrega As DataTable

            'Verifica si la entrega ya fue registrada en la bitácora de la interfaz
            BitacoraInterface = New TBitacoraInterfaz(_Transaccion.Conexion)

            ' Stays 0 throughout, so the dispatch branch after the loop is the one taken.
            Dim Verificar_Datos = 0

            ' Filter for active "DES" log entries of the order's company, branch and CEDI
            ' warehouse whose Documento_Referencia equals the control row's Referencia2. The same
            ' object is reused later for the success log, with Id and Sucursal overwritten.
            Cols = New ParamFilter
            Cols.Empresa = pInterfazMasiva.ColsPedido.Emp_Id
            Cols.Sucursal = pInterfazMasiva.ColsPedido.Suc_Id
            Cols.Bodega = pInterfazMasiva.ColsPedido.Bodega_Cedi
            Cols.TipoFiltro = TParam.Estado_Registro
            Cols.Estado = TEstado.Activo
            Cols.Filtrar_x_Tipo = True
            Cols.Nombre = "DES"
            Cols.Filtro = "Documento_Referencia"
            Cols.Referencia = pDrControl("Referencia2")

            ' A matching log entry means this delivery was handled before. The control row is
            ' removed and the method stops before anything is written.
            If BitacoraInterface.List(Cols) Then
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl,
                                                     "")
                Return False
            End If

            ' Referencia1 is taken as the branch and Referencia3 as the order id. These must be
            ' set before the header and detail lookups, which read them from ColsPedido.
            pInterfazMasiva.ColsPedido.Suc_Id = pDrControl("Referencia1")
            pInterfazMasiva.ColsPedido.Pedido_Id = pDrControl("Referencia3")

            If Not pInterfazMasiva.Obtener_Pedido_Encabezado() Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                           pDrControl)
                Return False
            End If
            'Revisar pedido existe
            If IsNothing(pInterfazMasiva.ColsPedido) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                           pDrControl)
                Return False
            End If

            'Busca el pedido en el detalle de pedidos 
            If Not pInterfazMasiva.Obtener_Pedido_Detalle(pInterfazMasiva.ColsPedido.Emp_Id,
                                                          pInterfazMasiva.ColsPedido.Suc_Id,
                                                          pInterfazMasiva.ColsPedido.Pedido_Id) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                           pDrControl)
                Return False
            End If
            'revisar detalle pedido  existe
            If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                           pDrControl)
                Return False
            End If


            'Encabezado Despacho
            pInterfazMasiva.ColsDespacho = New TRegDespacho
            ' Resets the new header before filling it. The detail dataset starts empty and
            ' receives the detail table only if the loop produced rows.
            pInterfazMasiva.ColsDespacho.Initialize()
            pInterfazMasiva.ColsDespacho.Detalle = New DataSet
            ' Empty table with the dispatch detail schema; the loop below adds one row per
            ' accepted delivery line.
            tblDetalleDespacho = pInterfazMasiva.GenerarTablaDetalle_Despacho

            With pInterfazMasiva.ColsDespacho
                .Cliente_Id = pInterfazMasiva.ColsPedido.Cliente_Id
                .Emp_Id = pInterfazMasiva.ColsPedido.Emp_Id
                .Bodega_CEDI = pInterfazMasiva.ColsPedido.Bodega_Cedi
                .CEDI_Id = pInterfazMasiva.ColsPedido.CEDI_Id
                .Suc_Id = pInterfazMasiva.ColsPedido.Suc_Id
                .Pedido_Id = pInterfazMasiva.ColsPedido.Pedido_Id
                ' A single sub-order is assumed; every detail row copies this value.
                .SubPedido_Id = 1
                .Tipo = pInterfazMasiva.ColsPedido.Tipo
                .Comentario = "Despacho generado por interfaz tercero: " & pInterfazMasiva.TipoInterfaz
                'Esta interpazo no permite recibir pedidos faltantes. cantidads son las mismas 
                .Despachado_Lineas = pDrControl("Cantidad_Lineas")
                .Despachado_Cantidad = pDrControl("Cantidad_Items")
                'cantidad de lineas y cantidades del pedido
                .Original_Lineas = pInterfazMasiva.Data.Tables("Detalle").Rows.Item(0).Item("Cantidad_Lineas")
                .Original_Cantidad = pInterfazMasiva.Data.Tables("Detalle").Rows.Item(0).Item("Cantidad_Items")
                'Fechas 
                .Fecha_Prepara = Now
                .Fecha_Transporte = Now
                .Estado = TEstado_CEDI.Preparado
                .Usuario_Prepara = pInterfaz.UsuarioDefault
                .Usuario_Aplica = pInterfaz.UsuarioDefault
                .Usuario_Auditoria = pInterfaz.UsuarioDefault
            End With

            ' One-row request table with the delivery number, pharmacy id, order type and request
            ' number. It is added to pInterfaz.Cols as input to List_Entrega_SELTAVEX, whose lines
            ' are then read from CEFA_SELTAVEX_ENV_ENTREGA.
            tblEntrega = pInterfaz.GenerarTablaEntrega
            Dim drEntrega As DataRow = tblEntrega.NewRow()

            drEntrega.Item("Numero_Entrega") = pDrControl("Referencia2")
            drEntrega.Item("ID_Farmacia") = pDrControl("Referencia1")
            drEntrega.Item("Tipo_Pedido") = pInterfazMasiva.ColsPedido.TipoArticulo_Id
            drEntrega.Item("Numero_Solicitud") = pDrControl("Referencia3")

            tblEntrega.Rows.Add(drEntrega)
            pInterfaz.Cols.Tables.Add(tblEntrega)

            If Not pInterfaz.List_Entrega_SELTAVEX() Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error,
                                                           pDrControl)
                Return False
            End If

            ' The delivery must have exactly as many rows as the control row's Cantidad_Lineas.
            ' For example, control says 3 and the query returns 2 rows, so it is rejected before
            ' any write.
            If pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Count <> pDrControl("Cantidad_Lineas") Then
                _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError,
                                                           pDrControl)
                Return False
            End If

            ' Cantidad_Items is read from the first delivery row and must equal the control row's
            ' value. With Option Strict Off the comparison is made on the late-bound values.
            If Not (pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Item(0).Item("Cantidad_Items") = pDrControl("Cantidad_Items")) Then
                _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError,
                                                           pDrControl)
                Return False
            End If


            ' The order may not be exceeded. For example, order Cantidad_Items 10 and delivery 12
            ' is rejected, while 10 and 10, or 10 and 8, pass.
            If Not (pInterfazMasiva.Data.Tables("Detalle").Rows.Item(0).Item("Cantidad_Items") >= pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Item(0).Item("Cantidad_Items")) Then
                _MsgError = "La cantidad de items de la entrega no puede ser mayor a la cantidad solicitada del pedido, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError,
                                                           pDrControl)
                Return False
            End If


            ' The loop runs over a copy, so rows passed to Modify_Mensaja_Error_Entrega_SELTAVEX
            ' belong to the copy and not to pInterfaz.Data.
            tblEntrega = pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Copy


            ' drEntrega is reused as the loop variable over the copied rows.
            For Each drEntrega In tblEntrega.Rows
                Dim resultado() As DataRow
                Dim drdespacho As DataRow


                'verifica articulos de detalle
                resultado = pInterfazMasiva.Data.Tables("Detalle").Select("Articulo_Id = '" & drEntrega.Item("ID_Producto") & "'")

                'Si no hay recordes durante lo recibido en relación con lo pedido 
                If resultado.Length = 0 Then

                    ' An unmatched line is flagged on its copied row and skipped; the rest of the
                    ' delivery still proceeds. If every line is skipped, the table stays empty and
                    ' nothing is written.
                    pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("El Artículo no existe en el detalle",
                                                               drEntrega)
                    Continue For
                End If

                'cada intregfaz  Carga despacho detalle
                drdespacho = tblDetalleDespacho.NewRow
                drdespacho.Item("Emp_Id") = pInterfazMasiva.ColsDespacho.Emp_Id
                drdespacho.Item("CEDI_Id") = pInterfazMasiva.ColsDespacho.CEDI_Id
                drdespacho.Item("Suc_Id") = pInterfazMasiva.ColsDespacho.Suc_Id
                drdespacho.Item("Bodega_CEDI") = pInterfazMasiva.ColsDespacho.Bodega_CEDI
                drdespacho.Item("Pedido_Id") = pInterfazMasiva.ColsDespacho.Pedido_Id
                drdespacho.Item("SubPedido_Id") = pInterfazMasiva.ColsDespacho.SubPedido_Id
                drdespacho.Item("Articulo_Id") = drEntrega.Item("ID_Producto")
                drdespacho.Item("Detalle_Fecha") = Now

                'cantidad  es la verificada contra el inventario y el pedido.  
                drdespacho.Item("Detalle_Cantidad_Auditada") = drEntrega.Item("Sum_Cantidad_Entregada")
                ' Each line counts as one package.
                drdespacho.Item("Detalle_Bulto") = 1

                drdespacho.Item("Detalle_Id") = resultado(0).Item("Detalle_Id")
                'se conserva la cantidad original del pedido enviado
                drdespacho.Item("Detalle_Cantidad_Pedida") = resultado(0).Item("Detalle_Cantidad")
                drdespacho.Item("Detalle_Costo_Bruto_Ped") = resultado(0).Item("Detalle_Costo_Bruto")
                ' No discount is carried on this path.
                drdespacho.Item("Detalle_Descuento_Ped") = 0
                drdespacho.Item("Detalle_Impuesto_Ped") = resultado(0).Item("Detalle_Impuesto")
                drdespacho.Item("Detalle_Costo_Neto_Ped") = resultado(0).Item("Detalle_Costo_Neto")
                drdespacho.Item("Detalle_Precio_Ped") = resultado(0).Item("Detalle_Precio_Unitario")
                drdespacho.Item("Detalle_Comprometido") = resultado(0).Item("Detalle_Comprometido")
                'Mantiene el estado del detalle en AP para indicar que fue recibido en el despacho
                drdespacho.Item("Detalle_Estado") = "AP"

                tblDetalleDespacho.Rows.Add(drdespacho)
            Next

            If Verificar_Datos = 0 Then
                ' With no accepted lines, no transaction is opened, the control row is kept, and
                ' True is returned at the end.
                If tblDetalleDespacho.Rows.Count > 0 Then

                    ' The detail table is attached only now, so Insert_Despacho sees the header
                    ' plus every accepted line.
                    pInterfazMasiva.ColsDespacho.Detalle.Tables.Add(tblDetalleDespacho)

                    ' The transaction covers the dispatch insert, the two default unit
                    ' lookups, the unit updates, the apply and the order state change. It is
                    ' committed before the control row is removed.
                    _Transaccion.BeginTransaction()
                    TransaccionAbierta = True
                    If Not pInterfazMasiva.Insert_Despacho Then
                        ' A primary key violation is taken to mean this dispatch was already
                        ' inserted for the order. The transaction is rolled back, the control row
                        ' is removed, success is logged and True is returned, so the unit, apply
                        ' and state steps below are not run.
                        If pInterfazMasiva.MSG_Error.Contains("Violation of PRIMARY KEY") Then
                            _Transaccion.RollBack()
                            TransaccionAbierta = False
                            If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") Then
                                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                                Throw New Exception(pInterfaz.MSG_Error)

                            End If

                            Cols.Id = pInterfazMasiva.ColsPedido.Pedido_Id
                            Cols.Sucursal = pInterfazMasiva.ColsDespacho.Suc_Id
                            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el pedido desde interfaz tercero de manera exitosa.", "EX", Cols)

                            Return True
                        Else
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                       pDrControl)
                            ' This rollback leaves TransaccionAbierta set, so a later exception in
                            ' this call would reach the catch block's rollback check with the flag
                            ' still True.
                            _Transaccion.RollBack()
                            Return False
                        End If
                    End If

                    Dim Id_Unidad As Integer = 0
                    Dim Id_Unidad_Cama As Integer = 0

                    ' Both default units are fetched inside the transaction before any update. A
                    ' value left at 0 means that unit is not applied.
                    If Not pInterfazMasiva.Obtener_Unidad_Default(TTipo_Unidad_Medida.PresentacionComercial, Id_Unidad) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                   pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If

                    If Not pInterfazMasiva.Obtener_Unidad_Default(TTipo_Unidad_Medida.UnidadControl, Id_Unidad_Cama) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                   pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If

                    ' For each default unit found, the detail rows are updated before the header,
                    ' using the same unit type.
                    If Id_Unidad > 0 Then

                        If Not pInterfazMasiva.Actualizar_Unidad_Despacho_Detalle(Id_Unidad, TTipo_Unidad_Medida.PresentacionComercial) Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                       pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If

                        If Not pInterfazMasiva.Actualizar_Unidad_Despacho_Encabezado(Id_Unidad, TTipo_Unidad_Medida.PresentacionComercial) Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                       pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If

                    End If

                    If Id_Unidad_Cama > 0 Then

                        If Not pInterfazMasiva.Actualizar_Unidad_Despacho_Detalle(Id_Unidad_Cama, TTipo_Unidad_Medida.UnidadControl) Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                       pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If

                        If Not pInterfazMasiva.Actualizar_Unidad_Despacho_Encabezado(Id_Unidad_Cama, TTipo_Unidad_Medida.UnidadControl) Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error,
                                                                       pDrControl)
                            _Transaccion.RollBack()
                            Return False
                        End If

                    End If

                    Dim pDespacho As TDespacho

                    ' Built on the transaction's connection so the apply runs inside the same
                    ' transaction. Col shares the dispatch header just inserted and updated.
                    pDespacho = New TDespacho(_Transaccion.Conexion)
                    pDespacho.Col = pInterfazMasiva.ColsDespacho

                    ' A failed apply rolls back the insert and the unit updates as well.
                    If Not pDespacho.Aplicar(0) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pDespacho.MSG_Error,
                                       pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If


                    Dim pPedido As TPedido = New TPedido(_Transaccion.Conexion)

                    ' The order moves to Preparado only after the dispatch is applied, in the same
                    ' transaction.
                    If Not pPedido.Modificar_Estado_Pedido_Preparado(pInterfazMasiva.ColsPedido.Emp_Id, pInterfazMasiva.ColsPedido.Suc_Id, pInterfazMasiva.ColsPedido.Pedido_Id, TEstado.Preparado) Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pPedido.MSG_Error,
                                       pDrControl)
                        _Transaccion.RollBack()
                        Return False
                    End If

                    ' Committed before the control row is removed. If removal then fails, the
                    ' thrown exception reaches the catch with the flag cleared, so the committed
                    ' dispatch stays and False is returned.
                    _Transaccion.Commit()
                    TransaccionAbierta = False

                    'Elimina las entregas para el pedido procesado
                    If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl,
                    "") Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error,
                                                                   pDrControl)
                        Throw New Exception(pInterfaz.MSG_Error)
                    Else

                        ' Log entry keyed by order id and dispatch branch with status "EX",
                        ' written only after the control row was removed.
                        Cols.Id = pInterfazMasiva.ColsPedido.Pedido_Id
                        Cols.Sucursal = pInterfazMasiva.ColsDespacho.Suc_Id
                        Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el pedido desde interfaz tercero de manera exitosa.", "EX", Cols)

                    End If
                End If

            Else
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores",
                                                           pDrControl)
            End If

            ' Reached after a completed dispatch or when no lines matched.
            Verificar_Datos = 0
            Return True
        Catch ex As Exception
            ' Rolls back only while a transaction is still open, so a commit made before the
            ' exception is kept.
            If TransaccionAbierta Then _Transaccion.RollBack()
            ' Saves the exception message and also stores it in _MsgError for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region


End Class
