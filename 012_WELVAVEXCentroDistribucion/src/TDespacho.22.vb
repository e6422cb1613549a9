' Lists the dispatch lot lines of an order, logs a web-order invoice status entry and checks
' whether a dispatch may still be worked on. ListarDetalleLotes first calls
' LlenarConteosEntrada(1), which puts the approved entry counts into the shared "Conteos" table of
' _Data. When that table has rows, it lists lots only for articles found in those counts;
' otherwise it falls back to a plain lot query narrowed to the sub-order.
' Insertar_Bitacora_Estatus gets its detail number from Obtener_Siguiente_Detalle before saving.
' Every method reads its keys from _Cols, runs on the _Transaccion connection and reports failure
' through _MsgError and False or Nothing, so _Cols must be filled before any of them is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TDespacho
    Inherits TManagerTable

    ''' <summary>
    ''' Returns a table named "DetalleLotes" when its query opens, even with zero rows, and Nothing
    ''' when a query fails or an exception is raised. _Eof tells which of the two successful
    ''' outcomes happened.
    ''' </summary>
    Private Function ListarDetalleLotes() As DataTable
        Try
            ' Set to True only when "Conteos" has at least one row. It picks the count-filtered
            ' query over the fallback query further down.
            Dim quotationMarksOpen As Boolean

            'CONTEOS ENTRADA
            If Not LlenarConteosEntrada(1) Then
                Return Nothing
            End If
            Dim ids_Conteos As String = Nothing
            Dim ids_Conteos_Finales As String = Nothing
            If _Data.Tables.Contains("Conteos") AndAlso _Data.Tables("Conteos").Rows.Count >= 1 Then
                quotationMarksOpen = True
                Dim rowConteo As DataRow = Nothing
                For Each rowConteo In _Data.Tables("Conteos").Rows
                    ' Both branches append the same text, so each Conteo_Id is followed by a
                    ' comma. For example, counts 7 and 9 build "7,9,".
                    If ids_Conteos = Nothing Then
                        ids_Conteos &= rowConteo("Conteo_Id").ToString & ","
                    Else
                        ids_Conteos &= rowConteo("Conteo_Id").ToString & ","
                    End If
                Next
                ' Drops the trailing comma, so "7,9," becomes "7,9" for the IN set below. This is
                ' reached only when at least one row exists, so the list is never empty.
                ids_Conteos_Finales = ids_Conteos.TrimEnd(","c)
            End If

            If quotationMarksOpen Then
                'Sumarizadas
                Dim mDetalleD As New TQuery(_Transaccion.Conexion)
                mDetalleD.Selected(New TField("", "Emp_id"))
                mDetalleD.Selected(New TField("", "Suc_id"))
                mDetalleD.Selected(New TField("", "Articulo_Id"))
                mDetalleD.Selected(New TField("", "Conteo_Documento"))
                mDetalleD.Selected(New TSum(New TField("", "Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                mDetalleD.From(New TFrom("INV_Conteo_Entrada_Detalle", "", True))
                mDetalleD.Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mDetalleD.Where(New TField("", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                mDetalleD.Where(New TField("", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(1))
                mDetalleD.Where(New TField("", "conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                mDetalleD.Where(New TField("", "Detalle_Estado"), OperadoresFiltros.Diferente, New TValue("BO"))
                ' The comma list becomes the IN set of count ids, tying the sum to the counts
                ' loaded in "Conteos" rather than to every count of the order.
                mDetalleD.Where(New TField("", "conteo_id"), OperadoresFiltros.En, New TConjunto(ids_Conteos_Finales))
                mDetalleD.GroupBy("", "Emp_Id")
                mDetalleD.GroupBy("", "Suc_id")
                mDetalleD.GroupBy("", "Articulo_Id")
                mDetalleD.GroupBy("", "Conteo_Documento")

                ' The inner join on article keeps only lot lines whose article appears in the
                ' summed counts. The summed quantity itself is not selected.
                Dim mDetalleJ As New TJoin(TTipoJoin.Inner, mDetalleD, "B")
                mDetalleJ.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' The left join keeps a lot line even when Articulo_Info has no row for its
                ' company and article. In that case every C column comes back as null.
                Dim mDespacho As New TJoin(TTipoJoin.Left, "Articulo_Info", "C", True)
                mDespacho.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                mDespacho.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

                Dim mDetalle_Lote As New TQuery(_Transaccion.Conexion)

                mDetalle_Lote.Selected(New TField("A", "Emp_Id"))
                mDetalle_Lote.Selected(New TField("A", "Cedi_Id"))
                mDetalle_Lote.Selected(New TField("A", "Suc_Id"))
                mDetalle_Lote.Selected(New TField("A", "Pedido_Id"))
                mDetalle_Lote.Selected(New TField("A", "SubPedido_Id"))
                mDetalle_Lote.Selected(New TField("A", "Detalle_Id"))
                mDetalle_Lote.Selected(New TField("A", "Articulo_Id"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Nombre"))
                mDetalle_Lote.Selected(New TField("A", "Lote_Numero", "Lote"))
                mDetalle_Lote.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
                mDetalle_Lote.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Decimales"))
                ' Detalle_Cantidad repeats the lot quantity with null turned into 0. A null
                ' Lote_Cantidad therefore yields 0 here while Cantidad stays null.
                mDetalle_Lote.Selected(New TField("", "ISNULL( A.Lote_Cantidad ,0) Detalle_Cantidad"))
                mDetalle_Lote.Selected(New TField("", " '' articulo_nombre"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Vence"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Dias_Vence"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Aplica_Lote"))
                mDetalle_Lote.Selected(New TField("C", "Articulo_Codigo_Principal"))

                mDetalle_Lote.From(New TFrom("inv_despacho_detalle_lote", "A", True))
                mDetalle_Lote.From(mDetalleJ)
                mDetalle_Lote.From(mDespacho)

                mDetalle_Lote.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mDetalle_Lote.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                mDetalle_Lote.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' This branch does not filter on SubPedido_Id, so lots from every sub-order of the
                ' order are returned. The fallback query narrows to one sub-order.
                mDetalle_Lote.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

                If mDetalle_Lote.Open Then
                    If mDetalle_Lote.RowCount > 0 Then
                        _Eof = False
                        mDetalle_Lote.Data.TableName = "DetalleLotes"
                        Return mDetalle_Lote.Data
                    Else
                        ' In this branch _Eof is set to True when no rows come back.
                        _Eof = True
                        mDetalle_Lote.Data.TableName = "DetalleLotes"
                        _MsgError = "No hay detalleLotes"
                        ' An empty result resets _Cols. Any later call in this class that reads
                        ' the keys needs them set again first.
                        _Cols.Initialize()
                        Return mDetalle_Lote.Data
                    End If
                Else
                    ' A failed open is logged through Save_Msg and returns Nothing. The query
                    ' error is not copied into _MsgError on this path.
                    Save_Msg(Me, mDetalle_Lote.MSG_Error, "ListarDetalle")
                    Return Nothing
                End If
            End If

            ' Fallback used when no approved entry count exists. It joins the lot lines to
            ' Articulo_Info through where-clause equalities on company and article, so lots whose
            ' article has no Articulo_Info row are left out, unlike the left join above.
            Dim mDetalle_Lotes As New TQuery(_Transaccion.Conexion)

            mDetalle_Lotes.Selected(New TField("A", "Emp_Id"))
            mDetalle_Lotes.Selected(New TField("A", "Cedi_Id"))
            mDetalle_Lotes.Selected(New TField("A", "Suc_Id"))
            mDetalle_Lotes.Selected(New TField("A", "Pedido_Id"))
            mDetalle_Lotes.Selected(New TField("A", "SubPedido_Id"))
            mDetalle_Lotes.Selected(New TField("A", "Detalle_Id"))
            mDetalle_Lotes.Selected(New TField("A", "Articulo_Id"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Nombre"))
            mDetalle_Lotes.Selected(New TField("A", "Lote_Numero", "Lote"))
            mDetalle_Lotes.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            mDetalle_Lotes.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Decimales"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Vence"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Dias_Vence"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Aplica_Lote"))
            mDetalle_Lotes.Selected(New TField("B", "Articulo_Codigo_Principal"))

            mDetalle_Lotes.From(New TFrom("inv_despacho_detalle_Lote", "A", True))
            mDetalle_Lotes.From(New TFrom("Articulo_Info", "B", True))

            mDetalle_Lotes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mDetalle_Lotes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            mDetalle_Lotes.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mDetalle_Lotes.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mDetalle_Lotes.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            ' Unlike the count-filtered branch, this query is limited to the current sub-order.
            mDetalle_Lotes.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            mDetalle_Lotes.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            If mDetalle_Lotes.Open Then
                If mDetalle_Lotes.RowCount > 0 Then
                    _Eof = False
                    mDetalle_Lotes.Data.TableName = "DetalleLotes"
                    Return mDetalle_Lotes.Data
                Else
                    ' This query also sets _Eof to True when the result is empty.
                    _Eof = True
                    _MsgError = "No hay detalle DetalleLotes"
                    _Cols.Initialize()
                    Return mDetalle_Lotes.Data
                End If
            Else
                Save_Msg(Me, mDetalle_Lotes.MSG_Error, "ListarDetalleLotes")
                Return Nothing
            End If
        Catch ex As Exception
            ' Any exception is logged and its message kept in _MsgError. The caller only sees
            ' Nothing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Next detail number is MAX(Detalle_Id) + 1, counted per company, branch, prefactura and web
    ''' order. For example, existing 1, 2 and 4 give 5. It returns 1 when there are no rows; a
    ''' failed query throws with the query's error.
    ''' </summary>
    Private Function Obtener_Siguiente_Detalle(pPrefactura_Id As Integer, pPedidoweb_Id As Integer) As Integer
        Dim mMaximo As New TQuery(_Transaccion.Conexion)
        mMaximo.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        mMaximo.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "A", True))
        mMaximo.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        mMaximo.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        mMaximo.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))
        mMaximo.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(pPedidoweb_Id))
        If mMaximo.Open Then
            ' MAX over no matching rows still returns one row holding NULL, so Rows(0) exists and
            ' the NULL case maps to 1.
            If IsDBNull(mMaximo.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The column value is an Object, so adding 1 relies on late-bound conversion to a
                ' number before the Integer return.
                Return mMaximo.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(mMaximo.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Loads the count headers of the current order that are in state "AP", have the given type and
    ''' carry Documento_Aplica_Conteo 0 into _Data as "Conteos". It returns True even when no count
    ''' matches, leaving an empty table. It returns False and sets _MsgError when the query fails or
    ''' throws.
    ''' </summary>
    Public Function LlenarConteosEntrada(ByVal pTipo As Short) As Boolean
        Try
            Dim qConteos As New TQuery(_Transaccion.Conexion) 'CONTEOS ENTRADA
            qConteos.Selected(New TField("A", "Conteo_Id"))
            qConteos.From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
            qConteos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qConteos.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qConteos.Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            qConteos.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            qConteos.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
            qConteos.Where(New TField("A", "Documento_Aplica_Conteo "), OperadoresFiltros.Igual, New TValue(0))
            If qConteos.Open Then
                qConteos.Data.TableName = "Conteos"
                ' A DataSet cannot hold two tables with the same name. The previous "Conteos"
                ' table is removed first so each call replaces it instead of failing on Add.
                If _Data.Tables.Contains("Conteos") Then
                    _Data.Tables.Remove("Conteos")
                End If
                _Data.Tables.Add(qConteos.Data)
                Return True
            Else
                Save_Msg(Me, qConteos.MSG_Error, "LlenarConteosEntrada")
                _MsgError = qConteos.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a status header in state 3 and one detail record for the prefactura and web order,
    ''' then saves them in a single Actualizar call. An exception from Obtener_Siguiente_Detalle,
    ''' such as a failed MAX query, is caught here and becomes _MsgError with a False result. None
    ''' of these errors go through Save_Msg.
    ''' </summary>
    Private Function Insertar_Bitacora_Estatus(ByVal pPrefactura_Id As Integer, _
                                              ByVal pPedidoweb_Id As Integer, _
                                              ByVal pPedidoSuc_Id As Integer, _
                                              ByVal pProv_Id As Integer, _
                                              ByVal pAgencia_Id As Integer, _
                                              ByVal pCaja_Id As Integer, _
                                              ByVal pNumFactura As Long, _
                                              ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim mPedidoWebBodega As New WELVAVEX.Catalogos.TPedidoWebEstatus(_Transaccion.Conexion)


            Dim mPedidoWebBodegaDeta As New WELVAVEX.AccesoTablas.TRegPedidoWebEstatusDetalle
            With mPedidoWebBodega.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = _Cols.Suc_Id
                .Prefactura_id = pPrefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                .Pedidoweb_Suc_id = pPedidoSuc_Id
                .Cliente_Id = _Cols.Cliente_Id
                ' Header and detail both carry state 3. The header reports zero lines, and both
                ' get the same fixed observation text.
                .Estado_id = 3
                .Fecha = Now()
                .Cantidad_Lineas = 0
                .Fec_Ult_Actualizacion = Now()
                .Observacion = "Factura generada a partir de una prefactura de Pedido Web"
            End With
            With mPedidoWebBodegaDeta
                .Emp_id = _Cols.Emp_Id
                .Suc_id = _Cols.Suc_Id
                .Prefactura_id = pPrefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                ' The detail number is computed before the save, so existing details 1 and 2 give
                ' 3. Because the read and the save are separate steps, the number is only unique
                ' for as long as no other writer adds a detail between them.
                .Detalle_id = Obtener_Siguiente_Detalle(pPrefactura_Id, pPedidoweb_Id)
                .Estado_id = 3
                .Fecha = Now()
                .Detalle_Suc_id = _Cols.Suc_Id

                .Detalle_Caja_id = pCaja_Id
                .Tipo_Documento = 1    'Factura
                ' The document id is the invoice number passed in, stored as a Long. Caja,
                ' provider, agency and user come straight from the parameters.
                .Detalle_Documento_id = pNumFactura
                .Detalle_Prov_id = pProv_Id
                .Detalle_Agencia_id = pAgencia_Id
                .Usuario_id = pUsuario_Id
                .Observacion = "Factura generada a partir de una prefactura de Pedido Web"
            End With
            ' Actualizar receives the detail record while the header values sit in
            ' mPedidoWebBodega.Col. When Actualizar reports failure, its own message is passed on
            ' through _MsgError.
            If mPedidoWebBodega.Actualizar(mPedidoWebBodegaDeta) = False Then
                _MsgError = mPedidoWebBodega.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when a dispatch header exists for the current keys and its state is none
    ''' of "AP", "AN" or "NO". Those three states raise an exception whose message is caught into
    ''' _MsgError, giving False. A missing header or a query that fails to open also gives False,
    ''' but leaves _MsgError untouched.
    ''' </summary>
    Private Function ValidaEstado() As Boolean
        Try
            Dim vRetorno As Boolean = False

            Dim mQFactura As New TQuery(_Transaccion.Conexion)

            mQFactura.Selected(New TField("A", "Desp_Estado", "Estado"))
            mQFactura.From(New TFrom("Inv_Despacho_Encabezado", "A", False))
            mQFactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQFactura.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mQFactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQFactura.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mQFactura.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If mQFactura.Open Then
                If mQFactura.RowCount > 0 Then
                    ' "AP" or "AN" both count as already applied by the branch. For example, state
                    ' "AN" for order 15 of branch 2 gives the message about order 15 of branch 2
                    ' having been applied.
                    If mQFactura.Data.Rows(0)("Estado") = "AP" Or mQFactura.Data.Rows(0)("Estado") = "AN" Then
                        Throw New Exception("El despacho del pedido N. " & _Cols.Pedido_Id & ", de la Sucursal " & _Cols.Suc_Id & ", ya fue aplicado por la sucursal.")
                    Else
                        If mQFactura.Data.Rows(0)("Estado") = "NO" Then
                            Throw New Exception("El despacho del pedido N. " & _Cols.Pedido_Id & ", de la Sucursal " & _Cols.Suc_Id & ", esta en estado No Despachar.")
                        End If
                    End If
                    ' Reached for any state other than "AP", "AN" or "NO", since those throw
                    ' before this point.
                    vRetorno = True
                End If
            End If

            Return vRetorno

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
