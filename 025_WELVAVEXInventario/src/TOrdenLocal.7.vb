' Part of the TOrdenLocal class, these methods work on a local order identified by _Cols.Emp_Id,
' _Cols.Suc_Id and _Cols.Orden_Id, so those keys must be set before any call. Each method runs its
' queries and inserts on _Transaccion.Conexion. Some methods copy tax rows from a directed
' purchase, read the order's state and Pedido_Id, or total the pending quantity; others build the
' shipping text, store a dispatch instruction and write a status log entry for a web order. Errors
' are sent to Metodos.Save_Msg and kept in _MsgError. Query results that callers read later are
' added as tables to the shared _Data set.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region "Funciones de Insercion "
    ''' <summary>
    ''' Copies every tax row of directed purchase pCd_Id into Orden_Local_Detalle_Imp under the
    ''' current Orden_Id. Articulo_id, Detalle_id, Impuesto_id and the three amounts keep their
    ''' source values, so the order's detail lines must use the same Detalle_id numbering. The copy
    ''' stops at the first failed insert and returns False. A query that opens but finds no rows
    ''' still returns True.
    ''' </summary>
    Private Function Insertar_Impuestos_Boleta_Local_Compra_Dirigida(ByVal pCd_Id As Integer) As Boolean
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            mQry.From(New TFrom("Inv_Compra_Dirigida_Detalle_Imp", "A", True))
            mQry.Selected(New TField("A", "Articulo_id"))
            mQry.Selected(New TField("A", "Detalle_id"))
            mQry.Selected(New TField("A", "Impuesto_id"))
            mQry.Selected(New TField("A", "Detalle_CostoConDesc"))
            mQry.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            mQry.Selected(New TField("A", "Detalle_Impuesto_Monto"))

            ' The company and branch come from _Cols, not from the purchase, so only purchases of
            ' the order's own company and branch are copied.
            mQry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("A", "CDirigida_id"), OperadoresFiltros.Igual, New TValue(pCd_Id))
            If mQry.Open Then
                If mQry.Data.Rows.Count > 0 Then
                    For Each mRow As DataRow In mQry.Data.Rows
                        Dim mDetalleImp As New TInsert(_Transaccion.Conexion)
                        mDetalleImp.Table = "Orden_Local_Detalle_Imp"
                        mDetalleImp.Into("Emp_id", New TValue(_Cols.Emp_Id))
                        mDetalleImp.Into("Suc_id", New TValue(_Cols.Suc_Id))
                        mDetalleImp.Into("Orden_id", New TValue(_Cols.Orden_Id))
                        mDetalleImp.Into("Articulo_id", New TValue(mRow.Item("Articulo_id")))
                        mDetalleImp.Into("Detalle_id", New TValue(mRow.Item("Detalle_id")))
                        mDetalleImp.Into("Impuesto_id", New TValue(mRow.Item("Impuesto_id")))
                        mDetalleImp.Into("Detalle_CostoConDesc", New TValue(mRow.Item("Detalle_CostoConDesc")))
                        mDetalleImp.Into("Detalle_Impuesto_Porc", New TValue(mRow.Item("Detalle_Impuesto_Porc")))
                        mDetalleImp.Into("Detalle_Impuesto_Monto", New TValue(mRow.Item("Detalle_Impuesto_Monto")))

                        If Not mDetalleImp.Execute() Then
                            Metodos.Save_Msg(Me, mDetalleImp.MSG_Error, "Inv_Compra_Dirigida_Detalle_Desc")
                            _MsgError = mDetalleImp.MSG_Error
                            Return False
                        End If
                    Next mRow
                End If
                Return True
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insertar_Impuestos_Boleta_Local_Compra_Dirigida")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the order's Orden_Estado as text. A missing order, a failed query and an exception
    ''' all return "", so callers cannot tell these cases apart by the result.
    ''' </summary>
    Public Function ValidaEstado_Orden() As String
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            mQry.Selected(New TField("A", "Orden_Estado"))
            mQry.From(New TFrom("Orden_Local_Encabezado", "A", True))
            mQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            If mQry.Open Then
                ' Only the first returned row is read.
                If mQry.RowCount > 0 Then Return mQry.Data.Rows(0)("Orden_Estado")
                Return ""
            Else
                Return ""
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the order's Pedido_Id, or 0 when the order is not found, the query fails or
    ''' Pedido_Id is 0.
    ''' </summary>
    Public Function List_ObtenerTipo() As Integer
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            Dim mTipo As Integer = 0
            mQry.Selected(New TField("A", "Orden_Id"))
            mQry.Selected(New TField("A", "Pedido_Id"))
            mQry.From(New TFrom("Orden_Local_Encabezado", "A", True))
            mQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            If mQry.Open Then
                If mQry.RowCount > 0 Then
                    ' As a side effect, the query's table stays in _Data, so Orden_Id and
                    ' Pedido_Id can be read there after the call.
                    _Data.Tables.Add(mQry.Data)
                    ' Reads the row from this query's own result, whatever _Data held
                    ' before the call.
                    Dim mRow As DataRow = mQry.Data.Rows(0)
                    ' A Pedido_Id of 0 leaves mTipo at its starting 0. A value such as 57 is
                    ' returned as 57.
                    If Not (mRow.Item("Pedido_Id") = 0) Then
                        mTipo = CType(mRow.Item("Pedido_Id"), Integer)
                    End If
                End If
            Else
                Metodos.Save_Msg(Me, mQry.MSG_Error, "ListKey")
                _MsgError = mQry.MSG_Error
            End If
            ' After a failed query, mTipo is still 0 and _MsgError holds the query's error.
            Return mTipo
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Adds a table named "Transito" with one column "Pendiente" to _Data. Per line it computes
    ''' (Cantidad - Recibido) + (Bonifica - Recibido_Bonifica) - Cancelado and sums that over
    ''' all lines of the order. For example, 10, 2, 5, 1, 0 gives 5 + 1 - 0 = 6.
    ''' </summary>
    Public Function Devuelve_Cantidad_Pendiente() As Boolean
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            Dim EXP_1 As New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Recibido"))
            Dim EXP_2 As New TExpOperation(New TField("A", "Detalle_Bonifica"), OperacionExp.Resta, New TField("A", "Detalle_Recibido_Bonifica"))
            ' The grouping is (EXP_1 + EXP_2) - Detalle_Cancelado, so the cancelled amount is
            ' subtracted once per line, after ordered and bonus pending are added together.
            Dim Exp_3 As New TExpOperation(New TExpOperation(EXP_1, OperacionExp.Suma, EXP_2), OperacionExp.Resta, New TField("A", "Detalle_Cancelado"))
            mQry.Selected(New TSum(Exp_3, "Pendiente"))
            mQry.From(New TFrom("Orden_Local_Detalle", "A", True))
            mQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            If mQry.Open Then
                ' Callers look up the result in _Data by the name "Transito". Adding a second
                ' table with that name to the same _Data would clash with the first.
                mQry.Data.TableName = "Transito"
                _Data.Tables.Add(mQry.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, mQry.MSG_Error, "Devuelve_Cantidad_Pendiente")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets _Contacto and _Dir_Envio from a dispatch instruction record. When the record is
    ''' Nothing, both fields keep their previous values.
    ''' </summary>
    Private Sub Llenar_Info_Despacho(ByVal pRegInsDespacho As TRegInstruccionDespacho)
        If Not IsNothing(pRegInsDespacho) Then
            _Contacto = pRegInsDespacho.Despacho_Contacto
            ' Each catalog lookup is keyed by the whole chain of parent ids: level 2 needs
            ' Nivel1_Id, and level 3 needs both Nivel1_Id and Nivel2_Id.
            Dim mBuscar As New WELVAVEX.Catalogos.TNivel1(_Transaccion.Conexion)
            mBuscar.Col.Emp_id = pRegInsDespacho.Emp_Id
            mBuscar.Col.Nivel1_id = pRegInsDespacho.Nivel1_Id
            mBuscar.ListKey()
            Dim mBuscarNiv2 As New WELVAVEX.Catalogos.TNivel2(_Transaccion.Conexion)
            mBuscarNiv2.Col.Emp_id = pRegInsDespacho.Emp_Id
            mBuscarNiv2.Col.Nivel1_id = pRegInsDespacho.Nivel1_Id
            mBuscarNiv2.Col.Nivel2_id = pRegInsDespacho.Nivel2_Id
            mBuscarNiv2.ListKey()
            Dim mBuscarNiv3 As New WELVAVEX.Catalogos.TNivel3(_Transaccion.Conexion)
            mBuscarNiv3.Col.Emp_id = pRegInsDespacho.Emp_Id
            mBuscarNiv3.Col.Nivel1_id = pRegInsDespacho.Nivel1_Id
            mBuscarNiv3.Col.Nivel2_id = pRegInsDespacho.Nivel2_Id
            mBuscarNiv3.Col.Nivel3_id = pRegInsDespacho.Nivel3_Id
            mBuscarNiv3.ListKey()
            ' The three names are joined with commas and a period, and the observation follows.
            ' For example, names A, B and C with observation "obs" give "A, B, C. obs".
            _Dir_Envio = mBuscar.Col.Nombre & ", " &
            mBuscarNiv2.Col.Nombre & ", " &
            mBuscarNiv3.Col.Nombre & ". " & pRegInsDespacho.Despacho_Observacion
        End If
    End Sub

    ''' <summary>
    ''' Inserts one row into Inv_Despacho_Instruccion from the given record and returns True on
    ''' success. On failure it sets _MsgError and returns False.
    ''' </summary>
    Private Function Guardar_Instruccion_Despacho(ByVal pRegInstruccionEnvio As TRegInstruccionDespacho) As Boolean
        Try
            Dim mDespachos As New TInsert(_Transaccion.Conexion)
            mDespachos.Table = "Inv_Despacho_Instruccion"
            mDespachos.Into("Emp_Id", New TValue(pRegInstruccionEnvio.Emp_Id))
            mDespachos.Into("Suc_Id", New TValue(pRegInstruccionEnvio.Suc_Id))
            mDespachos.Into("Caja_Id", New TValue(pRegInstruccionEnvio.Caja_Id))
            mDespachos.Into("TipoDoc_Id", New TValue(pRegInstruccionEnvio.TipoDoc_Id))
            ' TipoDoc_Id is written to both the TipoDoc_Id and Tipo_Documento columns.
            mDespachos.Into("Tipo_Documento", New TValue(pRegInstruccionEnvio.TipoDoc_Id))
            mDespachos.Into("Numero_Documento", New TValue(pRegInstruccionEnvio.Numero_Documento))
            mDespachos.Into("Nivel1_Id", New TValue(pRegInstruccionEnvio.Nivel1_Id))
            mDespachos.Into("Nivel2_Id", New TValue(pRegInstruccionEnvio.Nivel2_Id))
            mDespachos.Into("Nivel3_Id", New TValue(pRegInstruccionEnvio.Nivel3_Id))
            mDespachos.Into("Ins_Despacho_Observacion", New TValue(pRegInstruccionEnvio.Despacho_Observacion))
            ' The delivery date, delivery time and update time are each filled from a separate
            ' Now() call, not from values in the record.
            mDespachos.Into("Ins_Despacho_Fecha_Entrega", New TValue(Now()))
            mDespachos.Into("Ins_Despacho_Hora_Entrega", New TValue(Now()))
            mDespachos.Into("Ins_Despacho_Contacto", New TValue(pRegInstruccionEnvio.Despacho_Contacto))
            mDespachos.Into("Ins_Despacho_Fec_Actualizacion", New TValue(Now()))
            If mDespachos.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, mDespachos.MSG_Error, "Insert")
                _MsgError = mDespachos.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the next Detalle_Id for a web order status log: the current maximum plus 1 within
    ''' company, origin branch, Prefactura_id and Pedidoweb_id. For example, existing ids 1, 2 and 3
    ''' give 4.
    ''' </summary>
    Private Function Obtener_Siguiente_Detalle(ByVal pSuc_Origen As Integer, ByVal pPrefactura_Id As Integer, ByVal pPedidoweb_Id As Integer) As Integer
        Dim mQry As New TQuery(_Transaccion.Conexion)
        mQry.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        mQry.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", "A", True))
        mQry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        mQry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Origen))
        mQry.Where(New TField("A", "Prefactura_id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))
        mQry.Where(New TField("A", "Pedidoweb_id"), OperadoresFiltros.Igual, New TValue(pPedidoweb_Id))
        If mQry.Open Then
            ' With no matching rows, MAX yields DBNull, so the first entry gets 1.
            If IsDBNull(mQry.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return mQry.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query also returns 1.
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Fills a status header for the web order, keyed by the origin branch, and one detail record.
    ''' It then passes both to TPedidoWebEstatus.Actualizar and returns that call's result. Failures
    ''' set _MsgError but are not sent to Save_Msg.
    ''' </summary>
    Private Function Insertar_Bitacora_Estatus(ByVal pSuc_Origen As Integer, ByVal pPrefactura_Id As Integer, ByVal pEstado As Integer, ByVal pPedidoweb_Id As Integer, ByVal pPedidoSuc_Id As Integer, ByVal pNumOrden As Long, ByVal pCliente_Id As Integer, ByVal pProv_Id As Integer, ByVal pAgencia_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim mPedidoWebEstatus As New WELVAVEX.Catalogos.TPedidoWebEstatus(_Transaccion.Conexion)
            Dim mPedidoWebEstatusDetalle As New WELVAVEX.AccesoTablas.TRegPedidoWebEstatusDetalle()

            With mPedidoWebEstatus.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Origen
                .Prefactura_id = pPrefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                .Pedidoweb_Suc_id = pPedidoSuc_Id
                .Cliente_Id = pCliente_Id
                .Estado_id = pEstado
                .Fecha = Now
                .Cantidad_Lineas = 0
                .Fec_Ult_Actualizacion = Now
                .Observacion = "Orden de compra generada a partir de una factura de Pedido Web"
            End With

            With mPedidoWebEstatusDetalle
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Origen
                .Prefactura_id = pPrefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                ' The detail id is worked out here, before Actualizar runs, by reading the current
                ' maximum on the same connection.
                .Detalle_id = Obtener_Siguiente_Detalle(pSuc_Origen, pPrefactura_Id, pPedidoweb_Id)
                .Estado_id = pEstado
                .Fecha = Now
                ' The detail records the order's own branch (_Cols.Suc_Id), while the header and
                ' key use pSuc_Origen. The two branches can differ.
                .Detalle_Suc_id = _Cols.Suc_Id
                .Detalle_Caja_id = 0
                .Tipo_Documento = 10
                .Detalle_Documento_id = pNumOrden
                .Detalle_Prov_id = pProv_Id
                .Detalle_Agencia_id = pAgencia_Id
                .Usuario_id = pUsuario_Id
                .Observacion = "Orden de compra generada a partir de una factura de Pedido Web"
            End With

            ' Whether the header is inserted or updated is decided inside Actualizar. This method
            ' only passes on its True or False result.
            If mPedidoWebEstatus.Actualizar(mPedidoWebEstatusDetalle) Then
                Return True
            Else
                _MsgError = mPedidoWebEstatus.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
