' Reworks how an order's dispatch lines are spread across sub-orders, using the shared _Cols
' record, the _Data dataset and the connection held by _Transaccion. Obtener_Detalle_Redistribuir
' loads the lines of the sub-order keyed in _Cols into _Cols.Detalle. Crea_EncabezadoSubpedido
' inserts a new header and stamps its sub-order id onto the "Destino" rows, so it must run before
' those rows are applied. Each line then goes through Aplica_DetalleRedistribucion, which updates
' it in place or inserts it. Actualizar_EncabezadoRedistribucion recomputes a header's counters
' and deletes the header once it has no lines. Each method reports failure by returning False with
' the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TDespacho
    Inherits TManagerTable

#Region "Redistribucion Pedidos"

    ''' <summary>
    ''' Fills _Cols.Detalle with a table named "Detalle" holding the lines of the sub-order whose
    ''' Emp, Suc, CEDI, Pedido and SubPedido keys are already set in _Cols. Each line carries its
    ''' article name, and lines are sorted by that name, so those keys must be set before the call.
    ''' When the query fails, _MsgError takes the query's message and the dataset is left untouched.
    ''' </summary>
    Private Function Obtener_Detalle_Redistribuir() As Boolean
        Dim Qy As TQuery
        Dim IsOk As Boolean

        Try
            Qy = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Articulo_Id", "Id"))
            Qy.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

            Qy.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Pedida"))
            Qy.Selected(New TField("A", "Detalle_Cantidad_Auditada", "Auditada"))
            Qy.Selected(New TField("A", "Detalle_Bulto", "Bultos"))
            Qy.Selected(New TField("A", "Detalle_Fecha", "Detalle_Fecha"))
            Qy.Selected(New TField("A", "Detalle_Costo_Bruto_Ped"))
            Qy.Selected(New TField("A", "Detalle_Descuento_Ped"))
            Qy.Selected(New TField("A", "Detalle_Impuesto_Ped"))
            Qy.Selected(New TField("A", "Detalle_Costo_Neto_Ped"))
            Qy.Selected(New TField("A", "Detalle_Precio_Ped"))
            Qy.Selected(New TField("A", "Detalle_Costo_Bruto_Desp"))
            Qy.Selected(New TField("A", "Detalle_Descuento_Desp"))
            Qy.Selected(New TField("A", "Detalle_Impuesto_Desp"))
            Qy.Selected(New TField("A", "Detalle_Costo_Neto_Desp"))
            Qy.Selected(New TField("A", "Detalle_Precio_Desp"))
            Qy.Selected(New TField("A", "Detalle_Estado"))

            ' The article table is tied to the detail only by the Where conditions on Emp_Id and
            ' Articulo_Id below, so a line whose article has no Articulo_Info row for the same
            ' company is not returned.
            Qy.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            Qy.From(New TFrom("Articulo_Info", "B", True))

            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Qy.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Qy.Where(New TField("A", "Subpedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qy.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Qy.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)
            IsOk = Qy.Open()
            If IsOk Then
                Qy.Data.TableName = "Detalle"
                If _Cols.Detalle Is Nothing Then
                    _Cols.Detalle = New DataSet
                End If
                ' Existing tables are cleared rather than merged, so after a successful call the
                ' dataset holds only this one table, whatever an earlier call had loaded.
                _Cols.Detalle.Tables.Clear()
                _Cols.Detalle.Tables.Add(Qy.Data)
            Else
                _MsgError = Qy.MSG_Error
            End If

            Return IsOk

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new dispatch header for the order in pDr and returns its sub-order id through
    ''' pSubPedidoDestino, or 0 when the insert fails. Client, type and CEDI warehouse are copied
    ''' from the header of pSubpedidoOrigen; if that header is not found, those three _Cols fields
    ''' keep whatever they held before. Every other header field in _Cols is overwritten here, so
    ''' the record no longer describes any earlier sub-order afterwards.
    ''' </summary>
    Private Function Crea_EncabezadoSubpedido(pDr As DataRow, pUsuario_id As Integer, ByRef pSubPedidoDestino As Long, pSubpedidoOrigen As Long) As Boolean
        Dim Qy1 As TQuery
        Dim IsOk As Boolean

        Try
            Qy1 = New TQuery(_Transaccion.Conexion)

            Qy1.Selected(New TField("Cliente_id"))
            Qy1.Selected(New TField("Desp_tipo"))
            Qy1.Selected(New TField("Bodega_CEDI"))

            Qy1.From(New TFrom("Inv_Despacho_Encabezado", True))
            Qy1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Emp_Id")))
            Qy1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Suc_Id")))
            Qy1.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("CEDI_Id")))
            Qy1.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Pedido_Id")))
            Qy1.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pSubpedidoOrigen))
            If Qy1.Open AndAlso Qy1.RowCount > 0 Then
                _Cols.Cliente_Id = CLng(Qy1.Data.Rows(0)!Cliente_id)
                _Cols.Tipo = CInt(Qy1.Data.Rows(0)!Desp_tipo)
                _Cols.Bodega_CEDI = CInt(Qy1.Data.Rows(0)!Bodega_CEDI)
            End If

            ' Company, branch, CEDI and order keys come from the pDr row, not from the origin
            ' header read above.
            _Cols.Emp_Id = CInt(pDr.Item("Emp_Id"))
            _Cols.CEDI_Id = CInt(pDr.Item("CEDI_Id"))
            _Cols.Suc_Id = CInt(pDr.Item("Suc_Id"))
            _Cols.Pedido_Id = CLng(pDr.Item("Pedido_Id"))
            ' Totals and counters start at zero. Because the header is created in state "PR", a
            ' later Actualizar_EncabezadoRedistribucion on it fills the Original line and quantity
            ' counters.
            _Cols.Guia_id = 0
            _Cols.Subtotal = 0
            _Cols.Descuento = 0
            _Cols.Impuesto = 0
            _Cols.Total = 0
            _Cols.Precio_Total = 0
            _Cols.Comentario = _Desp_Comentario
            _Cols.Estado = "PR"
            _Cols.Original_Lineas = 0
            _Cols.Original_Cantidad = 0
            _Cols.Despachado_Lineas = 0
            _Cols.Despachado_Cantidad = 0
            _Cols.Fecha_Prepara = Now
            _Cols.Usuario_Prepara = pUsuario_id
            ' Audit, apply, transport, receive, cancel and count dates all start at 1900-01-01
            ' with user 0, while only the preparation step gets the current time and the calling
            ' user.
            _Cols.Fecha_Auditoria = CDate("1900-01-01")
            _Cols.Usuario_Auditoria = 0
            _Cols.Fecha_Aplicado = CDate("1900-01-01")
            _Cols.Usuario_Aplica = 0
            _Cols.Fecha_Transporte = CDate("1900-01-01")
            _Cols.Fecha_Recibido = CDate("1900-01-01")
            _Cols.Fecha_Anulado = CDate("1900-01-01")
            _Cols.Usuario_Anula = 0
            _Cols.Fecha_Conteo = CDate("1900-01-01")
            _Cols.Usuario_Conteo = 0

            ' Only after Insert succeeds is the SubPedido_Id held in _Cols copied onto every row
            ' of the "Destino" table in _Data, so those rows carry the new header's key when they
            ' are applied. If that table is absent, the exception is caught and the method returns
            ' False.
            IsOk = Insert()
            If IsOk Then
                For Each Dr As DataRow In _Data.Tables("Destino").Rows
                    Dr.Item("SubPedido_id") = _Cols.SubPedido_Id
                Next
                pSubPedidoDestino = _Cols.SubPedido_Id
            Else
                pSubPedidoDestino = 0
            End If

            Return IsOk

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies one line. It first tries an update on the full key, including the article, and
    ''' inserts the line only when the update matched no row. For example, giving an article to a
    ''' sub-order that has no line for it yet affects 0 rows, so Insertar_Detalle creates it. Both
    ''' failure paths rethrow _MsgError, so the catch keeps the original message.
    ''' </summary>
    Private Function Aplica_DetalleRedistribucion(Dr As DataRow) As Boolean
        Dim Rows_Afectadas As Integer = 0
        Dim IsOk As Boolean

        Try

            IsOk = Actualizar_Detalle_Redistribucion(Dr, Rows_Afectadas)
            If Not IsOk Then
                Throw New Exception(_MsgError)
            End If

            If Rows_Afectadas = 0 Then

                IsOk = Insertar_Detalle(Dr)
                If Not IsOk Then
                    Throw New Exception(_MsgError)
                End If

            End If

            Return IsOk

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recalculates the line and quantity counters of one header from its detail rows and deletes
    ''' the header when no counted lines remain. Which pair of counters is written depends on the
    ''' header's current state.
    ''' </summary>
    Private Function Actualizar_EncabezadoRedistribucion(pEmp_id As Integer, pSuc_id As Integer, pCEDI_id As Integer, pPedido_id As Integer, pSubpedido_id As Integer) As Boolean
        Dim Qy As TQuery
        Dim Update As TUpdate
        Dim Opr_Suma_Cantidad_Pedida As Integer = 0
        Dim Cont_Lineas As Integer = 0
        Dim IsOk As Boolean
        Dim Desp_Estado As String = ""
        Dim pDelete As TDelete

        Try

            Qy = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Desp_Estado"))
            Qy.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Qy.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCEDI_id))
            Qy.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_id))
            Qy.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pSubpedido_id))

            IsOk = Qy.Open()

            If IsOk Then

                ' Rows(0) requires the header to exist; with no matching header the indexing
                ' throws, and the method returns False without writing.
                Desp_Estado = CStr(Qy.Data.Rows(0)!Desp_Estado)

            Else

                Throw New Exception(Qy.MSG_Error)

            End If

            ' The same query object is reused for the aggregate, so the header selection and its
            ' filters are cleared first.
            Qy.Clear()

            ' Only "PR" and the audited state select Suma_Cantidad. For any other state that
            ' column is absent, reading it below throws, and the method returns False before any
            ' update.
            If Desp_Estado = "PR" Then

                Qy.Selected(New TSum(New TField("A", "Detalle_Cantidad_Pedida"), "Suma_Cantidad"))

            ElseIf Desp_Estado = _Desp_Estado_Auditado Then

                Qy.Selected(New TSum(New TField("A", "Detalle_Cantidad_Auditada"), "Suma_Cantidad"))

            End If
            Qy.Selected(New TCount(New TField("A", "Articulo_id", "Nombre"), "Cont_Lineas"))

            Qy.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Qy.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCEDI_id))
            Qy.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_id))
            Qy.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pSubpedido_id))

            ' In the audited state, lines audited at zero are excluded from both the sum and the
            ' count. For example, audited quantities 4, 0 and 2 give Desp_Despachado_Cantidad 6
            ' over 2 lines, while in "PR" requested quantities 5, 0 and 2 give
            ' Desp_Original_Cantidad 7 over 3 lines.
            If Desp_Estado = _Desp_Estado_Auditado Then
                Qy.Where(New TField("A", "Detalle_Cantidad_Auditada"), OperadoresFiltros.Mayor, New TValue(0))
            End If

            IsOk = Qy.Open()

            If IsOk Then

                ' A SQL sum over no rows returns DBNull, which becomes 0 here; the count is
                ' already 0 in that case.
                Opr_Suma_Cantidad_Pedida = CInt(IIf(IsDBNull(Qy.Data.Rows(0)!Suma_Cantidad), 0, Qy.Data.Rows(0)!Suma_Cantidad))
                Cont_Lineas = CInt(Qy.Data.Rows(0)!Cont_Lineas)

                Update = New TUpdate(_Transaccion.Conexion)
                Update.Table = "Inv_Despacho_Encabezado"

                If Desp_Estado = "PR" Then

                    Update.SetValue("Desp_Original_Cantidad", New TValue(Opr_Suma_Cantidad_Pedida))
                    Update.SetValue("Desp_Original_Lineas", New TValue(Cont_Lineas))

                ElseIf Desp_Estado = _Desp_Estado_Auditado Then

                    Update.SetValue("Desp_Despachado_Cantidad", New TValue(Opr_Suma_Cantidad_Pedida))
                    Update.SetValue("Desp_Despachado_Lineas", New TValue(Cont_Lineas))

                End If

                Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                Update.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCEDI_id))
                Update.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_id))
                Update.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pSubpedido_id))

                If Not Update.Execute Then
                    Throw New Exception(Update.MSG_Error)
                End If

                ' The header is updated first and then deleted when it has no counted lines, such
                ' as after all its lines were removed. In the audited state this also happens when
                ' every line was audited at zero.
                If Cont_Lineas = 0 Then

                    pDelete = New TDelete(_Transaccion.Conexion)
                    pDelete.Table = "Inv_Despacho_Encabezado"
                    pDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    pDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                    pDelete.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCEDI_id))
                    pDelete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_id))
                    pDelete.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pSubpedido_id))

                    If Not pDelete.Execute Then
                        Throw New Exception(pDelete.MSG_Error)
                    End If

                End If

                Return True

            Else
                Throw New Exception(Qy.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the requested and audited quantities from pDr onto the detail row matching its full
    ''' key, including the article. It returns through pRows_Afectadas how many rows the update
    ''' touched, which Aplica_DetalleRedistribucion uses to decide whether to insert. The count is
    ''' reset to 0 first, so a failed update reports none.
    ''' </summary>
    Private Function Actualizar_Detalle_Redistribucion(pDr As DataRow, ByRef pRows_Afectadas As Integer) As Boolean
        Dim IsOk As Boolean
        Dim pUpdate As TUpdate

        Try

            pRows_Afectadas = 0

            pUpdate = New TUpdate(_Transaccion.Conexion)
            pUpdate.Table = "Inv_Despacho_Detalle"

            pUpdate.SetValue("Detalle_Cantidad_Pedida", New TValue(pDr.Item("Detalle_Cantidad_Pedida")))
            pUpdate.SetValue("Detalle_Cantidad_Auditada", New TValue(pDr.Item("Detalle_Cantidad_Auditada")))

            pUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Emp_id")))
            pUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Suc_id")))
            pUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("CEDI_id")))
            pUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Pedido_id")))
            pUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pDr.Item("SubPedido_id")))
            pUpdate.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pDr.Item("Articulo_id")))

            IsOk = pUpdate.Execute

            If Not IsOk Then
                Throw New Exception(pUpdate.MSG_Error)
            Else
                pRows_Afectadas = pUpdate.RowAfected
            End If

            ' A line whose requested quantity in pDr is zero is passed to Borrar_Detalle after the
            ' update has already run, and pRows_Afectadas keeps the update's count. The comparison
            ' relies on late binding of the Object item against 0.
            If pDr.Item("Detalle_Cantidad_Pedida") = 0 Then
                IsOk = Borrar_Detalle(pDr)
                If Not IsOk Then
                    Throw New Exception(_MsgError)
                End If
            End If

            Return IsOk

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
