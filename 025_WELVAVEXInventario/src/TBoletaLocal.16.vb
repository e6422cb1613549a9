' Loads and saves parts of a local receiving slip for TBoletaLocal, using the shared DataSet _Data
' and the key holder _Cols. Llenar_Boleta_Local_Detalle reads the slip's detail lines, joined to
' article data and lot rows, from either the live or the history tables. It adds the result to
' _Data as a table named "Detalle". Insertar_Encabezado reads the first row of _Data's
' "Encabezado" table, copies its keys into _Cols, assigns a new Boleta_Id and inserts the header
' over the current transaction's connection. On failure, both methods pass the error text to
' Save_Msg, store it in _MsgError and return False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable
    
#Region " Atributos TCol "

#End Region

#Region " Metodos "

    ''' <summary>
    ''' pEsHist picks the table pair: False reads Boleta_Local_Detalle with its lot table, True
    ''' reads the _Hist pair. Returns True only when the query opens and its result has been added
    ''' to _Data.
    ''' </summary>
    Private Function Llenar_Boleta_Local_Detalle(ByVal pEsHist As Boolean) As Boolean

        Try
            'Filtro
            Dim _Join_1 As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            ' Article data is matched on company and article, and this join is declared Inner.
            _Join_1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            'Detalle Lote
            Dim _Join_2 As New TJoin(TTipoJoin.Inner, "Boleta_Local_Detalle_Lote", "C", True)
            ' Lot rows are matched on the slip's four keys plus the article, so an article with
            ' several lot rows produces one result row per lot.
            _Join_2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_2.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _Join_2.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            _Join_2.Where(New TField("C", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            _Join_2.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Same five-key match against the history lot table. It reuses alias C so that the lot
            ' columns selected below resolve in either branch.
            Dim _Join_3 As New TJoin(TTipoJoin.Inner, "Boleta_Local_Detalle_Lote_Hist", "C", True)
            _Join_3.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_3.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _Join_3.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            _Join_3.Where(New TField("C", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            _Join_3.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            'Obtengo los Detalles
            Dim _Q_Detalles As New TQuery(_Transaccion.Conexion)
            _Q_Detalles.Selected(New TField("A", "Emp_Id"))
            _Q_Detalles.Selected(New TField("A", "Suc_Id"))
            _Q_Detalles.Selected(New TField("A", "Bodega_Id"))
            _Q_Detalles.Selected(New TField("A", "Boleta_Id"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Id"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Num_Factura"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Art_Nombre"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Tipo_Linea"))
            _Q_Detalles.Selected(New TField("A", "Articulo_Id"))
            ' The article's main code comes back under the column name "Principal", not under its
            ' table name.
            _Q_Detalles.Selected(New TField("B", "Articulo_Codigo_Principal", "Principal"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Art_Nombre"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Fecha"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Transito"))

            _Q_Detalles.Selected(New TField("A", "Detalle_Bulto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Cantidad_Pedida"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Cantidad_Entrada"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Cantidad_Facturada"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Bonificacion"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Porc_Pronto_Pago"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Pronto_Pago"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Costo_Bruto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Porc_Descuento"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Descuento"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Costo_Neto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Impuesto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Gasto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Gasto_Externo"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Total"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Costo_Promedio_Inv"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Ultimo_Costo_Inv"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Factor_Unidades"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Pedido_Esp"))
            ' TIsNull puts 0 in place of null article flags, so readers of these columns get a
            ' number even when the article row has none.
            _Q_Detalles.Selected(New TIsNull(New TField("B", "Articulo_Decimales"), New TValue(0), "Articulo_Decimales"))
            _Q_Detalles.Selected(New TIsNull(New TField("B", "Articulo_Vence"), New TValue(0), "Articulo_Vence"))
            _Q_Detalles.Selected(New TIsNull(New TField("B", "Articulo_Dias_Vence"), New TValue(0), "Articulo_Dias_Vence"))

            _Q_Detalles.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Bonifica_AfectaCosto"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Costo_Bruto_Orden"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Descuento_Orden"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Impuesto_Orden"))
            _Q_Detalles.Selected(New TField("A", "Detalle_Impuesto_Bonifica"))
            _Q_Detalles.Selected(New TIsNull(New TField("B", "Articulo_Aplica_Lote"), New TValue(0), "Articulo_Aplica_Lote"))

            ' Only the live branch also selects Detalle_Auditado. The Detalle table therefore has
            ' one more column when pEsHist is False.
            If pEsHist = False Then

                _Q_Detalles.Selected(New TField("A", "Detalle_Auditado"))
                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Numero"), New TValue(""), "Lote_Numero"))
                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Vence"), New TValue(False), "Lote_Vence"))
                ' Missing lot data falls back to an empty lot number, False for expiry, and 1
                ' January 1900 as the expiry date.
                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Fecha_Vencimiento"), New TValue(CDate("1900-01-01")), "Lote_Fecha_Vencimiento"))

                ' The detail table is aliased A, which every selected and filtered column refers
                ' to. It is paired with the lot join that matches its mode.
                _Q_Detalles.From(New TFrom("Boleta_Local_Detalle", "A", True))
                _Q_Detalles.From(_Join_2)

            Else

                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Numero"), New TValue(""), "Lote_Numero"))
                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Vence"), New TValue(False), "Lote_Vence"))
                _Q_Detalles.Selected(New TIsNull(New TField("C", "Lote_Fecha_Vencimiento"), New TValue(CDate("1900-01-01")), "Lote_Fecha_Vencimiento"))

                ' Historical details come from Boleta_Local_Detalle_Hist and are joined to the
                ' history lot table through _Join_3.
                _Q_Detalles.From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                _Q_Detalles.From(_Join_3)

            End If

            ' The article join is added after the branch, so it applies in both modes.
            _Q_Detalles.From(_Join_1)
            ' The query is limited to one slip by the four key values in _Cols, so those keys must
            ' be set before this method is called.
            _Q_Detalles.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q_Detalles.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Q_Detalles.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Q_Detalles.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If _Q_Detalles.Open Then

                ' The result is named "Detalle" so other code can find it by name in _Data. If
                ' _Data already holds a table with that name, Add throws, and the Catch below
                ' returns False.
                _Q_Detalles.Data.TableName = "Detalle"
                _Data.Tables.Add(_Q_Detalles.Data)
                Return True
            Else

                ' The query's own error text is logged and kept in _MsgError. The method name is
                ' passed as the source.
                Save_Msg(Me, _Q_Detalles.MSG_Error, "Llenar_Boleta_Local_Detalle")
                _MsgError = _Q_Detalles.MSG_Error
                Return False
            End If

        Catch ex As Exception

            ' Any exception, including a failed Add, is reduced to its message and source, and the
            ' method returns False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Needs _Data to contain an "Encabezado" table with at least one row. With no rows, Rows(0)
    ''' throws, and the Catch below returns False.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean

        Try

            Dim _MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' Only the first header row is used; any further rows are ignored.
            Dim _drEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' Keys are copied into _Cols so that later steps, such as a detail insert or
            ' Llenar_Boleta_Local_Detalle, filter on the same slip.
            _Cols.Emp_Id = _drEncabezado.Item("Emp_Id")
            _Cols.Suc_Id = _drEncabezado.Item("Suc_Id")
            _Cols.Bodega_Id = _drEncabezado.Item("Bodega_Id")
            _Cols.Orden_Id = _drEncabezado.Item("Orden_Id")
            ' Boleta_Id is not read from the row. It comes from GetNext_Identity, and the inserted
            ' header uses that value.
            _Cols.Boleta_Id = GetNext_Identity()
            _Cols.Prov_Id = _drEncabezado.Item("Prov_Id")
            ' Pedido_Id is kept in _Pedido_Id but is not written to the header below.
            _Pedido_Id = _drEncabezado.Item("Pedido_Id")
            _Cols.Usuario_Id = _drEncabezado.Item("Usuario_Id")

            'Obtengo Info Moneda
            Cargar_Moneda()

            'Ingreso el Encabezado
            _Insert.Table = "Boleta_Local_Encabezado"

            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            _Insert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
            _Insert.Into("Orden_Id", New TValue(_Cols.Orden_Id))
            ' Prov_Id and Usuario_Id are read from the row again rather than from _Cols. Both
            ' sources hold the same values assigned above.
            _Insert.Into("Prov_Id", New TValue(_drEncabezado.Item("Prov_Id")))

            _Insert.Into("Agencia_Id", New TValue(_drEncabezado.Item("Agencia_Id")))
            _Insert.Into("Usuario_Id", New TValue(_drEncabezado.Item("Usuario_Id")))
            ' Boleta_Fecha is stamped with the local clock at insert time, not taken from the row.
            _Insert.Into("Boleta_Fecha", New TValue(Now))
            _Insert.Into("Boleta_Subtotal", New TValue(_drEncabezado.Item("Boleta_Subtotal")))
            _Insert.Into("Boleta_Descuento", New TValue(_drEncabezado.Item("Boleta_Descuento")))
            _Insert.Into("Boleta_Impuesto", New TValue(_drEncabezado.Item("Boleta_Impuesto")))
            _Insert.Into("Boleta_Gasto", New TValue(_drEncabezado.Item("Boleta_Gasto")))
            _Insert.Into("Boleta_Total", New TValue(_drEncabezado.Item("Boleta_Total")))
            _Insert.Into("Boleta_Bonificacion_Monto", New TValue(_drEncabezado.Item("Boleta_Bonificacion_Monto")))
            _Insert.Into("Boleta_Estado", New TValue(_drEncabezado.Item("Boleta_Estado")))
            _Insert.Into("Boleta_Fecha_Aplica", New TValue(_drEncabezado.Item("Boleta_Fecha_Aplica")))
            _Insert.Into("Boleta_Usuario_Aplica", New TValue(_drEncabezado.Item("Boleta_Usuario_Aplica")))
            _Insert.Into("Boleta_Fecha_Calculo", New TValue(_drEncabezado.Item("Boleta_Fecha_Calculo")))
            _Insert.Into("Boleta_Usuario_Calculo", New TValue(_drEncabezado.Item("Boleta_Usuario_Calculo")))
            ' The dollar subtotal is derived by Aplica_Cambio from the row's local subtotal. It
            ' passes the company's local and dollar currency codes from _ParamEmpresa, a factor of
            ' 1, and the rate amount held in _Moneda_Tipo_Cambio.Col.Monto. This runs after
            ' Cargar_Moneda.
            _Insert.Into("Boleta_Subtotal_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, _drEncabezado.Item("Boleta_Subtotal"))))
            _Insert.Into("Prov_Distribuye", New TValue(_drEncabezado.Item("Prov_Distribuye")))


            ' Returns True once the single header insert succeeds. On failure, the insert's error
            ' text is logged and stored in _MsgError.
            If _Insert.Execute Then
                Return True
            Else

                Save_Msg(Me, _Insert.MSG_Error, "Insertar_Encabezado")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions, such as a missing column name in the header row, are caught here, and
            ' the method returns False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
