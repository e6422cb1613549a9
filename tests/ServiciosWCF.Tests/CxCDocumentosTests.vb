' Tests the accounting catalogue and accounts-receivable services end to end against the shared
' database. Each test clears company 159 with Limpiar and creates accounts, customers, invoices,
' notes and receipts through WCFContabilidad, WCFCuentasXCobrar and WCFFacturacion. It reads them
' back through the services and through raw SQL via Escalar. Reads that depend on the financial
' interface run inside ConInterfaz, which swaps the shared Interfaz_Financiera setting around a
' callback and restores it. Calls can nest, as in the receipt test. Every service call gets a
' fresh session key from Token.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Accounts (WCFContabilidad), and the receivable customers, invoices, notes and receipts of
''' WCFCuentasXCobrar made through the services as the site creates them. Company 159 is these
''' tests' own (its customer numbers, 159 and a 7-digit counter, stay within int).
''' </summary>
Public Class CxCDocumentosTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroSistemas)

    ''' <summary>
    ''' Logs in as admin and returns the session key; it is called anew for each service call, never
    ''' cached.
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

    ' The financial interface (a shared setting) is set for one test and put back after it.
    Private Shared Sub ConInterfaz(pInterfaz As TTipoInterfaz, pPrueba As Action)
        ' Nothing when no row exists; the Finally block then leaves the setting absent instead of
        ' writing one back.
        Dim vPrevio = Escalar("Select Parametro_Valor From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        Escalar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', @p0)", pInterfaz.ToString)
        Try
            pPrueba()
        Finally
            Escalar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
            ' Each call restores the value it found, so in the receipt test the inner
            ' ASIENTOS_ALEGRA switch hands Sage back to the loop's next pass.
            If vPrevio IsNot Nothing Then Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', @p0)", vPrevio)
        End Try
    End Sub

    ' Clears company 159 and makes its customer 1590000001 and account 1101 through the services.
    Private Shared Sub Limpiar()
        ' Clears the company's receivable tables, counters included, so the next customer insert
        ' is numbered 1590000001 again, as every test below expects.
        For Each vTabla In {"cxc_Clientes", "cxc_Contadores", "Catalogo", "CxC_Facturas", "cxc_DetalleFactCuentas", "cxc_Notas", "cxc_DetalleNotasCuentas",
                            "cxc_Recibos", "cxc_DetalleReciboCuentas", "cxc_ReciboFormaPago", "cxc_Cuotas"}
            Escalar("Delete From " & vTabla & " Where Empresa = 159")
        Next
        Escalar("Delete From cxc_DetalleDocumentos Where id_empresa = 159")
        For Each vTabla In {"CXC_Recibo", "CXC_Recibo_Pago", "Caja", "Caja_Cierre"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 159")
        Next
    End Sub

    ''' <summary>
    ''' One-line accounting detail, table Detalle_Conta, taken by the invoice and note inserts: the
    ''' given account and amount with Credito False and CuentaConta 0.
    ''' </summary>
    Private Shared Function Cuentas(pCuenta As String, pMonto As Double) As DataSet
        Dim vTabla As New DataTable("Detalle_Conta")
        For Each vColumna In {"Cuenta", "CuentaConta", "Monto", "Credito", "Descripcion", "Actualizacion"}
            vTabla.Columns.Add(vColumna, GetType(Object))
        Next
        vTabla.Rows.Add(pCuenta, 0, pMonto, False, "Linea", New Date(2026, 1, 5))
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)
        Return vDatos
    End Function

    ' Accounts: each insert gets its own id, by which it is read and changed.
    <Fact>
    Public Sub CatalogoConta_CadaCuentaSeLeeYSeCambiaPorSuId()
        Limpiar()
        Dim vConta As New WCFContabilidad()
        For Each vCuenta In {"1101", "2101"}
            Assert.Equal("", vConta.CatalogoConta_Insert(Token(), New TRegCatalogoConta With {.Empresa = 159, .Cuenta = vCuenta, .Nombre = "Cuenta " & vCuenta, .Padres = "", .Nivel = 1, .Estado = 1, .Actualizacion = Today}))
        Next
        ' Keeps company 159's rows sorted by Cuenta, so vIds(0) is the id of 1101 and vIds(1) of
        ' 2101; Limpiar left no other accounts of the company.
        Dim vIds = vConta.CatalogoConta_List(Token(), New ParamFilter()).Tables(0).Select("Empresa = 159", "Cuenta").Select(Function(f) CLng(f("ID"))).ToArray()
        ' 014 (TCatalogo.Guardar) and other tests write account ids by hand: their rows that share these ids go.
        Escalar("Delete From Catalogo Where Empresa <> 159 And id In (@p0, @p1)", vIds(0), vIds(1))
        Assert.Equal({"Cuenta 1101", "Cuenta 2101"}, vIds.Select(Function(i) vConta.CatalogoConta_ListKey(Token(), i).Nombre).ToArray())

        ' The update goes through the record read back, with only its name changed; the other
        ' account must keep its name.
        Dim vCuenta2 = vConta.CatalogoConta_ListKey(Token(), vIds(1))
        vCuenta2.Nombre = "Proveedores"
        Assert.Equal("", vConta.CatalogoConta_Update(Token(), vCuenta2))
        Assert.Equal({"Cuenta 1101", "Proveedores"}, vIds.Select(Function(i) vConta.CatalogoConta_ListKey(Token(), i).Nombre).ToArray())
    End Sub

    ' Customers (ASIENTOS_ALEGRA): each is read back by its number and found by part of its name.
    <Fact>
    Public Sub Clientes_SeLeenPorNumeroYSeBuscanPorNombre()
        Limpiar()
        Dim vServicio As New WCFCuentasXCobrar()
        Assert.Equal("1590000001", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 159, .Nombre = "Ferreteria Sur", .Plazo = 30}))
        ' The counter moves by one per insert, so the second customer is 1590000002.
        Assert.Equal("1590000002", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 159, .Nombre = "Taller Norte", .Plazo = 15}))

        ConInterfaz(TTipoInterfaz.ASIENTOS_ALEGRA,
            Sub()
                Dim vSur = vServicio.cxc_Clientes_ListKey(Token(), "1590000001", 159)
                Dim vNorte = vServicio.cxc_Clientes_ListKey(Token(), "1590000002", 159)
                ' Dias_Pronto_Pago was not set on insert and must read 0.
                Assert.Equal("Ferreteria Sur|30|0", vSur.Nombre & "|" & vSur.Plazo & "|" & vSur.Dias_Pronto_Pago)
                Assert.Equal("Taller Norte|15", vNorte.Nombre & "|" & vNorte.Plazo)
                ' The two customers must get distinct Ids.
                Assert.NotEqual(vSur.Id, vNorte.Id)
                ' TipoFiltro Nombre with the text Norte finds Taller Norte only; Single fails on
                ' zero or several rows.
                Dim vFilas = vServicio.cxc_Clientes_List(Token(), New ParamFilter With {.Empresa = 159, .TipoFiltro = TParam.Nombre, .Nombre = "Norte"}).Tables(0).Rows
                Assert.Equal("1590000002 Taller Norte", vFilas.Cast(Of DataRow).Select(Function(f) f("Id").ToString & " " & CStr(f("Nombre"))).Single())
            End Sub)
    End Sub

    ' An invoice and a credit note on a customer and an account made through the services: each
    ' is read by its key and listed by it, and the note lowers the invoice's balance.
    <Fact>
    Public Sub FacturaYNota_SeLeenPorLlaveYSeListan()
        Limpiar()
        Dim vServicio As New WCFCuentasXCobrar()
        Assert.Equal("1590000001", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 159, .Nombre = "Ferreteria Sur", .Plazo = 30}))
        Assert.Equal("", New WCFContabilidad().CatalogoConta_Insert(Token(), New TRegCatalogoConta With {.Empresa = 159, .Cuenta = "1101", .Nombre = "Clientes", .Padres = "", .Nivel = 1, .Estado = 1, .Actualizacion = Today}))

        ' The due date sent equals the invoice date; the stored one is checked below to be 30 days
        ' later.
        Dim vFactura As New TRegCxCFacturas With {.Empresa = 159, .Tipo = 4, .Numero = "F159-1", .Cliente = 1590000001, .Fecha = New Date(2026, 1, 5), .Vencimiento = New Date(2026, 1, 5),
            .Monto = 1000, .Saldo = 1000, .Estado = 1, .Moneda = 1, .Concepto = "Factura", .FechaTransaccion = New Date(2026, 1, 5), .Actualizacion = New Date(2026, 1, 5)}
        ' Tipo 4 is the invoice document type these tests use; the detail puts the full 1000 on
        ' account 1101.
        Assert.Equal("", vServicio.CxC_Facturas_Insertar_Factura(Token(), vFactura, Cuentas("1101", 1000)))
        Dim vNota As New TRegCxCNotas With {.Empresa = 159, .Tipo = 3, .Numero = "N159-1", .Cliente = 1590000001, .Fecha = New Date(2026, 1, 6), .Vencimiento = New Date(2026, 1, 6),
            .Monto = 100, .Saldo = 100, .Estado = 1, .Moneda = 1, .Concepto = "Devolucion", .FechaCierre = New Date(2026, 1, 6), .FechaTransaccion = New Date(2026, 1, 6),
            .FechaReversion = New Date(2026, 1, 6), .Actualizacion = New Date(2026, 1, 6)}
        ' The last argument names the invoice the note applies to, F159-1.
        Assert.Equal("", vServicio.CxC_Notas_Insertar_Notas(Token(), vNota, Cuentas("1101", 100), "F159-1"))

        Dim vLeida = vServicio.CxC_Facturas_ListKey(Token(), 159, 4, "F159-1")
        ' Balance 1000 - 100 = 900 after the note, and the due date 30 days after the invoice
        ' date, the customer's Plazo of 30, not the one sent.
        Assert.Equal("1000|900|2026-02-04", vLeida.Monto & "|" & vLeida.Saldo & "|" & vLeida.Vencimiento.ToString("yyyy-MM-dd"))
        Assert.Equal(100.0, vServicio.CxC_Notas_ListKey(Token(), 159, 3, "N159-1").Monto)
        Assert.Equal(900.0, CDbl(vServicio.CxC_Facturas_List(Token(), New ParamFilter With {.Empresa = 159, .TipoDoc = 4, .Id_String = "F159-1"}).Tables(0).Rows.Cast(Of DataRow).Single()("Saldo")))
        Assert.Equal("Devolucion", CStr(vServicio.CxC_Notas_List(Token(), New ParamFilter With {.Empresa = 159, .TipoDoc = 3, .Id_String = "N159-1"}).Tables(0).Rows.Cast(Of DataRow).Single()("Concepto")))

        ' Invoices in state 1 and 3 are listed for a receipt of their customer (by the customer's id), in the base currency.
        Assert.Equal("", vServicio.CxC_Facturas_Insertar_Factura(Token(), New TRegCxCFacturas With {.Empresa = 159, .Tipo = 4, .Numero = "F159-2", .Cliente = 1590000001,
            .Fecha = New Date(2026, 1, 5), .Vencimiento = New Date(2026, 1, 5), .Monto = 1000, .Saldo = 1000, .Estado = 3, .Moneda = 1, .Concepto = "Factura", .FechaTransaccion = New Date(2026, 1, 5), .Actualizacion = New Date(2026, 1, 5)}, Cuentas("1101", 1000)))
        ConInterfaz(TTipoInterfaz.ASIENTOS_ALEGRA,
            Sub()
                Dim vCliente = vServicio.cxc_Clientes_ListKey(Token(), "1590000001", 159).Id
                Dim vFilas = vServicio.cxc_Recibos_ListFacturas(Token(), New ParamFilter With {.Empresa = 159, .Cliente = vCliente}).Tables(0).Rows.Cast(Of DataRow)
                ' F159-1 must come before F159-2, each shown as number|currency name; CRC is the
                ' name of currency 1, which both invoices carry.
                Assert.Equal("F159-1|CRC;F159-2|CRC", String.Join(";", vFilas.Select(Function(f) f("Numero") & "|" & f("Moneda_Nombre"))))
            End Sub)
    End Sub

    ' Receipts (Sage) paid in cash and by cheque under an open till closing pay a credit invoice: each is read
    ' by its key and listed by it, its payment totals are kept by method, the closing totals them all and
    ' the invoice's balance drops by both. Partly paid (Estado 1), the invoice stays in the receipt's list.
    <Fact>
    Public Sub Recibos_SeLeenSeListanYTotalizanSusPagosYLosDelCierre()
        Limpiar()
        ' Till 2 of branch 1 is written directly into Caja; OperacionCaja_Insertar then opens
        ' closing 9 under operation 7 on it, with an empty Articulos table, and every receipt
        ' below names the same till, closing and operation.
        Escalar("Insert Into Caja (Emp_Id, Suc_Id, Caja_Id, Caja_Nombre, Caja_Operacion) Values (159, 1, 2, 'Caja 2', 6)")
        Dim vArticulos As New DataSet()
        vArticulos.Tables.Add(New DataTable("Articulos"))
        Assert.Equal("", New WCFFacturacion().OperacionCaja_Insertar(Token(), New TRegCajaCierre With {.Emp_id = 159, .Suc_id = 1, .Caja_id = 2, .Cierre_id = 9, .Usuario_id = 1,
            .Operacion_id = 7, .Fecha_Apertura = New Date(2026, 1, 5, 8, 0, 0), .Fecha_Cierre = New Date(2026, 1, 5, 8, 0, 0), .Estado = "OPEN", .Articulos = vArticulos}))

        Dim vServicio As New WCFCuentasXCobrar()
        Assert.Equal("1590000001", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 159, .Nombre = "Ferreteria Sur", .Plazo = 30}))
        Assert.Equal("", New WCFContabilidad().CatalogoConta_Insert(Token(), New TRegCatalogoConta With {.Empresa = 159, .Cuenta = "1101", .Nombre = "Clientes", .Padres = "", .Nivel = 1, .Estado = 1, .Actualizacion = Today}))
        ' Credit invoice of 800 that the two receipts pay off.
        Assert.Equal("", vServicio.CxC_Facturas_Insertar_Factura(Token(), New TRegCxCFacturas With {.Empresa = 159, .Tipo = 4, .Numero = "F159-1", .Cliente = 1590000001,
            .Fecha = New Date(2026, 1, 5), .Vencimiento = New Date(2026, 1, 5), .Monto = 800, .Saldo = 800, .Estado = 1, .Moneda = 1, .Concepto = "Factura",
            .FechaTransaccion = New Date(2026, 1, 5), .Actualizacion = New Date(2026, 1, 5)}, Cuentas("1101", 800)))
        Dim vNumeros As New List(Of String)
        ConInterfaz(TTipoInterfaz.Sage,
            Sub()
                ' Two receipts: 200 cash plus 100 cheque, 300 in all, then 500 cash only; 300 +
                ' 500 = 800 clears the invoice.
                For Each vMontos In {({200.0, 100.0}), ({500.0, 0.0})}
                    Dim vPagos As New DataTable()
                    For Each vColumna In {"Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                                          "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id"}
                        vPagos.Columns.Add(vColumna, GetType(Object))
                    Next
                    ' Type 1 is the cash row, always present; the type 4 cheque row, number 881 on
                    ' bank 2, is added only when the second amount is above zero.
                    vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, vMontos(0), vMontos(0), 1, 0, 0, 0, 0)
                    If vMontos(1) > 0 Then vPagos.Rows.Add(4, "881", "Cheque", "", 1, 2, "", 0, vMontos(1), vMontos(1), 1, 0, 0, 0, 0)
                    Dim vDetalle As New DataTable()
                    For Each vColumna In {"Tipo", "TipoDoc", "Numero", "ID", "Fecha", "Moneda", "Saldo", "Saldo_nuevo", "Mora", "Mora_nuevo", "Abono", "Tramite"}
                        vDetalle.Columns.Add(vColumna, GetType(Object))
                    Next
                    ' Balance before this receipt: 800 on the first pass, 800 - 300 × 1 = 500 on
                    ' the second.
                    Dim vSaldo = 800.0 - 300.0 * vNumeros.Count
                    ' New balance is the old one less the receipt total, 800 - 300 = 500 then 500
                    ' - 500 = 0, and the whole total is the Abono.
                    vDetalle.Rows.Add(1, 4, "F159-1", 0, New Date(2026, 1, 5), 1, vSaldo, vSaldo - vMontos.Sum(), 0, 0, vMontos.Sum(), 0)
                    Dim vRecibo As New TRegRecibo With {.Empresa = 159, .Emp_Id = 159, .Tipo = 6, .Cliente = 1590000001, .Cobrador = 1, .Sucursal = 1, .Caja_ID = 2, .Cierre_Id = 9, .Operacion_Id = 7,
                        .Fecha = New Date(2026, 1, 5), .aplicacion = New Date(2026, 1, 5), .FechaTransaccion = New Date(2026, 1, 5), .Actualizacion = New Date(2026, 1, 5),
                        .Monto = vMontos.Sum(), .Saldo = vMontos.Sum(), .Concepto = "Abono", .Moneda = 1}
                    vRecibo.Pago = New DataSet() : vRecibo.Pago.Tables.Add(vPagos)
                    vRecibo.Detalle = New DataSet() : vRecibo.Detalle.Tables.Add(vDetalle)
                    ' Applies the receipt with account 1101; success is ID: and the receipt
                    ' number, kept without the prefix.
                    Dim vRespuesta = vServicio.AplicarRecibo(Token(), vRecibo, Nothing, "1101", "Abono", 0, Nothing, 0)
                    Assert.StartsWith("ID:", vRespuesta)
                    vNumeros.Add(vRespuesta.Substring(3))
                    ' Nested switch for the listing; on exit the outer Sage setting is back for
                    ' the next receipt.
                    ConInterfaz(TTipoInterfaz.ASIENTOS_ALEGRA,
                        Sub()
                            Dim vFilas = vServicio.cxc_Recibos_ListFacturas(Token(), New ParamFilter With {.Empresa = 159, .Cliente = vServicio.cxc_Clientes_ListKey(Token(), "1590000001", 159).Id}).Tables(0).Rows
                            ' After the first receipt F159-1 is listed with 500 left; after the
                            ' second its balance is 0 and nothing is listed, so the join is empty.
                            Assert.Equal(If(vNumeros.Count = 1, "F159-1|500", ""), String.Join(";", vFilas.Cast(Of DataRow).Select(Function(f) f("Numero") & "|" & CDbl(f("Saldo")))))
                        End Sub)
                Next
            End Sub)

        Assert.Equal({300.0, 500.0}, vNumeros.Select(Function(n) vServicio.cxc_Recibos_ListKey(Token(), 159, 6, n).Monto).ToArray())
        Assert.Equal(500.0, CDbl(vServicio.cxc_Recibos_List(Token(), New ParamFilter With {.Empresa = 159, .TipoDoc = 6, .Id_String = vNumeros(1)}).Tables(0).Rows.Cast(Of DataRow).Single()("Monto")))
        ' Cash|card|cheque totals of each receipt in CXC_Recibo: 200|0|100 for the first, 500|0|0
        ' for the second, so the cheque lands in its own column.
        Assert.Equal("200|0|100;500|0|0", String.Join(";", vNumeros.Select(Function(n) CStr(Escalar(
            "Select Cast(Recibo_FP_Efectivo As varchar(10)) + '|' + Cast(Recibo_FP_Tarjeta As varchar(10)) + '|' + Cast(Recibo_FP_Cheque As varchar(10)) From CXC_Recibo Where Emp_Id = 159 And Recibo_Id = @p0", CLng(n))))))
        ' The closing's receivable-receipt total covers both receipts, 300 + 500 = 800.
        Assert.Equal(800.0, CDbl(Escalar("Select Cierre_Recibo_CxC From Caja_Cierre Where Emp_Id = 159 And Cierre_Id = 9")))
        Assert.Equal(0.0, vServicio.CxC_Facturas_ListKey(Token(), 159, 4, "F159-1").Saldo)
    End Sub
End Class
