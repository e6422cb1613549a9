' Rebuilds two tax summaries for one stored document and appends them as tables to
' RegFactura.Detalle. The first gives per-tax amounts; the second gives per-tax taxable subtotals
' plus the fully exempt total. Both functions find the document through _Cols (Emp_Id, TipoDoc_id,
' Suc_Id, Caja_Id, Factura_Id), run their queries on _Transaccion.Conexion, and use pTabla as the
' prefix of the detail table names. Each returns True on success. An exception sets the result to
' False and stores its message in _MsgError, so callers must check the flag instead of catching.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Partial Public Class TDevolucion
    Inherits TManagerTable

    ''' <summary>
    ''' Returns one row per company tax that is enabled for sale at the document's branch, with its
    ''' name, the branch percentage and the amount charged on this document. If Query.Open returns
    ''' False or finds no rows, no table is added and the function still returns True; only an
    ''' exception gives False.
    ''' </summary>
    Private Function Carga_Impuesto_Reimpresion(pTabla As String) As Boolean
        Carga_Impuesto_Reimpresion = True
        Try
            'Carga los impuestos
            Dim JDImpuesto As New TJoin(TTipoJoin.Right, "Impuesto_Sucursal", "ISu", True)
            With JDImpuesto
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("ISu", "Emp_Id"))
                .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("ISu", "Impuesto_Id"))
                .Where(New TField("ISu", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("ISu", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With
            '-----------------------------------------------------------
            'Se utilizan dos consulta para sumarizar los impuestos
            'aplicados a detalle y encabezado en una sola tabla
            '-----------------------------------------------------------
            '-------Impuestos calculados en detalle---------------------
            Dim QDI As New TQuery(_Transaccion.Conexion)
            With QDI
                .Selected(New TField("FDI", "Emp_Id"))
                .Selected(New TField("FDI", "Impuesto_Id"))
                ' Each detail line contributes price × rate/100 × quantity, e.g. 100 × 13/100 × 2
                ' = 26. The sum per tax is then made positive by TAbs, so a sum of -26 also yields
                ' 26.
                .Selected(New TAbs(New TSum(New TField("(FDI.Impuesto_Precio * (FDI.Impuesto_Porc / 100)) * FDI.Impuesto_Cant")), "Impuesto_Monto"))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "FDI", True))
                .Where(New TField("FDI", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FDI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FDI", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FDI", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FDI", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .GroupBy("FDI", "Emp_Id")
                .GroupBy("FDI", "Impuesto_Id")
            End With
            '---------------------------------------------------------
            '-------Impuestos calculados en detalle de servicios------
            Dim QDSI As New TQuery(_Transaccion.Conexion)
            With QDSI
                .Selected(New TField("FDSI", "Emp_Id"))
                .Selected(New TField("FDSI", "Impuesto_Id"))
                ' Service lines already store their tax amount, so it is summed directly, again as
                ' an absolute value.
                .Selected(New TAbs(New TSum(New TField("FDSI", "Impuesto_Monto")), "Impuesto_Monto"))
                .From(New TFrom(pTabla & "_Detalle_Servicio_Impuesto", "FDSI", True))
                .Where(New TField("FDSI", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FDSI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FDSI", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FDSI", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FDSI", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .GroupBy("FDSI", "Emp_Id")
                .GroupBy("FDSI", "Impuesto_Id")
            End With
            '---------------------------------------------------------
            'Tablas de detallea nivel de codigo y en descripción
            Dim Un As New TUnion(_Transaccion.Conexion)
            ' Both grouped queries expose the same three columns in the same order, which the
            ' union needs; the next query sums per tax so detail and service amounts for one tax
            ' end up in a single row.
            With Un
                .AddSql(QDI)
                .AddSql(QDSI)
            End With
            '----------------Subquery-------------------------
            Dim QueryFactDetIpm As New TQuery(_Transaccion.Conexion)
            With QueryFactDetIpm
                .Selected(New TField("Imp", "Emp_Id"))
                .Selected(New TField("Imp", "Impuesto_Id"))
                .Selected(New TSum(New TField("Imp", "Impuesto_Monto"), "Impuesto_Monto"))
                ' Impuesto_Nulo is the constant '0' here. After the left join it becomes null for
                ' taxes with no amount on this document, which marks whether the document used the
                ' tax.
                .Selected(New TValue("0", "Impuesto_Nulo"))
                .From(New TFrom(Un, "Imp"))
                .GroupBy("Imp", "Emp_Id")
                .GroupBy("Imp", "Impuesto_Id")
            End With

            Dim JFactDetIpm As New TJoin(TTipoJoin.Left, QueryFactDetIpm, "FDI")
            With JFactDetIpm
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDI", "Emp_Id"))
                .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("FDI", "Impuesto_Id"))
            End With
            '-------------------------------------------------
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("I", "Impuesto_Id"))
                .Selected(New TField("I", "Impuesto_Nombre"))
                .Selected(New TField("ISu", "Impuesto_Porcentaje"))
                ' Taxes with no match in the subquery get 0 instead of null.
                .Selected(New TIsNull(New TField("FDI", "Impuesto_Monto"), New TValue(0), "Impuesto_Monto"))
                .Selected(New TField("FDI", "Impuesto_Nulo"))
                .From(New TFrom("Impuesto", "I", True))
                .From(JDImpuesto)
                .From(JFactDetIpm)
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .OrdenBy(New TField("I", "Impuesto_Id"))
            End With

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' A DataSet rejects a second table with the same name, so calling this twice
                    ' on the same RegFactura.Detalle ends in the catch and returns False.
                    Query.Data.TableName = "Impuesto"
                    RegFactura.Detalle.Tables.Add(Query.Data)
                End If
            End If

        Catch ex As Exception
            Carga_Impuesto_Reimpresion = False
            _MsgError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' For each tax of the branch, returns the original rate and the subtotal of lines that are not
    ''' fully exempt, plus one Exonerado value repeated on every row. Unlike
    ''' Carga_Impuesto_Reimpresion, a failed final Open throws and so returns False.
    ''' </summary>
    Private Function Carga_Impuesto_Subtotal_Reimpresion(pTabla As String) As Boolean
        Carga_Impuesto_Subtotal_Reimpresion = True

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim QFactDetImpu As New TQuery(_Transaccion.Conexion)
            Dim QFactDetImp As New TQuery(_Transaccion.Conexion)
            Dim QTotal As New TQuery(_Transaccion.Conexion)
            ' Stays 0 when QFactDetImpu fails to open or returns no row.
            Dim Exonerado As Double = 0

            ' Pairs each tax line with its detail line by document key and Articulo_Id to reach
            ' Detalle_Precio_Unitario and Detalle_Cantidad. Both QTotal and QFactDetImp use this
            ' join.
            Dim JFact As New TJoin(TTipoJoin.Right, pTabla & "_Detalle", "B", True)
            With JFact
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With
            With QTotal
                ' DISTINCT covers both selected columns, so an article repeated across several tax
                ' rows with the same total counts once. For example, price 50 × quantity 2, fully
                ' exempt under two taxes, gives one row of 100, not 200.
                .Selected(New TField("distinct A.Articulo_Id"))
                ' Only an exemption of exactly 100 counts here; any lower percentage contributes 0
                ' to the exempt total.
                .Selected(New TField("", "case when Impuesto_Porc_Exoneracion =100 then Detalle_Precio_Unitario*Detalle_Cantidad else 0 end Total"))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "A", True))
                .From(JFact)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            With QFactDetImpu
                ' Adds up the per-article totals; when no row matches, the result is 0 instead of
                ' null.
                .Selected(New TIsNull(New TSum(New TField("A", "Total"), "Total"), New TValue(0), "Total"))
                .From(New TFrom(QTotal, "A"))

            End With

            If QFactDetImpu.Open Then
                If QFactDetImpu.RowCount > 0 Then
                    ' Item returns Object, which is converted to Double on assignment.
                    Exonerado = QFactDetImpu.Data.Rows(0).Item("Total")
                End If
            End If

            With QFactDetImp
                .Selected(New TField("Impuesto_Id"))
                .Selected(New TField("Impuesto_Porc_Original"))
                .Selected(New TField("Impuesto_Porc"))
                ' The grouping includes Impuesto_Porc_Exoneracion, so one tax can give several
                ' rows, one per exemption level, and groups at 100 report 0. For example, price 10
                ' × quantity 3 at 50% exemption gives Subtotal 30, while at 100% it gives 0 here
                ' and adds 30 to Exonerado instead.
                .Selected(New TField("", "case when Impuesto_Porc_Exoneracion <100 then sum(Detalle_Precio_Unitario*Detalle_Cantidad) else 0 end Subtotal"))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "A", True))
                .From(JFact)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .GroupBy("", "Impuesto_Id")
                .GroupBy("", "Impuesto_Porc_Original")
                .GroupBy("", "impuesto_porc")
                .GroupBy("", "Impuesto_Porc_Exoneracion")
            End With
            ' The left join keeps every branch tax; taxes with no lines on the document fall back
            ' to the branch percentage and a Subtotal of 0.
            Dim Join As New TJoin(TTipoJoin.Left, QFactDetImp, "B")
            Join.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))

            With Query
                .Selected(New TField("A", "Impuesto_Id"))
                .Selected(New TField("case when B.Impuesto_Id is null then A.Impuesto_Porcentaje else B.Impuesto_Porc_Original end Impuesto_Porc_Original"))
                ' Exonerado goes into the query as a literal, so every row carries the same
                ' document-wide exempt total.
                .Selected(New TValue(Exonerado, "Exonerado"))
                .Selected(New TField("case when B.Impuesto_Id is null then 0 else Subtotal end Subtotal"))
                .From(New TFrom("Impuesto_Sucursal", "A", True))
                .From(Join)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            End With
            If Query.Open Then
                If Query.RowCount > 0 Then
                    Query.Data.TableName = "Impuesto_Subtotal"
                    RegFactura.Detalle.Tables.Add(Query.Data)
                End If
            Else
                ' Raises the query's own message so the catch stores it in _MsgError and the
                ' function returns False.
                Throw New Exception(Query.MSG_Error)
            End If

        Catch ex As Exception
            Carga_Impuesto_Subtotal_Reimpresion = False
            _MsgError = ex.Message
        End Try
    End Function

End Class
