' Exercises the handheld, SAP, Express and report services on data that each test builds for
' itself, mostly through the services rather than raw SQL. Handheld calls take and return
' pipe-delimited text that begins with the login key, multi-record replies separate records with
' "~", and the checks read those strings by position. Articulo and Movimiento build the shared
' article and movement; Tabla and Recibido shape the DataSets sent to the inventory and SAP
' services. The SAP receipt test feeds the ids mapped by SAP into the receivables service and then
' back into SAP. GUID-based or random ids keep repeated runs apart, because no test here deletes
' its rows.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Handheld movements, dispatch audit and guides, SAP customers and receipts, Express parameters and
''' delivery zones, and report descriptions, through the services as the site creates them, with a token
''' from the seeded login. Companies 6500-6599 are these tests' own.
''' </summary>
Public Class HandheldSapExpressTests
    Implements IClassFixture(Of RegistroSistemas)

    ''' <summary>
    ''' Logs in again on every call and returns only the key of the result.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Makes a one-row table named pNombre with one column per dictionary entry, typed by that
    ''' entry's value. The row is filled from Values in the same enumeration order as the columns,
    ''' so names and values line up. A Nothing value would make GetType throw.
    ''' </summary>
    Private Shared Function Tabla(pNombre As String, pValores As Dictionary(Of String, Object)) As DataTable
        Dim vTabla As New DataTable(pNombre)
        For Each vValor In pValores
            vTabla.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        vTabla.Rows.Add(pValores.Values.ToArray())
        Return vTabla
    End Function

    ' An article of the company made through the catalog services, with its unit and a row in warehouse 1 of branch 1.
    Private Shared Function Articulo(pLlave As String, pEmp As Integer) As String
        ' The unit insert replies "ID:n", and its number becomes the article's Unidad_Id. The
        ' unit's name later appears in the dispatch audit line.
        Dim vUnidad = New WCFCatalogo().Unidad_Insert(pLlave, New TRegUnidad With {.Emp_Id = pEmp, .Nombre = "Unidad", .Simbolo = "U", .Fec_Actualizacion = Today})
        Assert.StartsWith("ID:", vUnidad)
        Dim vArticulo As New TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = pEmp
        ' "HH" followed by the first 10 hex characters of a new GUID gives a fresh 12-character
        ' article id on each call.
        vArticulo.Articulo_Id = "HH" & Guid.NewGuid().ToString("N").Substring(0, 10)
        vArticulo.Nombre = "Clavo"
        vArticulo.Unidad_Id = CInt(vUnidad.Substring(3))
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & vArticulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(pLlave, vArticulo))
        ' The active warehouse row for branch 1, warehouse 1 is where the movement and the order
        ' below work with the article.
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(pLlave, New TRegArticuloXBodega With {.Emp_Id = pEmp, .Suc_Id = 1, .Bodega_Id = 1, .Articulo_Id = vArticulo.Articulo_Id, .Activo = True}))
        Return vArticulo.Articulo_Id
    End Function

    ' The handheld's movement: header ticket|emp|branch|warehouse|id|type|user|branch to|warehouse to|adjustment|subtotal|total|price|comment|state|
    ' used|interwarehouse|consignment|transport, one line article|bulk|qty|consig|firm|gross cost|cost|price|subtotal|cost before|gross before|state|...
    Private Shared Function Movimiento(pLlave As String, pEmp As Integer, pArticulo As String) As String
        ' The header sends movement id 0 and type 3 from branch 1, warehouse 1 to branch 2,
        ' warehouse 1, with transport 7. The line moves 2 units at a cost of 4.5, so 2 × 4.5 = 9
        ' is the subtotal and total, and 2 × 6.75 = 13.5 is the price.
        Return New WCFHandheld().Movimiento_Insert_HandHeld(pLlave & "|" & pEmp & "|1|1|0|3|1|2|1|3|9|9|13.5|Traslado HH|GU|0|0|0|7",
                                                           pArticulo & "|0|2|0|2|4.5|4.5|6.75|9|4.5|4.5|GU|0|0|1")
    End Function

    ' Handheld movements: a movement the handheld saves is read back by it, header then line, with its transport.
    <Fact>
    Public Sub HandHeld_Movimiento_SeLeeDeVuelta()
        Dim vLlave = Token()
        Dim vRespuesta = Movimiento(vLlave, 6501, Articulo(vLlave, 6501))
        Assert.StartsWith("ID:", vRespuesta)
        ' The request is key|company|branch|warehouse|type 3|movement id. The reply's header and
        ' line records are split on "~".
        Dim vPartes = New WCFHandheld().Movimiento_ListKey_HandHeld(vLlave & "|6501|1|1|3|" & vRespuesta.Substring(3)).Split("~"c)
        Assert.Equal("2|1|3|", vPartes(0).Substring(0, 6))
        Assert.EndsWith("|Traslado HH|GU|0|7|3", vPartes(0))
        Assert.Contains("|Clavo|", vPartes(1))
    End Sub

    ' Handheld movement lines keep a decimal cost before the movement (4.5).
    <Fact>
    Public Sub HandHeld_Movimiento_GuardaElCostoDecimal()
        Dim vLlave = Token()
        Dim vRespuesta = Movimiento(vLlave, 6502, Articulo(vLlave, 6502))
        Assert.StartsWith("ID:", vRespuesta)
        ' Reads the same movement through the inventory service instead, whose Detalle table
        ' exposes the stored cost columns. The value 4.5 is the "cost before" and "gross before"
        ' of Movimiento's line.
        Dim vLinea = New WCFInventario().Movimiento_ListKey(vLlave, 6502, 1, 1, 3, CInt(vRespuesta.Substring(3))).Tables("Detalle").Rows(0)
        Assert.Equal(4.5, CDbl(vLinea("Detalle_Costo_Unitario_Ant")))
        Assert.Equal(4.5, CDbl(vLinea("Detalle_Costo_Bruto_Anterior")))
    End Sub

    ' Handheld dispatch audit: the lines of a sub-order picked through the site are read by its order and sub-order
    ' (company 1: the seed's branch 1 is the CEDI; the article is the test's own).
    <Fact>
    Public Sub HandHeld_Despacho_AuditoriaLeeLasLineas()
        Const Emp As Integer = 1
        Dim vLlave = Token()
        Dim vArt = Articulo(vLlave, Emp)
        Dim vFecha As New Date(2031, 3, 1)
        Dim vPedido As New DataSet
        ' One order from branch 1 to distribution center 1, warehouse 2, in state AP, with a
        ' single line of quantity 3 and a cost of 12.
        vPedido.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
            {"Emp_Id", Emp}, {"Suc_Id", 1}, {"CEDI_Id", 1}, {"Cliente_Id", 0}, {"Bodega_Cedi", 2}, {"Pedido_Tipo", 1}, {"Pedido_PreFactura", 0},
            {"Pedido_Costo_Bruto", 12.0}, {"Pedido_Descuento", 0.0}, {"Pedido_Impuesto", 0.0}, {"Pedido_Costo_Neto", 12.0}, {"Pedido_Estado", "AP"},
            {"Pedido_Usuario_Crea", 1}, {"Pedido_Fecha_Aplica", vFecha}, {"Pedido_Usuario_Aplica", 1}, {"Pedido_Fecha_Anula", vFecha}, {"Pedido_Usuario_Anula", 0},
            {"Pedido_Fecha_Prepara", vFecha}, {"Pedido_Usuario_Prepara", 0}, {"Pedido_Lineas", 1}, {"Pedido_Cantidad", 3}, {"Pedido_Tipo_Transito", "N"},
            {"Pedido_Observacion", ""}, {"Pedido_Sugerido", False}, {"Tipo_PVD", 0}, {"Pedido_Saldo_CEDI", False}, {"Prov_Id", 3}, {"Agencia_Id", 1}}))
        ' The line asks for 3 units at 4 each, so 3 × 4 = 12 is both the gross and the net cost;
        ' the distribution center has 5 in stock.
        vPedido.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Articulo_Id", vArt}, {"SubPedido_Id", 0}, {"Detalle_Transito", False}, {"Detalle_Estado", "AP"}, {"Detalle_Fecha", vFecha},
            {"Sugerido_Original", 0.0}, {"Detalle_Cantidad", 3.0}, {"Detalle_Despachado", 0.0}, {"Detalle_Despachado_Consig", 0.0}, {"Detalle_Despachado_Firme", 0.0},
            {"Detalle_Precio_Unitario", 4.0}, {"Detalle_Costo_Bruto", 12.0}, {"Detalle_Descuento", 0.0}, {"Detalle_Impuesto", 0.0}, {"Detalle_Costo_Neto", 12.0},
            {"Sugerido_Diferencia", 0.0}, {"Detalle_Existencia", 0.0}, {"Detalle_Existencia_Cedi", 5.0}, {"Detalle_PromedioVentaDiaria", 0.0},
            {"Detalle_Cant_Transito", 0.0}, {"Detalle_Cantidad_Minima", 0.0}, {"Detalle_Comprometido", 0.0}, {"Detalle_Factor_Unitario", 1},
            {"Detalle_Maximo_Existencia", 0.0}, {"Detalle_Minimo_Existencia", 0.0}, {"Detalle_Rotacion_EnDias", 0.0}}))
        Dim vRespuesta = New WCFInventario().Pedido_Insert(vLlave, vPedido)
        Assert.StartsWith("ID:", vRespuesta)
        Dim vPedidoId = CInt(vRespuesta.Substring(3))
        ' The first picking row gives the sub-order the picking list produced, which the audit
        ' request needs along with the order id.
        Dim vSubPedido = CInt(New WCFInventario().Pedido_Despacho_PickingList(vLlave, Emp, 1, vPedidoId, False, 1).Tables("Picking").Rows(0)("SubPedido_Id"))
        ' The request is key|company|1|2|1|order|sub-order, built as a single pipe-delimited
        ' string.
        Dim vLineas = New WCFHandheld().Despacho_ListKey_Auditoria_HandHeld(vLlave & "|" & Emp & "|1|2|1|" & vPedidoId & "|" & vSubPedido)
        ' The single line reads article id, name Clavo, three zero fields, the unit name, the
        ' quantity 3, and the closing "~" separator.
        Assert.Equal(vArt & "|Clavo|0|0|0|Unidad|3|~", vLineas)
    End Sub

    ' Handheld guides: a guide the handheld saves today is listed by the last days' dates, its date as yyyyMMdd.
    <Fact>
    Public Sub HandHeld_Guias_SeListanPorFechas()
        Dim vLlave = Token()
        Dim vServicio As New WCFHandheld()
        ' Sends one header string and one line string; a successful save replies "ID:n".
        Dim vGuia = vServicio.Guia_Insert_HandHeld(vLlave & "|6504|0|4|2|3|1|1|M-6504|Nota|1", "1|7|1|2|1|0|2")
        Assert.StartsWith("ID:", vGuia)
        ' The listing shows the guide as id|yyyyMMdd 0000|GUARDADA~, with today's date because the
        ' guide was saved in this run.
        Assert.Contains(vGuia.Substring(3) & "|" & Today.ToString("yyyyMMdd") & " 0000|GUARDADA~", vServicio.Guia_Lista_x_Fechas_HandHeld(vLlave & "|6504"))
    End Sub

    ' SAP customers: two customers received with an open document each are both mapped, each with its document.
    <Fact>
    Public Sub SAP_DosClientesConDocumentosSeReciben()
        Dim vDatos As New DataSet
        Dim vClientes = vDatos.Tables.Add("Cliente")
        ' The columns are added without a type, so all values are stored as text.
        For Each vColumna In {"Emp_Id", "Cadena", "ID", "Nombre", "CedulaJuridica", "Email", "Celular", "Fax", "Telefono", "LimiteCredito", "Saldo", "Plazo", "Descuento", "Activo", "ClaseContable"}
            vClientes.Columns.Add(vColumna)
        Next
        Dim vDocumentos = vDatos.Tables.Add("Documento")
        For Each vColumna In {"Emp_Id", "Cadena", "Tipo_id", "Documento_id", "Cliente_id", "Numero", "Monto", "Saldo", "Fecha", "Vencimiento", "Moneda", "Concepto", "PoseeNC", "Mora", "Tramite", "Abono", "Modificada"}
            vDocumentos.Columns.Add(vColumna)
        Next
        ' The six GUID characters shared by both customer codes tie this run's rows together.
        Dim vSufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        For Each vCodigo In {"C1" & vSufijo, "C2" & vSufijo}
            vClientes.Rows.Add(6505, 65, vCodigo, "Cliente " & vCodigo, "3101", "c@x.com", "8888", "", "2222", 1000, 0, 30, 0, 1, "CL1")
            ' Each customer gets one document with an amount of 100 and a balance of 60, under a
            ' random document id.
            vDocumentos.Rows.Add(6505, 65, 4, New Random().Next(1, 1000000), vCodigo, "F-" & vCodigo, 100, 60, "2026-01-05", "2026-02-05", 1, "Factura", False, 0, 0, 0, False)
        Next
        Dim vMapa = New WCFSAP().SAPActualizaClienteDS(Token(), vDatos)
        ' The mapping reply holds one Cliente row for each customer sent.
        Assert.Equal(2, vMapa.Tables("Cliente").Rows.Count)
        ' In LIKE, "_" matches any single character, so "C_" plus the suffix matches both C1 and
        ' C2 codes of this run and no code of another run.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From SAP_Documento_x_Cliente Where Emp_Id = 6505 And Cliente_id Like @p0", "C_" & vSufijo)))
    End Sub

    ' What SAP sends: one table of the given columns and row.
    Private Shared Function Recibido(pTabla As String, pColumnas As String, ParamArray pValores() As Object) As DataSet
        ' Makes a single table named pTabla with string columns from the comma-separated list,
        ' then adds one row whose values follow the same order.
        Dim vDatos As New DataSet
        Dim vTabla = vDatos.Tables.Add(pTabla)
        For Each vColumna In pColumnas.Split(","c)
            vTabla.Columns.Add(vColumna)
        Next
        vTabla.Rows.Add(pValores)
        Return vDatos
    End Function

    ' SAP receipts: a receipt the site applies for a customer, currency and collector received from SAP (company 1,
    ' chain 1) is listed for SAP until its SAP number is written back.
    <Fact>
    Public Sub SAP_RecibosDeLaEmpresaSeListanHastaNumerarse()
        Dim vLlave = Token()
        ' "R" plus 8 GUID characters is used as the interface code of the currency, the collector
        ' and the customer, so each can be found again by that code.
        Dim vCodigo = "R" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("", New WCFSAP().SAPActualizaMoneda(vLlave, Recibido("Moneda", "Emp_id,Cadena,ID,Nombre,Local,Activo", 1, 1, vCodigo, "Moneda " & vCodigo, False, 1)))
        Dim vCobrador = New WCFSAP().SAPActualizaVendedor(vLlave, Recibido("Vendedor", "Emp_id,Cadena,ID,Nombre,Apellido1,Apellido2,Activo", 1, 1, vCodigo, "Cobrador", "", "", 1))
        Dim vClientes = Recibido("Cliente", "Emp_Id,Cadena,ID,Nombre,CedulaJuridica,Email,Celular,Fax,Telefono,LimiteCredito,Saldo,Plazo,Descuento,Activo,ClaseContable",
                                 1, 1, vCodigo, "Cliente " & vCodigo, "3101", "c@x.com", "8888", "", "2222", 1000, 0, 30, 0, 1, "CL1")
        ' An empty Documento table with only Cliente_id is added, so the customer is received with
        ' no documents.
        vClientes.Tables.Add("Documento").Columns.Add("Cliente_id")
        ' A single cash payment of 60 matches the receipt amount of 60 set below.
        Dim vPagos = Recibido("Pago", "Tipo_Id,Numero,Descripcion,Aprovacion,Moneda_Id,Banco_Id,MonederoTarj_Id,Tarjeta_id,Total,Total_Moneda,Total_Tipo_Cambio,Suc_Ref,Caj_Ref,Fac_Ref,Autorizador_Id,Pago_Retirado,Cierre_Id",
                               1, "", "Efectivo", "", 1, 0, "", 0, 60, 60, 1, 0, 0, 0, 0, False, 1)
        Dim vRecibo As New TRegRecibo()
        vRecibo.Initialize()
        vRecibo.Emp_Id = 1 : vRecibo.Empresa = 1 : vRecibo.Tipo = 2 : vRecibo.Sucursal = 1 : vRecibo.Caja_ID = 1 : vRecibo.Fecha = Today : vRecibo.Monto = 60
        ' The customer and collector ids come from the SAP mapping replies, and the currency id is
        ' read from the database by its interface code.
        vRecibo.Cliente = CInt(New WCFSAP().SAPActualizaClienteDS(vLlave, vClientes).Tables("Cliente").Rows(0)("Cliente_id"))
        vRecibo.Cobrador = CInt(vCobrador.Tables("Vendedor").Rows(0)("Vendedor_id"))
        vRecibo.Moneda = CInt(Escalar("Select Moneda_Id From Moneda Where Emp_Id = 1 And Codigo_Interfaz = @p0", vCodigo))
        vRecibo.Concepto = "Abono " & vCodigo : vRecibo.Cierre_Id = 1 : vRecibo.Usuario_id = 1 : vRecibo.Pago = vPagos
        ' The receipt detail is an empty table.
        vRecibo.Detalle = New DataSet() : vRecibo.Detalle.Tables.Add(New DataTable())
        ' AplicarRecibo replies "ID:n", where n is the new receipt id.
        Dim vId = New WCFCuentasXCobrar().AplicarRecibo(vLlave, vRecibo, Nothing, "", "", 0, Nothing, 0)
        Assert.StartsWith("ID:", vId)
        ' A receipt of the seeded collector 1 too: both are listed, and collector 1 is read by its key.
        vRecibo.Cobrador = 1
        Dim vId1 = New WCFCuentasXCobrar().AplicarRecibo(vLlave, vRecibo, Nothing, "", "", 0, Nothing, 0)
        Assert.StartsWith("ID:", vId1)
        ' The seeded collector 1 has interface code "0".
        Assert.Equal("0", New WCFCatalogo().Vendedor_ListKey(vLlave, 1, 1).Codigo_Interfaz)

        ' Filtering by this run's customer code ignores credit receipts from other runs.
        Dim vRecibos = New WCFSAP().ListarRecibosCredito(vLlave, 1, 1).Where(Function(r) r.Cliente_Codigo_Interfaz = vCodigo).ToArray()
        ' Sorting the listed ids numerically makes the comparison independent of the order the
        ' listing returns. vRecibos itself stays unsorted, so 777 and 778 go to whichever receipt
        ' comes first.
        Assert.Equal({vId.Substring(3), vId1.Substring(3)}, vRecibos.Select(Function(r) CStr(r.Recibo_id)).OrderBy(Function(r) CLng(r)).ToArray())
        vRecibos(0).Num_Recibo_SAP = 777 : vRecibos(1).Num_Recibo_SAP = 778
        Assert.Equal("", New WCFSAP().AsignarNumeroRecibo(vLlave, vRecibos))
        ' Once both receipts carry SAP numbers, neither is listed any longer.
        Assert.Empty(New WCFSAP().ListarRecibosCredito(vLlave, 1, 1).Where(Function(r) r.Cliente_Codigo_Interfaz = vCodigo))
    End Sub

    ' Express parameters: the parameters a call centre saves are read right after.
    <Fact>
    Public Sub Express_ParametrosSeLeenAlGuardarse()
        Dim vLlave = Token()
        ' A random call-centre id from 1 to 999999 keeps this run off the rows of earlier runs.
        Dim vCC = New Random().Next(1, 1000000)
        Dim vParametros As New TRegParametroCallCenter
        vParametros.Initialize()
        vParametros.Emp_id = 6506 : vParametros.CC_Id = vCC : vParametros.ParTiempoEspera = 30 : vParametros.ParEmail_Alias = "Express"
        Assert.Equal("", New WCFExpress().Exp_Parametros_Insert(vLlave, vParametros))
        ' The waiting time saved as 30 is read back as the double 30.0.
        Assert.Equal(30.0, New WCFExpress().Exp_Parametros_ListKey(vLlave, 6506, vCC).ParTiempoEspera)
    End Sub

    ' Express delivery zones: a call centre's zone is listed by the company, call centre and zone of the filter.
    <Fact>
    Public Sub Express_ZonasDeEntregaDelCallCenterSeListan()
        Dim vLlave = Token()
        ' Another random call-centre id, so the filter below matches only this run's zone row.
        Dim vCC = New Random().Next(1, 1000000)
        Assert.Equal("", New WCFExpress().CallCenter_X_ZonaEntrega_Insert(vLlave, New TRegCallCenter_X_ZonaEntrega With {.Emp_id = 6507, .CC_id = vCC, .Zona_id = 4}))
        Dim vLista = New WCFExpress().CallCenter_X_ZonaEntrega_List(vLlave, New ParamFilter With {.Empresa = 6507, .CallCenter_Id = vCC, .Exp_Zona = 4})
        ' Assert.Single fails unless exactly one row matches, and that row must carry this run's
        ' call-centre id.
        Assert.Equal(vCC, CInt(Assert.Single(vLista.Tables(0).Rows.Cast(Of DataRow))("CC_id")))
    End Sub

    ' Report descriptions: a saved description is listed by its id.
    <Fact>
    Public Sub Reportes_DescripcionSeListaPorSuId()
        Dim vLlave = Token()
        ' The name is unique per run, so Max(Report_ID) for that name finds the row just inserted.
        Dim vNombre = "Reporte " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("", New WCFReportes().Report_Descripciones_Insert(vLlave, New TRegDescripciones With {.Desc = vNombre, .Imagen = "r.png"}))
        Dim vId = CLng(Escalar("Select Max(Report_ID) From Report_Descripciones Where Report_Desc = @p0", vNombre))
        ' The filter sets only Id, so the list holds the one description with that id.
        Dim vLista = New WCFReportes().Report_Descripciones_List(vLlave, New ParamFilter With {.Id = vId})
        Assert.Equal(vNombre, CStr(Assert.Single(vLista.Tables(0).Rows.Cast(Of DataRow))("Report_Desc")))
    End Sub
End Class
