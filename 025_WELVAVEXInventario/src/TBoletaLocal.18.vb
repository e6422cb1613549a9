' Saves a local receipt held in the in-memory DataSet `_Data` to the database over the connection
' of `_Transaccion`. The header row is updated, and lot, discount and tax detail rows are inserted
' into their own tables. Every method keys its rows on the company, branch, warehouse and receipt
' ids held in `_Cols`, and `Modificar_Encabezado` is one place that fills them from the header
' row. On failure each method logs through `Save_Msg`, keeps the text in `_MsgError` and returns
' False, so callers check the Boolean and then read `_MsgError`. `Existe_Articulo_Lote` serves the
' lot insert, flagging whether each item/lot pair already exists in `Articulo_Lote`.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Comunicacion

Partial Public Class TBoletaLocal
    Inherits TManagerTable

#Region " Declaraciones "

#End Region
#Region " Metodos "

#Region " Modificacion "

    ''' <summary>
    ''' Copies the keys of the first "Encabezado" row into `_Cols`, derives the dollar subtotal,
    ''' then updates the matching `Boleta_Local_Encabezado` row. It returns True only when the
    ''' update executes.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim mMonedas As TMonedaCambio

            mMonedas = New TMonedaCambio(_Transaccion.Conexion)

            ' Only row 0 is read. An empty "Encabezado" table throws here, and the catch below
            ' turns that into a False result.
            Dim mDr As System.Data.DataRow = _Data.Tables("Encabezado").Rows(0)

            ' CInt and CLng throw on DBNull or non-numeric values, which also ends in the catch.
            ' The ids stored in `_Cols` here are the keys the insert methods below write on every
            ' detail row.
            _Cols.Emp_Id = CInt(mDr("Emp_Id"))
            _Cols.Suc_Id = CInt(mDr("Suc_Id"))
            _Cols.Bodega_Id = CInt(mDr("Bodega_Id"))
            _Cols.Orden_Id = CLng(mDr("Orden_Id"))
            _Cols.Boleta_Id = CLng(mDr("Boleta_Id"))
            _Cols.Prov_Id = CInt(mDr("Prov_Id"))
            _Cols.Agencia_Id = CInt(mDr("Agencia_Id"))
            ' `_Pedido_Id` is assigned but is not among the columns this update writes.
            _Pedido_Id = CInt(mDr("Pedido_Id"))
            _Cols.Usuario_Calculo = CInt(mDr("Boleta_Usuario_Calculo"))
            _Cols.Usuario_Aplica = CInt(mDr("Boleta_Usuario_Aplica"))

            ' Runs ahead of the conversion on the next line, which reads `_Moneda_Tipo_Cambio`
            ' together with the currencies in `_ParamEmpresa`.
            Cargar_Moneda()
            ' Converts `Boleta_Subtotal` from the company's local currency to its dollar currency.
            ' The result is written only to `Boleta_Subtotal_Dolar`, while the other amounts are
            ' stored exactly as they come in the row.
            Dim mSubtotal_Dolar As Double = _Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(mDr("Boleta_Subtotal")))

            Dim mUpd As New TUpdate(_Transaccion.Conexion)

            mUpd.Table = "Boleta_Local_Encabezado"

            ' `Orden_Id` is written from the converted `_Cols` value. The remaining columns pass
            ' the raw row values, so a DBNull in the row goes through unchanged.
            mUpd.SetValue("Orden_Id", New TValue(_Cols.Orden_Id))
            mUpd.SetValue("Prov_Id", New TValue(mDr("Prov_Id")))
            mUpd.SetValue("Agencia_Id", New TValue(mDr("Agencia_Id")))
            mUpd.SetValue("Usuario_Id", New TValue(mDr("Usuario_Id")))
            ' A regular edit stamps `Boleta_Fecha` with the current time. A recalculation
            ' (`_Modificar_x_Calculo` True) keeps the original date and stamps
            ' `Boleta_Fecha_Calculo` and its user instead, as the block further down shows.
            If Not _Modificar_x_Calculo Then
                mUpd.SetValue("Boleta_Fecha", New TValue(Now))
            End If
            mUpd.SetValue("Boleta_Subtotal", New TValue(mDr("Boleta_Subtotal")))
            mUpd.SetValue("Boleta_Descuento", New TValue(mDr("Boleta_Descuento")))
            mUpd.SetValue("Boleta_Impuesto", New TValue(mDr("Boleta_Impuesto")))
            mUpd.SetValue("Boleta_Total", New TValue(mDr("Boleta_Total")))
            mUpd.SetValue("Boleta_Bonificacion_Monto", New TValue(mDr("Boleta_Bonificacion_Monto")))
            mUpd.SetValue("Boleta_Estado", New TValue(mDr("Boleta_Estado")))
            ' The apply date is reset to 1 Jan 1900 on every save, whatever the row holds.
            mUpd.SetValue("Boleta_Fecha_Aplica", New TValue(New Date(1900, 1, 1)))
            mUpd.SetValue("Boleta_Usuario_Aplica", New TValue(mDr("Boleta_Usuario_Aplica")))

            If _Modificar_x_Calculo Then
                mUpd.SetValue("Boleta_Fecha_Calculo", New TValue(Now))
                mUpd.SetValue("Boleta_Usuario_Calculo", New TValue(mDr("Boleta_Usuario_Calculo")))
            End If
            mUpd.SetValue("Boleta_Gasto", New TValue(mDr("Boleta_Gasto")))
            mUpd.SetValue("Boleta_Gasto_Externo", New TValue(mDr("Boleta_Gasto_Externo")))
            mUpd.SetValue("Boleta_Gasto_Externo_Prorrateo", New TValue(mDr("Boleta_Gasto_Externo_Prorrateo")))
            mUpd.SetValue("Boleta_Subtotal_Dolar", New TValue(mSubtotal_Dolar))
            ' The row is matched on these four ids only. `Orden_Id` is not part of the filter, so
            ' it is overwritten rather than used to match.
            mUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            mUpd.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            ' A failed execute is logged under the method name, while exceptions below are logged
            ' with `ex.Source`.
            If mUpd.Execute Then
                Return True
            Else
                Save_Msg(Me, mUpd.MSG_Error, "Modificar_Encabezado")
                _MsgError = mUpd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Insercion "

    ''' <summary>
    ''' Inserts one `Boleta_Local_Detalle_Lote` row per "DataMatrix" row and stops at the first
    ''' failed insert with False. Rows inserted before that point are not removed here. `pCalcular`
    ''' is not read.
    ''' </summary>
    Private Function Insertar_Detalle_Lotes(ByVal pCalcular As Boolean) As Boolean
        Try
            Dim mInsert As New TInsert(_Transaccion.Conexion)
            Dim mDr As DataRow
            Dim mMonedas As New TMonedaCambio(_Transaccion.Conexion)
            ' The initial Now value is overwritten by the first row, so it is only the value when
            ' "DataMatrix" has no rows.
            Dim mFecha_Vencimiento As Date = Now
            Dim mDetalle_Existente As Boolean

            For Each mDr In _Data.Tables("DataMatrix").Rows
                ' CDate throws on DBNull, which aborts the whole loop through the catch.
                ' `Lote_Vence` is filled from a different column, "Vence", passed raw.
                mFecha_Vencimiento = CDate(mDr("Fecha_Vencimiento"))
                ' This runs one query per row. If that query fails, it records `_MsgError` and
                ' yields False, yet the loop carries on and stores `Detalle_Existente` as False
                ' for that row.
                mDetalle_Existente = Existe_Articulo_Lote(CStr(mDr("Articulo_Id")), CStr(mDr("Lote")))
                ' Clearing before each row keeps columns from the previous row from carrying over,
                ' for instance `Lote_Cantidad_Diferencia` when "Devolucion" handling differs.
                mInsert.Clear()
                mInsert.Table = "Boleta_Local_Detalle_Lote"
                mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                ' The user id comes from `_Cols`, not from the row, and `Modificar_Encabezado`
                ' does not assign `_Cols.Usuario_Id`.
                mInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                mInsert.Into("Articulo_Id", New TValue(mDr("Articulo_Id")))
                mInsert.Into("Lote_Numero", New TValue(mDr("Lote")))
                mInsert.Into("Lote_Vence", New TValue(mDr("Vence")))
                mInsert.Into("Lote_Cantidad", New TValue(mDr("Cantidad")))
                ' The difference column is written only when "DataMatrix" has a "Devolucion"
                ' column. A value of "3" stores 3, while DBNull or "abc" stores 0. Without the
                ' column, the field is left out of the insert.
                If _Data.Tables("DataMatrix").Columns.Contains("Devolucion") Then
                    If Not IsDBNull(mDr("Devolucion")) Then
                        If IsNumeric(mDr("Devolucion")) Then
                            mInsert.Into("Lote_Cantidad_Diferencia", New TValue(mDr("Devolucion")))
                        Else
                            mInsert.Into("Lote_Cantidad_Diferencia", New TValue(0))
                        End If
                    Else
                        mInsert.Into("Lote_Cantidad_Diferencia", New TValue(0))
                    End If
                End If
                mInsert.Into("Lote_Fecha_Vencimiento", New TValue(mFecha_Vencimiento))
                mInsert.Into("Detalle_Existente", New TValue(mDetalle_Existente))
                mInsert.Into("Fecha_Actualizacion", New TValue(Now))

                If mInsert.Execute Then
                    mInsert.Clear()
                Else
                    Save_Msg(Me, mInsert.MSG_Error, "Insertar_Detalle")
                    _MsgError = mInsert.MSG_Error
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Queries `Articulo_Lote` for the company in `_Cols` plus the given item and lot number, and
    ''' returns True when at least one row comes back. A query error or exception also returns
    ''' False, so only `_MsgError` tells an error apart from "not found".
    ''' </summary>
    Private Function Existe_Articulo_Lote(ByVal pArticulo As String, ByVal pLoteNumero As String) As Boolean
        Try
            Dim mQuery As TQuery

            mQuery = New TQuery(_Transaccion.Conexion)

            mQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            mQuery.From(New TFrom("Articulo_Lote", "A", True))
            mQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            mQuery.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))

            If mQuery.Open Then
                Return mQuery.RowCount > 0
            Else
                Save_Msg(Me, mQuery.MSG_Error, "Existe_Articulo_Lote")
                _MsgError = mQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Existe_Articulo_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The "Descuentos" table is optional. When it is absent, the method returns True without
    ''' inserting anything. Rows whose `Detalle_Porcentaje` is 0 are skipped, so a row with 0% and
    ''' an amount of 5 is not saved.
    ''' </summary>
    Private Function Insertar_Descuentos() As Boolean
        Try
            If _Data.Tables.Contains("Descuentos") Then
                Dim mDr As DataRow
                Dim mInsert As New TInsert(_Transaccion.Conexion)

                For Each mDr In _Data.Tables("Descuentos").Rows
                    If mDr("Detalle_Porcentaje") <> 0 Then
                        ' The table name is set again on every iteration, after the `Clear` that
                        ' follows each successful insert.
                        mInsert.Table = "boleta_local_detalle_Desc"

                        mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                        ' The discount definition id is read from the row's "Id" column and stored
                        ' as `DefDesc_Id`.
                        mInsert.Into("Detalle_Id", New TValue(mDr("Detalle_Id")))
                        mInsert.Into("Articulo_Id", New TValue(mDr("Articulo_Id")))
                        mInsert.Into("DefDesc_Id", New TValue(mDr("Id")))
                        mInsert.Into("Detalle_Porcentaje", New TValue(mDr("Detalle_Porcentaje")))
                        mInsert.Into("Detalle_Monto", New TValue(mDr("Detalle_Monto")))

                        If mInsert.Execute Then
                            mInsert.Clear()
                        Else
                            Save_Msg(Me, mInsert.MSG_Error, "Insertar_Descuentos")
                            _MsgError = mInsert.MSG_Error
                            Return False
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same steps, source table, zero-percentage filter and target table as `Insertar_Descuentos`.
    ''' Its failures are also logged under the name "Insertar_Descuentos".
    ''' </summary>
    Private Function Insertar_Descuentos_Linea() As Boolean
        Try
            If _Data.Tables.Contains("Descuentos") Then
                Dim mDr As DataRow
                Dim mInsert As New TInsert(_Transaccion.Conexion)

                For Each mDr In _Data.Tables("Descuentos").Rows
                    If mDr("Detalle_Porcentaje") <> 0 Then
                        mInsert.Table = "boleta_local_detalle_Desc"

                        mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                        mInsert.Into("Detalle_Id", New TValue(mDr("Detalle_Id")))
                        mInsert.Into("Articulo_Id", New TValue(mDr("Articulo_Id")))
                        mInsert.Into("DefDesc_Id", New TValue(mDr("Id")))
                        mInsert.Into("Detalle_Porcentaje", New TValue(mDr("Detalle_Porcentaje")))
                        mInsert.Into("Detalle_Monto", New TValue(mDr("Detalle_Monto")))

                        If mInsert.Execute Then
                            mInsert.Clear()
                        Else
                            Save_Msg(Me, mInsert.MSG_Error, "Insertar_Descuentos")
                            _MsgError = mInsert.MSG_Error
                            Return False
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike `Insertar_Impuestos_Linea`, every "Impuestos" row is inserted, even at 0%. It also
    ''' writes `Detalle_Impuesto_Monto_Bonifica`, so the source table must contain that column or
    ''' the row access throws into the catch.
    ''' </summary>
    Private Function Insertar_Impuestos() As Boolean
        Try
            If _Data.Tables.Contains("Impuestos") Then
                Dim mDr As DataRow
                Dim mInsert As New TInsert(_Transaccion.Conexion)

                ' The table name is re-set on each pass because the insert is cleared after each
                ' successful row.
                For Each mDr In _Data.Tables("Impuestos").Rows
                    mInsert.Table = "Boleta_Local_Detalle_Imp"

                    mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                    mInsert.Into("Detalle_Id", New TValue(mDr("Detalle_Id")))
                    mInsert.Into("Articulo_Id", New TValue(mDr("Articulo_Id")))

                    mInsert.Into("Impuesto_id", New TValue(mDr("Impuesto_id")))
                    mInsert.Into("Detalle_CostoConDesc", New TValue(mDr("Detalle_CostoConDesc")))
                    mInsert.Into("Detalle_Impuesto_Porc", New TValue(mDr("Detalle_Impuesto_Porc")))
                    mInsert.Into("Detalle_Impuesto_Monto", New TValue(mDr("Detalle_Impuesto_Monto")))
                    mInsert.Into("Detalle_Impuesto_Monto_Bonifica", New TValue(mDr("Detalle_Impuesto_Monto_Bonifica")))

                    If mInsert.Execute Then
                        mInsert.Clear()
                    Else
                        Save_Msg(Me, mInsert.MSG_Error, "Insertar_Impuestos")
                        _MsgError = mInsert.MSG_Error
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Variant of `Insertar_Impuestos` that skips rows with a 0 tax percentage and does not write
    ''' `Detalle_Impuesto_Monto_Bonifica`. A missing "Impuestos" table returns True with no inserts.
    ''' </summary>
    Private Function Insertar_Impuestos_Linea() As Boolean
        Try
            If _Data.Tables.Contains("Impuestos") Then
                Dim mDr As DataRow
                Dim mInsert As New TInsert(_Transaccion.Conexion)

                For Each mDr In _Data.Tables("Impuestos").Rows
                    If mDr("Detalle_Impuesto_Porc") <> 0 Then
                        mInsert.Table = "Boleta_Local_Detalle_Imp"

                        mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        mInsert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        mInsert.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
                        mInsert.Into("Detalle_Id", New TValue(mDr("Detalle_Id")))
                        mInsert.Into("Articulo_Id", New TValue(mDr("Articulo_Id")))

                        mInsert.Into("Impuesto_id", New TValue(mDr("Impuesto_id")))
                        mInsert.Into("Detalle_CostoConDesc", New TValue(mDr("Detalle_CostoConDesc")))
                        mInsert.Into("Detalle_Impuesto_Porc", New TValue(mDr("Detalle_Impuesto_Porc")))
                        mInsert.Into("Detalle_Impuesto_Monto", New TValue(mDr("Detalle_Impuesto_Monto")))

                        ' The first failed insert ends the loop with False, logged under
                        ' "Insertar_Impuestos". Rows already inserted stay as they are.
                        If mInsert.Execute Then
                            mInsert.Clear()
                        Else
                            Save_Msg(Me, mInsert.MSG_Error, "Insertar_Impuestos")
                            _MsgError = mInsert.MSG_Error
                            Return False
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
