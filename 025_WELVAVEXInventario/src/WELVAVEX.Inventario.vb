' Saves a local purchase order into the database as one header row, its line details, and per-item
' discount and tax rows, and can also mark a linked directed purchase as "RE". Each method reads
' one table of the shared Me._Data set ("Encabezado", "Detalle", "Descuentos", "Impuestos") and
' writes through Me._Transaccion.Conexion. Insertar_Encabezado has to run before the child
' inserts, because it fills _Cols.Emp_Id, Suc_Id and Orden_Id, which they use as keys, and it
' calls Cargar_Moneda before the first use of _Moneda_Tipo_Cambio. Every method returns False on
' failure, logs through Save_Msg and leaves the text in _MsgError, and none of them commits or
' rolls back.
#Region "TOrdenLocal"

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region " Campos & Propiedades "

#End Region

#Region " Metodos Insert "

    ''' <summary>
    ''' Only row 0 of "Encabezado" is read. An empty table, a missing column, or a DBNull key passed
    ''' to CInt throws, and the catch turns that into a False result.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim _manMoneda As New WELVAVEX.Catalogos.TMonedaCambio(Me._Transaccion.Conexion)
            Dim _Sql As New TInsert(Me._Transaccion.Conexion)
            Dim _row As DataRow = Me._Data.Tables("Encabezado").Rows(0)

            ' The keys are cached in _Cols so that the detail, discount and tax rows are written
            ' under the same company and branch as the header.
            Me._Cols.Emp_Id = CInt(_row.Item("Emp_Id"))
            Me._Cols.Suc_Id = CInt(_row.Item("Suc_Id"))
            Me._Cols.Bodega_Id = CInt(_row.Item("Bodega_Id"))

            ' The order number comes from GetNext_Identity, not from the data row, so any Orden_Id
            ' already in the DataSet is ignored; the child inserts reuse this value.
            Me._Cols.Orden_Id = Me.GetNext_Identity()

            ' Cargar_Moneda is called here, before the dollar conversion further down and before
            ' Insertar_Detalle reads the same _Moneda_Tipo_Cambio object.
            Cargar_Moneda()

            _Sql.Table = "Orden_Local_Encabezado"

            _Sql.Into("Emp_Id", New TValue(_row.Item("Emp_Id")))
            _Sql.Into("Suc_Id", New TValue(_row.Item("Suc_Id")))
            _Sql.Into("Orden_Id", New TValue(Me._Cols.Orden_Id))
            _Sql.Into("Bodega_Id", New TValue(_row.Item("Bodega_Id")))
            _Sql.Into("Prov_Id", New TValue(_row.Item("Prov_Id")))
            _Sql.Into("Agencia_Id", New TValue(_row.Item("Agencia_Id")))
            _Sql.Into("Orden_Descuento_Global", New TValue(_row.Item("Orden_Descuento_Global")))
            _Sql.Into("Orden_Observacion", New TValue(_row.Item("Orden_Observacion")))
            _Sql.Into("Orden_Costo_Bruto", New TValue(_row.Item("Orden_Costo_Bruto")))
            _Sql.Into("Orden_Descuento", New TValue(_row.Item("Orden_Descuento")))
            _Sql.Into("Orden_Impuesto", New TValue(_row.Item("Orden_Impuesto")))
            _Sql.Into("Orden_Gasto", New TValue(_row.Item("Orden_Gasto")))
            _Sql.Into("Orden_Bonificacion_Monto", New TValue(_row.Item("Orden_Bonificacion_Monto")))
            _Sql.Into("Orden_Costo_Neto", New TValue(_row.Item("Orden_Costo_Neto")))
            _Sql.Into("Orden_Estado", New TValue(_row.Item("Orden_Estado")))
            _Sql.Into("Orden_Consignacion", New TValue(_row.Item("Orden_Consignacion")))
            _Sql.Into("Orden_Fecha_Crea", New TValue(_row.Item("Orden_Fecha_Crea")))
            _Sql.Into("Orden_Usuario_Crea", New TValue(_row.Item("Orden_Usuario_Crea")))
            _Sql.Into("Orden_Fecha_Aplica", New TValue(_row.Item("Orden_Fecha_Aplica")))
            _Sql.Into("Orden_Usuario_Aplica", New TValue(_row.Item("Orden_Usuario_Aplica")))
            _Sql.Into("Orden_Fecha_Anula", New TValue(_row.Item("Orden_Fecha_Anula")))
            _Sql.Into("Orden_Usuario_Anula", New TValue(_row.Item("Orden_Usuario_Anula")))
            _Sql.Into("Orden_Tipo_Transito", New TValue(_row.Item("Orden_Tipo_Transito")))

            ' The dollar net cost is computed at insert time by Aplica_Cambio. It receives the
            ' company, the local and dollar currency codes from _ParamEmpresa, a literal 1, the
            ' rate held in Col.Monto, and the local net cost. A DBNull net cost makes CDbl throw,
            ' which ends in False.
            _Sql.Into("Orden_Costo_Neto_Dolar", New TValue(Me._Moneda_Tipo_Cambio.Aplica_Cambio(Me._Cols.Emp_Id, Me._ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, Me._Moneda_Tipo_Cambio.Col.Monto, CDbl(_row.Item("Orden_Costo_Neto")))))

            _Sql.Into("Prov_distribuye", New TValue(_row.Item("Prov_distribuye")))
            _Sql.Into("Orden_Fecha_Entrada_Estimada", New TValue(_row.Item("Orden_Fecha_Entrada_Estimada")))
            _Sql.Into("Orden_Descuento_Financiero", New TValue(_row.Item("Orden_Descuento_Financiero")))
            _Sql.Into("Orden_Dias_Descuento_Financiero", New TValue(_row.Item("Orden_Dias_Descuento_Financiero")))
            ' Orden_Estado_Interfaz is optional. It is written only when the column exists and its
            ' text is not empty, and Convert.ToString turns DBNull into an empty string. Otherwise
            ' the column is left out of the INSERT.
            If _row.Table.Columns.Contains("Orden_Estado_Interfaz") _
                        AndAlso Not String.IsNullOrEmpty(Convert.ToString(_row("Orden_Estado_Interfaz"))) Then
                _Sql.Into("Orden_Estado_Interfaz", New TValue(_row.Item("Orden_Estado_Interfaz")))
            End If
            If _Sql.Execute Then
                Return (True)
            Else
                ' The failing method's name is passed as the source, so the logged message shows
                ' which step failed.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insertar_Encabezado")
                Me._MsgError = _Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' A DataSet without a "Descuentos" table counts as success and nothing is written.
    ''' </summary>
    Private Function Insertar_Descuentos() As Boolean
        Try
            Dim _Sql As New TInsert(Me._Transaccion.Conexion)
            Dim _Row As DataRow = Nothing
            Dim _Cont As Integer = 1

            If Me._Data.Tables.Contains("Descuentos") Then

                ' _Cont advances for every row, including skipped ones, so Detalle_Id records the
                ' row's position in the table. For percentages 5, 0, 3 the rows saved get
                ' Detalle_Id 1 and 3.
                For Each _Row In Me._Data.Tables("Descuentos").Rows
                    ' Rows whose discount percentage is zero are not written.
                    If _Row.Item("Detalle_Porcentaje") <> 0 Then
                        _Sql.Table = "orden_local_detalle_Desc"

                        _Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                        _Sql.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                        _Sql.Into("Orden_Id", New TValue(Me._Cols.Orden_Id))
                        _Sql.Into("Detalle_Id", New TValue(_Cont))
                        _Sql.Into("Articulo_Id", New TValue(_Row.Item("Articulo_Id")))
                        ' The discount definition key is read from the row's generic "Id" column.
                        _Sql.Into("DefDesc_Id", New TValue(_Row.Item("Id")))
                        _Sql.Into("Detalle_Porcentaje", New TValue(_Row.Item("Detalle_Porcentaje")))
                        _Sql.Into("Detalle_Monto", New TValue(_Row.Item("Detalle_Monto")))

                        ' The same TInsert is reused for every row, and Clear is called after each
                        ' successful insert before the next row's values are added.
                        If _Sql.Execute Then
                            _Sql.Clear()
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insertar_Descuentos")
                            Me._MsgError = _Sql.MSG_Error
                            ' The first failed insert stops the loop. Rows already inserted on
                            ' this connection stay, and whether they persist depends on how the
                            ' caller ends the transaction.
                            Return (False)
                        End If
                    End If
                    _Cont = _Cont + 1
                Next

            End If
            Return (True)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Works like Insertar_Descuentos, except that no row is filtered out, so Detalle_Id runs 1..n
    ''' in table order. A missing "Impuestos" table is also success.
    ''' </summary>
    Private Function Insertar_Impuestos() As Boolean
        Try
            Dim _Sql As New TInsert(Me._Transaccion.Conexion)
            Dim _Row As DataRow = Nothing
            Dim _Cont As Integer = 1

            If Me._Data.Tables.Contains("Impuestos") Then

                For Each _Row In Me._Data.Tables("Impuestos").Rows
                    _Sql.Table = "orden_local_detalle_Imp"

                    _Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                    _Sql.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                    _Sql.Into("Orden_Id", New TValue(Me._Cols.Orden_Id))
                    _Sql.Into("Detalle_Id", New TValue(_Cont))
                    _Sql.Into("Articulo_Id", New TValue(_Row.Item("Articulo_Id")))
                    ' The tax key is read from the row's "Id" column.
                    _Sql.Into("Impuesto_Id", New TValue(_Row.Item("Id")))
                    _Sql.Into("Detalle_CostoConDesc", New TValue(_Row.Item("Detalle_CostoConDesc")))
                    _Sql.Into("Detalle_Impuesto_Porc", New TValue(_Row.Item("Detalle_Impuesto_Porc")))
                    _Sql.Into("Detalle_Impuesto_Monto", New TValue(_Row.Item("Detalle_Impuesto_Monto")))

                    _Sql.Into("Detalle_Impuesto_Monto_Bonifica", New TValue(_Row.Item("Detalle_Impuesto_Monto_Bonifica")))

                    If _Sql.Execute Then
                        _Sql.Clear()
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insertar_Impuestos")
                        Me._MsgError = _Sql.MSG_Error
                        Return (False)
                    End If
                    _Cont = _Cont + 1
                Next

            End If
            Return (True)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the optional tables, "Detalle" must exist. If it is missing, Tables returns Nothing,
    ''' the loop throws, and the method returns False.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim _Sql As New TInsert(Me._Transaccion.Conexion)
            Dim _Row As DataRow
            Dim _Cont As Integer = 1
            Dim x As Integer = 0

            For Each _Row In Me._Data.Tables("Detalle").Rows
                ' A line is saved only if it has a positive quantity or a positive bonus quantity.
                ' _Cont advances only for saved lines, so Detalle_Id has no gaps. For quantities
                ' 4, 0 (bonus 0), 2 the saved lines get 1 and 2.
                If (_Row.Item("Detalle_Cantidad") > 0) Or (_Row.Item("Detalle_Bonifica") > 0) Then
                    x = 0
                    _Sql.Table = "Orden_Local_Detalle"
                    _Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                    _Sql.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                    _Sql.Into("Orden_Id", New TValue(Me._Cols.Orden_Id))
                    _Sql.Into("Detalle_Id", New TValue(_Cont))
                    _Sql.Into("Articulo_Id", New TValue(_Row.Item("Articulo_Id")))
                    _Sql.Into("Detalle_Transito", New TValue(_Row.Item("Detalle_Transito")))
                    _Sql.Into("Detalle_Fecha", New TValue(_Row.Item("Detalle_Fecha")))
                    ' x is reset to 0 on every pass and never changed, so Detalle_Bulto is always
                    ' written as 0.
                    _Sql.Into("Detalle_Bulto", New TValue(x))
                    _Sql.Into("Detalle_Factor_Empaque", New TValue(_Row.Item("Detalle_Factor_Empaque")))
                    _Sql.Into("Detalle_Cantidad", New TValue(_Row.Item("Detalle_Cantidad")))
                    _Sql.Into("Detalle_Cancelado", New TValue(_Row.Item("Detalle_Cancelado")))
                    _Sql.Into("Detalle_Recibido", New TValue(_Row.Item("Detalle_Recibido")))
                    _Sql.Into("Detalle_Sugerido", New TValue(_Row.Item("Detalle_Sugerido")))
                    ' Detalle_Demanda is optional. If the row has no such column, Item throws, the
                    ' empty catch swallows it, and the line is inserted without that field.
                    Try
                        _Sql.Into("Detalle_Demanda", New TValue(_Row.Item("Detalle_Demanda")))
                    Catch ex As Exception
                    End Try
                    _Sql.Into("Detalle_Pedido_Esp", New TValue(_Row.Item("Detalle_Pedido_Esp")))
                    _Sql.Into("Detalle_Bonifica", New TValue(_Row.Item("Detalle_Bonifica")))
                    _Sql.Into("Detalle_Factor_Unitario", New TValue(_Row.Item("Detalle_Factor_Unitario")))
                    _Sql.Into("Detalle_Costo_Bruto", New TValue(_Row.Item("Detalle_Costo_Bruto")))
                    _Sql.Into("Detalle_Porc_Descuento", New TValue(_Row.Item("Detalle_Porc_Descuento")))
                    _Sql.Into("Detalle_Descuento", New TValue(_Row.Item("Detalle_Descuento")))
                    _Sql.Into("Detalle_Costo_Neto", New TValue(_Row.Item("Detalle_Costo_Neto")))
                    _Sql.Into("Detalle_Porc_Impuesto", New TValue(_Row.Item("Detalle_Porc_Impuesto")))
                    _Sql.Into("Detalle_Impuesto", New TValue(_Row.Item("Detalle_Impuesto")))
                    _Sql.Into("Detalle_Gasto", New TValue(_Row.Item("Detalle_Gasto")))
                    _Sql.Into("Detalle_Bonificacion_Monto", New TValue(_Row.Item("Detalle_Bonificacion_Monto")))
                    _Sql.Into("Detalle_SubTotal_Bruto", New TValue(_Row.Item("Detalle_SubTotal_Bruto")))
                    _Sql.Into("Detalle_SubTotal_Neto", New TValue(_Row.Item("Detalle_SubTotal_Neto")))
                    _Sql.Into("Detalle_Total", New TValue(_Row.Item("Detalle_Total")))
                    _Sql.Into("Detalle_Estado", New TValue(_Row.Item("Detalle_Estado")))
                    _Sql.Into("Detalle_Existencia", New TValue(_Row.Item("Detalle_Existencia")))
                    _Sql.Into("Temporada_Cantidad", New TValue(_Row.Item("Temporada_Cantidad")))
                    ' Each line's net cost is converted to dollars with the same Aplica_Cambio
                    ' arguments the header uses. The rate itself is stored next to it so the
                    ' conversion can be traced later.
                    _Sql.Into("Detalle_Costo_Neto_Dolar", New TValue(Me._Moneda_Tipo_Cambio.Aplica_Cambio(Me._Cols.Emp_Id, Me._ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, Me._Moneda_Tipo_Cambio.Col.Monto, CDbl(_Row.Item("Detalle_Costo_Neto")))))
                    _Sql.Into("Detalle_Tipo_Cambio", New TValue(Me._Moneda_Tipo_Cambio.Col.Monto))
                    _Sql.Into("Detalle_Bonifica_CalcIV", New TValue(_Row.Item("Detalle_Bonifica_CalcIV")))
                    _Sql.Into("Detalle_Cantidad_Transito", New TValue(_Row.Item("Detalle_Cantidad_Transito")))

                    _Sql.Into("Detalle_Costo_Bruto_Original", New TValue(_Row.Item("Detalle_Costo_Bruto_Original")))
                    _Sql.Into("Detalle_Impuesto_Bonifica", New TValue(_Row.Item("Detalle_Impuesto_Bonifica")))
                    If _Sql.Execute Then
                        _Sql.Clear()
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insertar_Detalle")
                        Me._MsgError = _Sql.MSG_Error
                        Return (False)
                    End If
                    _Cont = _Cont + 1
                End If
            Next
            Return (True)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Sets the directed purchase named by the header's Orden_Numero_Compra_Dirigida to state "RE".
    ''' It reloads the keys into _Cols itself, so it does not depend on Insertar_Encabezado having
    ''' run first.
    ''' </summary>
    Private Function Modificar_Compra_Dirigida() As Boolean
        Try
            Dim _Sql As New TUpdate(Me._Transaccion.Conexion)
            Dim _row As DataRow = Me._Data.Tables("Encabezado").Rows(0)

            Me._Cols.Emp_Id = CInt(_row.Item("Emp_Id"))
            Me._Cols.Suc_Id = CInt(_row.Item("Suc_Id"))
            Me._Cols.Bodega_Id = CInt(_row.Item("Bodega_Id"))
            ' A header with DBNull in Orden_Numero_Compra_Dirigida makes CInt throw, and the
            ' method returns False without issuing the update.
            Me._Cols.Numero_Compra_Dirigida = CInt(_row.Item("Orden_Numero_Compra_Dirigida"))

            _Sql.Table = "Inv_Compra_Dirigida_Encabezado"
            _Sql.SetValue("CDirigida_Estado", New TValue("RE"))

            ' All three filters are required to narrow the update to one directed purchase of this
            ' company and branch.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            _Sql.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero_Compra_Dirigida))

            If _Sql.Execute Then
                Return (True)
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Modificar_Encabezado")
                Me._MsgError = _Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

#End Region

End Class
#End Region
