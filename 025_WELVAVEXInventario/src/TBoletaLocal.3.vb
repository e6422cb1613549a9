' Reads supplier invoice headers from Boleta_Local_Fact_Enc in two ways. The first method filters
' headers by company, a set of branches, a provider and a date range, joins each one to its
' Sucursal row, and returns the rows as a list of TRegBoletaLocalFact. The second method works on
' the single boleta identified by _Cols. It unions several SELECTs over the same header rows so
' that each invoice yields one row per amount category, told apart by a Tipo column, and stores
' the result in _Data as table "Facturas". Both methods use the connection of _Transaccion.
' Neither throws: on failure each records the message in _MsgError and through Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Este método se utilizara en la ventana "Informe de Facturas Vs Notas de Proveedor"
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal_Notas_Proveedor(ByVal Param As ParamFilter) As List(Of TRegBoletaLocalFact)
        ' Lst is created before the Try, so every exit path, including the Catch, returns a list.
        ' On failure that list is empty, and only _MsgError shows whether the query failed or
        ' simply found no rows.
        Dim Lst As New List(Of TRegBoletaLocalFact)

        Try

            '' Consultamos las facturas de la boleta
            Dim QrFact As New TQuery(Me._Transaccion.Conexion)
            ' This is an inner join on both Emp_Id and Suc_Id, so an invoice whose branch has no
            ' matching Sucursal row is left out of the result.
            Dim JT As New TJoin(TTipoJoin.INNER, "Sucursal", "B", True)
            JT.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JT.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            QrFact.Selected(New TField("B", "Suc_Id"))
            QrFact.Selected(New TField("B", "Suc_Nombre"))
            QrFact.Selected(New TField("A", "Factura_Id"))
            QrFact.Selected(New TField("A", "Factura_Fecha"))
            QrFact.Selected(New TField("A", "Boleta_Id"))
            QrFact.Selected(New TField("A", "Bodega_Id"))
            QrFact.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
            QrFact.From(JT)
            QrFact.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' The branch filter uses En over the Param.Sucursales set, so it matches any branch in
            ' that set rather than a single value.
            QrFact.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Param.Sucursales))
            QrFact.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            ' The lower bound is inclusive. For example, FechaDesde = 1 March and FechaHasta = 31
            ' March select stamps from 1 March 00:00 up to, but not including, 1 April 00:00.
            QrFact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            ' FechaHasta is moved forward one day so invoices stamped at any time on the last
            ' day match. With <, a row stamped exactly at midnight of the next day does not
            ' match.
            QrFact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))

            ' Open runs the query. When it returns True, the rows are in QrFact.Data.
            If QrFact.Open Then

                ' Each row is read by column name, so these names must match the selected fields.
                ' None of those fields has an alias, so they keep their table column names.
                Lst = (From CRow In QrFact.Data.Rows Select New TRegBoletaLocalFact With {
                       .Suc_Id = CRow("Suc_Id"),
                       .Bodega_Id = CRow("Bodega_Id"),
                       .Factura_Id = CRow("Factura_Id"),
                       .Suc_Nombre = CRow("Suc_Nombre"),
                       .Fecha = CRow("Factura_Fecha"),
                       .Boleta_Id = CRow("Boleta_Id")
                       }).ToList

                Return Lst

            Else
                ' On a failed Open the query's own error text is saved and kept in _MsgError, and
                ' the empty list is returned.
                Metodos.Save_Msg(Me, QrFact.MSG_Error, "Lista")
                Me._MsgError = QrFact.MSG_Error
                Return Lst
            End If


        Catch ex As Exception
            ' Any exception, including one raised while mapping rows, ends the same way: the
            ' message is recorded and the empty list is returned.
            Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return Lst
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when the union opened and its table was added to _Data. _Cols must already
    ''' hold Emp_Id, Suc_Id, Boleta_Id and Bodega_Id, because every branch filters on them. Each
    ''' successful call adds a table named Facturas to _Data.
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal() As Boolean

        Try

            ' All five queries and the union share the transaction's connection. The union
            ' combines the queries into one result.
            Dim UnionSql As New TUnion(Me._Transaccion.Conexion)
            Dim QrEnc As New TQuery(Me._Transaccion.Conexion)
            Dim QrEnc_Conce As New TQuery(Me._Transaccion.Conexion)
            Dim QrEnc_Ajuste As New TQuery(Me._Transaccion.Conexion)
            Dim QrEnc_Fact_Ajus As New TQuery(Me._Transaccion.Conexion)
            Dim QrEnc_Prov As New TQuery(Me._Transaccion.Conexion)

            '' TExpOperation
            Dim OpeTo1 As New TExpOperation(New TField("A", "Factura_Total"), OperacionExp.Suma, New TField("A", "Nota_Total"))
            Dim OpeTo2 As New TExpOperation(OpeTo1, OperacionExp.Suma, New TField("A", "Factura_Bonificacion_Monto"))
            ' Builds a grand total aliased Total_Factura for the Tipo 0 row: Factura_Total +
            ' Nota_Total + Factura_Bonificacion_Monto + Nota_Costo_Total. For example, 1000 + 50 +
            ' 20 + 10 = 1080.
            Dim OpeTo As New TExpOperation(OpeTo2, OperacionExp.Suma, New TField("A", "Nota_Costo_Total"), "Total_Factura")
            Dim Param As New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)
            ' The company parameters are loaded before the query is assembled, because their
            ' Validar_Totales_Factura_Proveedor flag decides whether the Tipo 1 branch is built
            ' and added.
            Param.Load(Me._Cols.Emp_Id)

            ' Every branch selects 16 columns in the same order: Tipo, seven key and date fields,
            ' six amounts, then the grand total. UNION ALL matches columns by position, and the
            ' result takes its column names from this first SELECT. That is why later branches can
            ' leave a value unnamed, as with TValue(0).
            QrEnc.Selected(New TValue(0, "Tipo"))
            QrEnc.Selected(New TField("A", "Emp_Id"))
            QrEnc.Selected(New TField("A", "Suc_Id"))
            QrEnc.Selected(New TField("A", "Boleta_Id"))
            QrEnc.Selected(New TField("A", "Bodega_Id"))
            QrEnc.Selected(New TField("A", "Factura_Id"))
            QrEnc.Selected(New TField("A", "Prov_Id"))
            QrEnc.Selected(New TField("A", "Factura_Fecha"))
            QrEnc.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
            QrEnc.Selected(New TField("A", "Factura_Subtotal_Gravado", "St_Grv"))
            QrEnc.Selected(New TField("A", "Factura_Subtotal_Exento", "St_Ext"))
            QrEnc.Selected(New TField("A", "Factura_Descuento_Gravado", "Dsc_Grv"))
            QrEnc.Selected(New TField("A", "Factura_Descuento_Exento", "Dsc_Ext"))
            QrEnc.Selected(New TField("A", "Factura_Impuesto", "Imp"))
            QrEnc.Selected(New TField("A", "Factura_Total", "Total"))
            QrEnc.Selected(OpeTo)

            QrEnc.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

            ' All branches repeat these four key filters, so each branch reads the same header
            ' rows and differs only in which amount columns it exposes.
            QrEnc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            QrEnc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            QrEnc.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
            QrEnc.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))

            ' The Tipo 1 branch exists only when the company flag is set. It exposes the
            ' provider-declared amounts next to the recorded invoice amounts.
            If Param.Param.Validar_Totales_Factura_Proveedor Then

                QrEnc_Prov.Selected(New TValue(1, "Tipo"))
                QrEnc_Prov.Selected(New TField("A", "Emp_Id"))
                QrEnc_Prov.Selected(New TField("A", "Suc_Id"))
                QrEnc_Prov.Selected(New TField("A", "Boleta_Id"))
                QrEnc_Prov.Selected(New TField("A", "Bodega_Id"))
                QrEnc_Prov.Selected(New TField("A", "Factura_Id"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Id"))
                ' Prov_Fecha is aliased as Factura_Fecha so the provider date lands in the same
                ' position and under the same name as the date in the other branches.
                QrEnc_Prov.Selected(New TField("A", "Prov_Fecha", "Factura_Fecha"))
                QrEnc_Prov.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Subtotal_Gravado", "St_Grv"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Subtotal_Exento", "St_Ext"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Descuento_Gravado", "Dsc_Grv"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Descuento_Exento", "Dsc_Ext"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Impuesto", "Imp"))
                QrEnc_Prov.Selected(New TField("A", "Prov_Total", "Total"))
                ' Prov_Total fills both Total and the Total_Factura position, so this row's grand
                ' total is the provider total itself.
                QrEnc_Prov.Selected(New TField("A", "Prov_Total", "Total_Factura"))


                QrEnc_Prov.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
                QrEnc_Prov.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                QrEnc_Prov.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                QrEnc_Prov.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
                QrEnc_Prov.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))

            End If

            ' Tipo 2 carries the Nota_* amounts of each invoice.
            QrEnc_Conce.Selected(New TValue(2, "Tipo"))
            QrEnc_Conce.Selected(New TField("A", "Emp_Id"))
            QrEnc_Conce.Selected(New TField("A", "Suc_Id"))
            QrEnc_Conce.Selected(New TField("A", "Boleta_Id"))
            QrEnc_Conce.Selected(New TField("A", "Bodega_Id"))
            QrEnc_Conce.Selected(New TField("A", "Factura_Id"))
            QrEnc_Conce.Selected(New TField("A", "Prov_Id"))
            QrEnc_Conce.Selected(New TField("A", "Factura_Fecha"))
            QrEnc_Conce.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Subtotal_Gravado", "St_Grv"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Subtotal_Exento", "St_Ext"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Descuento_Gravado", "Dsc_Grv"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Descuento_Exento", "Dsc_Ext"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Impuesto", "Imp"))
            QrEnc_Conce.Selected(New TField("A", "Nota_Total", "Total"))
            ' An unnamed 0 keeps the Total_Factura position filled. In this branch there is no
            ' grand total.
            QrEnc_Conce.Selected(New TValue(0))

            QrEnc_Conce.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

            QrEnc_Conce.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            QrEnc_Conce.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            QrEnc_Conce.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
            QrEnc_Conce.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))

            ' Tipo 3 carries the bonificación amounts. Only the two subtotals and the total have
            ' source columns; the discount and tax positions are constant zeros.
            QrEnc_Ajuste.Selected(New TValue(3, "Tipo"))
            QrEnc_Ajuste.Selected(New TField("A", "Emp_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Suc_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Boleta_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Bodega_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Prov_Id"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Fecha"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Bonificacion_Monto_Grv", "St_Grv"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Bonificacion_Monto_Ext", "St_Ext"))
            QrEnc_Ajuste.Selected(New TValue(0, "Dsc_Grv"))
            QrEnc_Ajuste.Selected(New TValue(0, "Dsc_Ext"))
            QrEnc_Ajuste.Selected(New TValue(0, "Imp"))
            QrEnc_Ajuste.Selected(New TField("A", "Factura_Bonificacion_Monto", "Total"))
            QrEnc_Ajuste.Selected(New TValue(0))

            QrEnc_Ajuste.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

            QrEnc_Ajuste.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            QrEnc_Ajuste.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            QrEnc_Ajuste.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
            QrEnc_Ajuste.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))

            ' Tipo 4 carries the Nota_Costo_* amounts of each invoice.
            QrEnc_Fact_Ajus.Selected(New TValue(4, "Tipo"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Emp_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Suc_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Boleta_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Bodega_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Factura_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Prov_Id"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Factura_Fecha"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Factura_Fecha_Vencimiento"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Subtotal_Gravado", "St_Grv"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Subtotal_Exento", "St_Ext"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Descuento_Gravado", "Dsc_Grv"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Descuento_Exento", "Dsc_Ext"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Impuesto", "Imp"))
            QrEnc_Fact_Ajus.Selected(New TField("A", "Nota_Costo_Total", "Total"))
            QrEnc_Fact_Ajus.Selected(New TValue(0))

            QrEnc_Fact_Ajus.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))

            QrEnc_Fact_Ajus.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            QrEnc_Fact_Ajus.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            QrEnc_Fact_Ajus.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
            QrEnc_Fact_Ajus.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))

            ' The ordering is attached to the last branch and names result columns with an empty
            ' table prefix. This groups each invoice's rows in Tipo order, for example 0, 1, 2, 3,
            ' 4 for one invoice and then the same for the next.
            QrEnc_Fact_Ajus.OrdenBy("", "Factura_Id", TipoOrden.Ascendente)
            QrEnc_Fact_Ajus.OrdenBy("", "Tipo", TipoOrden.Ascendente)

            ' UNION ALL keeps every row without a duplicate-removal pass. Rows from different
            ' branches already differ by Tipo.
            UnionSql.Aplicar_Union_All = True
            UnionSql.AddSql(QrEnc)
            ' This test must mirror the one that built QrEnc_Prov. Otherwise the union would
            ' include a query that has no columns or filters.
            If Param.Param.Validar_Totales_Factura_Proveedor Then
                UnionSql.AddSql(QrEnc_Prov)
            End If
            UnionSql.AddSql(QrEnc_Conce)
            UnionSql.AddSql(QrEnc_Ajuste)
            UnionSql.AddSql(QrEnc_Fact_Ajus)

            If UnionSql.Open Then

                ' The table is named before it is added, so consumers of _Data can look it up as
                ' Facturas.
                UnionSql.Data.TableName = "Facturas"
                Me._Data.Tables.Add(UnionSql.Data)

                Return True

            Else
                ' A failed Open records the union's error under the method name and returns False
                ' without touching _Data.
                Metodos.Save_Msg(Me, UnionSql.MSG_Error, "ObtenerFacturasBoletaLocal")
                Me._MsgError = UnionSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the label, and the method returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
