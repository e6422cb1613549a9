' Runs the invoice, till-closing and invoice-renumbering jobs end to end against the test database
' and checks the rows they leave behind. Venta builds one cash sale as a DataSet of one-row tables
' made by Tabla, Factura_Insert saves it with a key from Token, and the results are read back
' through the services or directly with Escalar. The tests that own a company first delete its
' rows from every table they touch, so a rerun starts from the same state. Tabla and Venta are
' Friend Shared, so other classes in the test assembly can call them too.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Create invoice (WCFFacturacion.Factura_Insert → 020 TFactura.Insert) through the service as the
''' site creates it, with a token from the seeded login. Company 23500 is this test's own.
''' </summary>
Public Class FacturaInsertTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Logs in through the security service and returns the key that every service call below
    ''' expects. The tests call it again for each request instead of keeping one key.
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

    ' A one-row table as the point of sale sends it: the columns named in pCeros hold 0, those in
    ' pTextos hold "", then pairs of column name and value.
    Friend Shared Function Tabla(pNombre As String, pCeros As String, pTextos As String, ParamArray pPares() As Object) As DataTable
        ' The explicit pairs are copied first, so they become the leading columns; the zero and
        ' empty-text columns are appended after them.
        Dim vValores As New List(Of Object)(pPares)
        ' Each zero column is typed Int32 because the value added is the Integer 0.
        ' RemoveEmptyEntries means doubled spaces, or an empty pCeros, add nothing.
        For Each vColumna In pCeros.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            vValores.AddRange({vColumna, 0})
        Next
        For Each vColumna In pTextos.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            vValores.AddRange({vColumna, ""})
        Next
        Dim vTabla As New DataTable(pNombre)
        ' Walks the flat list two items at a time: the even item is the column name and the
        ' runtime type of the odd item sets the column type, so 9L gives an Int64 column and 2.0 a
        ' Double column. pPares must therefore hold an even number of items.
        For i As Integer = 0 To vValores.Count - 1 Step 2
            vTabla.Columns.Add(CStr(vValores(i)), vValores(i + 1).GetType())
        Next
        ' Builds the single row from the odd positions only, which keeps the values in the same
        ' order as the columns were added.
        vTabla.Rows.Add(Enumerable.Range(0, vValores.Count \ 2).Select(Function(i) vValores(2 * i + 1)).ToArray())
        Return vTabla
    End Function

    ' A cash sale of one line (2 x 50 + 13 tax = 113, paid in cash, cost 60) as the point of sale sends it,
    ' for company pEmp, invoice pFactura and till closing pCierre.
    Friend Shared Function Venta(pEmp As Integer, pFactura As Long, pCierre As Integer) As DataSet
        ' Key columns shared by the header and line tables. The payment table spells its key out
        ' separately because there the invoice number is called Ticket_Id.
        Dim vLlave As Object() = {"Emp_Id", pEmp, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Factura_Id", pFactura}
        Dim vFecha As New Date(2031, 7, 1)
        Dim vDatos As New DataSet()
        ' In the header, the first long string lists columns that must exist but hold 0, and the
        ' second lists those holding empty text. The pairs carry the real figures: Gravado 100
        ' plus Impuesto 13 gives Total 113, all of it paid as FP_Efectivo, with Costo 60 and the
        ' closing taken from pCierre.
        vDatos.Tables.Add(Tabla("Encabezado", "SubDoc_id Cliente_Plazo Cliente_Precio Afiliado_Id Operacion_id Vendedor_Id Puntos Costo_Dolar " &
            "Exento Exento_Bruto Gravado_Bruto Servicios Descuento Redondeo Gasto Total_Sin_Redondeo Porcentaje_Descuento_Global OnLine FP_Tarjeta " &
            "FP_Cheque FP_Monedero FP_NotaCredito FP_Puntos FP_CoPago FP_Cupon FP_Apartado Apartado_Id Factura_Cedi PreFactura_id Factura_Cambio_Efectivo " &
            "Factura_Numero Resolucion_Doc_Inicio Resolucion_Doc_Final Descuento_FP Descuento_Tarjeta_FP Factura_Num_Contingencia Saldo " &
            "Descuento_Gravado Descuento_Exento Factura_Clase Marca_Comercial_Id Porc_Retencion Monto_Retencion Porc_Percepcion Monto_Percepcion Nivel1_Id Nivel2_Id Tipo_Identificacion",
            "Factura_Cliente_Telefono Cliente_Direccion Cliente_Cedula Cliente_DUI Afiliado Afiliado_CodigoInterno Afiliado_Parentesco Usuario Vendedor " &
            "Nota_Pie Nota_Encabezado Cliente_Telefono Cliente_Registro CF_Tarjeta_Id Unidad_Simbolo Serie_id Resolucion_id Resolucion_Tipo_Comprobante_FE " &
            "Identificacion_Id Identificacion_Nombre Identificacion_Direccion Identificacion_Correo Factura_Numero_CAI MonederoTarj_id " &
            "Guid SubDoc_Tipo_Consecutivo Factura_Correo Factura_Numero_Acceso Factura_Autorizacion_DTE Identificacion_Correo_CC Actividad_Economica",
            vLlave.Concat({"Tipo_Id", 1, "Bodega_Id", 3, "Cliente_Id", 9L, "Cliente", "Cliente " & pEmp, "Cierre_id", pCierre, "Usuario_Id", 1, "Fecha", vFecha,
            "Resolucion_Fecha", vFecha, "Resolucion_Fec_Vencimiento", vFecha, "Articulos", 2.0, "Gravado", 100.0,
            "Subtotal", 100.0, "Impuesto", 13.0, "Total", 113.0, "Costo", 60.0, "FP_Efectivo", 113.0, "Factura_Origen", "PV", "Estado", "A"}).ToArray()))
        ' One line of 2 units at 50, so 100 before its 13 of tax, for article "A-" & pEmp in
        ' warehouse 3. The stock test seeds the same article code.
        vDatos.Tables.Add(Tabla("Detalle", "Saldo Costo_Unitario Descuento_Monto Descuento_Porc Gasto_Monto Puntaje Regalo Costo_Unitario_Dolar Tipo_Cambio " &
            "Tiene_Serie Peso_Total Costo_Fact Precio_Original Desc_Financiero_Porc Desc_Financiero_Monto PV_Alerta_Id", "Articulo_Nombre Unidad_Simbolo",
            vLlave.Concat({"Articulo_Id", "A-" & pEmp, "Bodega_Id", 3, "Cantidad", 2.0, "Precio_Unitario", 50.0, "Impuesto_Monto", 13.0, "Impuesto_Porc", 13.0,
            "Total", 113.0}).ToArray()))
        ' A single cash payment whose 113 matches the header total.
        vDatos.Tables.Add(Tabla("FormaPago", "Moneda_Id Banco_Id Tarjeta_id Total_Moneda Total_Tipo_Cambio Suc_Ref Caj_Ref Fac_Ref Pago_Cupon_Automatico " &
            "Cierre_Id Autorizador_Id Tarjeta_Impuesto", "Numero Descripcion Aprovacion MonederoTarj_Id Pago_Fecha_Vencimiento",
            "Emp_Id", pEmp, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Ticket_Id", pFactura, "Tipo_Id", 1, "Total", 113.0))

        ' A sale without tax exemption: its exemption fields come empty.
        For Each vColumna In {"Factura_Exonera_Tipo", "Factura_Exonera_NumDoc", "Factura_Exonera_Nombre", "Factura_Exonera_Fecha", "Factura_Exonera_Porcentaje", "Factura_Exonera_Registro_Doc"}
            ' A column added with only a name is a String column. Because the row already exists,
            ' the new column holds DBNull in it.
            vDatos.Tables("Encabezado").Columns.Add(vColumna)
        Next

        Return vDatos
    End Function

    ' Create invoice: a cash sale of one line is saved with its header, line and payment, and the
    ' line's quantity leaves the warehouse's stock through the inventory queue.
    <Fact>
    Public Sub FacturaInsert_GuardaEncabezadoLineaPagoYSalidaDeInventario()
        ' Clears company 23500 from every table the insert writes to, including stock, so the
        ' stock check below starts from the 10 units seeded next.
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Ticket_Forma_Pago", "Ticket_Cola_Acumulados", "INV_Cola_Existencias", "Articulo_X_Bodega"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 23500")
        Next
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(Token(), New TRegArticuloXBodega With {.Emp_Id = 23500, .Suc_Id = 1, .Bodega_Id = 3, .Articulo_Id = "A-23500", .Existencia = 10, .Activo = True}))
        Dim vDatos = Venta(23500, 77L, 4)
        ' The service answers empty text on success and a message otherwise. The assert passes
        ' that text as its message, so a failure shows the reason.
        Dim vRespuesta = New WCFFacturacion().Factura_Insert(Token(), vDatos)
        Assert.True(vRespuesta = "", vRespuesta)

        Assert.Equal(113.0, CDbl(Escalar("Select Factura_Total From Ticket_Encabezado Where Emp_Id = 23500 And Factura_Id = 77")))
        Assert.Equal(50.0, CDbl(Escalar("Select Detalle_Precio_Unitario From Ticket_Detalle Where Emp_Id = 23500 And Factura_Id = 77 And Detalle_Id = 1")))
        Assert.Equal(113.0, CDbl(Escalar("Select Pago_Total From Ticket_Forma_Pago Where Emp_Id = 23500 And Ticket_Id = 77")))
        ' The 10 seeded units minus the 2 sold leave 8. The assert therefore expects the inventory
        ' queue to have reached Articulo_X_Bodega by the time Factura_Insert returns.
        Assert.Equal(8.0, CDbl(Escalar("Select AxB_Existencia From Articulo_X_Bodega Where Emp_Id = 23500 And Bodega_Id = 3 And Articulo_Id = 'A-23500'")))
    End Sub

    ' Reprint an invoice: a sale of the seeded company 1 (its country format read as a number) is read back.
    <Fact>
    Public Sub FacturaReimprimir_LeeLaVentaGuardada()
        ' Company 1 is not cleared by this test, so each run draws a six-digit invoice number
        ' instead of reusing a fixed one.
        Dim vFactura = CLng(New Random().Next(100000, 999999))
        Dim vRespuesta = New WCFFacturacion().Factura_Insert(Token(), Venta(1, vFactura, 4))
        Assert.True(vRespuesta = "", vRespuesta)
        Assert.Equal(113.0, New WCFFacturacion().Factura_Reimprimir(Token(), 1, 1, 2, vFactura).Total)
    End Sub

    ' A sale made in contingency is saved and queued for e-invoicing; it is listed among its till closing's
    ' documents, and the return check of the sale answers (no return).
    <Fact>
    Public Sub FacturaInsert_ContingenciaEnColaYEnLosDocumentosDelCierre()
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Ticket_Forma_Pago", "Ticket_Cola_Acumulados", "INV_Cola_Existencias", "FE_Cola_Contingencia"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 23503")
        Next
        Dim vDatos = Venta(23503, 78L, 4)
        ' A non-zero contingency number is what the test expects to place the sale in
        ' FE_Cola_Contingencia.
        vDatos.Tables("Encabezado").Rows(0)("Factura_Num_Contingencia") = 5
        vDatos.Tables("Encabezado").Rows(0)("Factura_Numero_Acceso") = ""
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(Token(), vDatos)
        Assert.True(vRespuesta = "", vRespuesta)
        Assert.Equal(1, CInt(Escalar("Select Count(*) From FE_Cola_Contingencia Where Emp_Id = 23503 And Factura_Id = 78")))

        ' Lists the documents of closing 4 of till 2. The sale must be the only one, with its
        ' number in the ID column.
        Dim vDocumentos = vServicio.obtenerDocumentosDeCierre(Token(), 23503, 1, 1, 2, 4).Tables(0)
        Assert.Equal({78L}, vDocumentos.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))).ToArray())
        ' An empty table is the answer for a sale that has no return.
        Assert.Equal(0, vServicio.Verificar_FacturaTieneDevolucion(Token(), 23503, 1, 1, 2, 78L).Rows.Count)
    End Sub

    ' Close the till: the till is opened, a sale is made under its closing, the closing (X) totals the
    ' sale and its cash payment, and the daily Z closing sums the closed till.
    <Fact>
    Public Sub CierreCaja_XyZ_TotalizanLaVentaDelTurno()
        ' Also clears the till and closing tables, because this test opens a till and writes both
        ' an X and a Z closing.
        For Each vTabla In {"Caja", "Caja_Cierre", "Caja_Cierre_Articulos", "Caja_Cierre_Bitacora", "Caja_Cierre_Z", "Ticket_Encabezado",
                            "Ticket_Detalle", "Ticket_Forma_Pago", "Ticket_Cola_Acumulados", "INV_Cola_Existencias"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 23501")
        Next
        ' The till starts at operation 6, and opening closing 7 must leave Caja_Operacion at 7.
        Escalar("Insert Into Caja (Emp_Id, Suc_Id, Caja_Id, Caja_Nombre, Caja_Operacion) Values (23501, 1, 2, 'Caja 2', 6)")
        Dim vServicio As New WCFFacturacion()
        Dim vArticulos As New DataSet()
        ' Clone copies only the schema, so the opening carries an Articulos table with no columns
        ' and no rows.
        vArticulos.Tables.Add(Tabla("Articulos", "", "").Clone())
        Dim vApertura As New TRegCajaCierre With {.Emp_id = 23501, .Suc_id = 1, .Caja_id = 2, .Cierre_id = 7, .Usuario_id = 1, .Operacion_id = 3,
            .Fecha_Apertura = New Date(2031, 7, 1, 8, 0, 0), .Fecha_Cierre = New Date(2031, 7, 1, 8, 0, 0), .Estado = "OPEN", .Monto_Apertura_Efect = 20, .Articulos = vArticulos}
        Dim vRespuesta = vServicio.OperacionCaja_Insertar(Token(), vApertura)
        Assert.True(vRespuesta = "", vRespuesta)
        Assert.Equal(7L, CLng(Escalar("Select Caja_Operacion From Caja Where Emp_Id = 23501")))

        ' Invoice 5, made under closing 7, is the sale that the X and Z closings must total.
        vRespuesta = vServicio.Factura_Insert(Token(), Venta(23501, 5L, 7))
        Assert.True(vRespuesta = "", vRespuesta)

        Dim vCierre = vServicio.OperacionCaja_ListKey(Token(), 23501, 1, 2, 7)
        vCierre.Deposito = "D-1"
        Assert.True(vServicio.OperacionCaja_Cerrar(Token(), vCierre))
        Dim vX = vServicio.OperacionCaja_ListKey(Token(), 23501, 1, 2, 7)
        Assert.Equal("CLOSE", vX.Estado)
        ' All of these come from the one sale: cash 113, taxed 100, tax 13 and one counted
        ' document. Its cost of 60 is checked on the table directly.
        Assert.Equal(113.0, vX.FP_Efectivo)
        Assert.Equal(100.0, vX.Gravado_TC)
        Assert.Equal(13.0, vX.Impuesto_TC)
        Assert.Equal(1, vX.No_Contados_TC)
        Assert.Equal(60.0, CDbl(Escalar("Select Cierre_Costo From Caja_Cierre Where Emp_id = 23501 And Cierre_id = 7")))

        ' Asks for Z closing 1 of till 2, at the end of the same day as the sale.
        vRespuesta = vServicio.OperacionCaja_Cerrar_CierreZ(Token(), 23501, 1, 2, 1, New Date(2031, 7, 1, 22, 0, 0))
        Assert.True(vRespuesta = "", vRespuesta)
        Dim vZ = vServicio.OperacionCajaCierreZ_ListKey(Token(), 23501, 1, 2, 1).Tables(0).Rows(0)
        Assert.Equal(100.0, CDbl(vZ("Cierre_Gravado")))
        Assert.Equal(13.0, CDbl(vZ("Cierre_Impuesto")))
        ' The Z's first ticket is the sale's number 5, and closing 7 is stamped with Z id 1.
        Assert.Equal(5, CInt(vZ("Cierre_Tiquete_Inicial")))
        Assert.Equal(1, CInt(Escalar("Select Cierre_Z_id From Caja_Cierre Where Emp_id = 23501 And Cierre_id = 7")))

        ' Closed again, the closing keeps its Z: the next Z has no sales to take.
        vServicio.OperacionCaja_Cerrar(Token(), vServicio.OperacionCaja_ListKey(Token(), 23501, 1, 2, 7))
        ' The second Cerrar above is not asserted. Only its effect on the next Z is checked: a
        ' non-empty answer and an unchanged Z id.
        Assert.NotEqual("", vServicio.OperacionCaja_Cerrar_CierreZ(Token(), 23501, 1, 2, 1, New Date(2031, 7, 1, 23, 0, 0)))
        Assert.Equal(1, CInt(Escalar("Select Cierre_Z_id From Caja_Cierre Where Emp_id = 23501 And Cierre_id = 7")))
    End Sub

    ' Redo an invoice: the sale, its lines and payments take the new number under the given closing.
    <Fact>
    Public Sub FacturaReHacer_RenumeraLaVentaConSusLineasYPagos()
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Ticket_Forma_Pago", "Ticket_Cola_Acumulados", "INV_Cola_Existencias"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 23502")
        Next
        ' The sale starts as invoice 5 under closing 1.
        Dim vRespuesta = New WCFFacturacion().Factura_Insert(Token(), Venta(23502, 5L, 1))
        Assert.True(vRespuesta = "", vRespuesta)

        ' Renumbers invoice 5 as 9 and moves it to closing 4. The asserts below check only the
        ' number and the closing.
        Assert.Equal("", New WCFInventario().Factura_ReHacer(Token(), 23502, 1, 1, 2, 5L, 9L, 3, 4, 1))
        ' Reading both values as one string checks the number and the closing together, so the
        ' expected text is 9|4.
        Assert.Equal("9|4", CStr(Escalar("Select Cast(Factura_Id As varchar(5)) + '|' + Cast(Cierre_id As varchar(5)) From Ticket_Encabezado Where Emp_Id = 23502")))
        ' Lines and payments must follow the new number under their own column names, Factura_Id
        ' and Ticket_Id.
        Assert.Equal(9L, CLng(Escalar("Select Factura_Id From Ticket_Detalle Where Emp_Id = 23502")))
        Assert.Equal(9L, CLng(Escalar("Select Ticket_Id From Ticket_Forma_Pago Where Emp_Id = 23502")))
    End Sub
End Class
