' Loads data for one local receipt into the shared _Data DataSet, using TQuery, TUnion and
' TStoreProcedure built on _Transaccion.Conexion. Scanning a code searches the current order's
' detail lines first and falls back to the supplier–agency article catalog, then passes the result
' to a matching fill routine. Other methods list applied historical receipts for one article, run
' the receipt report procedure, and combine six document-type queries into one printable set. The
' keys come from _Cols and _ColsDetalle. Failures go to Save_Msg and return False, and most paths
' also store the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True whenever a search runs, even if nothing matches. It returns False only on a
    ''' query failure or an exception, so callers cannot tell found from not found by the return
    ''' value.
    ''' </summary>
    Public Overloads Function Scaneo_Inventario() As Boolean
        Try
            ' Both IN filters below match against the value Determina_Equivalente returns for the
            ' company, not the raw scanned code.
            _ColsDetalle.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _ColsDetalle.Articulo_Id)
            Dim Sql As TQuery
            Sql = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("C", "Bodega_Id"))
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("A", "Detalle_Id"))
            Sql.Selected(New TField("A", "Articulo_Id"))
            Sql.Selected(New TField("B", "Articulo_Nombre"))
            Sql.Selected(New TField("A", "Detalle_Transito"))
            Sql.Selected(New TField("A", "Detalle_Fecha"))
            Sql.Selected(New TField("A", "Detalle_Bulto"))
            Sql.Selected(New TField("A", "Detalle_Cantidad"))
            Sql.Selected(New TField("A", "Detalle_Cancelado"))
            Sql.Selected(New TField("A", "Detalle_Recibido"))
            Sql.Selected(New TField("A", "Detalle_Sugerido"))
            Sql.Selected(New TField("A", "Detalle_Bonifica"))
            Sql.Selected(New TField("A", "Detalle_Factor_Unitario"))
            Sql.Selected(New TField("A", "Detalle_Costo_Bruto"))
            Sql.Selected(New TField("A", "Detalle_Porc_Descuento"))
            Sql.Selected(New TField("A", "Detalle_Descuento"))
            Sql.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
            Sql.Selected(New TField("A", "Detalle_ProntoPago"))
            Sql.Selected(New TField("A", "Detalle_Costo_Neto"))
            Sql.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            Sql.Selected(New TField("A", "Detalle_Impuesto"))
            Sql.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            Sql.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            Sql.Selected(New TField("A", "Detalle_Gasto"))
            Sql.Selected(New TField("A", "Detalle_Total"))
            Sql.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            Sql.Selected(New TField("A", "Detalle_Estado"))
            Sql.Selected(New TField("A", "Detalle_Pedido_Esp"))
            Sql.Selected(New TField("B", "Articulo_Costo_Actual"))
            Sql.Selected(New TField("B", "Articulo_Ultimo_costo"))
            Sql.Selected(New TField("B", "Articulo_Decimales"))
            ' The same column is selected a second time under the alias Detalle_Factor_Unidades,
            ' so both column names hold the same value.
            Sql.Selected(New TField("A", "Detalle_Factor_Unitario", "Detalle_Factor_Unidades"))
            Sql.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
            Sql.Selected(New TField("A", "Detalle_Impuesto_Bonifica"))
            Sql.Selected(New TField("B", "Articulo_Aplica_Lote", ""))
            ' The three tables have no explicit join clause. They are joined only by the column
            ' equalities added to Where below.
            Sql.From(New TFrom("Orden_Local_Detalle", "A", True))
            Sql.From(New TFrom("Orden_Local_Encabezado", "C", True))
            Sql.From(New TFrom("Articulo", "B", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            ' The field name is a raw expression that joins the article name and the detail's
            ' article id. A row matches when that combined text is in the set built from
            ' _ColsDetalle.Articulo_Id.
            Sql.Where(New TField("B", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.En, New TConjunto(_ColsDetalle.Articulo_Id))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Sql.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            ' If this first query fails, the method returns False without trying the catalog
            ' search.
            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    ' The table is added to _Data without a Clear() call first, unlike the catalog
                    ' branch, and LlenarArticuloEnOrdenLocal runs afterwards.
                    _Data.Tables.Add(Sql.Data)
                    LlenarArticuloEnOrdenLocal()
                    Return True
                Else
                    '------------>>>   Buscar en el catalogo de articulos 
                    Sql.Clear()
                    ' The same TQuery is cleared and reused. This search is independent of the
                    ' order and is keyed by the supplier and agency on the header.
                    Sql.Selected(New TField("APA", "Emp_id"))
                    Sql.Selected(New TField("AXS", "Suc_Id"))
                    Sql.Selected(New TField("AB", "Bodega_Id"))
                    Sql.Selected(New TField("APA", "Prov_Id"))
                    Sql.Selected(New TField("APA", "Agencia_Id"))
                    Sql.Selected(New TField("APA", "Articulo_id"))
                    Sql.Selected(New TField("A", "Articulo_Nombre"))
                    ' The catalog columns get short aliases (Costo, ProntoPago, Des, Factor,
                    ' MontoBono). Code reading this table must use these names, not the AxPA_
                    ' column names.
                    Sql.Selected(New TField("APA", "AxPA_costo", "Costo"))
                    Sql.Selected(New TField("APA", "AxPA_Desc_Financiero", "ProntoPago"))
                    Sql.Selected(New TField("APA", "AxPA_Desc_Comercial", "Des"))
                    Sql.Selected(New TField("APA", "AxPA_Factor_Empaque", "Factor"))
                    Sql.Selected(New TField("APA", "AxPA_Bonificacion_Monto", "MontoBono"))
                    Sql.Selected(New TField("A", "Articulo_Aplica_Lote"))

                    Sql.From(New TFrom("Articulo_Info", "A", True))
                    Sql.From(New TFrom("Articulo_x_Proveedor_Agencia", "APA", True))
                    Sql.From(New TFrom("Articulo_x_Bodega", "AB", True))
                    Sql.From(New TFrom("Articulo_x_Sucursal", "AXS", True))

                    Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Sql.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.En, New TConjunto(_ColsDetalle.Articulo_Id))

                    Sql.Where(New TField("APA", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Sql.Where(New TField("APA", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                    ' An article with no row for this exact supplier and agency pair is not
                    ' returned here, so it falls into the not-found path.
                    Sql.Where(New TField("APA", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                    Sql.Where(New TField("APA", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                    Sql.Where(New TField("AB", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Sql.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                    ' The branch filter applies to the warehouse link, and AXS takes its Suc_Id
                    ' from AB. The article must therefore be linked to both the warehouse and the
                    ' branch of the current branch.
                    Sql.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                    Sql.Where(New TField("AXS", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Sql.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AB", "Suc_Id"))
                    Sql.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                    If Sql.Open Then
                        If Sql.RowCount > 0 Then
                            ' _Eof is reset and Clear() runs before the catalog table is added, so
                            ' LlenarArticuloEnCatalogo runs on a DataSet that was cleared first.
                            _Eof = False
                            Call Clear()
                            _Data.Tables.Add(Sql.Data)
                            LlenarArticuloEnCatalogo()
                        Else
                            ' No catalog match still returns True. The only signal is whatever
                            ' LlenarArticulosNoEncontrados records.
                            LlenarArticulosNoEncontrados()
                            Return True
                        End If
                        Return True
                    Else
                        ' A failure in the catalog query sets _MsgError. A failure in the
                        ' order-detail query only calls Save_Msg.
                        Call Save_Msg(Me, Sql.MSG_Error, "Scaneo")
                        _MsgError = Sql.MSG_Error
                        Return False
                    End If
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Scaneo")
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from query building or from the fill routines land here and are logged
            ' with their source.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists applied receipt lines for one article in a branch and date range, newest first. It
    ''' always replaces _Data, and it succeeds even when no rows come back.
    ''' </summary>
    Public Function CosultaBoletasArticulos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Art As New TArticulo(_Transaccion.Conexion)

            Dim sql As New TQuery(_Transaccion.Conexion)

            Art.Col.Emp_Id = Param.Empresa
            Art.Col.Articulo_Id = Param.Articulo
            ' ListKey loads the article by company and id. Its Nombre is then put into the select
            ' as a constant value, so every row carries the same name.
            Art.ListKey()

            sql.Selected(New TValue(Art.Col.Nombre, "Articulo_Nombre"))
            sql.Selected(New TField("P", "Prov_Nombre"))
            sql.Selected(New TField("P", "Prov_Id"))
            sql.Selected(New TField("E", "Boleta_Fecha_Aplica", "Fecha"))
            sql.Selected(New TField("E", "Boleta_Id"))
            sql.Selected(New TField("E", "Orden_Id"))
            sql.Selected(New TField("D", "Detalle_Cantidad_Entrada", "Cantidad"))
            sql.Selected(New TField("D", "Detalle_Bonificacion", "Bonificacion"))
            sql.Selected(New TField("D", "Detalle_Costo_Neto", "Costo_Neto"))
            sql.Selected(New TField("A", "Articulo_Aplica_Lote", "Articulo_Aplica_Lote"))
            sql.Selected(New TField("E", "Suc_Id", "Suc_Id"))
            sql.Selected(New TField("E", "Bodega_Id", "Bodega_Id"))

            sql.From(New TFrom("Proveedor", "P", True))
            sql.From(New TFrom("Boleta_Local_Encabezado_Hist", "E", True))
            sql.From(New TFrom("Boleta_Local_Detalle_Hist", "D", True))
            sql.From(New TFrom("Articulo", "A", True))

            sql.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("P", "Emp_id"))
            sql.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Only receipts in state "AP" are included.
            sql.Where(New TField("E", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            sql.Where(New TField("E", "Boleta_Fecha_Aplica"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            ' The upper bound is FechaHasta plus one day with a strict less-than. When FechaHasta
            ' is midnight of day 5, the bound is midnight of day 6, so a receipt applied at 18:30
            ' on day 5 is still included.
            sql.Where(New TField("E", "Boleta_Fecha_Aplica"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))
            sql.Where(New TField("E", "Prov_id"), OperadoresFiltros.Igual, New TField("P", "Prov_id"))

            sql.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            sql.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            sql.Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            sql.Where(New TField("D", "Boleta_Id"), OperadoresFiltros.Igual, New TField("E", "Boleta_Id"))
            ' A is tied to D by article id here and by company on the next line, so the article
            ' row must belong to the same company as the receipt.
            sql.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            sql.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The filter uses Art.Col.Articulo_Id after ListKey, which was set from Param.Articulo
            ' above.
            sql.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Art.Col.Articulo_Id))

            sql.OrdenBy("E", "Boleta_Fecha_Aplica", TipoOrden.Descendente)

            If sql.Open Then
                ' A query with zero rows is still a success. _Eof is set to True in that case, and
                ' callers should check it rather than the return value.
                _Eof = (sql.RowCount <= 0)
                ' Clear() runs before the new table is added, so any earlier result is dropped
                ' from _Data.
                Call Clear()
                _Data.Tables.Add(sql.Data)
                _MsgError = ""
                Return (True)
            Else
                Call Save_Msg(Me, sql.MSG_Error, "CosultaBoletasArticulos")
                _MsgError = sql.MSG_Error
                Return (False)
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the Rep_Boleta_Local procedure for the current receipt. ResultData is set so Sql.Data
    ''' holds the returned rows.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try
            Dim Sql As New TStoreProcedure(_Transaccion.Conexion)

            Sql.SpName = "Rep_Boleta_Local"
            Sql.ResultData = True

            ' The parameters are positional: company, branch, warehouse, receipt. Their order must
            ' match the procedure's parameter list.
            Sql.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            Sql.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            Sql.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Input)
            Sql.Param(New TValue(_Cols.Boleta_Id), TTipoParamSP.Input)

            If Sql.Execute() Then
                ' An empty result adds no table but still returns True, so callers must check
                ' whether _Data gained a table.
                If Sql.Data.Rows.Count > 0 Then
                    _Data.Tables.Add(Sql.Data)
                End If
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Imprimir")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds six queries with Generar_Query_Imprime_Facturas, each with a sequence number and a
    ''' type code, and runs them as one UNION ALL. Unlike Imprimir, an empty result returns False.
    ''' </summary>
    Public Function Imprimir_Facturas() As Boolean
        Try

            Dim sql1 As New TQuery(_Transaccion.Conexion)
            Dim sql2 As New TQuery(_Transaccion.Conexion)
            Dim sql3 As New TQuery(_Transaccion.Conexion)
            Dim sql4 As New TQuery(_Transaccion.Conexion)
            Dim sql5 As New TQuery(_Transaccion.Conexion)
            Dim sql6 As New TQuery(_Transaccion.Conexion)

            Dim union As New TUnion(_Transaccion.Conexion)

            ' UNION ALL keeps duplicate rows across the six parts instead of removing them.
            union.Aplicar_Union_All = True

            ' A builder failure is turned into an exception carrying the current _MsgError. The
            ' catch block logs it and writes it back to _MsgError.
            If Not Generar_Query_Imprime_Facturas(sql1, 1, "FACT") Then
                Throw New Exception(_MsgError)
            End If
            If Not Generar_Query_Imprime_Facturas(sql2, 2, "NOTA") Then
                Throw New Exception(_MsgError)
            End If
            If Not Generar_Query_Imprime_Facturas(sql3, 3, "FALT") Then
                Throw New Exception(_MsgError)
            End If
            If Not Generar_Query_Imprime_Facturas(sql4, 4, "DEVO") Then
                Throw New Exception(_MsgError)
            End If
            If Not Generar_Query_Imprime_Facturas(sql5, 5, "BONI") Then
                Throw New Exception(_MsgError)
            End If
            If Not Generar_Query_Imprime_Facturas(sql6, 6, "NOTACOSTO") Then
                Throw New Exception(_MsgError)
            End If

            ' The order of AddSql sets the order of the parts in the union. All six queries must
            ' have the same column count and compatible types for the union to run.
            union.AddSql(sql1)
            union.AddSql(sql2)
            union.AddSql(sql3)
            union.AddSql(sql4)
            union.AddSql(sql5)
            union.AddSql(sql6)

            If union.Open Then
                If union.RowCount > 0 Then
                    _Data.Tables.Add(union.Data)
                    Return True
                Else
                    ' An empty union returns False with a fixed message in _MsgError and no
                    ' Save_Msg call.
                    _MsgError = "No hay facturas definidas"
                    Return False
                End If
            Else
                Call Save_Msg(Me, union.MSG_Error, "Imprimir_Facturas")
                _MsgError = union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
