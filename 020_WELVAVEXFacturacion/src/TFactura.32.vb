' Loads extra tables into the _Cols.Detalle data set through queries on the current transaction's
' connection, filtering every document query by the Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and
' Factura_Id values held in _Cols. One routine builds an "Impuesto_Subtotal" table listing each
' branch tax with its subtotal and the total of fully exonerated lines. The other builds an
' "Observaciones" table, filling in option names and column lists for "Multiple" observations.
' pTabla is the prefix of the detail tables in the first routine and the observation table itself
' in the second. Both return False on failure and leave the message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Runs three queries in order: the exonerated total (sql_2 read through sql_3), then per-tax
    ''' subtotals (sql), which are left-joined under the branch's tax list (sql_4). Returns True
    ''' even when sql_4 finds no rows, in which case no table is added. _MsgError is only written on
    ''' failure.
    ''' </summary>
    Private Function Carga_Impuesto_Subtotal_Reimpresion(ByVal pTabla As String) As Boolean
        Dim Resultado As Boolean = True
        Try
            Dim sql, sql_2, sql_3, sql_4 As TQuery
            sql_4 = New TQuery(_Transaccion.Conexion)
            sql = New TQuery(_Transaccion.Conexion)
            sql_2 = New TQuery(_Transaccion.Conexion)
            sql_3 = New TQuery(_Transaccion.Conexion)
            Dim t_descuento As Double = 0
            ' Links each tax row (A) to its detail line (B) on the full key plus Articulo_Id, so
            ' the price and quantity columns used in sql_2 and sql can be read beside the tax's
            ' exoneration percentage.
            Dim Articulos_Exonerados As New TJoin(TTipoJoin.Left, pTabla & "_Detalle", "B", True)
            With Articulos_Exonerados
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With
            With sql_2
                ' DISTINCT covers the whole (Articulo_Id, Total) pair, so an article with several
                ' tax rows at the same amount is counted once in the sum rather than once per tax
                ' row.
                .Selected(New TField("distinct A.Articulo_Id"))
                ' Only lines whose tax is exonerated at exactly 100 contribute their amount; all
                ' others give 0. For example, 2 units at 10 exonerated 100 gives 20, and 4 units
                ' at 5 exonerated 0 gives 0.
                .Selected(New TField("", "case when Impuesto_Porc_Exoneracion =100 then Detalle_Precio_Unitario*Detalle_Cantidad else 0 end Total"))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "A", True))
                .From(Articulos_Exonerados)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            End With

            ' This must run before sql_4 is built, because t_descuento is placed into sql_4 as a
            ' fixed value. If Open fails here, the query error is thrown.
            With sql_3
                ' ISNULL turns the SUM of an empty sql_2 into 0, so t_descuento is 0 rather than
                ' null when no lines belong to the document.
                .Selected(New TIsNull(New TSum(New TField("A", "Total"), "Total"), New TValue(0), "Total"))
                .From(New TFrom(sql_2, "A"))
                If .Open Then
                    If .RowCount > 0 Then
                        t_descuento = .Data.Rows(0).Item("Total")
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
            With sql
                .Selected(New TField("Impuesto_Id"))
                .Selected(New TField("Impuesto_Porc_Original"))
                .Selected(New TField("Impuesto_Porc"))
                ' Because Impuesto_Porc_Exoneracion is in the GROUP BY, each tax yields one row
                ' per exoneration percentage, and a group at 100 or above reports Subtotal 0.
                .Selected(New TField("", "case when Impuesto_Porc_Exoneracion <100 then sum(Detalle_Precio_Unitario*Detalle_Cantidad) else 0 end Subtotal "))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "A", True))
                .From(Articulos_Exonerados)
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

            ' A LEFT join with the branch taxes on the left keeps every tax configured for the
            ' branch, even those not used on this document. Such taxes have a null B.Impuesto_Id.
            Dim Impuestos_Validos As New TJoin(TTipoJoin.Left, sql, "B")
            Impuestos_Validos.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))

            With sql_4
                .Selected(New TField("A", "Impuesto_Id"))
                ' For a tax not on the document, the percentage comes from the branch
                ' configuration; otherwise the stored original percentage is used.
                .Selected(New TField("case when B.Impuesto_Id is null then A.Impuesto_Porcentaje else B.Impuesto_Porc_Original end Impuesto_Porc_Original"))
                ' The same exonerated total is repeated on every row. With the example above, each
                ' tax row carries Exonerado 20.
                .Selected(New TValue(t_descuento, "Exonerado"))
                ' Unused taxes report 0. A used tax reports its summed non-exonerated amount; for
                ' example, 4 units at 5 give 20.
                .Selected(New TField("case when B.Impuesto_Id is null then 0 else Subtotal end Subtotal"))
                .From(New TFrom("Impuesto_Sucursal", "A", True))
                .From(Impuestos_Validos)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        ' The table name is how later code in the class can find these rows inside
                        ' _Cols.Detalle.
                        .Data.TableName = "Impuesto_Subtotal"
                        ' .Data is attached directly to the data set.
                        _Cols.Detalle.Tables.Add(.Data)
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Resultado = False
            _MsgError = ex.Message
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Reads the document's observations joined with their definitions in Factura_observacion, then
    ''' enriches each "Multiple" row. Clearing _MsgError first means a False return with an empty
    ''' _MsgError signals "no observations", while a non-empty one signals a query error.
    ''' </summary>
    Private Function Carga_Observaciones_Reimpresion(ByVal pTabla As String) As Boolean
        _MsgError = ""
        Try
            Dim sql, sql_detalle, sql_Columnas As TQuery
            sql = New TQuery(_Transaccion.Conexion)
            sql_detalle = New TQuery(_Transaccion.Conexion)
            sql_Columnas = New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Observ_Id"))
                .Selected(New TField("A", "FacObs_Valor"))
                .Selected(New TField("A", "GrupoObs_Tipo"))
                .Selected(New TField("B", "Observ_Nombre"))
                .Selected(New TField("B", "Observ_Tipo"))
                .Selected(New TField("B", "Observ_Imprime"))
                ' These three empty string columns exist so the loop below can write into them.
                ' NombreColumna must start as "" for the concatenation test to work. Texto_RFT
                ' stays empty here.
                .Selected(New TValue("", "Observ_Custom_Nombre"))
                .Selected(New TValue("", "Texto_RFT"))
                .Selected(New TValue("", "NombreColumna"))

                .From(New TFrom(pTabla, "A", True))
                .From(New TFrom("Factura_observacion", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))
                If .Open Then
                    If .RowCount > 0 Then
                        .Data.TableName = "Observaciones"
                        For Each row As DataRow In .Data.Rows
                            If row.Item("Observ_Tipo") = "Multiple" Then
                                ' sql_detalle and sql_Columnas are reused for every row, so Clear
                                ' drops the previous row's fields and filters before rebuilding.
                                sql_detalle.Clear()
                                sql_detalle.Selected(New TField("A", "Observ_Custom_Nombre", "Nombre"))
                                sql_detalle.From(New TFrom("Factura_Observacion_Custom", "A", True))
                                sql_detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(row.Item("Emp_Id")))
                                sql_detalle.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(row.Item("Observ_Id")))
                                ' For "Multiple" observations FacObs_Valor holds an
                                ' Observ_Custom_Id, which is looked up to get the option's display
                                ' name. If no option matches, the name stays empty and no columns
                                ' are loaded.
                                sql_detalle.Where(New TField("A", "Observ_Custom_Id"), OperadoresFiltros.Igual, New TValue(row.Item("FacObs_Valor")))

                                If sql_detalle.Open Then
                                    If sql_detalle.RowCount > 0 Then
                                        row.Item("Observ_Custom_Nombre") = sql_detalle.Data.Rows(0).Item("Nombre")
                                        sql_Columnas.Clear()
                                        ' The join of F to C on Observ_Id repeats each column once
                                        ' per custom option of the observation. DISTINCT collapses
                                        ' these repeats to one row per column.
                                        sql_Columnas.Distinct = True
                                        sql_Columnas.Selected(New TField("C", "Observ_Columna_Id", "Id"))
                                        sql_Columnas.Selected(New TField("C", "Observ_Columna_Nombre", "Columna"))
                                        sql_Columnas.From(New TFrom("Factura_Observacion_Custom", "F", True))
                                        sql_Columnas.From(New TFrom("Factura_Observacion_Columna", "C", True))
                                        sql_Columnas.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TField("C", "Observ_Id"))
                                        ' Filtered only by Observ_Id, so the column list is the
                                        ' same for every option of one observation.
                                        sql_Columnas.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TValue(row.Item("Observ_Id")))
                                        If sql_Columnas.Open Then
                                            If sql_Columnas.RowCount > 0 Then
                                                For Each col As DataRow In sql_Columnas.Data.Rows
                                                    If row.Item("NombreColumna") = "" Then
                                                        row.Item("NombreColumna") = col.Item("Columna")
                                                    Else
                                                        ' Builds a pipe-separated list in query order. For
                                                        ' example, columns "A" then "B" give "A|B".
                                                        row.Item("NombreColumna") = row.Item("NombreColumna") & "|" & col.Item("Columna")
                                                    End If
                                                Next
                                            End If
                                        Else
                                            Throw New Exception(sql_Columnas.MSG_Error)
                                        End If
                                    End If
                                Else
                                    Throw New Exception(sql_detalle.MSG_Error)
                                End If
                            End If
                        Next
                        ' Added only after every row has been enriched. An error in any lookup
                        ' throws before this point, so no partial table is attached.
                        _Cols.Detalle.Tables.Add(.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(sql.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' Unlike the tax routine, failures here are also passed to Save_Msg with the exception
            ' source before returning False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
