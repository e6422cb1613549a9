' Builds a report of article quantities held as committed, per branch and warehouse, next to
' current stock. Generar_Query fills up to four subqueries: approved CEDI orders, processed CEDI
' orders with dispatches not yet invoiced and, when a company parameter allows it, presales and
' express orders. These subqueries go into the _Union created by the constructor. The union is
' then read as TMP and left-joined to article, branch, warehouse and stock tables to get names and
' existences. Every subquery selects the same nine columns in the same order, which the union
' depends on. LlenarDataSet stores a copy of the resulting table in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Public Class TRepInv_ArticulosConComprometido
    Inherits TReporteBase
    ''' <summary>
    ''' Passes the parameters and the dataset name "DsReportes" to the base class, and creates the
    ''' TUnion on the transaction's connection so that Generar_Query can add its subqueries to it.
    ''' </summary>
    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        _Union = New TUnion(Transaccion.Conexion)
    End Sub
    Protected Overrides Sub Generar_Query()
        Dim lParametrosEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)
        ' The flag is true only when the parameter value is exactly "SI". Any other value leaves
        ' the presale and express subqueries out of the union entirely.
        Dim lComprometer_Existencia_Express_Preventa As Boolean = IIf(lParametrosEmpresa.ParametroValor(_Param.Empresa, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)

        ' All four queries are created here, but Q3 and Q4 are only built and unioned when the
        ' flag is set.
        Dim Q1 As New TQuery(_Transaccion.Conexion)
        Dim Q2 As New TQuery(_Transaccion.Conexion)
        Dim Q3 As New TQuery(_Transaccion.Conexion)
        Dim Q4 As New TQuery(_Transaccion.Conexion)

        Dim Q_Inv_Despacho_Encabezado As TJoin

        ' No column of B is selected. This join only decides which orders appear, and only
        ' the first dispatch header of each order is matched.
        Q_Inv_Despacho_Encabezado = New TJoin(TTipoJoin.Inner, "Inv_Despacho_Encabezado", "B", True)
        ' The dispatch header is matched to the order on company, CEDI, branch and order number.
        Q_Inv_Despacho_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Q_Inv_Despacho_Encabezado.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TField("B", "Cedi_Id"))
        Q_Inv_Despacho_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        Q_Inv_Despacho_Encabezado.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
        ' Matching only the lowest SubPedido_Id keeps rows from multiplying. An order with
        ' dispatch sub-orders 1, 2 and 3 joins header 1 once, so each of its detail lines appears
        ' once instead of three times.
        Q_Inv_Despacho_Encabezado.Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("", "(select min(D.SubPedido_Id) from Inv_Despacho_Encabezado D where D.Emp_Id = B.Emp_Id and D.Cedi_Id = B.Cedi_Id and D.Suc_Id = B.Suc_Id and D.Pedido_Id = B.Pedido_Id)"))

        Dim Q_Pedido_Detalle As TJoin
        ' Order detail is joined on company, branch and order only, not on CEDI.
        Q_Pedido_Detalle = New TJoin(TTipoJoin.Left, "Pedido_Detalle", "C", True)
        Q_Pedido_Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Q_Pedido_Detalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        Q_Pedido_Detalle.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("C", "Pedido_Id"))

        With Q1
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            ' Cedi_Id is exported as Suc_Id and the order's own branch as Suc_Origen. The outer
            ' query therefore groups by the CEDI that holds the stock and shows the requesting
            ' branch as "Sucursal Origen".
            .Selected(New TField("A", "Cedi_Id", "Suc_Id"))
            .Selected(New TField("A", "Bodega_Cedi", "Bodega_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Origen"))
            .Selected(New TField("A", "Pedido_Id", "Documento"))
            ' The apply date is used unless it holds the 1900-01-01 marker. In that case the
            ' creation date is reported instead.
            .Selected(New TField("", "case when A.Pedido_Fecha_Aplica <> '1900-01-01' then A.Pedido_Fecha_Aplica else A.Pedido_Fecha_Crea end", "Fecha"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Detalle_Cantidad", "Cantidad"))
            .From(New TFrom("Pedido_Encabezado", "A", True))
            .From(Q_Inv_Despacho_Encabezado)
            .From(Q_Pedido_Detalle)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The branch and warehouse selections are compared with the order's CEDI and CEDI
            ' warehouse, not with the branch that placed the order.
            .Where(New TField("A", "Cedi_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Bodega_Cedi"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            ' The article filter is added only when Articulos has a value. Otherwise every article
            ' qualifies. The same rule is repeated in each subquery.
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' These conditions test columns of the left-joined detail, so orders without a
            ' matching committed line of positive quantity are dropped just as with an inner join.
            .Where(New TField("C", "Detalle_Comprometido"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("C", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        Dim Q_Inv_Despacho_Encabezado2 As TJoin
        ' Unlike the first dispatch join, there is no minimum-sub-order restriction here. Every
        ' sub-order of a processed order contributes its own detail lines.
        Q_Inv_Despacho_Encabezado2 = New TJoin(TTipoJoin.Left, "Inv_Despacho_Encabezado", "B", True)
        Q_Inv_Despacho_Encabezado2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Q_Inv_Despacho_Encabezado2.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TField("B", "Cedi_Id"))
        Q_Inv_Despacho_Encabezado2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        Q_Inv_Despacho_Encabezado2.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))

        Dim Q_Inv_Despacho_Detalle As TJoin
        ' Dispatch detail is matched on all five keys, including SubPedido_Id, so each line stays
        ' with the sub-order it belongs to.
        Q_Inv_Despacho_Detalle = New TJoin(TTipoJoin.Left, "Inv_Despacho_Detalle", "C", True)
        Q_Inv_Despacho_Detalle.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Q_Inv_Despacho_Detalle.Where(New TField("B", "Cedi_Id"), OperadoresFiltros.Igual, New TField("C", "Cedi_Id"))
        Q_Inv_Despacho_Detalle.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        Q_Inv_Despacho_Detalle.Where(New TField("B", "Pedido_Id"), OperadoresFiltros.Igual, New TField("C", "Pedido_Id"))
        Q_Inv_Despacho_Detalle.Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("C", "SubPedido_Id"))


        With Q2
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Cedi_Id", "Suc_Id"))
            .Selected(New TField("A", "Bodega_Cedi", "Bodega_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Origen"))
            .Selected(New TField("A", "Pedido_Id", "Documento"))
            .Selected(New TField("", "case when A.Pedido_Fecha_Aplica <> '1900-01-01' then A.Pedido_Fecha_Aplica else A.Pedido_Fecha_Crea end", "Fecha"))
            .Selected(New TField("C", "Articulo_Id"))
            ' For processed orders, the quantity comes from the dispatch detail's
            ' Detalle_Cantidad_Pedida rather than from the order detail.
            .Selected(New TField("C", "Detalle_Cantidad_Pedida", "Cantidad"))
            .From(New TFrom("Pedido_Encabezado", "A", True))
            .From(Q_Inv_Despacho_Encabezado2)
            .From(Q_Inv_Despacho_Detalle)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Cedi_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Bodega_Cedi"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            ' This branch covers orders in state PR whose dispatch is in one of the four listed
            ' states and is still marked as not invoiced.
            .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("PR"))
            .Where(New TField("B", "Desp_Estado"), OperadoresFiltros.En, New TConjunto("'PR','CO','PK','AU'"))
            .Where(New TField("B", "Desp_Facturado"), OperadoresFiltros.Igual, New TValue(0))
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("C", "Detalle_Comprometido"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("C", "Detalle_Cantidad_Pedida"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        Dim Q_PV_Preventa_Detalle As TJoin
        Dim Q_Exp_SubOrden_Detalle_Par As TJoin
        Dim Q_Parametro_Sucursal_Par As TJoin
        If lComprometer_Existencia_Express_Preventa = True Then


            ' Presale lines are matched to their header on company, document type, branch and
            ' presale number.
            Q_PV_Preventa_Detalle = New TJoin(TTipoJoin.Left, "PV_Preventa_Detalle", "B", True)
            Q_PV_Preventa_Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q_PV_Preventa_Detalle.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            Q_PV_Preventa_Detalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Q_PV_Preventa_Detalle.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TField("B", "Preventa_Id"))

            With Q3
                .Selected(New TValue("'Preventa'", "TipoDoc"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                ' The constant -1 fills Suc_Origen so the column layout matches the other
                ' subqueries. Through the ISNULL in the outer query, "Sucursal Origen" stays blank
                ' unless Sucursal holds a row with that id.
                .Selected(New TValue(-1, "Suc_Origen"))
                .Selected(New TField("A", "Preventa_Id", "Documento"))
                ' Presales take their date from the detail line, not the header, so lines of one
                ' presale may show different dates.
                .Selected(New TField("B", "Detalle_Fecha", "Fecha"))
                .Selected(New TField("B", "Articulo_Id"))
                .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
                .From(New TFrom("PV_Preventa_Encabezado", "A", True))
                .From(Q_PV_Preventa_Detalle)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
                .Where(New TField("A", "Preventa_Tipo"), OperadoresFiltros.Igual, New TValue(0)) 'preventa = 0 ,los expres son tipo=1
                ' Only presales whose Estado is 0 or 1 count as committed.
                .Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("0,1"))
                If _Param.Articulos <> "" Then
                    .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If
                .Where(New TField("B", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
            End With


            ' Express sub-order lines are matched to the order on company, CC_Id and order number.
            ' The branch comes from the line, not from the header.
            Q_Exp_SubOrden_Detalle_Par = New TJoin(TTipoJoin.Left, "Exp_SubOrden_Detalle_Par", "B", True)
            Q_Exp_SubOrden_Detalle_Par.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q_Exp_SubOrden_Detalle_Par.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))
            Q_Exp_SubOrden_Detalle_Par.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))

            ' This inner join, combined with the Parametro_Nombre filter below, looks up each
            ' line's branch billing warehouse. Lines from a branch without a Bodega_Facturacion
            ' parameter are dropped.
            Q_Parametro_Sucursal_Par = New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "E", True)
            Q_Parametro_Sucursal_Par.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Q_Parametro_Sucursal_Par.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            'Comprometidos de la Express en estado Forzada= 'O' o Entregada='D', las factura automaticamente
            With Q4
                .Selected(New TValue("'Express'", "TipoDoc"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("B", "Suc_Id"))
                ' For express orders the warehouse is the branch's billing warehouse taken from
                ' the parameter value. The warehouse selection at the end of this query is also
                ' tested against that value.
                .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
                .Selected(New TValue(-1, "Suc_Origen"))
                .Selected(New TField("A", "Orden_Id", "Documento"))
                .Selected(New TField("A", "Orden_Fin_Registro", "Fecha"))
                .Selected(New TField("B", "Articulo_Id"))
                ' Express quantities are the amounts pending invoicing, and only lines with a
                ' positive Detalle_Facturar are kept.
                .Selected(New TField("B", "Detalle_Facturar", "Cantidad"))
                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(Q_Exp_SubOrden_Detalle_Par)
                .From(Q_Parametro_Sucursal_Par)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Estatus_id"), OperadoresFiltros.En, New TConjunto("'O','D'"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                If _Param.Articulos <> "" Then
                    .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If

                .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
                .Where(New TField("E", "Parametro_Valor"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
                .Where(New TField("B", "Detalle_Facturar"), OperadoresFiltros.Mayor, New TValue(0))
            End With


        End If

        ' The two CEDI order queries are always part of the union. Presales and express orders are
        ' appended only under the same flag that built them.
        _Union.AddSql(Q1)
        _Union.AddSql(Q2)

        If lComprometer_Existencia_Express_Preventa = True Then
            _Union.AddSql(Q3)
            _Union.AddSql(Q4)
        End If

        ' All lookups are left joins, so a union row survives with null names or stock when its
        ' article, branch or warehouse has no master record.
        Dim Q_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
        Q_Articulo.Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Q_Articulo.Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        Dim Q_Sucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        Q_Sucursal.Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
        Q_Sucursal.Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

        Dim Q_Sucursal2 As New TJoin(TTipoJoin.Left, "Sucursal", "S2", True)
        Q_Sucursal2.Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S2", "Emp_Id"))
        Q_Sucursal2.Where(New TField("TMP", "Suc_Origen"), OperadoresFiltros.Igual, New TField("S2", "Suc_Id"))

        ' Warehouses are keyed by branch plus warehouse id, so the same Bodega_Id under two
        ' branches resolves to different names.
        Dim Q_Bodega As New TJoin(TTipoJoin.Left, "Bodega", "C", True)
        Q_Bodega.Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Q_Bodega.Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        Q_Bodega.Where(New TField("TMP", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))

        ' Stock is read per branch, warehouse and article. For a CEDI order the branch is the
        ' CEDI, per the column mapping above. An article with no row here shows null existences.
        Dim Q_Articulo_x_Bodega As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
        Q_Articulo_x_Bodega.Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
        Q_Articulo_x_Bodega.Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxB", "Suc_Id"))
        Q_Articulo_x_Bodega.Where(New TField("TMP", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxB", "Bodega_Id"))
        Q_Articulo_x_Bodega.Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))

        With _Query
            .Selected(New TField("TMP", "Suc_Id", "'Id Sucursal'"))
            .Selected(New TField("S", "Suc_Nombre", "'Nombre Sucursal'"))
            .Selected(New TField("TMP", "Bodega_Id", "'Id Bodega'"))
            .Selected(New TField("C", "Bodega_Nombre", "'Nombre Bodega'"))
            .Selected(New TField("TMP", "Articulo_Id", "'Id Artículo'"))
            .Selected(New TField("B", "Articulo_Nombre", "'Nombre Artículo'"))
            .Selected(New TField("TMP", "TipoDoc", "'Tipo Movimiento'"))
            .Selected(New TField("TMP", "Documento", "'Número Documento'"))
            ' The date is formatted as text in day/month/year with a 24-hour time. Sorting uses
            ' Documento, not this text.
            .Selected(New TField("", "format(TMP.Fecha,'dd/MM/yyyy HH:mm:ss')", "'Fecha'"))
            ' When the origin branch is not found, the column holds blank text instead of null.
            .Selected(New TIsNull(New TField("S2", "Suc_Nombre"), New TValue(""), "'Sucursal Origen'"))
            .Selected(New TField("TMP", "Cantidad", "'Comprometidos'"))
            .Selected(New TField("AxB", "AxB_Existencia", "'Existencias'"))

            .From(New TFrom(_Union, "TMP"))
            .From(Q_Articulo)
            .From(Q_Articulo_x_Bodega)
            .From(Q_Sucursal)
            .From(Q_Bodega)
            .From(Q_Sucursal2)

            .Where(New TField("TMP", "Cantidad"), OperadoresFiltros.Mayor, New TValue(0))

            ' Output is grouped for reading by branch, then warehouse, then article, then document
            ' number, all ascending.
            .OrdenBy(New TField("TMP", "Suc_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Bodega_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Articulo_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Documento"), TipoOrden.Ascendente)

        End With

    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing. Otherwise the table is renamed before copying, so the copy
    ''' added to _Datos carries the name "ArticulosConComprometido".
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "ArticulosConComprometido"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dt_Enc As New DataTable("ArticulosConComprometido")

        ' DataTable.Copy gives a separate table with Dt's schema, rows and name. The table stored
        ' in _Datos is therefore independent of Dt.
        Dt_Enc = Dt.Copy
        Return Dt_Enc
    End Function
End Class
