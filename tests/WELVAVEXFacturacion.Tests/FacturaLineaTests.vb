' Tests of invoice-line searches, pending web orders, supplier discounts, reprinting and the
' pre-sale option bar. Each test draws a company number and clears that company's rows from the
' tables it uses. It then seeds what the method reads through Escalar, calls the method on an
' object built over a fresh Conexion, and checks the data set or table that comes back. Company
' numbers wrap within 100 values and runs reuse them, which is why the clearing step comes first.
' Article ids embed the company number so that rows of different companies stay apart.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' TFacturaLinea and TMonitorValores (part 020) over the SQL Server stand-in, in companies 86200-86299.
''' </summary>
Public Class FacturaLineaTests

    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ''' <summary>
    ''' Random counter start from 0 to 59.
    ''' </summary>
    Private Shared _Ultima As Integer = New Random().Next(0, 60)

    Private Shared Function Empresa() As Integer
        ' Mod 100 keeps companies within 86200 to 86299: a counter of 123 gives 86223, and numbers
        ' repeat after 100 calls.
        Return 86200 + (Threading.Interlocked.Increment(_Ultima) Mod 100)
    End Function

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' An article sold at branch 1, warehouse 1, with one sales tax of pImpuesto percent.
    Private Shared Sub Articulo(pEmpresa As Integer, pArticulo As String, pNombre As String, pImpuesto As Double)
        ' @p1 fills both the article id and its internal code; visibility is Ambas and the article
        ' has zero decimals.
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Codigo_Interno, Articulo_Visibilidad, Articulo_Decimales) Values (@p0, @p1, @p2, @p1, 'Ambas', 0)",
                pEmpresa, pArticulo, pNombre)
        ' Price level 1 is 100, and the article is active for sale at branch 1.
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Activo_Venta) Values (@p0, 1, @p1, 100, 1)", pEmpresa, pArticulo)
        ' Warehouse 1 holds 5 units, none of them committed.
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido, AxB_Activo) Values (@p0, 1, 1, @p1, 5, 0, 1)", pEmpresa, pArticulo)
        ' Every article is linked to tax 1.
        Escalar("Insert Into Impuesto_Articulo (Emp_id, Articulo_Id, Impuesto_id) Values (@p0, @p1, 1)", pEmpresa, pArticulo)
        ' The branch tax row is added only for the company's first article, so later calls keep
        ' the first pImpuesto.
        If CInt(Escalar("Select Count(*) From Impuesto_Sucursal Where Emp_id = @p0", pEmpresa)) = 0 Then
            Escalar("Insert Into Impuesto_Sucursal (Emp_id, Impuesto_id, Suc_Id, Impuesto_Aplica_Venta, Impuesto_Porcentaje) Values (@p0, 1, 1, 1, @p1)", pEmpresa, pImpuesto)
        End If
    End Sub

    Private Shared Sub Limpiar(pEmpresa As Integer)
        For Each vTabla In {"Articulo_Info", "Articulo_x_Sucursal", "Articulo_X_Bodega", "Impuesto_Articulo", "Impuesto_Sucursal", "Pv_Prefactura_Web", "Articulo_Sustituto_Detalle"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = @p0", pEmpresa)
        Next
    End Sub

    ' Moving a pending web order to the customer it already belongs to keeps the order.
    <Fact>
    Public Sub TrasladarPedido_AlMismoCliente_ConservaElPedido()
        Dim vEmpresa = Empresa()
        Limpiar(vEmpresa)
        ' One pending order line of user 7 for customer 9.
        Escalar("Insert Into Pv_Prefactura_Web (Emp_Id, Suc_Id, Usuario_Id, Articulo_Id, Cliente_Id, Cantidad) Values (@p0, 1, 7, 'A1', 9, 2)", vEmpresa)
        Dim vLinea As New TFacturaLinea(Conexion())
        ' Source and target customer are both 9.
        Assert.True(vLinea.Trasladar_Pedido_Cliente(vEmpresa, 1, 7, 9, 9), vLinea.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Pv_Prefactura_Web Where Emp_Id = @p0 And Cliente_Id = 9", vEmpresa)))
    End Sub

    ' The basic article search finds an ordinary article that has no alert at the branch.
    <Fact>
    Public Sub BuscarInfoBasica_ArticuloSinAlerta_Aparece()
        Dim vEmpresa = Empresa()
        Limpiar(vEmpresa)
        ' The article id is AL followed by the company number, for example AL86223.
        Articulo(vEmpresa, "AL" & vEmpresa, "Alcohol 86", 13)
        Dim vLinea As New TFacturaLinea(Conexion())
        Dim vDatos = vLinea.Buscar_Articulo_Info_Basica(vEmpresa, 1, 1, "Alcohol 86", 0, False)
        ' A Nothing result means failure, and MSG_Error is shown as the assert message.
        Assert.True(vDatos IsNot Nothing, vLinea.MSG_Error)
        ' The id is read from the Id column of the Articulos table; Single also fails if more than
        ' one article matches.
        Assert.Equal("AL" & vEmpresa, CStr(vDatos.Tables("Articulos").Rows.Cast(Of DataRow)().Single()("Id")))
    End Sub

    ' The substitutes of a group list each article's own id under Articulo.
    <Fact>
    Public Sub GrupoSustituto_ArticuloLlevaElIdDeCadaFila()
        Dim vEmpresa = Empresa()
        Limpiar(vEmpresa)
        ' Both articles join substitute group 5 with type ST, and each carries 13 % tax.
        For Each vArticulo In {"SA" & vEmpresa, "SB" & vEmpresa}
            Articulo(vEmpresa, vArticulo, "Sustituto 86", 13)
            Escalar("Insert Into Articulo_Sustituto_Detalle (Emp_Id, Sustituto_Id, Articulo_Id, Sustituto_Tipo) Values (@p0, 5, @p1, 'ST')", vEmpresa, vArticulo)
        Next
        Dim vLinea As New TFacturaLinea(Conexion())
        Assert.True(vLinea.Buscar_GrupoSustitutoEquiv_Articulo(vEmpresa, 1, 1, 5, 0, False), vLinea.MSG_Error)
        ' Sorting the Articulo values makes the check independent of row order, and a table that
        ' repeats one id for both rows fails.
        Dim vArticulos = vLinea.Data.Tables("Sustitutos").Rows.Cast(Of DataRow)().Select(Function(f) CStr(f("Articulo"))).OrderBy(Function(a) a)
        Assert.Equal({"SA" & vEmpresa, "SB" & vEmpresa}, vArticulos)
    End Sub

    ' A tax of 13.4 % is summed as 13.4, not rounded to a whole number.
    <Fact>
    Public Sub ListBuscarArtNombreImpCliente_ImpuestoConDecimales()
        Dim vEmpresa = Empresa()
        Limpiar(vEmpresa)
        ' Impuesto_Sucursal stores 13.4 because this is the company's first article after
        ' clearing.
        Articulo(vEmpresa, "AL" & vEmpresa, "Alcohol 86", 13.4)
        Dim vLinea As New TFacturaLinea(Conexion())
        Dim vDatos = vLinea.ListBuscarArtNombre_ImpCliente(vEmpresa, 1, 1, "Alcohol 86", 0)
        Assert.True(vDatos IsNot Nothing, vLinea.MSG_Error)
        ' Compared to six decimals, so a rounded 13 fails while floating-point noise passes.
        Assert.Equal(13.4, CDbl(vDatos.Tables(0).Rows.Cast(Of DataRow)().Single()("Impuesto")), 6)
    End Sub

    ' A supplier discount running from last week to next week, all day and every weekday, is found today.
    <Fact>
    Public Sub DescuentosLaboratorio_VigenteHoy_SeEncuentra()
        Dim vEmpresa = Empresa()
        Dim vArticulo = "LB" & vEmpresa
        Dim vNombre = "Lab " & vEmpresa
        ' Emp_id is a smallint here (no room for the company range) and the lookup does not read it, so the row is left without one.
        Escalar("Delete From Laboratorio_Descuento_Venta Where Laboratorio_Nombre = @p0", vNombre)
        ' The discount runs from a week ago to a week ahead, from 00:00:00 to 23:59:59 on a fixed
        ' base day, and is active on all seven weekdays; vEmpresa is still passed as @p0 so the
        ' other values keep their numbers.
        Escalar("Insert Into Laboratorio_Descuento_Venta (Emp_id, Laboratorio_Nombre, Laboratorio_Global, Laboratorio_Monto, Laboratorio_Fecha_Inicio, Laboratorio_Fecha_Final, " &
                "Laboratorio_Hora_Inicio, Laboratorio_Hora_Final, Laboratorio_Activo, Laboratorio_AcumulaMonedero, Laboratorio_RequiereRequisitos, " &
                "Laboratorio_Dia1, Laboratorio_Dia2, Laboratorio_Dia3, Laboratorio_Dia4, Laboratorio_Dia5, Laboratorio_Dia6, Laboratorio_Dia7) " &
                "Values (Null, @p1, 1, 0, @p2, @p3, @p4, @p5, 1, 0, 0, 1, 1, 1, 1, 1, 1, 1)",
                vEmpresa, vNombre, Today.AddDays(-7), Today.AddDays(7), New DateTime(1900, 1, 1, 0, 0, 0), New DateTime(1900, 1, 1, 23, 59, 59))
        ' The generated id is found by the discount's name, which was cleared of earlier rows
        ' above.
        Dim vId = CInt(Escalar("Select Laboratorio_Descuento_Venta_Id From Laboratorio_Descuento_Venta Where Laboratorio_Nombre = @p0", vNombre))
        ' Links the article to the discount at 10 %, after removing earlier links to the same
        ' article.
        Escalar("Delete From Laboratorio_Descuento_Venta_Articulo Where Articulo_id = @p0", vArticulo)
        Escalar("Insert Into Laboratorio_Descuento_Venta_Articulo (Laboratorio_Descuento_Venta_Id, Articulo_id, Laboratorio_Porcentaje) Values (@p0, @p1, 10)", vId, vArticulo)
        ' Adds one chain row with Cliente_Id 0 for the discount.
        Escalar("Insert Into Laboratorio_Descuento_Venta_Cadena (Laboratorio_Descuento_Venta_Id, Cliente_Id) Values (@p0, 0)", vId)
        Dim vLinea As New TFacturaLinea(Conexion())
        ' The record sets only company and article; today's weekday always matches, because all
        ' seven day flags are on.
        Dim vDescuentos = vLinea.Determina_DescuentosLaboratorio(New TRegArticuloXSucursal With {.Emp_Id = vEmpresa, .Articulo_Id = vArticulo}, Now.DayOfWeek)
        Assert.NotNull(vDescuentos)
        ' The first row's name identifies the discount just created.
        Assert.Equal(vNombre, CStr(vDescuentos.Rows(0)("Laboratorio_Nombre")))
    End Sub

    ' A sale pTabla ("Ticket" or "Factura") pFactura of company pEmpresa at branch 1, till 2: one line of 2 x 50 with its
    ' 13 % tax; the header's other columns hold 0, "" or today, as a saved sale has them.
    Private Shared Sub Documento(pEmpresa As Integer, pTabla As String, pFactura As Long)
        ' Only the key columns are inserted; the header is then read back so its remaining columns
        ' can be filled.
        Escalar("Insert Into " & pTabla & "_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id) Values (@p0, 1, 1, 2, @p1)", pEmpresa, pFactura)
        Dim vEncabezado As New DataTable()
        Using vAdaptador As New SqlDataAdapter("Select * From " & pTabla & "_Encabezado Where Emp_Id = @p0 And Factura_Id = @p1", Cadena)
            vAdaptador.SelectCommand.Parameters.AddWithValue("@p0", pEmpresa)
            vAdaptador.SelectCommand.Parameters.AddWithValue("@p1", pFactura)
            vAdaptador.Fill(vEncabezado)
        End Using
        For Each vColumna As DataColumn In vEncabezado.Columns
            ' Each column still null is set from its type: an empty string, today, an empty Guid,
            ' or 0 for everything else, numeric and boolean columns included.
            If IsDBNull(vEncabezado.Rows(0)(vColumna)) Then
                Dim vValor As Object = 0
                If vColumna.DataType Is GetType(String) Then vValor = ""
                If vColumna.DataType Is GetType(DateTime) Then vValor = Today
                If vColumna.DataType Is GetType(Guid) Then vValor = Guid.Empty
                ' One update per column, with the column name concatenated into the statement and
                ' company and number bound.
                Escalar("Update " & pTabla & "_Encabezado Set " & vColumna.ColumnName & " = @p2 Where Emp_Id = @p0 And Factura_Id = @p1", pEmpresa, pFactura, vValor)
            End If
        Next
        ' One line of article A1: 2 units at 50 with no discount, and a tax amount of 6.5, which
        ' is 13 % of the unit price of 50.
        Escalar("Insert Into " & pTabla & "_Detalle (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Precio_Unitario, Detalle_Descuento_Monto, Detalle_Impuesto_Monto, Detalle_Impuesto_Porc) " &
                "Values (@p0, 1, 1, 2, @p1, 1, 'A1', 2, 50, 0, 6.5, 13)", pEmpresa, pFactura)
        ' Tax 1 at 13 %, with an original rate of 13 and no exemption.
        Escalar("Insert Into " & pTabla & "_Detalle_Impuestos (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Articulo_Id, Impuesto_Id, Impuesto_Porc, Impuesto_Porc_Original, Impuesto_Porc_Exoneracion) " &
                "Values (@p0, 1, 1, 2, @p1, 1, 'A1', 1, 13, 13, 0)", pEmpresa, pFactura)
    End Sub

    ' Reprinting an invoice after a ticket on the same object reads the invoice's taxes: the 13 % tax has the
    ' invoice's subtotal of 2 x 50.
    <Fact>
    Public Sub ReImprimir_FacturaTrasTiquete_SubtotalDelImpuestoDeLaFactura()
        Dim vEmpresa = Empresa()
        ' Clears the company's sales, taxes and parameters, because company numbers repeat across
        ' runs.
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Ticket_Detalle_Impuestos", "Factura_Encabezado", "Factura_Detalle", "Factura_Detalle_Impuestos", "Impuesto_Sucursal", "Parametro"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmpresa)
        Next
        ' Sets the Formato_Pais parameter to 1 for the company.
        Escalar("Insert Into Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 'Formato_Pais', '1')", vEmpresa)
        Escalar("Insert Into Impuesto_Sucursal (Emp_id, Impuesto_id, Suc_Id, Impuesto_Aplica_Venta, Impuesto_Porcentaje) Values (@p0, 1, 1, 1, 13)", vEmpresa)
        Documento(vEmpresa, "Ticket", 1)
        ' Ticket 1 and invoice 2 share branch 1 and till 2 but are stored in separate tables.
        Documento(vEmpresa, "Factura", 2)
        Dim vFactura As New TFactura(Conexion())
        ' The same TFactura reprints number 1 and then number 2 with only Factura_Id changed, so
        ' what the first call left on the object is still there for the second.
        For Each vNumero In {1L, 2L}
            vFactura.Col.Emp_Id = vEmpresa
            vFactura.Col.TipoDoc_id = 1
            vFactura.Col.Suc_Id = 1
            vFactura.Col.Caja_Id = 2
            vFactura.Col.Factura_Id = vNumero
            Assert.True(vFactura.ReImprimir(), vFactura.MSG_Error)
        Next
        Assert.True(vFactura.Col.Detalle.Tables.Contains("Impuesto_Subtotal"), vFactura.MSG_Error)
        ' After the second reprint, the Impuesto_Subtotal table must hold exactly one row.
        Dim vSubtotal = vFactura.Col.Detalle.Tables("Impuesto_Subtotal").Rows.Cast(Of DataRow)().Single()
        ' The expected subtotal is the invoice line's 2 x 50 = 100.
        Assert.Equal(100.0, CDbl(vSubtotal("Subtotal")), 6)
    End Sub

    ' Removing one option of the pre-sale bar leaves the bar's other option.
    <Fact>
    Public Sub PreventaBarraOpcion_Remove_BorraSoloLaOpcion()
        ' The bar name is B followed by 12 hex characters of a new Guid, unique per run without a
        ' company number.
        Dim vBarra = "B" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Both options share the bar and key F1 and differ only by name.
        For Each vNombre In {vBarra & "A", vBarra & "B"}
            Dim vNueva As New TPreventa_Barra_Opcion(Conexion())
            vNueva.Col.Nombre = vNombre
            vNueva.Col.FX = "F1"
            vNueva.Col.Barra = vBarra
            vNueva.Col.Texto = vNombre
            vNueva.Col.ImageIndex = "0"
            vNueva.Col.ToolTip = ""
            Assert.True(vNueva.Insert(), vNueva.MSG_Error)
        Next
        Dim vOpcion As New TPreventa_Barra_Opcion(Conexion())
        ' Remove is given only the name of option A.
        vOpcion.Col.Nombre = vBarra & "A"
        Assert.True(vOpcion.Remove(), vOpcion.MSG_Error)
        ' Escalar returns the first name found under the bar, which is expected to be B once A is
        ' gone.
        Assert.Equal(vBarra & "B", CStr(Escalar("Select Nombre From PV_Preventa_Barra_Opcion Where Barra = @p0", vBarra)))
    End Sub

End Class
