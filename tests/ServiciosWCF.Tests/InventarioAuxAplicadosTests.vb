' Checks that the inventory and handheld services lock and unlock pre-invoices, save and read back
' a pre-invoice or quote, and refuse to delete documents already in state 'AP'. Each test deletes
' and reinserts its own company's rows (companies 2250 to 2254) with direct SQL. It then calls the
' service as the site does, with a token from a fresh login, and asserts on the returned message
' or DataSet. Delete tests also count rows directly afterwards to prove nothing was removed. The
' save test builds the whole input DataSet by hand, so its column order and values must match the
' positional Rows.Add calls.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More WCFInventarioAux and WCFHandheld jobs (pre-invoices, returns, distribution to branches,
''' handheld inventory movements, pre-invoices and quotes saved and read back), through the services as the site creates them, with a token
''' from the seeded login. Companies 2250-2259.
''' </summary>
Public Class InventarioAuxAplicadosTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Logs in as the seeded admin user of company 1 and returns Llave. Each call performs a new
    ''' login.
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

    ' Pre-invoice locks: a locked pre-invoice is listed with its branch and user; unlocked, it
    ' leaves the list.
    <Fact>
    Public Sub Prefactura_BloqueaYDesbloquea()
        ' The delete comes before the insert, so a rerun does not collide with the previous run's
        ' keys.
        Escalar("Delete From PV_Prefactura_Encabezado Where Emp_Id = 2250")
        Escalar("Delete From Sucursal Where Emp_Id = 2250")
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (2250, 1, 'Centro')")
        ' Pre-invoice 8 starts unlocked: not in use and no user.
        Escalar("Insert Into PV_Prefactura_Encabezado (Emp_Id, Suc_Id, Prefactura_Id, Prefactura_En_Uso, Prefactura_Usuario_Usa) Values (2250, 1, 8, 0, 0)")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        ' The arguments are company 2250, branch 1, pre-invoice 8 and user 1. An empty reply means
        ' the lock was taken.
        Assert.Equal("", vServicio.PrefacProforma_Bloquear(vLlave, 2250, 1, 8, 1))
        ' Only the first row is read, so the test relies on pre-invoice 8 being the company's only
        ' locked one. Sucursal resolves to "Centro" from the seeded branch, and Usuario to user
        ' 1's name.
        Dim vBloqueada = vServicio.PrefacProforma_Lista_Bloqueadas(vLlave, 2250).Tables(0).Rows(0)
        Assert.Equal("Centro", vBloqueada("Sucursal"))
        Assert.Equal("Administrador", vBloqueada("Usuario"))
        Assert.Equal("", vServicio.PrefacProforma_Desbloquear(vLlave, 2250, 1, 8))
        ' Once unlocked, the pre-invoice no longer appears and the list table has zero rows.
        Assert.Equal(0, vServicio.PrefacProforma_Lista_Bloqueadas(vLlave, 2250).Tables(0).Rows.Count)
    End Sub

    ' Pre-invoices and quotes (012 TPrefacProforma): one of two discounted lines saved through
    ' PrefacProforma_Insert reads back through PrefacProforma_ListKey with its header and lines (an empty route as 0).
    <Theory>
    <InlineData(WELVAVEX.AccesoTablas.tipoFactura.Prefactura)>
    <InlineData(WELVAVEX.AccesoTablas.tipoFactura.Proforma)>
    Public Sub PrefacProforma_GuardaYLee(pTipo As WELVAVEX.AccesoTablas.tipoFactura)
        ' A1 and A2 are seeded so the two detail lines refer to existing articles.
        Escalar("Delete From Articulo_Info Where Emp_Id = 2254")
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (2254, 'A1', 'Arroz'), (2254, 'A2', 'Frijol')")
        Dim vDatos As New DataSet()
        ' Columns are added by type group, and the Rows.Add below fills them in this exact order:
        ' 11 integers, 13 doubles, 4 dates, 12 strings and 1 boolean, 41 values in all.
        Dim vEncabezado = vDatos.Tables.Add("Encabezado")
        For Each vColumna In {"Emp_Id", "Suc_Id", "Cliente_Id", "Usuario_Id", "Vendedor_Id", "Proforma_Id", "Taller_Id", "Reparacion_Id", "PrefacProf_Credito",
                              "PrefacProf_TipoDoc", "PrefacProf_SubTipoDoc"}
            vEncabezado.Columns.Add(vColumna, GetType(Integer))
        Next
        For Each vColumna In {"PrefacProf_Articulos", "PrefacProf_Costo", "PrefacProf_Exento", "PrefacProf_Gravado", "PrefacProf_Subtotal", "PrefacProf_Descuento",
                              "PrefacProf_Gasto", "PrefacProf_Impuesto", "PrefacProf_Total", "PrefacProf_Costo_Bonificacion", "PrefacProf_Porc_Descuento",
                              "PrefacProf_Servicios", "PrefacProf_Exonera_Porcentaje"}
            vEncabezado.Columns.Add(vColumna, GetType(Double))
        Next
        For Each vColumna In {"PrefacProf_Fecha", "PrefacProf_Fecha_Vencimiento", "PrefacProf_Transporte_Fecha", "PrefacProf_Exonera_Fecha"}
            vEncabezado.Columns.Add(vColumna, GetType(Date))
        Next
        For Each vColumna In {"PrefacProf_Observacion", "PrefacProf_Nota_Encabezado", "PrefacProf_Nota_Pie", "Prefactura_Cliente", "PrefacProf_Cliente_Ruta",
                              "PrefacProf_Estado", "Identificacion_Id", "Identificacion_Nombre", "Identificacion_Direccion", "PrefacProf_Exonera_Tipo",
                              "PrefacProf_Exonera_NumDoc", "PrefacProf_Exonera_Nombre"}
            vEncabezado.Columns.Add(vColumna, GetType(String))
        Next
        vEncabezado.Columns.Add("PrefacProf_Transporte", GetType(Boolean))
        ' The header repeats the line sums: 5 articles (2 + 3), subtotal 200, discount 20, tax
        ' 23.4 (13% of 180) and total 203.4. PrefacProf_Cliente_Ruta is the fifth string, "",
        ' which is expected back as 0.
        vEncabezado.Rows.Add(2254, 1, 9, 1, 3, 0, 0, 0, 0, 1, 0, 5, 150, 0, 200, 200, 20, 0, 23.4, 203.4, 0, 10, 0, 0,
                             Date.Today, Date.Today.AddDays(8), Date.Today, Date.Today, "Obra", "", "", "Ana Mora", "", "GU", "1-234", "Ana Mora", "San José",
                             "", "", "", False)
        ' Detail columns are 3 integers, 11 doubles and 3 strings, filled positionally by the rows
        ' below.
        Dim vDetalle = vDatos.Tables.Add("Detalle")
        For Each vColumna In {"Emp_Id", "Suc_Id", "Detalle_CantXEmp"}
            vDetalle.Columns.Add(vColumna, GetType(Integer))
        Next
        For Each vColumna In {"Detalle_Cantidad", "Detalle_Costo_Unitario", "Detalle_Precio_Unitario", "Detalle_Descuento_Monto", "Detalle_Descuento_Porc",
                              "Detalle_Gasto_Monto", "Detalle_Impuesto_Monto", "Detalle_Impuesto_Porc", "Detalle_Total", "Detalle_Porc_Precio_Sugerido", "Detalle_Precio_Original"}
            vDetalle.Columns.Add(vColumna, GetType(Double))
        Next
        For Each vColumna In {"Articulo_Id", "Detalle_Tipo_Linea", "Detalle_Articulo_Principal"}
            vDetalle.Columns.Add(vColumna, GetType(String))
        Next
        ' Line A1: 2 at 50 = 100, minus a 10 discount = 90, 13% tax 11.7, total 101.7. Line A2: 3
        ' at 33.33 = 99.99, minus 10, giving about the same tax and total.
        vDetalle.Rows.Add(2254, 1, 1, 2, 30, 50, 10, 10, 0, 11.7, 13, 101.7, 0, 50, "A1", "N", "")
        vDetalle.Rows.Add(2254, 1, 1, 3, 20, 33.33, 10, 10, 0, 11.7, 13, 101.7, 0, 33.33, "A2", "N", "")
        ' One discount per article, matched by Articulo_Id, with id 4 at 10% and an amount of 10.
        ' Both rows must come back.
        Dim vDescuentos = vDatos.Tables.Add("Descuentos")
        vDescuentos.Columns.Add("Articulo_Id", GetType(String))
        vDescuentos.Columns.Add("Descuento_Id", GetType(Integer))
        vDescuentos.Columns.Add("Nombre", GetType(String))
        vDescuentos.Columns.Add("Porcentaje", GetType(Double))
        vDescuentos.Columns.Add("Monto", GetType(Double))
        vDescuentos.Rows.Add("A1", 4, "Contado", 10, 10)
        vDescuentos.Rows.Add("A2", 4, "Contado", 10, 10)
        ' These tables are added with no columns or rows, so the set carries every table name the
        ' insert is given.
        For Each vTabla In {"Bonificaciones", "Gasto", "Articulo_Gasto", "Impuestos", "Promociones"}
            vDatos.Tables.Add(vTabla)
        Next

        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        ' pTipo selects pre-invoice or quote, and the reply has the form "ID:n".
        Dim vRespuesta = vServicio.PrefacProforma_Insert(vLlave, vDatos, pTipo)
        Assert.StartsWith("ID:", vRespuesta)
        ' Substring(3) drops "ID:", so "ID:14" gives 14. The same type must be passed to read the
        ' document back.
        Dim vLeido = vServicio.PrefacProforma_ListKey(vLlave, 2254, 1, CInt(vRespuesta.Substring(3)), pTipo)
        Assert.NotNull(vLeido)
        Dim vCabeza = vLeido.Tables("Encabezado").Rows(0)
        Assert.Equal(203.4, CDbl(vCabeza("PrefacProf_Total")))
        Assert.Equal("Ana Mora", vCabeza("Identificacion_Nombre"))
        Assert.Equal(0, CInt(vCabeza("PrefacProf_Cliente_Ruta")))
        ' An empty filter sorted by Detalle_Id returns the lines in saved order, which puts A1
        ' first.
        Dim vLineas = vLeido.Tables("Detalle").Select("", "Detalle_Id")
        Assert.Equal({"A1", "A2"}, vLineas.Select(Function(r) CStr(r("Articulo_Id"))))
        ' Index 1 is the A2 line, whose discount amount of 10 must be unchanged.
        Assert.Equal(10.0, CDbl(vLineas(1)("Detalle_Descuento_Monto")))
        Assert.Equal(2, vLeido.Tables("Descuentos").Rows.Count)
    End Sub

    ' Supplier returns: an applied return is not deleted.
    <Fact>
    Public Sub DevolucionProveedor_AplicadaNoSeBorra()
        ' Supplier return 5 is seeded already in state 'AP'.
        Escalar("Delete From Inv_Dev_Proveedor_Encabezado Where Emp_Id = 2251")
        Escalar("Insert Into Inv_Dev_Proveedor_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Devolucion_Id, Devolucion_Estado) Values (2251, 1, 1, 5, 'AP')")
        ' The delete must answer with the "already applied" message instead of an empty string.
        Assert.Equal("La Devolución 5 ya fue aplicada por otro usuario.", New WCFInventarioAux().Dev_Proveedor_Delete(Token(), 2251, 1, 1, 5))
        ' Count(*) comes back boxed as Integer, so it compares equal to 1. A count of 1 proves the
        ' row is still there.
        Assert.Equal(1, Escalar("Select Count(*) From Inv_Dev_Proveedor_Encabezado Where Emp_Id = 2251"))
    End Sub

    ' Distribution to branches: an applied distribution is not deleted.
    <Fact>
    Public Sub Distribucion_AplicadaNoSeBorra()
        Escalar("Delete From Inv_Dist_Encabezado Where Emp_Id = 2252")
        ' Distribution 6 is seeded in state 'AP', with Boleta_Id 3.
        Escalar("Insert Into Inv_Dist_Encabezado (Emp_Id, Suc_Id, Dist_Id, Dist_Estado, Boleta_Id) Values (2252, 1, 6, 'AP', 3)")
        Assert.Equal("La Distribución 6 fue aplicada por otro usuario.", New WCFInventarioAux().Distribucion_Delete(Token(), 2252, 1, 6))
        Assert.Equal(1, Escalar("Select Count(*) From Inv_Dist_Encabezado Where Emp_Id = 2252"))
    End Sub

    ' Handheld inventory movements: the handheld cannot delete an applied transfer.
    <Fact>
    Public Sub HandHeld_MovimientoAplicadoNoSeBorra()
        Escalar("Delete From Mov_Inventario_Encabezado Where Emp_Id = 2253")
        Escalar("Insert Into Mov_Inventario_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Mov_Id, Mov_Tipo_Ajuste, Mov_Estado, Orden_Id) Values (2253, 1, 1, 4, 3, 'AP', 0)")
        ' Handheld methods take a single pipe-delimited string: token, company, branch, warehouse,
        ' movement, e.g. "<token>|2253|1|1|4". The reply names the movement as transfer 4.
        Assert.Equal("El Traslado 4 ya fue aplicado por otro usuario.", New WCFHandheld().Movimiento_Delete_HandHeld(Token() & "|2253|1|1|4"))
        Assert.Equal(1, Escalar("Select Count(*) From Mov_Inventario_Encabezado Where Emp_Id = 2253"))
    End Sub
End Class
