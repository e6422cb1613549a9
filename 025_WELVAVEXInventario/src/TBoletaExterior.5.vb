' Reads a boleta's detail lines and lot lines into the shared DataSet _Data, and writes a new
' boleta's header and detail rows, all through _Transaccion.Conexion. The read methods filter on
' the four keys in _Cols (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id) and join each row to Articulo_Info
' for article data. A flag picks the current or the _Hist table. Insertar_Encabezado fills those
' _Cols keys, including a fresh Boleta_Id, from the first "Encabezado" row, and Insertar_Detalle
' reuses them, so the header has to be inserted before the detail rows. Every method reports
' failure the same way: it logs with Save_Msg, stores the text in _MsgError and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros

Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES


Partial Public Class TBoletaExterior
    Inherits TManagerTable

    ''' <summary>
    ''' Builds a select over the detail table joined to Articulo_Info and, on success, adds the
    ''' result to _Data as a table named "Detalle". pEsHist True reads Boleta_Exterior_Detalle_Hist
    ''' instead of Boleta_Exterior_Detalle; the columns and filters are the same either way. If
    ''' _Data already holds a "Detalle" table, DataTableCollection.Add throws, the Catch handles it,
    ''' and the method returns False.
    ''' </summary>
    Private Function LlenarDetalleBoletaExt(ByVal pEsHist As Boolean) As Boolean
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)

            mQry.Selected(New TField("A", "Emp_Id"))
            mQry.Selected(New TField("A", "Suc_Id"))
            mQry.Selected(New TField("A", "Bodega_Id"))
            mQry.Selected(New TField("A", "Boleta_Id"))
            mQry.Selected(New TField("A", "Detalle_Id"))
            mQry.Selected(New TField("A", "Articulo_Id"))
            mQry.Selected(New TField("B", "Articulo_Nombre"))
            mQry.Selected(New TField("A", "Detalle_Fecha"))
            mQry.Selected(New TField("A", "Detalle_Transito"))
            mQry.Selected(New TField("A", "Detalle_Bulto"))
            mQry.Selected(New TField("A", "Detalle_Cantidad"))
            mQry.Selected(New TField("A", "Detalle_Cantidad_Calculo"))
            mQry.Selected(New TField("A", "Detalle_Bonificacion"))
            mQry.Selected(New TField("A", "Detalle_Costo_Bruto"))

            mQry.Selected(New TField("A", "Detalle_Porc_Descuento"))
            mQry.Selected(New TField("A", "Detalle_Descuento"))
            mQry.Selected(New TField("A", "Detalle_Costo_Neto"))

            mQry.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            mQry.Selected(New TField("A", "Detalle_Impuesto"))

            mQry.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            mQry.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            mQry.Selected(New TField("A", "Detalle_Total"))

            mQry.Selected(New TField("A", "Detalle_Costo_Promedio_Inv"))
            mQry.Selected(New TField("A", "Detalle_Costo_Neto_Dolar"))
            mQry.Selected(New TField("A", "Detalle_Ultimo_Costo_Inv_Dolar"))

            mQry.Selected(New TField("A", "Detalle_Tipo_Cambio"))
            mQry.Selected(New TField("A", "Detalle_Factor_Unidades"))

            mQry.Selected(New TField("A", "Detalle_Pedido_Esp"))
            mQry.Selected(New TField("A", "Detalle_Ultimo_Costo_Inv"))
            ' Selects Detalle_Cantidad a second time under the alias Detalle_Empaques, so the
            ' result carries the same quantity under both column names.
            mQry.Selected(New TField("A", "Detalle_Cantidad", "Detalle_Empaques"))

            mQry.Selected(New TField("B", "Articulo_Decimales"))
            ' When Articulo_Aplica_Lote has no value, Aplica_Lote becomes 0, so readers of the
            ' table can test the flag without a null check.
            mQry.Selected(New TIsNull(New TField("B", "Articulo_Aplica_Lote"), New TValue(0), "Aplica_Lote"))
            mQry.Selected(New TField("B", "Articulo_Codigo_Principal"))
            mQry.Selected(New TField("B", "Articulo_Vence"))
            mQry.Selected(New TField("B", "Articulo_Dias_Vence"))

            If Not pEsHist Then
                mQry.From(New TFrom("Boleta_Exterior_Detalle", "A", True))
            Else
                mQry.From(New TFrom("Boleta_Exterior_Detalle_Hist", "A", True))
            End If

            ' Articulo_Info is added as a second source with no join clause; the link to A is made
            ' only by the two Where conditions further down.
            mQry.From(New TFrom("Articulo_Info", "B", True))

            ' These four key filters come from _Cols, so the keys must be set before the call;
            ' otherwise the query matches whatever boleta those fields currently hold.
            mQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            mQry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))


            ' The company and article conditions act as an inner join, so a detail line with no
            ' Articulo_Info row for the same Emp_Id is left out of "Detalle".
            mQry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mQry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If mQry.Open Then
                ' The name "Detalle" must be set before the add, because the other members look
                ' the table up by that name in _Data.
                mQry.Data.TableName = "Detalle"
                _Data.Tables.Add(mQry.Data)
                Return True
            End If

            ' Open returned False without throwing, so the query's own error text is what gets
            ' logged and kept.
            Save_Msg(Me, mQry.MSG_Error, "LlenarDetalleBoletaExt")
            _MsgError = mQry.MSG_Error

            Return False
        Catch _Err As Exception

            Save_Msg(Me, _Err.Message, _Err.Source)
            _MsgError = _Err.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the lot rows of the same boleta into _Data as "DetalleLotes", using the current or
    ''' _Hist lot table as pEsHist chooses. The select renames the columns to short names (Lote,
    ''' Cantidad, Fecha_Vencimiento, Vence, Principal), so code that reads this table uses those
    ''' names, not the stored ones.
    ''' </summary>
    Private Function LlenarDetalleBoletaLotesExt(ByVal pEsHist As Boolean) As Boolean
        Try
            Dim mQry As TQuery = New TQuery(_Transaccion.Conexion)

            ' Unlike the detail query, the article link here is an explicit inner join, so lot
            ' rows whose article has no Articulo_Info entry for the company are dropped.
            Dim mJoinArticulo As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)

            mJoinArticulo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mJoinArticulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim mNombreTabla As String = String.Empty

            If Not pEsHist Then
                mNombreTabla = "Boleta_Exterior_Detalle_Lote"
            Else
                mNombreTabla = "Boleta_Exterior_Detalle_Lote_Hist"
            End If

            mQry.Selected(New TField("A", "Emp_Id"))
            mQry.Selected(New TField("A", "Suc_Id"))
            mQry.Selected(New TField("A", "Bodega_Id"))
            mQry.Selected(New TField("A", "Articulo_Id"))
            mQry.Selected(New TField("A", "Lote_Numero", "Lote"))
            mQry.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            mQry.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            mQry.Selected(New TField("A", "Lote_Vence", "Vence"))

            mQry.Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            mQry.Selected(New TField("B", "Articulo_Codigo_Principal", "Principal"))

            mQry.From(New TFrom(mNombreTabla, "A", True))
            mQry.From(mJoinArticulo)

            ' Filters on the same four _Cols keys as the detail load, so the two tables in _Data
            ' describe the same boleta.
            mQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            mQry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If mQry.Open Then
                mQry.Data.TableName = "DetalleLotes"
                _Data.Tables.Add(mQry.Data)
                Return True
            End If

            Save_Msg(Me, mQry.MSG_Error, "LlenarDetalleBoletaExt")
            _MsgError = mQry.MSG_Error

            Return False
        Catch _Err As Exception

            Save_Msg(Me, _Err.Message, _Err.Source)
            _MsgError = _Err.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the keys of the first "Encabezado" row into _Cols, gets a new Boleta_Id from
    ''' GetNext_Identity, and inserts the header. The _Cols values set here are the ones
    ''' Insertar_Detalle writes into every detail row. An empty table, or a DBNull in any field
    ''' passed to CInt, throws; the Catch handles it and the method returns False.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try

            Dim mInsert As New TInsert(_Transaccion.Conexion)

            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                _Cols.Suc_Id = CInt(.Item("Suc_Id"))
                _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
                _Cols.Calculo_Id = CInt(.Item("Calculo_Id"))
                _Cols.Usuario_Autoriza = CInt(.Item("Usuario_Autoriza"))
                _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
                ' The id is assigned before the insert runs and stays in _Cols even when the
                ' insert then fails.
                _Cols.Boleta_Id = GetNext_Identity()

                mInsert.Table = "Boleta_Exterior_Encabezado"

                mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                mInsert.Into("Calculo_Id", New TValue(_Cols.Calculo_Id))
                ' Inserts Usuario_Id straight from the row rather than from _Cols, so the raw
                ' column value is stored instead of the CInt result.
                mInsert.Into("Usuario_Id", New TValue(.Item("Usuario_Id")))
                ' The header date is the application's clock at insert time; it is not taken from
                ' the row.
                mInsert.Into("Boleta_Fecha", New TValue(Now))
                mInsert.Into("Boleta_Subtotal", New TValue(.Item("Boleta_Subtotal")))
                mInsert.Into("Boleta_Descuento", New TValue(.Item("Boleta_Descuento")))
                mInsert.Into("Boleta_Impuesto", New TValue(.Item("Boleta_Impuesto")))
                mInsert.Into("Boleta_Total", New TValue(.Item("Boleta_Total")))
                mInsert.Into("Boleta_Estado", New TValue(.Item("Boleta_Estado")))
                ' The apply and cancel fields are copied as given, so a row with no value in them
                ' passes that value to TValue unchanged.
                mInsert.Into("Boleta_Fecha_Aplica", New TValue(.Item("Boleta_Fecha_Aplica")))
                mInsert.Into("Boleta_Usuario_Aplica", New TValue(.Item("Boleta_Usuario_Aplica")))
                mInsert.Into("Boleta_Fecha_Anula", New TValue(.Item("Boleta_Fecha_Anula")))
                mInsert.Into("Boleta_Usuario_Anula", New TValue(.Item("Boleta_Usuario_Anula")))
                mInsert.Into("Boleta_Subtotal_Dolar", New TValue(.Item("Boleta_Subtotal_Dolar")))

                If mInsert.Execute() Then
                    Return True
                End If

                Save_Msg(Me, mInsert.MSG_Error, "Insertar_Encabezado")
                _MsgError = mInsert.MSG_Error

                Return False

            End With

        Catch _Err As Exception

            Save_Msg(Me, _Err.Message, _Err.Source)
            _MsgError = _Err.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Boleta_Exterior_Detalle row for each row of the "Detalle" table, keyed by the
    ''' _Cols values that Insertar_Encabezado set. It stops at the first failed insert and returns
    ''' False; earlier rows are not removed here. An empty "Detalle" table inserts nothing and still
    ''' returns True.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try

            Dim mInsert As New TInsert(_Transaccion.Conexion)
            Dim mMonedas As New TMonedaCambio(Me._Transaccion.Conexion)

            ' Cargar_Moneda runs once, before the loop, so every row is written after that single
            ' load.
            Call Cargar_Moneda()

            For Each mRow As DataRow In _Data.Tables("Detalle").Rows

                ' Each line gets its own Detalle_Id from ObtieneProximoRegistro. The id is taken
                ' before the insert and kept in _ColsDetalle, so after the loop _ColsDetalle holds
                ' the last line's id.
                _ColsDetalle.Detalle_Id = ObtieneProximoRegistro()

                ' The table and every column are set again on each pass, because the previous
                ' row's successful insert was followed by Clear.
                mInsert.Table = "Boleta_Exterior_Detalle"

                mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                mInsert.Into("Detalle_id", New TValue(_ColsDetalle.Detalle_Id))
                mInsert.Into("Articulo_Id", New TValue(mRow.Item("Articulo_Id")))
                mInsert.Into("Detalle_Fecha", New TValue(mRow.Item("Detalle_Fecha")))
                mInsert.Into("Detalle_Transito", New TValue(mRow.Item("Detalle_Transito")))
                mInsert.Into("Detalle_Bulto", New TValue(mRow.Item("Detalle_Bulto")))
                mInsert.Into("Detalle_Cantidad", New TValue(mRow.Item("Detalle_Cantidad")))
                mInsert.Into("Detalle_Cantidad_Calculo", New TValue(mRow.Item("Detalle_Cantidad_Calculo")))
                mInsert.Into("Detalle_Bonificacion", New TValue(mRow.Item("Detalle_Bonificacion")))
                mInsert.Into("Detalle_Costo_Bruto", New TValue(mRow.Item("Detalle_Costo_Bruto")))
                mInsert.Into("Detalle_Porc_Descuento", New TValue(mRow.Item("Detalle_Porc_Descuento")))
                mInsert.Into("Detalle_Descuento", New TValue(mRow.Item("Detalle_Descuento")))
                mInsert.Into("Detalle_Costo_Neto", New TValue(mRow.Item("Detalle_Costo_Neto")))
                mInsert.Into("Detalle_Porc_Impuesto", New TValue(mRow.Item("Detalle_Porc_Impuesto")))
                mInsert.Into("Detalle_Impuesto", New TValue(mRow.Item("Detalle_Impuesto")))
                mInsert.Into("Detalle_SubTotal_Bruto", New TValue(mRow.Item("Detalle_SubTotal_Bruto")))
                mInsert.Into("Detalle_SubTotal_Neto", New TValue(mRow.Item("Detalle_SubTotal_Neto")))
                mInsert.Into("Detalle_Total", New TValue(mRow.Item("Detalle_Total")))
                mInsert.Into("Detalle_Costo_Promedio_Inv", New TValue(mRow.Item("Detalle_Costo_Promedio_Inv")))
                ' The cost, dollar and exchange columns are copied straight from the row; this
                ' method computes none of them.
                mInsert.Into("Detalle_Ultimo_Costo_Inv", New TValue(mRow.Item("Detalle_Ultimo_Costo_Inv")))
                mInsert.Into("Detalle_Costo_Neto_Dolar", New TValue(mRow.Item("Detalle_Costo_Neto_Dolar")))
                mInsert.Into("Detalle_Ultimo_Costo_Inv_Dolar", New TValue(mRow.Item("Detalle_Ultimo_Costo_Inv_Dolar")))
                mInsert.Into("Detalle_Tipo_Cambio", New TValue(mRow.Item("Detalle_Tipo_Cambio")))
                mInsert.Into("Detalle_Factor_Unidades", New TValue(mRow.Item("Detalle_Factor_Unidades")))
                mInsert.Into("Detalle_Pedido_Esp", New TValue(mRow.Item("Detalle_Pedido_Esp")))

                ' Clear runs only after a successful insert, so the next row starts from an empty
                ' column list.
                If mInsert.Execute() Then
                    mInsert.Clear()
                Else
                    Save_Msg(Me, mInsert.MSG_Error, "Insertar_Detalle")
                    _MsgError = mInsert.MSG_Error
                    Return False
                End If

            Next

            ' Reached only when every row was inserted, or when there were no rows.
            Return True

        Catch _Err As Exception

            Save_Msg(Me, _Err.Message, _Err.Source)
            _MsgError = _Err.Message

            Return False
        End Try
    End Function

End Class
