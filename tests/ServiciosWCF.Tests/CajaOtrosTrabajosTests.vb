' Drives the till's secondary services of WCFFacturacion end to end, together with the catalog,
' security, report and loyalty services it relies on, against the database the four class fixtures
' prepare. Each test logs in as the seeded admin for a token, creates through the services every
' record it needs (branch, till, article, stock, customer, card, plan), then reads the outcome
' back through the services and checks it. FacturaInsertTests.Venta and FacturaInsertTests.Tabla
' build the sale datasets, and Sucursal, VentaDeArticulo and Recibo adapt them to a branch, an
' article or a receipt. One random Numero, shared by every test in the run, keys those records.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The till's other jobs of WCFFacturacion (home delivery, layaways, gifts, e-wallet cards, card vouchers,
''' top-up log, button bars), through the services as the site creates them. Companies 25800-25819 are
''' these tests' own, with branches of their own of the seeded company 7015 and a till of its own of company 1;
''' numbers start at random so re-runs find them free.
''' </summary>
Public Class CajaOtrosTrabajosTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroCatalogo), IClassFixture(Of RegistroInventario), IClassFixture(Of RegistroPlanLealtad)

    ''' <summary>
    ''' Drawn once when the class is loaded, in the range 100000 to 999998 because Random.Next
    ''' excludes its upper bound. It serves as till id, invoice id, log id and card id, and as a
    ''' suffix of names, so tests in one run tell their rows apart by company number or name prefix
    ''' (for 123456: "G123456", "M123456", "B123456").
    ''' </summary>
    Private Shared ReadOnly Numero As Integer = New Random().Next(100000, 999999)

    ''' <summary>
    ''' Every call makes a fresh login as user admin of company 1 and returns only its key, which
    ''' every service call takes as its first argument.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' Button bars: of two options, one is changed, read back by its name and removed; the other stays as it was.
    <Fact>
    Public Sub BarraOpcion_CambiaLeeYBorraSoloLaSuya()
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        ' Both names end in Numero, so the reads below meet only the two options this run
        ' inserted.
        Dim vUna = "Uno" & Numero, vOtra = "Otro" & Numero
        For Each vNombre In {vUna, vOtra}
            Assert.Equal("", vServicio.PV_Barra_Opcion_Insert(vLlave, New TRegBarra_Opcion With {.Nombre = vNombre, .FX = "F2", .Barra = "Principal", .Texto = vNombre, .ImageIndex = "1", .ToolTip = ""}))
        Next
        ' Only FX and Texto change from the inserted values; the FX check below shows that the
        ' update was stored.
        Assert.Equal("", vServicio.PV_Barra_Opcion_Update(vLlave, New TRegBarra_Opcion With {.Nombre = vUna, .FX = "F9", .Barra = "Principal", .Texto = "Cambiada", .ImageIndex = "1", .ToolTip = ""}))
        Assert.Equal("F9", vServicio.PV_Barra_Opcion_ListKey(vLlave, vUna).FX)
        Assert.Equal("", vServicio.PV_Barra_Opcion_Delete(vLlave, vUna))
        Assert.Null(vServicio.PV_Barra_Opcion_ListKey(vLlave, vUna))
        Assert.Equal("F2", vServicio.PV_Barra_Opcion_ListKey(vLlave, vOtra).FX)
        ' Removes the second option as well, so no option of this test is left in the bar table.
        Assert.Equal("", vServicio.PV_Barra_Opcion_Delete(vLlave, vOtra))
    End Sub

    ' Card vouchers: an approved card sale of a till with a card authorizer is listed among the till's vouchers (a till
    ' of its own of the seeded company's branch).
    <Fact>
    Public Sub Vouchers_ListaLosAprobadosDeLaCaja()
        Dim vLlave = Token()
        ' The till is Numero itself, new to this run, so the card authorizer 4 is bound to a till
        ' that holds no earlier vouchers.
        Assert.Equal("", New WCFCatalogoAux3().Autorizador_X_Caja_Insert(vLlave, New TRegAutorizadorXCaja With {.Emp_Id = 1, .Autorizador_Id = 4, .Suc_id = 1,
            .Caja_id = Numero, .AxC_Caja_Codigo = "", .AxC_Caja_Terminal = "T" & Numero, .Operacion_Id = "1"}))
        Dim vServicio As New WCFFacturacion()
        ' The expected "ID:1" holds only while the till/invoice key has no earlier card record,
        ' which the fresh Numero provides.
        Assert.Equal("ID:1", vServicio.sckTarjeta_Insert(vLlave, New TRegsckTarjeta_Autorizada With {.Entidad = "LOGIN", .Emp_Id = 1, .TipoDoc_id = CType(1, TTipoDoc),
            .Suc_Id = 1, .Caja_Id = Numero, .Factura_Id = Numero, .Trans_id = "AV", .Tarjeta = "4111", .Nombre = "Visa", .Total = 250, .Referencia = "R" & Numero,
            .Autorizacion = "A77", .Autorizador_Id = 4, .Operacion_Id = 1}))
        ' Listing by company 1, branch 1 and Numero; exactly one row must come back, the sale
        ' inserted above.
        Dim vFilas = vServicio.sckVouchers_Lista(vLlave, 1, 1, Numero, 0, Numero, "", "", "").Tables(0).Rows
        Assert.Equal(1, vFilas.Count)
        Assert.Equal("A77", CStr(vFilas(0)("Autorizacion")))
        Assert.Equal("Aplicado", CStr(vFilas(0)("Estado")))
    End Sub

    ' Top-up log: the state of a line is the latest one logged for its invoice.
    <Fact>
    Public Sub BitacoraLocal_EstadoEsElUltimo()
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        For Each vEstado In {"EN", "PA", "FA"}
            ' A fresh table per state; Columns.Add with a name alone makes String columns, so
            ' every value in the row below is stored as text.
            Dim vTabla As New DataTable("Bitacora")
            For Each vColumna In {"Emp_Id", "TipoDoc_Id", "Suc_Id", "Caja_Id", "Factura_Id", "Referencia", "Autorizador_Id", "Servicio_Id", "Monto",
                                  "BitacoraLocal_Id", "Estado", "Bitacora_Fecha", "Proceso", "Factura_Servicio_Externo", "Servicio_Referencia"}
                vTabla.Columns.Add(vColumna)
            Next
            ' All three rows share invoice Numero and BitacoraLocal_Id Numero and differ only in
            ' state, logged in the order EN, PA, FA.
            vTabla.Rows.Add(25801, 1, 1, 1, Numero, "8888-0000", 3, 4, 2500, Numero, vEstado, Now, "PAG", "", "")
            Assert.Equal("", vServicio.Insertar_Bitacora_Local_Recarga(vLlave, vTabla))
        Next
        ' The key passed (25801, 1, 1, 1, Numero) is the row's Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id
        ' and Factura_Id, so the answer must be FA, the state logged last.
        Assert.Equal("FA", vServicio.Obtiene_Estado_Bitacora_Local_Linea(vLlave, 25801, 1, 1, 1, Numero))
    End Sub
    ' Home delivery: a site-made sale's lines are read for vouchers and home delivery; a voucher and a home
    ' delivery of one each lower the quantity left by one each.
    <Fact>
    Public Sub ValeYDomicilio_BajanLaCantidadQueQueda()
        Dim vLlave = Token()
        Dim vArticulo As New TRegArticulo
        ' Initialize comes before the fields are set, so the values assigned below are not
        ' overwritten.
        vArticulo.Initialize()
        vArticulo.Emp_Id = 25802
        vArticulo.Articulo_Id = "A-25802"
        vArticulo.Nombre = "Articulo 25802"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        ' The answer is not checked; the article id carries no Numero, so the test goes on
        ' whatever the insert returns.
        Call New WCFCatalogo().Articulo_Insert(vLlave, vArticulo)
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(vLlave, FacturaInsertTests.Venta(25802, Numero, 4))
        Assert.True(vRespuesta = "", vRespuesta)
        Dim vLinea As New DataSet()
        ' The line is keyed like the sale read at the next line (company 25802, till 2, invoice
        ' Numero) and asks for one unit of the article.
        vLinea.Tables.Add(FacturaInsertTests.Tabla("Detalle", "", "", "Emp_Id", 25802, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Factura_Id", CLng(Numero),
            "Articulo_Id", "A-25802", "Detalle_Cantidad", 1.0))
        ' A lambda, so each call queries again and reads Cantidad of the first detail row as it
        ' stands then.
        Dim vQueda = Function() CDbl(vServicio.Factura_Consultar_Factura_Para_ValeDomicilio(vLlave, 25802, 1, 2, Numero).Tables("Detalle").Rows(0)("Cantidad"))
        Assert.Equal("", vServicio.Factura_Agregar_Vale_Venta(vLlave, vLinea))
        ' The expectations fix the start: the line starts at 2, the voucher of 1 leaves 1, and the
        ' home delivery of 1 leaves 0.
        Assert.Equal(1.0, vQueda())
        Assert.Equal("", vServicio.Factura_Agregar_Servicio_Domicilio(vLlave, vLinea))
        Assert.Equal(0.0, vQueda())
    End Sub

    ' A branch of its own of the seeded company 7015 (whose country format lets a till be made and whose branches hold
    ' no number past the smallint Suc_Id of the gift and receipt tables), made through the site.
    Private Shared Function Sucursal(pUsuario As TRegSegUsuario, pNombre As String) As Integer()
        ' Sucursal_Insert takes the logged-in user record rather than its key.
        Dim vSucursal = New WCFCatalogo().Sucursal_Insert(pUsuario, New TRegSucursal With {.Emp_Id = 7015, .Nombre = pNombre, .Email = "", .Fec_Apertura = Today})
        Assert.StartsWith("ID:", vSucursal)
        ' An answer "ID:12" gives {7015, 12}: the company, then the new branch number.
        Return {7015, CInt(vSucursal.Substring(3))}
    End Function

    ' A sale of FacturaInsertTests.Venta of an article of its own (10 in stock in the sale's warehouse 3) for company pEmp, branch pSuc.
    Private Shared Function VentaDeArticulo(pLlave As String, pEmp As Integer, pSuc As Integer, pArticulo As String) As DataSet
        Dim vRegArticulo As New TRegArticulo
        vRegArticulo.Initialize()
        vRegArticulo.Emp_Id = pEmp : vRegArticulo.Articulo_Id = pArticulo : vRegArticulo.Nombre = "Articulo " & pArticulo
        vRegArticulo.Articulo_Nuevo_Eco_FecInicial = Today : vRegArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        ' The insert must answer "ID:" followed by the article id just given.
        Assert.Equal("ID:" & pArticulo, New WCFCatalogo().Articulo_Insert(pLlave, vRegArticulo))
        ' Warehouse 3 is the sale's warehouse, so the article starts with 10 units where the sale
        ' takes them from.
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(pLlave, New TRegArticuloXBodega With {.Emp_Id = pEmp, .Suc_Id = pSuc, .Bodega_Id = 3, .Articulo_Id = pArticulo, .Existencia = 10, .Activo = True}))
        Dim vDatos = FacturaInsertTests.Venta(pEmp, Numero, 4)
        ' Each table of the sale must have a first row and a Suc_Id column; otherwise Rows(0) or
        ' the column lookup throws.
        For Each vTabla As DataTable In vDatos.Tables
            vTabla.Rows(0)("Suc_Id") = pSuc
        Next
        vDatos.Tables("Detalle").Rows(0)("Articulo_Id") = pArticulo
        Return vDatos
    End Function

    ' Gifts: a gift saved as the till sends it moves its article from the sale's warehouse to the branch's gift warehouse.
    <Fact>
    Public Sub Regalia_GuardaYTrasladaSuArticulo()
        Dim vUsuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim vLlave = vUsuario.Llave
        Dim vEmp = Sucursal(vUsuario, "Regalias " & Numero)
        Dim vParametros = New WCFCatalogo().ParametroSucursal_List(vLlave, vEmp(0), vEmp(1))
        ' Every writable String property still Nothing after the read becomes "", so the save
        ' receives no Nothing text.
        For Each vTexto In GetType(TRegParamSucursal).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(vParametros) Is Nothing)
            vTexto.SetValue(vParametros, "")
        Next
        ' The gift destination is the same new branch, warehouse 4.
        vParametros.Empresa = vEmp(0) : vParametros.Sucursal = vEmp(1) : vParametros.Regalia_Sucursal_Destino = vEmp(1) : vParametros.Regalia_Bodega_Destino = 4
        Assert.Equal("", New WCFCatalogo().ParametroSucursal_Save(vLlave, vParametros))
        Dim vDatos = VentaDeArticulo(vLlave, vEmp(0), vEmp(1), "G" & Numero)
        ' Registers the article in the destination warehouse without setting a stock.
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(vLlave, New TRegArticuloXBodega With {.Emp_Id = vEmp(0), .Suc_Id = vEmp(1), .Bodega_Id = 4, .Articulo_Id = "G" & Numero, .Activo = True}))
        ' The column default and the explicit value both give "", for rows added later and for the
        ' existing row.
        vDatos.Tables("Detalle").Columns.Add("Interfaz_Autorizacion").DefaultValue = ""
        vDatos.Tables("Detalle").Rows(0)("Interfaz_Autorizacion") = ""
        vDatos.Tables("Encabezado").Rows(0)("Identificacion_Id") = "1-0234-0567"
        Dim vRespuesta = New WCFFacturacion().Regalia_Insert(vLlave, vDatos, 0)
        Assert.True(vRespuesta.StartsWith("ID:"), vRespuesta)
        ' The stocks trace the move: 10 in warehouse 3 minus the 2 units moved leaves 8, and
        ' warehouse 4 holds those 2.
        Assert.Equal(8.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp(0), vEmp(1), 3, "G" & Numero).Existencia)
        Assert.Equal(2.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp(0), vEmp(1), 4, "G" & Numero).Existencia)
    End Sub
    ' A receipt of pTotal on layaway pApartado as the till sends it: the receipt, its cash line and the layaway it pays.
    Private Shared Sub Recibo(pDatos As DataSet, pEmp As Integer, pSuc As Integer, pCaja As Integer, pApartado As Long, pRecibo As Integer, pTotal As Double, pSaldoAnterior As Double)
        ' Key pairs shared by the tables built below; Concat appends each table's own name/value
        ' pairs after them.
        Dim vLlave As Object() = {"Emp_Id", pEmp, "Suc_Id", pSuc, "Caja_Id", pCaja}
        pDatos.Tables.Add(FacturaInsertTests.Tabla("Recibo", "Operacion_id FP_Tarjeta FP_Cheque FP_Monedero FP_NotaCredito FP_Cupon Redondeo", "Guid",
            vLlave.Concat({"Recibo_Id", pRecibo, "Suc_Documento", pSuc, "Caja_Documento", pCaja, "Documento_Id", pApartado, "Cliente_Id", 9, "Cierre_id", 4,
            "Fecha", Now, "Total", pTotal, "Usuario_id", 1, "FP_Efectivo", pTotal, "Saldo_Anterior", pSaldoAnterior}).ToArray()))
        pDatos.Tables.Add(FacturaInsertTests.Tabla("FormaPago", "Moneda_Id Banco_Id Tarjeta_id Total_Moneda Total_Tipo_Cambio Suc_Ref Caj_Ref Fac_Ref Cierre_Id Autorizador_Id",
            "Numero Descripcion Aprovacion MonederoTarj_Id", vLlave.Concat({"Ticket_Id", pRecibo, "Tipo_Id", 1, "Fecha", Now, "Total", pTotal}).ToArray()))
        ' DataTableCollection.Add throws on a duplicate name, and the layaway test adds its full
        ' Apartado table before calling Recibo; only a fresh dataset, as for an instalment, gets
        ' this minimal Apartado.
        If Not pDatos.Tables.Contains("Apartado") Then
            pDatos.Tables.Add(FacturaInsertTests.Tabla("Apartado", "", "", vLlave.Concat({"TipoDoc_id", 2, "Factura_Id", pApartado}).ToArray()))
        End If
    End Sub

    ' Layaways: a layaway of two articles saved as the till sends it (with its down payment of 26) owes the rest; an
    ' instalment of 50 paid on it lowers its balance by 50 and raises its paid amount to 76, and the layaway is reprinted.
    <Fact>
    Public Sub Apartado_AbonoBajaElSaldo_YSeReimprime()
        Dim vUsuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim vLlave = vUsuario.Llave
        Dim vEmp = Sucursal(vUsuario, "Apartados " & Numero)
        ' Both warehouses of the till are 3, where VentaDeArticulo puts the 10 units of each
        ' article.
        Dim vCaja = New WCFCatalogoAux().Caja_Insert(vLlave, New TRegCaja With {.Emp_Id = vEmp(0), .Suc_Id = vEmp(1), .Nombre = "Caja apartados", .Host = "", .Bodega_Factura = 3, .Bodega_Apartado = 3})
        Assert.StartsWith("ID:", vCaja)
        Dim vCajaId = CInt(vCaja.Substring(3))
        Dim vDatos = VentaDeArticulo(vLlave, vEmp(0), vEmp(1), "P" & Numero)
        ' A second sale is built only for its detail row; the call also registers article Q with
        ' stock in warehouse 3.
        Dim vOtro = VentaDeArticulo(vLlave, vEmp(0), vEmp(1), "Q" & Numero).Tables("Detalle").Rows(0)
        vDatos.Tables("Detalle").ImportRow(vOtro)
        ' Recibo adds its own FormaPago table, and adding a second table of that name would throw.
        vDatos.Tables.Remove("FormaPago")
        ' Tables.Add with a name adds an empty table, and these stay without rows.
        For Each vTabla In {"Promocion", "Descuento", "Impuestos"}
            vDatos.Tables.Add(vTabla)
        Next
        ' Every row of every table present so far becomes a layaway on the new till; the empty
        ' tables have no rows, so they need no such columns, and Recibo's tables are built with
        ' the till already.
        For Each vTabla As DataTable In vDatos.Tables
            For Each vFila As DataRow In vTabla.Rows
                vFila("TipoDoc_id") = 2 : vFila("Caja_Id") = vCajaId
            Next
        Next
        With vDatos.Tables("Encabezado")
            .Columns.Add("AcumMonedero", GetType(Integer)).DefaultValue = 0
            ' The total and the layaway's opening balance are both 226.
            .Rows(0)("AcumMonedero") = 0 : .Rows(0)("Tipo_Id") = 2 : .Rows(0)("Total") = 226.0
        End With
        With vDatos.Tables("Detalle")
            .Columns.Add("AcumMonedero", GetType(Integer)).DefaultValue = 0
            .Columns.Add("PorcMonedero", GetType(Double)).DefaultValue = 0.0
            For Each vFila As DataRow In .Rows
                vFila("AcumMonedero") = 0 : vFila("PorcMonedero") = 0.0
            Next
        End With
        vDatos.Tables.Add(FacturaInsertTests.Tabla("Apartado", "Cancelado", "", "Emp_Id", vEmp(0), "TipoDoc_id", 2, "Suc_Id", vEmp(1), "Caja_Id", vCajaId,
            "Factura_Id", CLng(Numero), "Cliente_Id", 9, "Vencimiento", Today.AddDays(30), "Saldo", 226.0, "Estado", "PE", "Total", 226.0))
        ' Receipt 1 pays the down payment of 26 on a prior balance of 226, so the balance read
        ' back must be 226 minus 26, that is 200.
        Recibo(vDatos, vEmp(0), vEmp(1), vCajaId, Numero, 1, 26.0, 226.0)
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Apartado_Insert(vLlave, vDatos)
        Assert.True(vRespuesta = "", vRespuesta)
        Assert.Equal(200.0, vServicio.Apartado_ListKey(vLlave, vEmp(0), vEmp(1), vCajaId, Numero).Saldo)

        Dim vAbono As New DataSet()
        ' A dataset holding only the receipt: receipt 2 of 50 on a prior balance of 200, with the
        ' minimal Apartado that Recibo adds.
        Recibo(vAbono, vEmp(0), vEmp(1), vCajaId, Numero, 2, 50.0, 200.0)
        vRespuesta = vServicio.Recibo_Insert(vLlave, vAbono)
        Assert.True(vRespuesta = "", vRespuesta)
        Dim vApartado = vServicio.Apartado_ListKey(vLlave, vEmp(0), vEmp(1), vCajaId, Numero)
        ' 200 minus 50 gives 150; 26 plus 50 gives a paid amount of 76.
        Assert.Equal({150.0, 76.0}, {vApartado.Saldo, vApartado.Cancelado})

        Dim vReimpresion = vServicio.Apartado_Reimprimir(vLlave, vEmp(0), vEmp(1), vCajaId, Numero, 2)
        Assert.NotNull(vReimpresion)
        ' Two detail rows, articles P and Q, so the reprint carries both lines of the layaway.
        Assert.Equal(2, vReimpresion.Detalle.Tables("Detalle").Rows.Count)
    End Sub
    ' E-wallet: a card of a customer activated with an opening balance of 40 shows the 40 in its statement of the month.
    <Fact>
    Public Sub Monedero_TarjetaActivadaConSaldo_LoMuestraSuEstadoDeCuenta()
        Dim vLlave = Token()
        Dim vCliente As New TRegCliente With {.Emp_Id = 25804, .Nombre = "Cliente monedero", .Tipo_Id = 1}
        ' Indexed properties are skipped because GetValue without index arguments would throw on
        ' them.
        For Each vTexto In GetType(TRegCliente).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso p.GetValue(vCliente) Is Nothing)
            vTexto.SetValue(vCliente, "")
        Next
        Dim vClienteId = New WCFCatalogoAux().Cliente_Insert(vLlave, vCliente)
        Assert.StartsWith("ID:", vClienteId)
        Dim vTarjeta As New TRegMonederoTarjeta
        For Each vTexto In GetType(TRegMonederoTarjeta).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso p.GetValue(vTarjeta) Is Nothing)
            vTexto.SetValue(vTarjeta, "")
        Next
        ' The customer number comes from the "ID:n" answer of the customer insert.
        vTarjeta.Emp_id = 25804 : vTarjeta.MonederoTarj_id = "M" & Numero : vTarjeta.Monedero_Id = 1 : vTarjeta.MonederoTarj_ClienteId = CInt(vClienteId.Substring(3))
        vTarjeta.Ingreso = Today : vTarjeta.Fecha_Nacimiento = Today : vTarjeta.Activa = True : vTarjeta.Saldo = 40
        Assert.Equal("ID:M" & Numero, New WCFCatalogoAux2().Monedero_Tarjeta_Insert(vLlave, vTarjeta))
        ' The period is the current month as yyyyMM, the month the card was activated in.
        Dim vEstado = New WCFReportes().Generar_Reporte(vLlave, New TParamRep With {.Tipo = TTipoReporte.Mon_Estado_Cuenta, .Empresa = 25804, .Tarjeta = "M" & Numero,
            .Periodo = Now.ToString("yyyyMM")}).Tables("Mon_Estado_Cuenta").Rows
        ' Assert.Single also requires exactly one statement row.
        Assert.Equal(40.0, CDbl(Assert.Single(vEstado.Cast(Of DataRow))("Mov_Acumula")))
    End Sub

    ' E-wallet: the 24-hour amount of a card is what its purchases earned: a purchase of 200 of an article of 10 % in the
    ' card's plan earns 20.
    <Fact>
    Public Sub Monedero_MontoAcumulado24Horas_EsLoQueGanaronSusCompras()
        Dim vLlave = Token()
        Dim vArticulo As New TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = 25805 : vArticulo.Articulo_Id = "B" & Numero : vArticulo.Nombre = "Bonificado"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today : vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:B" & Numero, New WCFCatalogo().Articulo_Insert(vLlave, vArticulo))
        Dim vPlan As New TRegMonederoPlanLealtad
        vPlan.Initialize()
        vPlan.Emp_Id = 25805 : vPlan.Tipo = TTipoPlanMonedero.GiftCard : vPlan.Nombre = "Plan " & Numero : vPlan.Activo = True
        vPlan.Fecha_Inicio = Today : vPlan.Fecha_Final = Today.AddYears(1)
        ' The plan ties article B plus Numero to a rate of 10, given as text.
        vPlan.Tipo_Lista_Monedero = New List(Of TRegListaPlan) From {New TRegListaPlan With {.Liga_Id = "B" & Numero, .Monedero_Porcentaje = "10"}}
        ' The plan is saved through ControlBussness.TPlanLealtad directly, and its "ID:n" gives
        ' the plan number used below.
        Dim vPlanId = New WELVAVEX.ControlBussness.TPlanLealtad().MonederoPlan_Insert(vLlave, vPlan)
        Assert.StartsWith("ID:", vPlanId)
        Dim vServicio As New WCFPlanLealtad()
        ' Numero is passed as the card number in the activation and again as text in the purchase
        ' and in the 24-hour query.
        Assert.Equal("", vServicio.Monedero_Tarjeta_Activacion_Monto(vLlave, 25805, CInt(vPlanId.Substring(3)), Numero, Numero, 0, 1, 0, "Tarjeta 25805"))
        ' One unit at 200 of the plan's article; 200 at the plan's 10 % gives the 20 expected
        ' below.
        Dim vCompra = vServicio.Monedero_Tarjeta_Bonifica(vLlave, 25805, 1, 2, CInt(vPlanId.Substring(3)), CStr(Numero), 77,
            New List(Of ClsProducto) From {New ClsProducto With {.Articulo = "1-B" & Numero, .Cantidad = 1, .PrecioUnitario = 200, .PrecioTotal = 200}})
        ' An empty or Nothing message means the purchase was accepted; otherwise the message is
        ' shown as the failure text.
        Assert.True(String.IsNullOrEmpty(vCompra.Mensaje), vCompra.Mensaje)
        Dim vMonto = New WCFFacturacion().Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas(vLlave, 25805, CStr(Numero))
        Assert.Equal(20.0, CDbl(vMonto.Tables(0).Rows(0)("Acumulado")))
    End Sub
    ' Top-up log: a sale carrying the payment of a service, then returned, is listed among the service's transactions as annulled.
    <Fact>
    Public Sub TransaccionesServicioExterno_ListaLaVentaDevuelta()
        Dim vLlave = Token()
        ' The answer is not checked; subdocument 1 is the SubDoc_id the return below carries.
        Call New WCFCatalogoAux2().SubDocumento_Insert(vLlave, New TRegSubDocumento With {.Emp_Id = 25806, .Doc_Id = 3, .SubDoc_Id = 1, .Nombre = "Devolucion", .TipoConsecutivo = "NA"})
        Dim vDatos = FacturaInsertTests.Venta(25806, Numero, 4)
        ' The service payment row points at the sale's key (till 2, invoice Numero) and carries
        ' Numero again as Factura_Servicio_Externo, with response code 00.
        vDatos.Tables.Add(FacturaInsertTests.Tabla("ServExterno", "Servicio_Recibo_Numero Factura_Moneda_Tipo_Cambio Comision Servicio_Recibo_Consecutivo pTipoMensaje Proveedor",
            "Articulo_Id Articulo_Nombre pApMaterno pSKU pTipoServicio NumAutorizacion Mensaje pReferencia Servicio_Agencia Servicio_Empresa " &
            "Servicio_Recibo_Cliente Servicio_Recibo_Periodo Servicio_Recibo_Conceptos_Informativos Servicio_Recibo_Conceptos_Pagos Servicio_Recibo_Moneda Servicio_Recibo_Estado",
            "Emp_id", 25806, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Factura_Id", CLng(Numero), "Servicio_Id", 4, "Servicio_Nombre", "Luz",
            "Autorizador_Id", 3, "FechaTransaccion", Now, "Servicio_Recibo_Vencimiento", Now, "pMonto", 113.0, "Servicio_Llave_Consulta", 1,
            "Factura_Servicio_Externo", Numero, "rCodigoRespuesta", "00"))
        ' The header carries the same Factura_Servicio_Externo value as the service row.
        vDatos.Tables("Encabezado").Columns.Add("Factura_Servicio_Externo", GetType(Integer))
        vDatos.Tables("Encabezado").Rows(0)("Factura_Servicio_Externo") = Numero
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(vLlave, vDatos)
        Assert.True(vRespuesta = "", vRespuesta)

        ' The return is another sale of the same company, with invoice number Numero + 1.
        Dim vDevolucion = FacturaInsertTests.Venta(25806, Numero + 1, 4)
        With vDevolucion.Tables("Encabezado")
            .Columns.Add("AcumMonedero", GetType(Double))
            .Rows(0)("TipoDoc_id") = TTipoDoc.Devolucion : .Rows(0)("SubDoc_id") = 1 : .Rows(0)("AcumMonedero") = 0
        End With
        ' Five extra numeric detail columns, each 0 on the one row.
        For Each vColumna In {"AcumMonedero", "PorcMonedero", "Manejo_Costo", "Comision_Adm_Seguro", "Venta_Extraordinaria"}
            vDevolucion.Tables("Detalle").Columns.Add(vColumna, GetType(Double))
            vDevolucion.Tables("Detalle").Rows(0)(vColumna) = 0
        Next
        vDevolucion.Tables.Add(New DataTable("Impuestos"))
        vDevolucion.Tables.Add(New DataTable("Descuento"))
        ' The Devolucion row names the returned sale: type 1, branch 1, till 2, invoice Numero,
        ' total 113.
        vDevolucion.Tables.Add(FacturaInsertTests.Tabla("Devolucion", "Devolucion_Numero SubDoc_id_Factura Factura_Numero Serie_id_Factura " &
            "Resolucion_id_Factura Saldo Gastado Operacion_Id Devolucion_Efectivo Factura_Identificador_FE", "Factura_Folio_Electronico Factura_SubDoc_Tipo_Consecutivo",
            "Emp_Id", 25806, "Suc_Id", 1, "Caja_Id", 2, "SubDoc_id", 1, "TipoDoc_Factura", 1, "Suc_Factura", 1, "Caja_Factura", 2, "Factura_Id", CLng(Numero),
            "Cliente_Id", 9L, "Total", 113.0, "Cierre_Id", 4, "Serie_id", "A", "Resolucion_id", "A"))
        vRespuesta = vServicio.Devolucion_Insert(vLlave, vDevolucion)
        Assert.True(vRespuesta = "", vRespuesta)

        ' Filters by Numero as text, with both date arguments on the same day.
        Dim vLista = vServicio.Obtiene_Transacciones_ServicioExterno(vLlave, 25806, 1, 1, New Date(2031, 7, 1), New Date(2031, 7, 1), CStr(Numero), "Documento", 3)
        Dim vFila = Assert.Single(vLista.Rows.Cast(Of DataRow))
        ' One row must match: the document is Numero, the transaction AN and the state Exitosa.
        Assert.Equal({CStr(Numero), "AN", "Exitosa"}, {CStr(vFila("Documento")), CStr(vFila("Transaccion")), CStr(vFila("Estado"))})
    End Sub
End Class
