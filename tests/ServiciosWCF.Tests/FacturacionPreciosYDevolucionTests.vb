' Checks three lookups of the billing service from end to end. Each test seeds or builds rows for
' its own company, calls the service with a fresh login token and checks the values that come
' back. Token logs in again on every call, and Escalar runs one parameterized statement on its own
' connection, so each seed and each check stands on its own. The first two tests delete their
' company's rows before inserting, so they can run again on a database that keeps earlier data;
' the third uses a random article id to stay clear of earlier runs.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Further jobs of WCFFacturacion and WCFPreventa, through the services as the site creates
''' them, with a token from the seeded login. Companies 15130-15149 are these tests' own.
''' </summary>
Public Class FacturacionPreciosYDevolucionTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroCatalogo)

    ''' <summary>
    ''' Each call performs a full login as user 1 and returns the key field of the result, which the
    ''' tests pass as the first argument of every service call.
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

    ' POS article lookup: a scanned equivalent code finds its article, with the branch price and
    ' the warehouse stock less what is committed.
    <Fact>
    Public Sub BuscarArticulo_ElCodigoEquivalenteDaPrecioYExistenciaLibre()
        ' Clearing all four tables for company 15130 first keeps the fixed-key inserts below from
        ' colliding with rows left by an earlier run.
        For Each vTabla In {"Articulo_Equivalente", "Articulo_Info", "Articulo_x_Sucursal", "Articulo_X_Bodega"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 15130")
        Next
        Escalar("Insert Into Articulo_Equivalente (Emp_Id, Articulo_Id, Equivalente_Id) Values (15130, 'A-15130', '7415130')")
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Decimales, Articulo_Codigo_Principal) Values (15130, 'A-15130', 'Cafe', 0, '7415130')")
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1) Values (15130, 1, 'A-15130', 1500)")
        ' Warehouse 2 holds 10 units with 3 committed, so the expected free stock is 10 - 3 = 7.
        ' The lookup below gets the equivalent code 7415130, not the article id.
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (15130, 1, 2, 'A-15130', 10, 3)")

        Dim vArticulo = New WCFFacturacion().BuscarArticulo(Token(), 15130, 1, 2, "7415130")
        Assert.Equal("A-15130", vArticulo.Articulo_Id)
        Assert.Equal(1500.0, CDbl(vArticulo.Precio1))
        Assert.Equal(7.0, CDbl(vArticulo.Existencia))
        ' Warehouse 3 has no stock row for the article, so the same code and branch give Nothing
        ' here even though the branch price exists.
        Assert.Null(New WCFFacturacion().BuscarArticulo(Token(), 15130, 1, 3, "7415130"))
    End Sub

    ' Returns: a return is usable credit at the till while it keeps a balance and was not paid
    ' out in cash.
    <Fact>
    Public Sub DevolucionNota_SoloConSaldoYNoEnEfectivo()
        Escalar("Delete From Factura_Devolucion Where Emp_Id = 15131")
        Escalar("Delete From Ticket_Encabezado Where Emp_Id = 15131")
        ' Two returns differ only in the cash flag: 901 has 0 and 902 has 1. Each first gets a
        ' ticket header whose Factura_Id equals the return id.
        For Each vDevolucion In {New Object() {901, 0}, New Object() {902, 1}}
            Escalar("Insert Into Ticket_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Factura_Clase) Values (15131, 3, 1, 2, @p0, 1)", vDevolucion(0))
            ' Both returns have a total of 800, 300 spent and a balance of 500, and both point to
            ' invoice 77 and customer 5.
            Escalar("Insert Into Factura_Devolucion (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Devolucion_Id, TipoDoc_Factura, Suc_Factura, Caja_Factura, Factura_Id, Cliente_Id, " &
                    "Devolucion_Fecha, Devolucion_Total, Devolucion_Saldo, Devolucion_Gastado, Devolucion_Efectivo) Values (15131, 3, 1, 2, @p0, 1, 1, 2, 77, 5, '2031-07-01', 800, 500, 300, @p1)",
                    vDevolucion(0), vDevolucion(1))
        Next

        Dim vServicio As New WCFFacturacion()
        Dim vNota = vServicio.Devolucion_List_Nota(Token(), 15131, 1, 2, 901)
        Assert.Equal(77L, vNota.Factura_Id)
        Assert.Equal(500.0, vNota.Saldo)
        ' Return 902 has the same balance but was paid out in cash, so the note lookup yields
        ' Nothing.
        Assert.Null(vServicio.Devolucion_List_Nota(Token(), 15131, 1, 2, 902))
    End Sub

    ' Price lookup: an article made through the catalogue, with its branch prices.
    <Fact>
    Public Sub ConsultaPrecios_DaLosPreciosDeLaSucursal()
        Dim vArticulo As New WELVAVEX.AccesoTablas.TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = 15132
        ' The random six-digit suffix gives each run a new article id, because this test does not
        ' delete earlier articles.
        vArticulo.Articulo_Id = "P15132-" & New Random().Next(100000, 999999)
        vArticulo.Nombre = "Te verde"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        ' Articulo_Insert reports success as "ID:" followed by the new key. For AXS_Insert below,
        ' an empty string is the success reply.
        Assert.Equal("ID:" & vArticulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(Token(), vArticulo))
        Dim vPrecios As New WELVAVEX.AccesoTablas.TRegArticuloXSucursal
        vPrecios.Initialize()
        vPrecios.Emp_Id = 15132 : vPrecios.Suc_Id = 1 : vPrecios.Articulo_Id = vArticulo.Articulo_Id
        vPrecios.Precio1 = 800 : vPrecios.Precio2 = 750 : vPrecios.Activo_Venta = True
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(Token(), vPrecios))

        ' The branch 1 prices come back in the Precio array in order: index 0 holds Precio1 (800)
        ' and index 1 holds Precio2 (750).
        Dim vLinea = New WCFFacturacion().Consulta_Precios(Token(), 15132, 1, 1, vArticulo.Articulo_Id, 0)
        Assert.Equal("Te verde", vLinea.Nombre)
        Assert.Equal({800.0, 750.0}, {CDbl(vLinea.Precio(0)), CDbl(vLinea.Precio(1))})
    End Sub
End Class
