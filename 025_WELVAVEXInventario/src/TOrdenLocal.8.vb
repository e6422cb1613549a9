' Builds the in-memory tables for a local purchase order (header, detail lines, per-line discounts
' and per-line taxes), then fills the discount and tax tables for one article at a time from
' database lookups. CrearEstructurasOrden has to run first, because both fill methods create rows
' with NewRow and write to them by column name. Llenar_Detalle_Descuento runs a union of two
' queries over the provider's discount definitions, and Llenar_Detalle_Impuestos reads the
' purchase taxes set up for the current branch. All the queries use the shared
' _Transaccion.Conexion and filter on _Cols.Emp_Id and _Cols.Suc_Id. On failure each fill method
' logs through Metodos.Save_Msg, stores the text in _MsgError and returns False.
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region "Generacion de Codigo por Orden Local"

    ''' <summary>
    ''' Only adds columns to the four tables it receives, so they should start without these
    ''' columns; DataColumnCollection.Add throws DuplicateNameException if a name is already
    ''' present, which means calling this twice on the same tables fails. Header and detail keys are
    ''' Int32 and their amounts Double, while the discount and tax tables use Int16 keys and Decimal
    ''' amounts.
    ''' </summary>
    Private Sub CrearEstructurasOrden(ByRef pEncabezado As DataTable, ByRef pDetalle As DataTable, ByRef pDescuento As DataTable, ByRef pImpuestos As DataTable)

        ' Header columns hold the order totals (gross, discount, prompt payment, tax, expense,
        ' bonus, net) and the user and date for each of creation, application and cancellation.
        With pEncabezado
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Prov_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Agencia_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Descuento_Global", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Observacion", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Orden_Costo_Bruto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Descuento", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_ProntoPago", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Impuesto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Gasto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Bonificacion_Monto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Costo_Neto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Estado", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Orden_Consignacion", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Orden_Fecha_Crea", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Orden_Usuario_Crea", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Fecha_Aplica", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Orden_Usuario_Aplica", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Fecha_Anula", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Orden_Usuario_Anula", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Tipo_Transito", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Prov_distribuye", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Orden_Fecha_Entrada_Estimada", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Orden_Descuento_Financiero", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Orden_Dias_Descuento_Financiero", Type.GetType("System.Int16")))
        End With

        ' Each detail line carries its quantities (ordered, cancelled, received, suggested, bonus)
        ' plus percentages and amounts for discount, prompt payment and tax.
        ' Llenar_Detalle_Impuestos later reads Articulo_Id and Detalle_Costo_Bruto from a row of
        ' this shape.
        With pDetalle
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Codigo_Parte", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Articulo_Codigo_Principal", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Transito", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Factor_Empaque", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Empaques", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Cancelado", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Recibido", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Sugerido", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Bonifica", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Factor_Unitario", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Costo_Bruto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Porc_Descuento", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Descuento", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Porc_ProntoPago", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_ProntoPago", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Neto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Porc_Impuesto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Impuesto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Gasto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Bonificacion_Monto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_SubTotal_Bruto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_SubTotal_Neto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Total", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Pedido_Esp", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Existencia", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Temporada_Cantidad", Type.GetType("System.Double")))
        End With

        ' Llenar_Detalle_Descuento fills this table, so the values it writes must fit these types.
        ' An Emp_Id above 32767 would be rejected by the Int16 column when it is assigned.
        With pDescuento
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Nombre", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Porcentaje", Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Monto", Type.GetType("System.Decimal")))
        End With

        ' Columns are written by name, so the column order here, which differs from the discount
        ' table, does not matter. Detalle_Id holds the per-article sequence number that
        ' Llenar_Detalle_Impuestos assigns, not the order line id.
        With pImpuestos
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Detalle_CostoConDesc", Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Impuesto_Porc", Type.GetType("System.Decimal")))
            .Columns.Add(New DataColumn("Detalle_Impuesto_Monto", Type.GetType("System.Decimal")))
        End With

    End Sub

    ''' <summary>
    ''' Appends one row to pDescuentos for each discount definition of the article that has a
    ''' positive percentage. It returns True even when nothing matches, so False always means a
    ''' query or runtime failure and never means no discount.
    ''' </summary>
    Private Function Llenar_Detalle_Descuento(ByRef pDescuentos As DataTable, pProv_Id As Integer, pAgenciaProv_Id As Integer, pArticulo_Id As String, pMonto_Unidad As Double, pPedidoWeb As TArchivo) As Boolean
        Try


            Dim Sql As New TUnion(_Transaccion.Conexion)
            Dim Fila_Descuento As DataRow = Nothing

            Dim Query0 As New TQuery(_Transaccion.Conexion)
            ' A null percentage from the joined row becomes 0, which the filter further down then
            ' treats as no discount.
            Dim IsNull As New TIsNull(New TField("B", "Detalle_Porcentaje"), New TValue(0), "Detalle_Porcentaje")
            ' The division is done in VB before the query is built, so the SQL only sees a
            ' constant multiplier. For example, pMonto_Unidad 250 and a 4 percent discount give
            ' 2.5 * 4 = 10 per unit.
            Dim Exp0 As New TExpOperation(New TValue(pMonto_Unidad / 100), OperacionExp.Mult, New TField("B", "Detalle_Porcentaje"), "Detalle_Monto")

            ' For definitions that depend on dates, the discount row must match provider, agency
            ' and article, and today must fall between its initial and final dates, both ends
            ' inclusive.
            Dim join0 As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "B", True)
            join0.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join0.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))
            join0.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            join0.Where(New TField("B", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgenciaProv_Id))
            join0.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            join0.Where(New TField("B", "Detalle_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            join0.Where(New TField("B", "Detalle_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))

            ' The key columns are zero placeholders cast to varchar, and both union branches must
            ' select the same column shapes. The real Emp_Id and Suc_Id are set when rows are
            ' copied into pDescuentos.
            Query0.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Varchar, "Emp_Id"))
            Query0.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Varchar, "Suc_Id"))
            Query0.Selected(New TValue(0, "Orden_Id"))
            Query0.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Varchar, "Detalle_Id"))
            Query0.Selected(New TValue(pArticulo_Id, "Articulo_Id"))
            Query0.Selected(New TField("A", "DefDesc_Id", "Id"))
            Query0.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Query0.Selected(IsNull)
            ' If the computed amount is null, for example because the percentage is null, the
            ' amount falls back to 0 cast to float.
            Query0.Selected(New TIsNull(Exp0, New TCast(New TValue(0), TypeField.Float), "Detalle_Monto"))
            Query0.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Query0.From(join0)
            ' This branch only takes definitions with DefDesc_Aplica_Fecha = 1, the ones bound to
            ' the agency and the date window.
            Query0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query0.Where(New TField("A", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(1))

            '-------------------- Nueva logica-----------------
            Dim IsNull1 As New TIsNull(New TField("B", "Detalle_Porcentaje"), New TValue(0), "Detalle_Porcentaje")
            ' Same amount formula as the first branch, so both branches report amounts per unit.
            Dim Exp1 As New TExpOperation(New TValue(pMonto_Unidad / 100), OperacionExp.Mult, New TField("B", "Detalle_Porcentaje"), "Detalle_Monto")

            ' Unlike join0, this join has no agency filter and no date range, so a matching
            ' article discount applies whatever the agency or the date.
            Dim join1 As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "B", True)
            join1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join1.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))
            join1.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            join1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' The second branch repeats the first branch's column list, in the same order and with
            ' the same casts, so the union lines up column by column.
            Dim Query1 As New TQuery(_Transaccion.Conexion)
            Query1.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Varchar, "Emp_Id"))
            Query1.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Varchar, "Suc_Id"))
            Query1.Selected(New TValue(0, "Orden_Id"))
            Query1.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Varchar, "Detalle_Id"))
            Query1.Selected(New TValue(pArticulo_Id, "Articulo_Id"))
            Query1.Selected(New TField("A", "DefDesc_Id", "Id"))
            Query1.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Query1.Selected(IsNull1)
            Query1.Selected(New TIsNull(Exp1, New TCast(New TValue(0), TypeField.Float), "Detalle_Monto"))
            Query1.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Query1.From(join1)
            Query1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Takes only definitions flagged 0, so a definition is picked up by one branch or the
            ' other depending on its DefDesc_Aplica_Fecha value.
            Query1.Where(New TField("A", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(0))


            '-------------------- Nueva logica fin -----------------

            Sql.AddSql(Query0)
            ' Both queries run as one statement, and their rows come back together in Sql.Data.
            Sql.AddSql(Query1)
            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then
                    For Each Registro As DataRow In Sql.Data.Rows

                        ' Late-bound comparison on the selected percentage. Rows whose percentage
                        ' is zero, or was null before being zeroed, are skipped.
                        If Registro("Detalle_Porcentaje") > 0 Then
                            Fila_Descuento = pDescuentos.NewRow()

                            ' Emp_Id is taken from the web order file, while Suc_Id and the query
                            ' filter use _Cols. Orden_Id and Detalle_Id are left as 0 here.
                            Fila_Descuento("Emp_Id") = pPedidoWeb.Col.Emp_Id
                            Fila_Descuento("Suc_Id") = _Cols.Suc_Id
                            Fila_Descuento("Orden_Id") = 0
                            Fila_Descuento("Detalle_Id") = 0
                            Fila_Descuento("Articulo_Id") = Registro("Articulo_Id")
                            Fila_Descuento("Id") = Registro("Id")
                            Fila_Descuento("Nombre") = Registro("Nombre")
                            Fila_Descuento("Detalle_Porcentaje") = Registro("Detalle_Porcentaje")
                            Fila_Descuento("Detalle_Monto") = Registro("Detalle_Monto")

                            pDescuentos.Rows.Add(Fila_Descuento)
                        End If

                    Next

                End If
                ' Reached whether or not any rows were added.
                Return True
            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' If an exception is thrown partway through the loop, the rows already added stay in
            ' pDescuentos even though the method returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pDr must supply Articulo_Id and Detalle_Costo_Bruto. The method appends one tax row for each
    ''' nonzero tax of the article that is enabled for purchases in the current branch.
    ''' </summary>
    Private Function Llenar_Detalle_Impuestos(ByRef pImpuestos As DataTable, pDr As DataRow, pPedidoWeb As TArchivo) As Boolean
        Try

            Dim Fila_Impuesto_Articulo As DataRow = Nothing
            Dim Query As New TQuery(_Transaccion.Conexion)
            ' The tax amount is the gross cost divided by 100, computed in VB, times the branch
            ' tax percentage. For example, a cost of 200 and 15 percent give 2 * 15 = 30. It is
            ' based on the gross cost, not the discounted cost.
            Dim Detalle_Impuesto As New TExpOperation(New TValue(pDr("Detalle_Costo_Bruto") / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Monto")

            Query.Selected(New TValue(pDr("Articulo_Id"), "Articulo_Id"))
            Query.Selected(New TIsNull(New TField("B", "Impuesto_Id", "Id"), New TValue(0), "Id"))
            ' Detalle_CostoConDesc is selected as a constant 0, so every row written here carries
            ' 0 in that column.
            Query.Selected(New TCast(New TValue(0, "Detalle_CostoConDesc"), TypeField.Float, "Detalle_CostoConDesc"))
            Query.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje", "Detalle_Impuesto_Porc"), New TValue(0), "Detalle_Impuesto_Porc"))
            Query.Selected(New TCast(Detalle_Impuesto, TypeField.Float, "Detalle_Impuesto_Monto"))

            ' The two tables are joined through the WHERE conditions below on Emp_Id and
            ' Impuesto_Id, not through a JOIN clause.
            Query.From(New TFrom("Impuesto_Articulo", "A", True))
            Query.From(New TFrom("Impuesto_Sucursal", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Article entries with tax id 0 are excluded, so they never produce a row.
            Query.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pDr("Articulo_Id")))
            Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
            ' Only taxes flagged for purchases in the current branch qualify; taxes that apply
            ' only to sales are left out.
            Query.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' Numbering starts at 1 on every call, so each article's taxes are numbered 1,
                    ' 2, 3 and so on, and Detalle_Id repeats across articles.
                    Dim i As Integer = 1
                    For Each Registro As DataRow In Query.Data.Rows
                        Fila_Impuesto_Articulo = pImpuestos.NewRow()
                        With pPedidoWeb.Col
                            Fila_Impuesto_Articulo("Emp_Id") = .Emp_Id
                            Fila_Impuesto_Articulo("Suc_Id") = _Cols.Suc_Id
                            Fila_Impuesto_Articulo("Orden_Id") = 0
                            Fila_Impuesto_Articulo("Articulo_Id") = Registro("Articulo_Id")
                            Fila_Impuesto_Articulo("Detalle_Id") = i
                            Fila_Impuesto_Articulo("Id") = Registro("Id")
                            Fila_Impuesto_Articulo("Detalle_CostoConDesc") = Registro("Detalle_CostoConDesc")
                            Fila_Impuesto_Articulo("Detalle_Impuesto_Porc") = Registro("Detalle_Impuesto_Porc")
                            Fila_Impuesto_Articulo("Detalle_Impuesto_Monto") = Registro("Detalle_Impuesto_Monto")
                            pImpuestos.Rows.Add(Fila_Impuesto_Articulo)
                        End With
                        i += 1
                    Next
                End If
                ' Also returns True when the article has no qualifying taxes and pImpuestos is
                ' left unchanged.
                Return True
            Else
                ' Unlike the discount method, a query failure here is also logged, tagged with the
                ' method name.
                Metodos.Save_Msg(Me, Query.MSG_Error, "Llenar_Detalle_Impuestos")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
