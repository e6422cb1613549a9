' Helpers for the partial TMovimiento class that write an inventory movement's changes inside the
' current transaction. They update the Mov_Inventario_Encabezado header row and the lot quantities
' in Mov_Inventario_Detalle_Lote. They also push entries into the inventory, lot-existence,
' transit and committed queues. Most methods build their query objects on _Transaccion.Conexion,
' filter by the movement key held in _Cols, and report failure by returning False with the text in
' _MsgError instead of throwing. The queue helpers pick Documento_Tipo and Operacion from
' _Cols.Tipo_Ajuste, and ValidaEstadoMovimiento returns an empty string only when the stored
' movement may still be processed.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.SEGURIDAD
Imports WELVAVEX.CuentasXCobrar
Imports Welvavex.Parametros

Partial Public Class TMovimiento
    Inherits TManagerTable

    ''' <summary>
    ''' Walks every DataMatrix row and, for each one, first sets Lote_Cantidad on the lot detail row
    ''' matching the movement key plus article and lot number. It then queues a lot-existence entry
    ''' at the destination branch and warehouse. It stops at the first failed update or queue insert
    ''' and returns False. Rows handled before that point are not undone here, so the caller's
    ''' transaction decides their fate.
    ''' </summary>
    Private Function Actualizar_Detalle_Lotes_Recibido(ByVal pCosteo_Sucursal As Boolean) As Boolean
        Try
            If IsNothing(_Data) = False Then
                Dim QColaInventario As New TColaInventario(_Transaccion.Conexion)
                Dim QDetalle As New TUpdate(_Transaccion.Conexion)
                Dim _Row As DataRow
                Dim Row As Integer = 1
                Dim iSigno As Integer = 0

                ' These zero ids and the 1900-01-01 date are passed by position into
                ' Insertar_Cola_Inventario_Lotes as the authorising user, authorisation date,
                ' afiliado id and subdocument id. No value for them is taken from the row.
                Dim pEmpCostoPromedioId As Integer = 0
                Dim pSucursalCostoPromedioId As Integer = 0
                Dim pBodegaCostoPromedioId As Integer = 0
                Dim pCostoPromedio As Double = 0
                Dim Fecha As DateTime = New Date(1900, 1, 1)

                ' If _Data has no table named DataMatrix, this line throws, and the Catch turns
                ' that into False with the exception text in _MsgError.
                For Each _Row In _Data.Tables.Item("DataMatrix").Rows
                    ' The same TUpdate object is reused for every row, so it is cleared before the
                    ' table, value and filters for this row are set again.
                    QDetalle.Clear()
                    QDetalle.Table = "Mov_Inventario_Detalle_Lote"

                    'Actualiza la cantidad del Detalle en la tabla Lote
                    QDetalle.SetValue("Lote_Cantidad", New TValue(CDbl(_Row.Item("Cantidad"))))
                    QDetalle.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    QDetalle.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    QDetalle.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    QDetalle.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
                    QDetalle.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row.Item("Articulo_Id")))
                    QDetalle.Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_Row.Item("Lote")))

                    ' The quantity is negated before it is queued. For a row with Cantidad 5 the
                    ' queue receives -5, and when Tipo_Ajuste is 3 Insertar_Cola_Inventario_Lotes
                    ' negates it again, so +5 is stored. The movement's own branch and warehouse
                    ' go in as the relation pair, and Usuario_Recibe as the applying user.
                    If QDetalle.Execute Then
                        'INSERTAR/COLAR LAS EXISTENCIAS POR LOTE (ÁREA DE ENTREGA)
                        If Not Me.Insertar_Cola_Inventario_Lotes(_Cols.Suc_Destino,
                                                        _Cols.Bodega_Destino,
                                                        _Row.Item("Articulo_Id"),
                                                        _Row.Item("Cantidad") * -1,
                                                        _Row.Item("Fecha_Vencimiento").ToString,
                                                        pEmpCostoPromedioId,
                                                        Fecha,
                                                        pSucursalCostoPromedioId,
                                                        pBodegaCostoPromedioId,
                                                        _Cols.Tipo_Id,
                                                        _Cols.Suc_Id,
                                                        _Cols.Bodega_Id,
                                                        _Cols.Usuario_Recibe,
                                                        _Row.Item("Lote")) Then
                            Return False
                        End If
                        Row += 1
                    Else
                        ' The log label names the method without "Lotes", so log searches must use
                        ' that text; _MsgError carries the same message back to the caller.
                        Call Save_Msg(Me, QDetalle.MSG_Error, "Actualizar_Detalle_Recibido")
                        _MsgError = QDetalle.MSG_Error
                        Return False
                    End If

                Next
            Else
                ' An empty _Data is treated as a failure, not as nothing to do, so a reception
                ' without detail never reports success.
                Call Save_Msg(Me, "No hay Detalle", "Modify")
                _MsgError = "No hay Detalle"
                Return False
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Cargar_Moneda() As Boolean
        Dim QParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)

        If QParamEmpresa.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = QParamEmpresa.Param
        End If

        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)

    End Function

    ''' <summary>
    ''' Copies the editable header fields from pDr onto the stored header row identified by the key
    ''' in _Cols. Any key values inside pDr are ignored for locating the row. Mov_Fecha_Aplicado is
    ''' always stamped with Now, and the state written depends on whether negative stock was found
    ''' earlier.
    ''' </summary>
    Private Function Actualizar_Encabezado(ByVal pDr As DataRow, ByVal pResolucionSucursal As TRegSucursalResolucion) As Boolean
        Try
            Dim QUpdate As New TUpdate(_Transaccion.Conexion)
            QUpdate.Table = "Mov_Inventario_Encabezado"

            QUpdate.SetValue("Tipo_Id", New TValue(pDr.Item("Tipo_Id")))

            ' A user id of zero or less leaves the stored Usuario_Id unchanged instead of
            ' overwriting it.
            If pDr.Item("Usuario_Id") > 0 Then
                QUpdate.SetValue("Usuario_Id", New TValue(pDr.Item("Usuario_Id")))
            End If

            QUpdate.SetValue("Suc_Destino", New TValue(pDr.Item("Suc_Destino")))
            QUpdate.SetValue("Bodega_Destino", New TValue(pDr.Item("Bodega_Destino")))
            QUpdate.SetValue("Mov_Tipo_Ajuste", New TValue(pDr.Item("Mov_Tipo_Ajuste")))
            ' An applied ("AP") movement keeps its stored Mov_Fecha, so saving it again cannot
            ' move its date; any other state takes the date from pDr.
            If pDr.Item("Mov_Estado") <> "AP" Then QUpdate.SetValue("Mov_Fecha", New TValue(pDr.Item("Mov_Fecha")))
            'Fecha Aplicado fue modificada
            QUpdate.SetValue("Mov_Fecha_Aplicado", New TValue(Now))
            QUpdate.SetValue("Mov_Subtotal", New TValue(pDr.Item("Mov_Subtotal")))
            QUpdate.SetValue("Mov_Total", New TValue(pDr.Item("Mov_Total")))
            QUpdate.SetValue("Mov_Precio_Total", New TValue(pDr.Item("Mov_Precio_Total")))
            QUpdate.SetValue("Mov_Comentario", New TValue(pDr.Item("Mov_Comentario")))

            ' _dtExistenciasNegativas must already exist when this runs. For example, pDr asking
            ' for "AP" while that table holds one row still stores "GU".
            If _dtExistenciasNegativas.Rows.Count = 0 Then
                'Si no existen existencias negativas sigue el flujo normal
                QUpdate.SetValue("Mov_Estado", New TValue(pDr.Item("Mov_Estado")))
            Else
                'Si existen existencias negativas se queda en Guadada
                QUpdate.SetValue("Mov_Estado", New TValue("GU"))
            End If

            QUpdate.SetValue("Mov_Utilizado", New TValue(pDr.Item("Mov_Utilizado")))
            QUpdate.SetValue("Mov_Interbodega", New TValue(pDr.Item("Mov_Interbodega")))
            QUpdate.SetValue("Mov_Aplicar_Consignacion", New TValue(pDr.Item("Mov_Aplicar_Consignacion")))
            QUpdate.SetValue("Mov_Usuario_Aplica", New TValue(pDr.Item("Mov_Usuario_Aplica")))
            'GUARDA EL NUMERO DE FTE
            If Not IsNothing(pResolucionSucursal) Then
                ' The document number and all resolution columns are written together, and only
                ' when the resolution supplies a next number above zero. Otherwise the stored
                ' number and resolution data stay as they were.
                If pResolucionSucursal.Resolucion_Doc_Sig_Numero > 0 Then
                    QUpdate.SetValue("Mov_Numero", New TValue(pResolucionSucursal.Resolucion_Doc_Sig_Numero))
                    QUpdate.SetValue("Serie_id", New TValue(pResolucionSucursal.Serie_Id))
                    QUpdate.SetValue("Resolucion_id", New TValue(pResolucionSucursal.Resolucion_Id))
                    QUpdate.SetValue("Resolucion_Fecha", New TValue(pResolucionSucursal.Resolucion_Fecha))
                    QUpdate.SetValue("Resolucion_Fec_Vencimiento", New TValue(pResolucionSucursal.Resolucion_Fec_Vencimiento))
                    QUpdate.SetValue("Resolucion_Doc_Inicio", New TValue(pResolucionSucursal.Resolucion_Doc_Inicio))
                    QUpdate.SetValue("Resolucion_Doc_Final", New TValue(pResolucionSucursal.Resolucion_Doc_Final))
                    QUpdate.SetValue("Resolucion_Tipo_Comprobante_FE", New TValue(pResolucionSucursal.Resolucion_Tipo_Comprobante_FE))
                    QUpdate.SetValue("Resolucion_Establecimiento", New TValue(pResolucionSucursal.Resolucion_Establecimiento))
                    QUpdate.SetValue("Resolucion_Punto_Emision", New TValue(pResolucionSucursal.Resolucion_Punto_Emision))
                End If
            End If

            ' The interface state comes from _Cols rather than from pDr, unlike the other header
            ' fields.
            QUpdate.SetValue("Mov_Estado_Interfaz", New TValue(_Cols.Estado_Interfaz))

            QUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            QUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            QUpdate.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))


            ' The outcome of Execute decides the result; a failure is logged under this method's
            ' name and copied to _MsgError.
            If QUpdate.Execute Then
                Return True
            Else
                Call Save_Msg(Me, QUpdate.MSG_Error, "Actualizar_Encabezado")
                _MsgError = QUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Actualizar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records a reception on the header: the receipt time is Now, while the new state and
    ''' receiving user come from pDr. The row is located by the key in _Cols, the same way as in
    ''' Actualizar_Encabezado.
    ''' </summary>
    Private Function Actualizar_Encabezado_RE(ByVal pDr As DataRow) As Boolean
        Try
            Dim QUpdate As New TUpdate(_Transaccion.Conexion)
            QUpdate.Table = "Mov_Inventario_Encabezado"

            QUpdate.SetValue("Mov_Fecha_Recibido", New TValue(Now))
            QUpdate.SetValue("Mov_Estado", New TValue(pDr.Item("Mov_Estado")))
            QUpdate.SetValue("Mov_Usuario_Recibe", New TValue(pDr.Item("Mov_Usuario_Recibe")))
            QUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            QUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            QUpdate.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

            ' A failed update is logged under the label "Recibir", while exceptions are logged
            ' under this method's name.
            If QUpdate.Execute Then
                Return True
            Else
                Call Save_Msg(Me, QUpdate.MSG_Error, "Recibir")
                _MsgError = QUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Actualizar_Encabezado_RE")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills one inventory-queue row for the movement and inserts it. The single cost value is used
    ''' as gross cost, net cost and total alike. Errors only reach _MsgError; nothing is passed to
    ''' Save_Msg here.
    ''' </summary>
    Private Function Insertar_Cola_Inventario(ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String,
                                              ByVal pCantidad As Double, ByVal pCosto As Double, ByVal pCosteo_Sucursal As Boolean,
                                              Optional ByVal pSuc_Id_Relacion As Integer = 0, Optional ByVal pBodega_Id_Relacion As Integer = 0,
                                              Optional ByVal pUsuario_Id_Aplica As Integer = 0) As Boolean
        Try
            'INSERTAR LA COLA DE INVENTARIOS
            Dim QColaInventario As New TColaInventario(_Transaccion.Conexion)
            With QColaInventario.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id
                .Documento_id = _Cols.Mov_Id
                .Cantidad = pCantidad
                .Costo_Bruto = pCosto
                .Costo_Neto = pCosto
                .Total = pCosto
                .Suc_Id_Relacion = pSuc_Id_Relacion
                .Bodega_Id_Relacion = pBodega_Id_Relacion
                .Usuario_Id_Aplica = pUsuario_Id_Aplica

                ' For a Tipo_Ajuste other than 1, 2 or 3, no case assigns Documento_Tipo or
                ' Operacion, so they keep whatever the new Col holds.
                Select Case _Cols.Tipo_Ajuste
                    Case 1  'Ajustes de Inventarios
                        .Documento_Tipo = "MIN"
                        ' Average-cost calculation takes priority: the consignment flag is only
                        ' consulted when Calc_Costo_Promedio is False.
                        If _Cols.Calc_Costo_Promedio = True Then
                            .Operacion = TTipo_Operacion.Costo_Promedio
                        Else
                            If _Cols.Aplicar_Consignacion = True Then
                                .Operacion = TTipo_Operacion.Devolucion_Inventario
                            Else
                                .Operacion = TTipo_Operacion.Ajuste_Existencia
                            End If
                        End If
                    Case 2  'Ajustes de Costos
                        .Documento_Tipo = "MCO"
                        .Operacion = TTipo_Operacion.Ajuste_Costo
                    Case 3  'Traslados (SIN LOTES PERO SI EXPLOSIONAR)
                        .Documento_Tipo = "MTR"
                        ' Transfers store the quantity with its sign flipped, so pCantidad 4 is
                        ' queued as -4. Branch-level costing then selects the per-branch
                        ' average-cost operation.
                        .Cantidad *= -1
                        If pCosteo_Sucursal Then
                            .Operacion = TTipo_Operacion.Costo_Promedio_Sucursal
                        Else
                            .Operacion = TTipo_Operacion.Ajuste_Existencia
                        End If
                End Select

            End With

            ' Insert's result is returned directly; on failure the queue object's error text
            ' becomes _MsgError.
            If Not QColaInventario.Insert() Then
                _MsgError = QColaInventario.MSG_Error
                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lot-aware counterpart of Insertar_Cola_Inventario. It carries expiry date, authorisation
    ''' data, afiliado, subdocument, document type and lot number instead of costs. It inserts
    ''' through Insert_Cola_Existencias_Lote.
    ''' </summary>
    Private Function Insertar_Cola_Inventario_Lotes(ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String,
                                              ByVal pCantidad As Double, ByVal pArticuloFechaVence As String, ByVal pUsuarioAutorizaEnt As Integer,
                                              ByVal pFechaAutorizaEntrada As DateTime, ByVal pAfiliadoId As Integer, ByVal pSubDocumentoId As Integer,
                                              ByVal pTipoId As Integer, Optional ByVal pSuc_Id_Relacion As Integer = 0, Optional ByVal pBodega_Id_Relacion As Integer = 0,
                                              Optional ByVal pUsuario_Id_Aplica As Integer = 0, Optional ByVal pLote_Numero As String = "") As Boolean
        Try
            'INSERTAR LA COLA DE INVENTARIOS
            Dim QColaInventario As New TColaInventario(_Transaccion.Conexion)
            With QColaInventario.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id
                .Documento_id = _Cols.Mov_Id
                .Cantidad = pCantidad
                ' DateTime.Parse throws on an empty or unparseable expiry string. The Catch then
                ' returns False with that message, so a row without a readable expiry date cannot
                ' be queued.
                .Articulo_Fecha_Vence = DateTime.Parse(pArticuloFechaVence)
                .Usuario_Autoriza_Entrada = pUsuarioAutorizaEnt
                .Fecha_Autoriza_Entrada = pFechaAutorizaEntrada
                .Afiliado_id = pAfiliadoId
                .SubDocumento_Id = pSubDocumentoId
                .Suc_Id_Relacion = pSuc_Id_Relacion
                .Bodega_Id_Relacion = pBodega_Id_Relacion
                .Usuario_Id_Aplica = pUsuario_Id_Aplica
                .Lote_Numero = pLote_Numero
                .TipoDocumento_Id = pTipoId

                Select Case _Cols.Tipo_Ajuste
                    Case 1 'Ajustes de Inventarios
                        .Documento_Tipo = "MIN"
                        If _Cols.Calc_Costo_Promedio = True Then
                            .Operacion = TTipo_Operacion.Costo_Promedio
                        Else
                            If _Cols.Aplicar_Consignacion = True Then
                                .Operacion = TTipo_Operacion.Devolucion_Inventario
                            Else
                                .Operacion = TTipo_Operacion.Ajuste_Existencia
                            End If
                        End If
                    Case 2 'Ajustes de Costos
                        .Documento_Tipo = "MCO"
                        .Operacion = TTipo_Operacion.Ajuste_Costo
                    ' Unlike Insertar_Cola_Inventario, the transfer case here only flips the sign
                    ' and sets Documento_Tipo; no case-3 branch assigns Operacion.
                    Case 3 'Traslados (SIN LOTES PERO SI EXPLOSIONAR)
                        .Documento_Tipo = "MTR"
                        .Cantidad *= -1
                End Select

            End With

            ' Success depends solely on Insert_Cola_Existencias_Lote; its error text is copied to
            ' _MsgError.
            If Not QColaInventario.Insert_Cola_Existencias_Lote() Then
                _MsgError = QColaInventario.MSG_Error
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Queues a transit entry for the movement, always typed "MTR" and dated Now. pTipo is stored
    ''' in the Tipo column, and the quantity is stored exactly as given with no sign change.
    ''' </summary>
    Private Function Insertar_Cola_Transito(ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String,
                                           ByVal pCantidad As Double, ByVal pCosto As Double, ByVal pTipo As String) As Boolean
        Try
            'INSERTAR LA COLA DE TRANSITO
            Dim QColaTransito As New TColaTransito(_Transaccion.Conexion)
            With QColaTransito.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id
                .Fecha = Now
                .Cantidad = pCantidad
                .Documento_Tipo = "MTR"
                .Documento_Id = _Cols.Mov_Id
                .Tipo = pTipo

            End With

            If Not QColaTransito.Insert Then
                _MsgError = QColaTransito.MSG_Error
                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Queues a committed-stock entry dated Now. Here the caller's pTipo becomes Documento_Tipo,
    ''' and the quantity is stored unchanged.
    ''' </summary>
    Private Function Insertar_Cola_Comprometido(ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pTipo As String) As Boolean
        Try
            'INSERTAR LA COLA DE COMPROMETIDO
            Dim QColaComprometido As New TColaComprometido(_Transaccion.Conexion)
            With QColaComprometido.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id
                .Fecha = Now
                .Cantidad = pCantidad
                .Documento_Tipo = pTipo
                .Documento_Id = _Cols.Mov_Id
            End With

            If Not QColaComprometido.Insert() Then
                _MsgError = QColaComprometido.MSG_Error
                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Re-reads the movement and refuses further processing if it is already applied ("AP"), voided
    ''' ("AN"), received ("RE") or gone. Each refusal is thrown and then caught, so the message
    ''' comes back as the return value and an empty string means proceed.
    ''' </summary>
    Private Function ValidaEstadoMovimiento() As String
        Try
            Dim Estado As String = ""
            ' ListMovimiento is expected to report whether the movement still exists and to leave
            ' its stored state in Estado.
            If ListMovimiento(Estado) Then
                ' Any other state, such as "GU", falls through to an empty result. A Tipo_Ajuste
                ' matched by no case in these three branches also returns empty, because none of
                ' them has a Case Else.
                If Estado = "AP" Then
                    Select Case _Cols.Tipo_Ajuste
                        Case TTipoAjusteInventario.Inventario
                            ' The message names the document kind and id; for example, an "AN"
                            ' transfer with Mov_Id 15 yields "El Traslado 15 fue anulado por otro
                            ' usuario."
                            Throw New Exception("El Ajuste de Inventario " & _Cols.Mov_Id & " ya fue aplicado por otro usuario.")
                        Case TTipoAjusteInventario.Costo
                            Throw New Exception("El Ajuste de Costo " & _Cols.Mov_Id & " ya fue aplicado por otro usuario.")
                        Case TTipoAjusteInventario.Traslado
                            Throw New Exception("El Traslado " & _Cols.Mov_Id & " ya fue aplicado por otro usuario.")
                        Case TTipoAjusteInventario.Produccion
                            Throw New Exception("El Ajuste de Producción " & _Cols.Mov_Id & " ya fue aplicado por otro usuario.")
                    End Select
                ElseIf Estado = "AN" Then
                    Select Case _Cols.Tipo_Ajuste
                        Case TTipoAjusteInventario.Inventario
                            Throw New Exception("El Ajuste de Inventario " & _Cols.Mov_Id & " fue anulado por otro usuario.")
                        Case TTipoAjusteInventario.Costo
                            Throw New Exception("El Ajuste de Costo " & _Cols.Mov_Id & " fue anulado por otro usuario.")
                        Case TTipoAjusteInventario.Traslado
                            Throw New Exception("El Traslado " & _Cols.Mov_Id & " fue anulado por otro usuario.")
                        Case TTipoAjusteInventario.Produccion
                            Throw New Exception("El Ajuste de Producción " & _Cols.Mov_Id & " fue anulado por otro usuario.")
                    End Select
                ElseIf Estado = "RE" Then
                    Select Case _Cols.Tipo_Ajuste
                        Case TTipoAjusteInventario.Inventario
                            Throw New Exception("El Ajuste de Inventario " & _Cols.Mov_Id & " fue recibido por otro usuario.")
                        Case TTipoAjusteInventario.Costo
                            Throw New Exception("El Ajuste de Costo " & _Cols.Mov_Id & " fue recibido por otro usuario.")
                        Case TTipoAjusteInventario.Traslado
                            Throw New Exception("El Traslado " & _Cols.Mov_Id & " fue recibido por otro usuario.")
                        Case TTipoAjusteInventario.Produccion
                            Throw New Exception("El Ajuste de Producción " & _Cols.Mov_Id & " fue recibido por otro usuario.")
                    End Select
                End If
            Else
                ' Only the missing-movement branch has a Case Else, so a deleted document of any
                ' type always produces a refusal message.
                Select Case _Cols.Tipo_Ajuste
                    Case TTipoAjusteInventario.Inventario
                        Throw New Exception("El Ajuste de Inventario " & _Cols.Mov_Id & " fue eliminado por otro usuario.")
                    Case TTipoAjusteInventario.Costo
                        Throw New Exception("El Ajuste de Costo " & _Cols.Mov_Id & " fue eliminado por otro usuario.")
                    Case TTipoAjusteInventario.Traslado
                        Throw New Exception("El Traslado " & _Cols.Mov_Id & " fue eliminado por otro usuario.")
                    Case TTipoAjusteInventario.Produccion
                        Throw New Exception("El Ajuste de Producción " & _Cols.Mov_Id & " fue eliminado por otro usuario.")
                    Case Else
                        Throw New Exception("El documento " & _Cols.Mov_Id & " fue eliminado por otro usuario.")
                End Select
            End If
            Return ""
        Catch ex As Exception
            ' Exceptions raised by ListMovimiento are returned the same way, so callers should
            ' treat any non-empty string as a refusal.
            Return ex.Message
        End Try
    End Function
End Class
