' Loads the rows of a caller-named staging table into Sugerido_Detalle as lines of the current
' suggestion, then fills in those lines through a fixed chain of set-based updates on the same
' transaction connection. The steps cover purchase settings, branch cost and price, billing
' warehouse, parent and child codes, CEDI stock, Casa_Id and, when the supplier type allows it,
' the tax-inclusive price. The staging table is both read and written: its Bodega_Id and code
' columns are filled in before later joins rely on them. The order of the steps matters, because
' several updates read columns that an earlier step writes. Any failed statement throws, and the
' single Catch turns that into False with the message in _MsgError.
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros

Partial Public Class TSugerido
    Inherits TManagerTable

    ''' <summary>
    ''' _SugeridoId and _Cols.Emp_ID must be set before the call, since every insert and filter keys
    ''' on them. pTablaDetalle must expose Linea, Emp_Id, Suc_Id, Bodega_Id, CEDI_Id, Articulo_Id,
    ''' Cantidad, Articulo_Codigo_Hijo and Articulo_Codigo_Padre, because all of them are read or
    ''' updated below.
    ''' </summary>
    Public Function InsertDetalleExcelMasivo(pDataTable As DataTable, pTablaDetalle As String) As Boolean

        Dim Axb As New TAXBXS(_Transaccion.Conexion)
        Try
            '''''''''''''''''''''''''''''''insertar
            Dim qSelect As New TQuery(_Transaccion.Conexion)
            ' This select has no Where and becomes the derived table "A" of the insert, so every
            ' staging row turns into one detail line in a single INSERT … SELECT, with no loop
            ' over rows.
            qSelect.Selected(New TField("Linea"))
            qSelect.Selected(New TField("Emp_Id"))
            qSelect.Selected(New TField("Suc_Id"))
            qSelect.Selected(New TField("Bodega_Id"))
            qSelect.Selected(New TField("CEDI_Id"))
            qSelect.Selected(New TField("Articulo_Id"))
            qSelect.Selected(New TField("Cantidad"))
            qSelect.From(New TFrom(pTablaDetalle, True))

            Dim qInsert As New TInsert(_Transaccion.Conexion)
            qInsert.Table = "Sugerido_Detalle"
            ' Emp_ID and Sugerido_ID come from the object, while branch, article and line come
            ' from each staging row.
            qInsert.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            qInsert.Into("Sugerido_ID", New TValue(_SugeridoId))
            qInsert.Into("Linea_ID", New TField("A", "Linea"))
            qInsert.Into("Suc_ID", New TField("A", "Suc_Id"))
            qInsert.Into("Articulo_ID", New TField("A", "Articulo_Id"))
            ' Most numeric columns start at 0 and ABC starts at "A", so each row is complete right
            ' away. Rows that no later join matches keep these defaults.
            qInsert.Into("Proveedor_ID", New TValue(0))
            qInsert.Into("Existencia", New TValue(0))
            qInsert.Into("Transito", New TValue(0))
            qInsert.Into("Comprometido", New TValue(0))
            qInsert.Into("Minimo_Existencia", New TValue(0))
            qInsert.Into("Maximo_Existencia", New TValue(0))
            qInsert.Into("Rotacion_EnDias", New TValue(0))
            qInsert.Into("PromedioVentaDiaria", New TValue(0))
            qInsert.Into("Cantidad", New TField("A", "Cantidad"))
            ' The imported Cantidad also becomes Sugerido, so the uploaded quantity is taken as
            ' the suggested quantity.
            qInsert.Into("Sugerido", New TField("A", "Cantidad"))
            qInsert.Into("Factor_Empaque", New TValue(0))
            qInsert.Into("Bonificado", New TValue(0))
            qInsert.Into("Costo", New TValue(0))
            qInsert.Into("ProntoPago", New TValue(0))
            qInsert.Into("Descuento", New TValue(0))
            qInsert.Into("Bonificacion_Monto", New TValue(0))
            qInsert.Into("ABC", New TValue("A"))
            qInsert.Into("Cantidad_Minima", New TValue(0))
            qInsert.Into("Detalle_Pedido_Esp", New TValue(0))
            qInsert.Into("Detalle_Demanda", New TValue(0))
            qInsert.From(New TFrom(qSelect, "A"))
            If qInsert.Execute = False Then
                Throw New Exception(qInsert.MSG_Error)
            End If

            'actualizar promedio venta dia y vender diario ultimo mes
            Dim qUpdateCxc As New TUpdate(_Transaccion.Conexion)
            qUpdateCxc.Table = "Sugerido_Detalle"
            ' Stock and rotation settings come from Articulo_X_Compra, but only from active
            ' records of warehouse 1 for the same company, branch and article. Lines without such
            ' a record keep their zeros.
            qUpdateCxc.SetValue("Existencia", New TField("C.AxC_Existencia_Total"))
            qUpdateCxc.SetValue("Transito", New TField("C.AxC_Transito"))
            qUpdateCxc.SetValue("Minimo_Existencia", New TField("C.AxC_Rotacion_Minimo"))
            qUpdateCxc.SetValue("Maximo_Existencia", New TField("C.AxC_Rotacion_Maximo"))
            qUpdateCxc.SetValue("Rotacion_EnDias", New TField("C.AxC_Rotacion_Dias"))
            qUpdateCxc.SetValue("ABC", New TField("C.AxC_ABC"))
            qUpdateCxc.SetValue("Cantidad_Minima", New TField("C.AxC_Cantidad_Minima"))
            qUpdateCxc.SetValue("PromedioVentaDiaria", New TField("C.AxC_Promedio_Diario"))
            qUpdateCxc.From(New TFrom("Articulo_X_Compra", "C", True))
            qUpdateCxc.From(New TFrom("Sugerido_Detalle", "D", True))
            qUpdateCxc.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            qUpdateCxc.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            qUpdateCxc.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(1))
            qUpdateCxc.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            qUpdateCxc.Where(New TField("C", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(1))
            qUpdateCxc.Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
            If qUpdateCxc.Execute() = False Then
                Throw New Exception(qUpdateCxc.MSG_Error)
            End If

            ' Clear resets the builder so that no SET, FROM or WHERE pieces carry over from the
            ' previous statement. The builder is reused the same way further down.
            qUpdateCxc.Clear()
            qUpdateCxc.Table = "Sugerido_Detalle"
            qUpdateCxc.SetValue("Costo_Promedio", New TField("C.AxS_Costo_Actual"))
            qUpdateCxc.SetValue("Precio_IVI", New TField("C.AxS_Precio1"))

            ' This value reads PromedioVentaDiaria, which the previous update wrote, so it has to
            ' run afterwards. For example, a daily average of 2.5 gives 75.
            qUpdateCxc.SetValue("PVD_Mensual", New TField("D.PromedioVentaDiaria * 30"))

            qUpdateCxc.From(New TFrom("Articulo_X_Sucursal", "C", True))
            qUpdateCxc.From(New TFrom("Sugerido_Detalle", "D", True))
            qUpdateCxc.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            qUpdateCxc.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            qUpdateCxc.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            qUpdateCxc.Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
            If qUpdateCxc.Execute = False Then Throw New Exception(qUpdateCxc.MSG_Error)

            '''''''''''''''''''''''''''''actualizar bodega ordenadora"
            Dim qJBodegaOrdenador As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "PS", True)
            qJBodegaOrdenador.Where(New TField("Tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("PS", "Emp_Id"))
            qJBodegaOrdenador.Where(New TField("Tmp", "CEDI_Id"), OperadoresFiltros.Igual, New TField("PS", "Suc_Id"))
            qJBodegaOrdenador.Where(New TField("PS", "Parametro_nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))

            Dim qJBodega As New TJoin(TTipoJoin.Left, "Bodega", "B", True)
            qJBodega.Where(New TField("PS", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qJBodega.Where(New TField("PS", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            qJBodega.Where(New TField("PS", "Parametro_Valor"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            ' Defined here but only joined in the code-copy update below.
            Dim qJArt As New TJoin(TTipoJoin.Left, "Articulo", "ART", True)
            qJArt.Where(New TField("Tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("ART", "Emp_Id"))
            qJArt.Where(New TField("Tmp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("ART", "Articulo_Id"))

            Dim qUpd As New TUpdate(_Transaccion.Conexion)
            With qUpd
                .Table = pTablaDetalle
                .SetValue("Bodega_Id", New TField("B", "Bodega_Id"))
                .From(New TFrom(pTablaDetalle, "Tmp", True))
                .From(qJBodegaOrdenador)
                .From(qJBodega)

                ' This update has no Where, so every staging row is rewritten. It must come before
                ' the CEDI stock step, which joins Articulo_x_Bodega on Tmp.Bodega_Id.
                If .Execute() = False Then
                    Throw New Exception(qUpd.MSG_Error)
                End If
            End With

            'ACTUALIZAR CODIGO DEL HIJO Y PADRE
            With qUpd
                ' Copies the parent and child article codes into staging. qSelectPadre then hands
                ' these codes to Devuelve_Existencias_Padre_Hijo.
                .Clear()
                .Table = pTablaDetalle
                .SetValue("Articulo_Codigo_Hijo", New TField("ART", "Articulo_Codigo_Hijo"))
                .SetValue("Articulo_Codigo_Padre", New TField("ART", "Articulo_Codigo_Padre"))
                .From(New TFrom(pTablaDetalle, "Tmp", True))
                .From(qJArt)

                If .Execute() = False Then
                    Throw New Exception(qUpd.MSG_Error)
                End If

            End With

            ''''''''''''''''''''''''estraer existencia cedi padre e hijo

            Dim qJSugDet As New TJoin(TTipoJoin.Left, pTablaDetalle, "Tmp", True)
            qJSugDet.Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TField("Tmp", "Emp_Id"))
            qJSugDet.Where(New TField("SD", "Suc_Id"), OperadoresFiltros.Igual, New TField("Tmp", "Suc_Id"))
            qJSugDet.Where(New TField("SD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("Tmp", "Articulo_Id"))

            Dim qJAxb As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
            qJAxb.Where(New TField("Tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            qJAxb.Where(New TField("Tmp", "CEDI_Id"), OperadoresFiltros.Igual, New TField("AxB", "Suc_Id"))
            qJAxb.Where(New TField("Tmp", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxB", "Bodega_Id"))
            qJAxb.Where(New TField("Tmp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))

            Dim qUpdateAxb As New TUpdate(_Transaccion.Conexion)
            With qUpdateAxb
                .Table = "Sugerido_Detalle"
                .SetValue("Existencia_CEDI", New TField("AxB", "AxB_Existencia_Firme"))
                .From(New TFrom("Sugerido_Detalle", "SD", True))
                .From(qJSugDet)
                .From(qJAxb)
                .Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                .Where(New TField("SD", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
                If .Execute() = False Then Throw New Exception(.MSG_Error)
            End With

            '''''''''''''''''''''''''''''''''''''''''''''fin
            'ACTUALIZAR LINEA
            qUpdateCxc.Clear()
            qUpdateCxc.Table = "Sugerido_Detalle"
            qUpdateCxc.SetValue("Casa_Id", New TField("C.Casa_Id"))
            qUpdateCxc.From(New TFrom("Articulo", "C", True))
            qUpdateCxc.From(New TFrom("Sugerido_Detalle", "D", True))
            qUpdateCxc.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            qUpdateCxc.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            qUpdateCxc.Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
            If qUpdateCxc.Execute = False Then
                Throw New Exception(qUpdateCxc.MSG_Error)
            End If

            ' Pairs each detail line with its staging row on company, branch, article and line.
            ' The rows are ordered by Linea_Id, so the increments below are applied line by line
            ' in ascending order.
            Dim qSelectPadre As New TQuery(_Transaccion.Conexion)
            qSelectPadre.Selected(New TField("B", "Articulo_Id"))
            qSelectPadre.Selected(New TField("A", "Cedi_Id"))
            qSelectPadre.Selected(New TField("A", "Bodega_Id"))
            qSelectPadre.Selected(New TField("A", "Articulo_Codigo_Padre"))
            qSelectPadre.Selected(New TField("A", "Articulo_Codigo_Hijo"))
            qSelectPadre.Selected(New TField("B", "Existencia_CEDI"))
            qSelectPadre.Selected(New TField("B", "Linea_Id"))
            qSelectPadre.From(New TFrom(pTablaDetalle, "A", True))
            qSelectPadre.From(New TFrom("Sugerido_Detalle", "B", True))
            qSelectPadre.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qSelectPadre.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            qSelectPadre.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            qSelectPadre.Where(New TField("A", "Linea"), OperadoresFiltros.Igual, New TField("B", "Linea_Id"))
            qSelectPadre.Where(New TField("B", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
            qSelectPadre.OrdenBy("B", "Linea_Id", TipoOrden.Ascendente)
            If qSelectPadre.Open() Then

                For Each drSelect As DataRow In qSelectPadre.Data.Rows
                    ' Only a positive result changes anything. Zero or a negative value leaves
                    ' Existencia_CEDI as the Articulo_x_Bodega step set it.
                    Dim ExistenciaCedi As Double = Devuelve_Existencias_Padre_Hijo(drSelect)

                    If ExistenciaCedi > 0 Then

                        With qUpdateAxb
                            .Clear()
                            .Table = "Sugerido_Detalle"
                            ' The amount is added as SQL text, and InvariantCulture keeps the
                            ' decimal point independent of the machine's locale. For example, a
                            ' stored 40 plus a result of 12.5 becomes
                            ' "COALESCE(SD.Existencia_CEDI, 0) + 12.5", which gives 52.5. A NULL
                            ' stored value counts as 0.
                            .SetValue("Existencia_CEDI", New TField("COALESCE(SD.Existencia_CEDI, 0) + " & ExistenciaCedi.ToString(Globalization.CultureInfo.InvariantCulture)))
                            .From(New TFrom("Sugerido_Detalle", "SD", True))
                            .Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                            ' Article together with Linea_Id narrows this to the single detail
                            ' line that belongs to the current row.
                            .Where(New TField("SD", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(drSelect("Articulo_Id")))
                            .Where(New TField("SD", "Linea_Id"), OperadoresFiltros.Igual, New TValue(drSelect("Linea_Id")))
                            .Where(New TField("SD", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))

                            If .Execute = False Then Throw New Exception(.MSG_Error)
                        End With

                    End If
                Next

            End If

            'AQUI ACTUALIZAR PRECIO DE COMPRA SIEMPRE Y CUANDO NO SEA VEHICULO
            If Col.TipoProveedor <> 3 Then

                Dim qSelectPrecio As New TQuery(_Transaccion.Conexion)
                Dim Jarts As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "B", True)
                Jarts.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                Jarts.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                Jarts.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                Dim qJImp As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "C", True)
                qJImp.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                qJImp.Where(New TField("C", "Articulo_ID"), OperadoresFiltros.Igual, New TField("A", "Articulo_ID"))
                qJImp.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

                Dim qJImpuest As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "D", True)
                qJImpuest.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                qJImpuest.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("D", "Impuesto_Id"))
                qJImpuest.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                qJImpuest.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

                Dim qJDet As New TJoin(TTipoJoin.Left, "Sugerido_Detalle", "DET", True)
                qJDet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("DET", "Emp_Id"))
                qJDet.Where(New TField("B", "Sugerido_ID"), OperadoresFiltros.Igual, New TField("DET", "Sugerido_ID"))
                qJDet.Where(New TField("B", "Articulo_ID"), OperadoresFiltros.Igual, New TField("DET", "Articulo_ID"))
                qJDet.Where(New TField("B", "Linea_Id"), OperadoresFiltros.Igual, New TField("DET", "Linea_Id"))

                ' A NULL average of Impuesto_Id means no tax row joined, and the price is left as
                ' it is. Otherwise the percentages of all joined taxes are summed and applied
                ' once. For example, a price of 1000 with taxes of 13 and 2 gives 1000 + 1000 ×
                ' (15/100) = 1150.
                qSelectPrecio.Selected(New TField("A.EMP_ID, A.SUGERIDO_ID,A.Articulo_ID,A.Linea_Id, case when avg(D.Impuesto_Id) IS NULL then  B.AxS_Precio1 else " &
                 "B.AxS_Precio1  + (B.AxS_Precio1 * (sum(d.Impuesto_Porcentaje)/100))  end PRECIO"))
                qSelectPrecio.From(New TFrom("Sugerido_Detalle", "A", True))
                qSelectPrecio.From(Jarts)
                qSelectPrecio.From(qJImp)
                qSelectPrecio.From(qJImpuest)
                qSelectPrecio.Where(New TField("D", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
                ' Grouping by the key of each detail line, plus the base price, makes the SUM add
                ' up tax percentages per line. Including AxS_Precio1 lets the CASE refer to it
                ' outside an aggregate.
                qSelectPrecio.GroupBy("A", "Emp_id")
                qSelectPrecio.GroupBy("A", "SUGERIDO_ID")
                qSelectPrecio.GroupBy("A", "Articulo_ID")
                qSelectPrecio.GroupBy("A", "Linea_Id")
                qSelectPrecio.GroupBy("B", "AxS_Precio1")

                qUpdateCxc.Clear()
                qUpdateCxc.Table = "Sugerido_Detalle"
                qUpdateCxc.SetValue("Precio_IVI", New TField("B.PRECIO"))
                ' The computed prices, as derived table B, are joined back to the detail rows on
                ' company, suggestion, article and line. Only the lines of the current suggestion
                ' are updated.
                qUpdateCxc.From(New TFrom(qSelectPrecio, "B"))
                qUpdateCxc.From(qJDet)
                qUpdateCxc.Where(New TField("DET", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
                If qUpdateCxc.Execute = False Then
                    Throw New Exception(qUpdateCxc.MSG_Error)
                End If

            End If
            ' On success, _MsgError carries "ID:" plus the suggestion id instead of an error text.
            ' Callers that read it after a True result get that id string.
            _MsgError = "ID:" & _SugeridoId.ToString()
            Return True

        Catch ex As Exception
            ' Every step throws on failure, so any failing statement ends up here. The exception
            ' message is logged through Save_Msg and also left in _MsgError for the caller.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
