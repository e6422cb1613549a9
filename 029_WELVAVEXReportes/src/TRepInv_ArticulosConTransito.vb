' Builds the articles-in-transit report for the chosen company, branches, warehouses and,
' optionally, articles. Each row gives a quantity on its way to a warehouse, the document it comes
' from and the stock held there. Generar_Query builds ten branch queries, one per kind of
' document, and reduces each to the same nine columns. It adds them to _Union, which the
' constructor creates, and wraps that union as derived table TMP inside _Query. _Query then joins
' TMP to the article, branch, warehouse and stock tables for names and stock. LlenarDataSet names
' the DataTable it receives and stores a copy in _Datos, and Obtener_Bodega separately reads the
' selected warehouse keys using the same parameters.
Option Explicit On
Imports WELVAVEX.AccesoDatos
Imports System.Data

''' <summary>
''' Report class whose work runs through the two overridden members. The fields _Param,
''' _Transaccion, _Query, _Union and _Datos hold the report parameters, the connection, the outer
''' query, the combined subqueries and the output dataset.
''' </summary>
Public Class TRepInv_ArticulosConTransito
    Inherits TReporteBase
    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base constructor, then
    ''' creates _Union. Generar_Query adds its branch queries to _Union and reads it as TMP, so the
    ''' object has to exist before that method runs.
    ''' </summary>
    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        _Union = New WELVAVEX.AccesoDatos.TUnion(Transaccion.Conexion)
    End Sub
    ''' <summary>
    ''' Every branch query below selects, in this order, TipoDoc, Emp_Id, Suc_Id, Bodega_Id,
    ''' Suc_Origen, Documento, Fecha, Articulo_Id and Cantidad, so that their rows line up when
    ''' combined in _Union. Adding, dropping or reordering a column in one branch means doing the
    ''' same in all ten. Branches whose document has no sending branch put -1 in Suc_Origen, and the
    ''' outer _Query reads all these columns through the alias TMP.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' Aquí se Genera el Select del Reporte
        Dim QDocumentos As New TQuery(_Transaccion.Conexion)
        Dim QOrigen As New TQuery(_Transaccion.Conexion)
        Dim QDestinoOrigen As New TQuery(_Transaccion.Conexion)
        ' QDestinoOrigenDark is never added to the union; it only supplies the list of suggestion
        ' ids for the NOT IN filter of QDestinoOrigen.
        Dim QDestinoOrigenDark As New TQuery(_Transaccion.Conexion)
        Dim QDestino As New TQuery(_Transaccion.Conexion)
        Dim QDestinoDark As New TQuery(_Transaccion.Conexion)
        Dim QPedido As New TQuery(_Transaccion.Conexion)
        Dim QDocumentosDark As New TQuery(_Transaccion.Conexion)
        Dim QNotaCredito As New TQuery(_Transaccion.Conexion)
        Dim QPedidoDespacho As New TQuery(_Transaccion.Conexion)
        Dim QNotaCompra As New TQuery(_Transaccion.Conexion)

        ' Warehouse of the document's own branch and warehouse (alias A), shared by QDocumentos
        ' and QOrigen. It is a left join, but both queries test L.Suc_Id and L.Bodega_Id against
        ' the chosen lists. A row with no matching warehouse has NULL there and drops out, so in
        ' practice it acts as an inner join.
        Dim JbodegaSugerido As New TJoin(TTipoJoin.Left, "Bodega", "L", True)
        With JbodegaSugerido
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("L", "Suc_Id"))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("L", "Bodega_Id"))
        End With

        ' Finds the warehouse from alias C's branch and alias E's Parametro_Valor, so any query
        ' using it must bind C to a row with Suc_Id and E to Parametro_Sucursal. QDestinoOrigen,
        ' QDestino, QDestinoDark and QPedido share this one object, with C being Sugerido_Detalle
        ' or Pedido_Encabezado, so a change here alters all four branches.
        Dim JbodegaDarkStore As New TJoin(TTipoJoin.Left, "Bodega", "L", True)
        With JbodegaDarkStore
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("L", "Suc_Id"))
            .Where(New TField("E", "Parametro_Valor"), OperadoresFiltros.Igual, New TField("L", "Bodega_Id"))
        End With

        ' Matches the destination branch and warehouse of a movement rather than its source, so
        ' the branch and warehouse filters of QDocumentosDark apply to the receiving side.
        Dim JbodegaDestino As New TJoin(TTipoJoin.Left, "Bodega", "L", True)
        With JbodegaDestino
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("A", "Suc_Destino"), OperadoresFiltros.Igual, New TField("L", "Suc_Id"))
            .Where(New TField("A", "Bodega_Destino"), OperadoresFiltros.Igual, New TField("L", "Bodega_Id"))
        End With

        ' Same shape as JbodegaDarkStore but takes the branch from alias A. QNotaCredito,
        ' QPedidoDespacho and QNotaCompra use it; there A is Pedido_Encabezado and E is the
        ' parameter row joined through the order detail.
        Dim JbodegaDestinoDark As New TJoin(TTipoJoin.Left, "Bodega", "L", True)
        With JbodegaDestinoDark
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("L", "Suc_Id"))
            .Where(New TField("E", "Parametro_Valor"), OperadoresFiltros.Igual, New TField("L", "Bodega_Id"))
        End With

        Dim JDetalleOrdenLocal As New TJoin(TTipoJoin.Left, "Orden_Local_Detalle", "B", True)
        With JDetalleOrdenLocal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))
        End With
        ' Looks for a row linking this local order to a suggestion. The Tipo_Doc = 'LOC' test sits
        ' in the join condition rather than in WHERE, so orders with no such link still come
        ' through with NULL C columns, which QDocumentos then tests.
        Dim JSugeridoPedido As New TJoin(TTipoJoin.Left, "Sugerido_Pedido_Orden_Detalle", "C", True)
        With JSugeridoPedido
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("C", "Documento_id"))
            .Where(New TField("C", "Tipo_Doc"), OperadoresFiltros.Igual, New TValue("LOC"))
        End With
        ' Local orders in state 'AP' with detail lines flagged in transit, reported against the
        ' order's own branch and warehouse with no sending branch.
        With QDocumentos
            .Selected(New TValue("'Orden Local'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Orden_Id", "Documento"))
            .Selected(New TField("A", "Orden_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            ' Pending quantity is ordered minus cancelled minus received, plus the bonus units
            ' still to receive, clamped at zero. With Cantidad 10, Cancelado 2, Recibido 5,
            ' Bonifica 3 and Recibido_Bonifica 1 this gives 10-2-5+(3-1)=5. With 10, 2, 9 and no
            ' bonus the raw -1 becomes 0, and the outer Cantidad > 0 filter then drops the line.
            ' The lowercase b in this raw text must match the detail join's alias.
            .Selected(New TField("", "case when (b.Detalle_Cantidad-b.Detalle_Cancelado-b.Detalle_Recibido+(b.Detalle_Bonifica-b.Detalle_Recibido_Bonifica))>0 then b.Detalle_Cantidad-b.Detalle_Cancelado-b.Detalle_Recibido+(b.Detalle_Bonifica-b.Detalle_Recibido_Bonifica) else 0 end", "Cantidad"))

            .From(New TFrom("Orden_Local_Encabezado", "A", True))
            .From(JDetalleOrdenLocal)
            .From(JSugeridoPedido)
            .From(JbodegaSugerido)
            ' The company, branch and warehouse filters recur in every branch. The branch and
            ' warehouse tests read alias L, the joined warehouse, rather than the document header.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            ' An empty article list adds no filter, so every article in transit is reported; each
            ' branch below repeats this same test.
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            ' Only detail lines with Detalle_Transito = 1 count as in transit here.
            .Where(New TField("B", "Detalle_Transito"), OperadoresFiltros.Igual, New TValue(1))
            ' Keeps only orders with no suggestion-link row. A local order linked to a suggestion
            ' can therefore show up only through the suggestion branches QDestino and
            ' QDestinoDark, and is not counted here as well.
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
        End With

        Dim JDetalleOrdenExterior As New TJoin(TTipoJoin.Left, "Orden_Exterior_Detalle", "B", True)
        With JDetalleOrdenExterior
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))
        End With

        ' Foreign orders in state 'AP' or 'AF' with in-transit lines. Unlike QDocumentos, there is
        ' no bonus term and no suggestion-link exclusion.
        With QOrigen
            .Selected(New TValue("'Orden Exterior'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Orden_Id", "Documento"))
            .Selected(New TField("A", "Orden_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            ' Remaining quantity clamped at zero: Cantidad 8, Cancelado 1 and Recibido 3 give 4.
            ' If Recibido were 8, the raw -1 would become 0.
            .Selected(New TField("", "case when (b.Detalle_Cantidad-b.Detalle_Cancelado-b.Detalle_Recibido)>0 then b.Detalle_Cantidad-b.Detalle_Cancelado-b.Detalle_Recibido else 0 end", "Cantidad"))

            .From(New TFrom("Orden_Exterior_Encabezado", "A", True))
            .From(JDetalleOrdenExterior)
            .From(JbodegaSugerido)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Orden_Estado"), OperadoresFiltros.En, New TConjunto("'AP','AF'"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("B", "Detalle_Transito"), OperadoresFiltros.Igual, New TValue(1))
        End With

        ' Used only as an existence test: QDestinoOrigen keeps suggestions that have no row here.
        Dim JSugeridoMonitor As New TJoin(TTipoJoin.Left, "Sugerido_Monitor_Distribucion", "B", True)
        With JSugeridoMonitor
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("B", "Sugerido_Id"))
        End With

        Dim JSugeridoDetalle As New TJoin(TTipoJoin.Left, "Sugerido_Detalle", "C", True)
        With JSugeridoDetalle
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("C", "Sugerido_Id"))
        End With

        ' Provider of each suggestion detail line. Its Prov_Distribuye flag decides which
        ' suggestion branch a line can reach: 1 in QDestinoOrigen, 0 in QDestino and QDestinoDark.
        Dim JProveedor As New TJoin(TTipoJoin.Left, "Proveedor", "D", True)
        With JProveedor
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("C", "Proveedor_Id"), OperadoresFiltros.Igual, New TField("D", "Prov_Id"))
        End With
        ' Brings in every parameter row of the detail line's branch. Each query using it narrows E
        ' to Parametro_Nombre 'Bodega_RecepcionMercaderia', whose Parametro_Valor becomes
        ' Bodega_Id and is matched to a warehouse through JbodegaDarkStore. Without that
        ' narrowing, each line would repeat once per parameter of its branch.
        Dim JParametrosSuc As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "E", True)
        With JParametrosSuc
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
        End With

        ' Branch of the local order, so QDestinoOrigenDark can keep only orders whose branch has
        ' Suc_Cedi = 1.
        Dim JSucursalCedi As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        With JSucursalCedi
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        With QDestinoOrigenDark
            ' Pulls a number out of the order's observation text. For an observation
            ' "Sugerido:125", CHARINDEX finds ':' at position 9 and SUBSTRING takes up to 20
            ' characters from position 10, giving "125", which CONVERT turns into 125. The text
            ' after the colon therefore has to convert to int for every row that passes the
            ' filters below.
            .Selected(New TField("", "convert(int,(substring( Orden_Observacion, CHARINDEX(':',Orden_Observacion,0)+1,20)))"))
            .From(New TFrom("Orden_Local_Encabezado", "A", True))
            .From(JSucursalCedi)
            ' Parecido is applied to Orden_Observacion with the value "sugerido", and only orders
            ' in state 'AN' are read.
            .Where(New TField("A", "Orden_Observacion"), OperadoresFiltros.Parecido, New TConjunto("sugerido"))
            .Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AN"))
            ' Requires a colon in the text. Without it, CHARINDEX returns 0, the substring would
            ' start at position 1, and the whole observation would be converted.
            .Where(New TField("", "CHARINDEX(':',Orden_Observacion,0)"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("S", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))
        End With

        ' Suggestions in state 'AP' with Sugerido_Recibe_CEDI not 0 and a distributing provider.
        ' They are reported for the detail line's branch and reception warehouse, with Sugerido_Id
        ' as the document number and no sending branch.
        With QDestinoOrigen
            .Selected(New TValue("'Sugerido'", "TipoDoc"))
            .Selected(New TField("C", "Emp_Id"))
            .Selected(New TField("C", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("C", "Sugerido_Id", "Documento"))
            .Selected(New TField("A", "Sugerido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("C", "Articulo_Id"))
            ' Quantity is the detail's Cantidad minus Bonificado, so 12 ordered with 2 bonus gives
            ' 10. A matching filter below keeps only lines where this difference is above zero.
            .Selected(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado"), "Cantidad"))
            .From(New TFrom("Sugerido_Encabezado", "A", True))
            .From(JSugeridoMonitor)
            .From(JSugeridoDetalle)
            .From(JProveedor)
            .From(JParametrosSuc)
            .From(JbodegaDarkStore)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            .Where(New TField("A", "Sugerido_Recibe_CEDI"), OperadoresFiltros.Diferente, New TValue(0))
            ' Excludes every suggestion id produced by QDestinoOrigenDark. No value is passed
            ' here; the subquery supplies the list.
            .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.No_En, Nothing, QDestinoOrigenDark)
            ' Keeps only suggestions with no Sugerido_Monitor_Distribucion row. QPedido reads that
            ' table through the orders it points to.
            .Where(New TField("B", "Sugerido_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado")), OperadoresFiltros.Mayor, New TValue(0))
            ' Only distributing providers belong to this branch; non-distributing ones go through
            ' QDestino or QDestinoDark.
            .Where(New TField("D", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))

        End With

        ' Links a suggestion to the documents raised from it. Here Tipo_Doc = 'LOC' is tested in
        ' WHERE by QDestino and QDestinoDark, so, unlike JSugeridoPedido, suggestions with no
        ' local-order link drop out. The link's Documento_Id then joins to the local order header
        ' F.
        Dim JSugeridoPedidoDestino As New TJoin(TTipoJoin.Left, "Sugerido_Pedido_Orden_Detalle", "B", True)
        With JSugeridoPedidoDestino
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("B", "Sugerido_Id"))
        End With


        Dim JOrdenLocalEncabezado As New TJoin(TTipoJoin.Left, "Orden_Local_Encabezado", "F", True)
        With JOrdenLocalEncabezado
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
            .Where(New TField("B", "Documento_Id"), OperadoresFiltros.Igual, New TField("F", "Orden_Id"))
        End With
        ' Receipt history for the linked local order. QDestino and QDestinoDark keep only orders
        ' with no row here (G.Emp_Id is NULL).
        Dim JBoletaCEDIEncabezado_Hist As New TJoin(TTipoJoin.Left, "Boleta_Local_Encabezado_Hist", "G", True)
        With JBoletaCEDIEncabezado_Hist
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("G", "Suc_Id"))
            .Where(New TField("F", "Orden_Id"), OperadoresFiltros.Igual, New TField("G", "Orden_Id"))
        End With

        'Amplia Local
        With QDestino
            ' Type 2 suggestions in state 'AP' with Sugerido_Recibe_CEDI not 0 and a
            ' non-distributing provider. Their linked local order must be in state 'AP', have no
            ' receipt history, and belong to a branch other than the detail line's. That order's
            ' branch becomes Suc_Origen, so the outer query can name the sending branch.
            .Selected(New TValue("'Sugerido'", "TipoDoc"))
            .Selected(New TField("C", "Emp_Id"))
            .Selected(New TField("C", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TField("F", "Suc_Id", "Suc_Origen"))
            .Selected(New TField("C", "Sugerido_Id", "Documento"))
            .Selected(New TField("A", "Sugerido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado"), "Cantidad"))
            .From(New TFrom("Sugerido_Encabezado", "A", True))
            .From(JSugeridoPedidoDestino)
            .From(JOrdenLocalEncabezado)
            .From(JBoletaCEDIEncabezado_Hist)
            .From(JSugeridoDetalle)
            .From(JProveedor)
            .From(JParametrosSuc)
            .From(JbodegaDarkStore)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Sugerido_Tipo"), OperadoresFiltros.Igual, New TValue(2))
            .Where(New TField("A", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            .Where(New TField("A", "Sugerido_Recibe_CEDI"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("B", "Tipo_Doc"), OperadoresFiltros.Igual, New TValue("LOC"))
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            ' Only detail lines with a provider id above zero are read.
            .Where(New TField("C", "Proveedor_ID"), OperadoresFiltros.Mayor, New TValue(0))
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado")), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("D", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
            .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

            .Where(New TField("F", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            ' QDestinoDark differs from this branch in just two conditions: Sugerido_Recibe_CEDI =
            ' 0 instead of not 0, and the order branch equal to the detail branch instead of
            ' different.
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Diferente, New TField("C", "Suc_Id"))
        End With

        'Dark
        With QDestinoDark
            ' Mirror of QDestino for suggestions with Sugerido_Recibe_CEDI = 0 whose linked local
            ' order belongs to the detail line's own branch. Every other join and filter is the
            ' same.
            .Selected(New TValue("'Sugerido'", "TipoDoc"))
            .Selected(New TField("C", "Emp_Id"))
            .Selected(New TField("C", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TField("F", "Suc_Id", "Suc_Origen"))
            .Selected(New TField("C", "Sugerido_Id", "Documento"))
            .Selected(New TField("A", "Sugerido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado"), "Cantidad"))
            .From(New TFrom("Sugerido_Encabezado", "A", True))
            .From(JSugeridoPedidoDestino)
            .From(JOrdenLocalEncabezado)
            .From(JBoletaCEDIEncabezado_Hist)
            .From(JSugeridoDetalle)
            .From(JProveedor)
            .From(JParametrosSuc)
            .From(JbodegaDarkStore)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Sugerido_Tipo"), OperadoresFiltros.Igual, New TValue(2))
            .Where(New TField("A", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            .Where(New TField("A", "Sugerido_Recibe_CEDI"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("B", "Tipo_Doc"), OperadoresFiltros.Igual, New TValue("LOC"))
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("C", "Proveedor_ID"), OperadoresFiltros.Mayor, New TValue(0))
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Resta, New TField("C", "Bonificado")), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("D", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
            .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

            .Where(New TField("F", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            ' Since the order branch equals the detail branch, Suc_Origen always repeats Suc_Id in
            ' this branch's rows.
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        '----------------------------- OTROS DOCUMENTOS -----------------------------
        '------Movimiento de traslado
        Dim JMov_Inventario_Detalle As New TJoin(TTipoJoin.Left, "Mov_Inventario_Detalle", "B", True)
        ' Movement detail keyed on the header's branch, warehouse and Mov_Id, so the lines belong
        ' to the source side of the movement.
        With JMov_Inventario_Detalle
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            .Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TField("B", "Mov_Id"))
        End With

        ' Supplies Tipo_Tipo_Movimiento; only movement type 2 is accepted below.
        Dim Jtipo_Mov_Inventario As New TJoin(TTipoJoin.Left, "Tipo_Mov_Inventario", "C", True)
        With Jtipo_Mov_Inventario
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("C", "Tipo_Id"))
        End With

        ' Inventory movements in state 'AP' between two different branches, reported on the
        ' receiving side. Suc_Destino and Bodega_Destino become Suc_Id and Bodega_Id, and the
        ' sending branch becomes Suc_Origen, whose name the outer S2 join shows.
        With QDocumentosDark
            .Selected(New TValue("'Movimiento de Traslado'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Destino", "Suc_Id"))
            .Selected(New TField("A", "Bodega_Destino", "Bodega_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Origen"))
            .Selected(New TField("A", "Mov_Id", "Documento"))
            .Selected(New TField("A", "Mov_Fecha_Aplicado", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
            'Table 
            .From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            .From(JMov_Inventario_Detalle)
            .From(Jtipo_Mov_Inventario)
            .From(JbodegaDestino)
            'Condiciones
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Excludes movements whose source and destination branch are the same.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TField("A", "Suc_Destino"))
            'Bodegas
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Mov_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("C", "Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(2))
            ' Lines with zero or negative quantity never enter the union from this branch.
            .Where(New TField("B", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        '-----S e m i d e p o s i t o s-----------------------------------
        Dim Join_Pedido_Detalle As New TJoin(TTipoJoin.Left, "Pedido_Detalle", "B", True)
        ' Order detail keyed on alias A's branch and Pedido_Id. It is shared by QPedido,
        ' QNotaCredito, QPedidoDespacho and QNotaCompra, where A is either
        ' Sugerido_Monitor_Distribucion or Pedido_Encabezado.
        With Join_Pedido_Detalle
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
        End With

        Dim Join_Pedido_Encabezado As New TJoin(TTipoJoin.Left, "Pedido_Encabezado", "C", True)
        With Join_Pedido_Encabezado
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("C", "Pedido_Id"))
        End With

        ' Receipt history for the whole order; QPedido keeps only orders with no row here
        ' (D.Boleta_Id is NULL).
        Dim JBoleta_Cedi_Encabezado_Hist As New TJoin(TTipoJoin.Left, "Boleta_Cedi_Encabezado_Hist", "D", True)
        With JBoleta_Cedi_Encabezado_Hist
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id"))
        End With

        ' Parameter rows of the detail line's branch, narrowed later to
        ' 'Bodega_RecepcionMercaderia', so E.Parametro_Valor gives the reception warehouse used as
        ' Bodega_Id.
        Dim JBodegaCEDI As New TJoin(TTipoJoin.Left, "Parametro_Sucursal", "E", True)
        With JBodegaCEDI
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
        End With

        ' Orders referenced from Sugerido_Monitor_Distribucion, in state 'AP' and with no receipt
        ' history. Documento is the monitor row's Orden_Id, and Fecha comes from the order header
        ' C.
        With QPedido
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Orden_Id", "Documento"))
            .Selected(New TField("C", "Pedido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
            'Table 
            .From(New TFrom("Sugerido_Monitor_Distribucion", "A", True))
            .From(Join_Pedido_Detalle)
            .From(Join_Pedido_Encabezado)
            .From(JBoleta_Cedi_Encabezado_Hist)
            .From(JBodegaCEDI)
            ' Here JbodegaDarkStore takes its branch from C, the order header, and its warehouse
            ' from the reception parameter.
            .From(JbodegaDarkStore)
            'Condiciones
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("C", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            'Bodegas
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("D", "Boleta_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
            .Where(New TField("B", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        ' Orders in state 'AP' read straight from Pedido_Encabezado and labelled 'Pedido CEDI'
        ' like the other order branches. No receipt-history test is applied in this branch.
        With QNotaCredito
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Pedido_Id", "Documento"))
            .Selected(New TField("A", "Pedido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
            'Table 
            .From(New TFrom("Pedido_Encabezado", "A", True))
            .From(Join_Pedido_Detalle)
            .From(JBodegaCEDI)
            .From(JbodegaDestinoDark)
            'Condiciones
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            'Bodegas
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
            .Where(New TField("B", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        ' Dispatch header of the order, whose state and invoiced flag drive QPedidoDespacho and
        ' QNotaCompra. Because those filters on C sit in WHERE, orders with no dispatch header get
        ' NULL there and are dropped.
        Dim JInv_Despacho_Encabezado As New TJoin(TTipoJoin.Left, "Inv_Despacho_Encabezado", "C", True)
        With JInv_Despacho_Encabezado
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("C", "Pedido_Id"))
        End With

        ' Matched on the full dispatch key plus the order line's article, so each order line finds
        ' the dispatched line for the same article.
        Dim JInv_Despacho_Detalle As New TJoin(TTipoJoin.Left, "Inv_Despacho_Detalle", "D", True)
        With JInv_Despacho_Detalle
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("C", "CEDI_Id"), OperadoresFiltros.Igual, New TField("D", "CEDI_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            .Where(New TField("C", "Pedido_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id"))
            .Where(New TField("C", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("D", "SubPedido_Id"))
            .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
        End With

        ' Receipt history per order and sub-order of the dispatch; QNotaCompra keeps only
        ' dispatches with no row here.
        Dim JBoleta_Cedi_Encabezado_Hist_Mov As New TJoin(TTipoJoin.Left, "Boleta_Cedi_Encabezado_Hist", "G", True)
        With JBoleta_Cedi_Encabezado_Hist_Mov
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("G", "Suc_Id"))
            .Where(New TField("C", "Pedido_Id"), OperadoresFiltros.Igual, New TField("G", "Pedido_Id"))
            .Where(New TField("C", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("G", "SubPedido_Id"))
        End With

        ' Orders in state 'PR' whose dispatch is not 'NO' and not yet invoiced (Desp_Facturado =
        ' 0).
        With QPedidoDespacho
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Pedido_Id", "Documento"))
            .Selected(New TField("A", "Pedido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            ' Uses the audited dispatch quantity once the dispatch is 'AP' or 'RU', and the
            ' ordered quantity otherwise. With Detalle_Cantidad 12 and Detalle_Cantidad_Auditada
            ' 10, state 'AP' gives 10 and any other state gives 12. The c and d in this text must
            ' match the dispatch join aliases.
            .Selected(New TField("", "case when c.Desp_Estado in('AP','RU') then d.Detalle_Cantidad_Auditada  else b.Detalle_Cantidad end", "Cantidad"))
            'Table 
            .From(New TFrom("Pedido_Encabezado", "A", True))
            .From(Join_Pedido_Detalle)
            .From(JInv_Despacho_Encabezado)
            .From(JInv_Despacho_Detalle)
            .From(JBodegaCEDI)
            .From(JbodegaDestinoDark)
            'Condiciones
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            'Bodegas
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("PR"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("C", "Desp_Estado"), OperadoresFiltros.Diferente, New TValue("NO"))
            .Where(New TField("C", "Desp_Facturado"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
        End With

        ' Orders in state 'RE' whose dispatch is in none of 'RE', 'NO' or 'EN', is not invoiced,
        ' and has no receipt history for its sub-order. Quantity is chosen the same way as in
        ' QPedidoDespacho.
        With QNotaCompra
            .Selected(New TValue("'Pedido CEDI'", "TipoDoc"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("E", "Parametro_Valor", "Bodega_Id"))
            .Selected(New TValue(-1, "Suc_Origen"))
            .Selected(New TField("A", "Pedido_Id", "Documento"))
            .Selected(New TField("A", "Pedido_Fecha_Aplica", "Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("", "case when c.Desp_Estado in('AP','RU') then d.Detalle_Cantidad_Auditada  else b.Detalle_Cantidad end", "Cantidad"))
            'Table 
            .From(New TFrom("Pedido_Encabezado", "A", True))
            .From(Join_Pedido_Detalle)
            .From(JInv_Despacho_Encabezado)
            .From(JInv_Despacho_Detalle)
            .From(JBodegaCEDI)
            .From(JBoleta_Cedi_Encabezado_Hist_Mov)
            .From(JbodegaDestinoDark)
            'Condiciones
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            'Bodegas
            .Where(New TField("L", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("L", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue("RE"))
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("C", "Desp_Estado"), OperadoresFiltros.No_En, New TConjunto("'RE','NO','EN'"))
            .Where(New TField("C", "Desp_Facturado"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))
            .Where(New TField("G", "Boleta_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
        End With


        '-------------------------INICIAR UNION--------------------------------
        _Union.AddSql(QDocumentos)
        ' The ten branch queries are added here. Report row order comes from the outer OrdenBy
        ' calls, not from the order of these AddSql calls.
        _Union.AddSql(QOrigen)
        _Union.AddSql(QDestinoOrigen)
        _Union.AddSql(QPedido)
        _Union.AddSql(QDestino)
        _Union.AddSql(QDestinoDark)
        _Union.AddSql(QDocumentosDark)
        _Union.AddSql(QNotaCredito)
        _Union.AddSql(QPedidoDespacho)
        _Union.AddSql(QNotaCompra)

        '----------------------FINALIZAR UNION-----------------------------

        Dim JArticulo As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
        ' The outer query uses only left joins and filters only TMP. A transit row whose article,
        ' stock, branch or warehouse is missing still appears, with NULL in those columns.
        With JArticulo
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
        End With
        Dim JSucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        With JSucursal
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        ' Sending branch. Rows with Suc_Origen -1 find no branch unless one has that id, and the
        ' ISNULL below then shows an empty string.
        Dim JSucursal2 As New TJoin(TTipoJoin.Left, "Sucursal", "S2", True)
        With JSucursal2
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S2", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Origen"), OperadoresFiltros.Igual, New TField("S2", "Suc_Id"))
        End With

        Dim JBodega As New TJoin(TTipoJoin.Left, "Bodega", "C", True)
        With JBodega
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("TMP", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
        End With

        ' Stock row for the exact branch, warehouse and article of each transit row, giving the
        ' Existencias column beside the quantity in transit.
        Dim JArt_x_Bod As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
        With JArt_x_Bod
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxB", "Suc_Id"))
            .Where(New TField("TMP", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxB", "Bodega_Id"))
            .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))
        End With

        With _Query
            ' The quoted aliases give the columns their display headers.
            .Selected(New TField("TMP", "Suc_Id", "'Id Sucursal'"))
            .Selected(New TField("S", "Suc_Nombre", "'Nombre Sucursal'"))
            .Selected(New TField("TMP", "Bodega_Id", "'Id Bodega'"))
            .Selected(New TField("C", "Bodega_Nombre", "'Nombre Bodega'"))
            .Selected(New TField("TMP", "Articulo_Id", "'Id Artículo'"))
            .Selected(New TField("B", "Articulo_Nombre", "'Nombre Artículo'"))
            .Selected(New TField("TMP", "TipoDoc", "'Tipo Movimiento'"))
            .Selected(New TField("TMP", "Documento", "'Número Documento'"))
            ' FORMAT returns the date as text, day/month/year with 24-hour time, rather than as a
            ' date value.
            .Selected(New TField("", "format(TMP.Fecha,'dd/MM/yyyy HH:mm:ss')", "'Fecha'"))
            .Selected(New TIsNull(New TField("S2", "Suc_Nombre"), New TValue(""), "'Sucursal Origen'"))
            .Selected(New TField("TMP", "Cantidad", "'Tránsitos'"))
            .Selected(New TField("AxB", "AxB_Existencia", "'Existencias'"))

            .From(New TFrom(_Union, "TMP"))
            .From(JArticulo)
            .From(JArt_x_Bod)
            .From(JSucursal)
            .From(JBodega)
            .From(JSucursal2)
            ' Drops every row whose quantity is zero, negative or NULL. This covers lines clamped
            ' to zero in QDocumentos and QOrigen, and dispatch lines whose chosen quantity is zero
            ' or missing.
            .Where(New TField("TMP", "Cantidad"), OperadoresFiltros.Mayor, New TValue(0))
            ' Rows are sorted by branch, warehouse, article and document number, all ascending.
            .OrdenBy(New TField("TMP", "Suc_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Bodega_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Articulo_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("TMP", "Documento"), TipoOrden.Ascendente)
        End With
    End Sub
    ''' <summary>
    ''' Does nothing when Dt is Nothing. The name is set before GenerarEncabezado copies the table,
    ''' so the copy stored in _Datos is also called ArticulosConTransito.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "ArticulosConTransito"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Reads the Emp_Id, Suc_Id and Bodega_Id keys of the warehouses that match the report's
    ''' company, branch and warehouse parameters.
    ''' </summary>
    Public Function Obtener_Bodega() As DataTable
        Dim _Tabla As New DataTable
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .From(New TFrom("Bodega", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
                ' Returns the query's Data only when it opens and has at least one row.
                If .Open Then
                    If .RowCount > 0 Then
                        Return .Data
                    End If

                End If
            End With
        Catch ex As Exception

        End Try
        ' Reached when the query fails to open, returns no rows, or throws. All three cases give a
        ' new table with no columns and no rows.
        Return _Tabla
    End Function

    ''' <summary>
    ''' The named table created first is replaced by Dt.Copy(). The result therefore carries Dt's
    ''' columns, rows and table name, and it is this copy, not Dt itself, that LlenarDataSet adds to
    ''' _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        '---------------------ENCABEZADO---------------------------------
        Dim _Tabla As New DataTable("ArticulosConTransito")
        _Tabla = Dt.Copy()
        Return _Tabla
    End Function
End Class
