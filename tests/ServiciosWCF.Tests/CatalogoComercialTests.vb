' Exercises commercial catalogs of company 6161 through the service classes: promotions and their
' branch rows, card discounts, volume promotions, price lists with their articles and customers,
' and workshop repairs. Each test first gets a session key from the seeded admin login and passes
' it to every call. Inserts answer "ID:" followed by the new number, which Id turns into an
' integer for later reads, deletes and branch rows. Saves and deletes answer the empty text on
' success. Rows persist in the company between runs, so random codes keep articles apart.
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Commercial catalogs through the service classes as the site creates them: promotions by branch and what
''' the till reads of them, price lists, workshop repairs. Company 6161 is these tests' own.
''' </summary>
Public Class CatalogoComercialTests
    Implements IClassFixture(Of RegistroCatalogo), IClassFixture(Of RegistroCatalogoAux23)

    Private Const Emp As Integer = 6161

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Fails the test unless the answer starts with "ID:", then parses the rest: "ID:42" gives 42.
    ''' </summary>
    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ''' <summary>The branch grid of a general promotion, as the screen sends it: branch 1 and 2 with their flags.</summary>
    Private Shared Function Grilla(pPromocion As Integer, pActiva1 As Boolean, pActiva2 As Boolean) As DataSet
        ' Builds the one-table grid the screen sends: columns in the order Rows.Add fills them,
        ' one row per branch.
        Dim vDatos As New DataSet
        Dim vTabla = vDatos.Tables.Add()
        vTabla.Columns.Add("Emp_Id", GetType(Integer))
        vTabla.Columns.Add("Promocion_Id", GetType(Integer))
        vTabla.Columns.Add("Suc_Id", GetType(Integer))
        vTabla.Columns.Add("Activo", GetType(Boolean))
        ' Grilla(5, True, False) gives rows (6161, 5, 1, True) and (6161, 5, 2, False).
        vTabla.Rows.Add(Emp, pPromocion, 1, pActiva1)
        vTabla.Rows.Add(Emp, pPromocion, 2, pActiva2)
        Return vDatos
    End Function

    <Fact>
    Public Sub PromocionGeneral_TerminadaEnUnaSucursal_SaleDeSuCajaYSeBorra()
        Dim llave = Token()
        ' The answer is discarded, so whatever this insert answers the test goes on.
        Call New WCFCatalogoAux().Reglamento_Insert(llave, New TRegReglamentoPromocion With {.Emp_Id = Emp, .Regla_Id = TipoPromocion.General, .Orden = 1})
        ' Dates run from yesterday to tomorrow, hours cover the whole day and all seven days are
        ' flagged, so the promotion is in force whenever the test runs.
        Dim promocion As New TRegPromocionGeneral With {.Emp_Id = Emp, .Nombre = "General 6161", .Precio = 1,
            .Fecha_Inicio = Today.AddDays(-1), .Fecha_Final = Today.AddDays(1), .Hora_Inicio = #1/1/1900#, .Hora_Final = #1/1/1900 11:59:59 PM#,
            .Dia1 = True, .Dia2 = True, .Dia3 = True, .Dia4 = True, .Dia5 = True, .Dia6 = True, .Dia7 = True}
        Dim promocionId = Id(New WCFCatalogoAux().Promocion_General_Insert(llave, promocion))
        Assert.Equal("", New WCFCatalogoAux().Promocion_General_Salvar_Localizacion(llave, Grilla(promocionId, True, True)))
        ' Saving the grid again with branch 2 off is what lets the till lookups below tell the two
        ' branches apart.
        Assert.Equal("", New WCFCatalogoAux().Promocion_General_Salvar_Localizacion(llave, Grilla(promocionId, True, False)))

        ' Branch 1 still has the promotion active, so the lookup answers its id; branch 2 answers
        ' Nothing.
        Assert.Equal(promocionId, New WCFFacturacion().Determinar_Articulo_Promocion(llave, Emp, 1, "A6161", 1).ID)
        Assert.Null(New WCFFacturacion().Determinar_Articulo_Promocion(llave, Emp, 2, "A6161", 1))

        Assert.Equal("", New WCFCatalogoAux().Promocion_General_Delete(llave, Emp, promocionId))
        ' After the delete the promotion no longer reads back by its key.
        Assert.Null(New WCFCatalogoAux().Promocion_General_ListKey(llave, Emp, promocionId))
    End Sub

    <Fact>
    Public Sub Descuento_DeTarjetas_SeGuardaYSeBorra()
        Dim llave = Token()
        ' The discount covers today through tomorrow and the whole day, so it is current when
        ' saved.
        Dim descuentoId = Id(New WCFCatalogoAux().Descuento_Insert(llave, New TRegDescuento With {.Emp_Id = Emp, .Tipo_Id = 6, .Nombre = "Tarjeta 6161",
            .Fecha_Inicio = Today, .Fecha_Final = Today.AddDays(1), .Hora_Inicio = #1/1/1900#, .Hora_Final = #1/1/1900 11:59:59 PM#}))
        Assert.Equal("", New WCFCatalogoAux().Descuento_Delete(llave, Emp, descuentoId))
        Assert.Null(New WCFCatalogoAux().Descuento_ListKey(llave, Emp, descuentoId))
    End Sub

    <Fact>
    Public Sub PromocionVolumen_SusSucursalesSeLeenYSeBorra()
        Dim llave = Token()
        Dim promocionId = Id(New WCFCatalogoAux().Promocion_Volumen_Insert(llave, New TRegPromocionVolumen With {.Emp_Id = Emp, .Nombre = "Volumen 6161"}))
        Dim sucursales As New List(Of TRegPromoVolumenSucursal) From {
            New TRegPromoVolumenSucursal With {.Emp_Id = Emp, .Promocion_Id = promocionId, .Sucursal_Id = 1, .Activo = True},
            New TRegPromoVolumenSucursal With {.Emp_Id = Emp, .Promocion_Id = promocionId, .Sucursal_Id = 2, .Activo = True}}
        Assert.Equal("", New WCFCatalogoAux().Promocion_Volumen_Salvar_Localizacion(llave, sucursales))
        Dim leidas = New WCFCatalogoAux().Promocion_Volumen_Obtener_Localizacion(llave, Emp, promocionId)
        ' Sorting makes the check independent of the order the branch rows come back in.
        Assert.Equal({1, 2}, leidas.Select(Function(s) s.Sucursal_Id).OrderBy(Function(s) s).ToArray())
        Assert.Equal("", New WCFCatalogoAux().Promocion_Volumen_Delete(llave, Emp, promocionId))
        ' Deleting the promotion also leaves no branch rows to read.
        Assert.Empty(New WCFCatalogoAux().Promocion_Volumen_Obtener_Localizacion(llave, Emp, promocionId))
    End Sub

    <Fact>
    Public Sub ListaDePrecios_ArticulosYClientes_YElClienteNoEntraEnOtraLista()
        Dim llave = Token()
        Dim articulos As New DataSet
        Dim tabla = articulos.Tables.Add()
        tabla.Columns.Add("Id")
        tabla.Columns.Add("Precio", GetType(Double))
        Dim clientes As New DataSet
        clientes.Tables.Add().Columns.Add("Id", GetType(Integer))
        Dim azar As New Random()
        ' Two rounds, each adding an article priced 100 * i (100, then 200) and a new customer to
        ' the grids.
        For i = 1 To 2
            Dim articulo As New TRegArticulo
            articulo.Initialize()
            articulo.Emp_Id = Emp
            ' The random suffix keeps codes of different runs apart; a repeated code would fail
            ' the insert assertion.
            articulo.Articulo_Id = "L6161-" & azar.Next(100000, 999999)
            articulo.Nombre = "Articulo 6161"
            articulo.Articulo_Nuevo_Eco_FecInicial = Today
            articulo.Articulo_Nuevo_Eco_FecFinal = Today
            Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(llave, articulo))
            tabla.Rows.Add(articulo.Articulo_Id, 100.0 * i)
            Dim cliente As New TRegCliente
            cliente.Initialize()
            cliente.Emp_Id = Emp
            cliente.Cadena_Id = 1
            cliente.Nombre = "Cliente 6161"
            clientes.Tables(0).Rows.Add(Id(New WCFCatalogoAux().Cliente_Insert(llave, cliente)))
        Next
        Dim lista As New TRegListaPrecios With {.Emp_Id = Emp, .Nombre = "Lista 6161", .Desde = Today, .Hasta = Today.AddMonths(1), .Activa = True}
        Dim listaId = Id(New WCFCatalogoAux2().Lista_Precios_Insert(llave, lista))
        Assert.Equal("", New WCFCatalogoAux2().Lista_Precios_Generar_Detalle(llave, Emp, listaId, articulos))
        Assert.Equal("", New WCFCatalogoAux2().Lista_Precios_Agregar_Clientes(llave, Emp, listaId, clientes))

        ' Filtering by this list's id and the shared article name counts exactly the two articles
        ' just added.
        Assert.Equal(2, New WCFCatalogoAux2().Lista_Precios_Consultar_Detalle(llave, New ParamFilter With {.Empresa = Emp, .Id = listaId, .TipoFiltro = TParam.Nombre, .Nombre = "Articulo 6161"}).Tables(0).Rows.Count)
        Assert.Equal(2, New WCFCatalogoAux2().Lista_Precios_Consultar_Clientes(llave, Emp, listaId).Tables(0).Rows.Count)
        ' A second list from the same record gets its own number.
        Dim otraId = Id(New WCFCatalogoAux2().Lista_Precios_Insert(llave, lista))
        ' The same customers cannot join another list while they belong to the first.
        Assert.Contains("ya existe en otra lista", New WCFCatalogoAux2().Lista_Precios_Agregar_Clientes(llave, Emp, otraId, clientes))
    End Sub

    <Fact>
    Public Sub Reparaciones_SeGuardanYSeLeenPorLlave()
        Dim llave = Token()
        ' Runs once without and once with warranty so both flag values are stored and read back.
        For Each garantia In {False, True}
            Dim reparacion As New TRegTallerReparacion With {.Emp_Id = Emp, .Taller_Id = 1, .Suc_Id = 1, .Cliente_Nombre = "Cliente 6161",
                .Articulo_Id = "T6161", .Articulo_Nombre = "Televisor", .Serie = "S1", .Modelo = "M1", .Garantia = garantia,
                .Fecha_Venta = Today.AddMonths(-1), .Fecha_FinGarantia = Today.AddYears(1), .Estado = 1, .Fecha = Today}
            Dim respuesta = New WCFCatalogoAux3().Taller_Reparacion_Insert(llave, reparacion)
            ' This insert answers "ID=" rather than "ID:", so the number is parsed here as a Long
            ' instead of through Id.
            Assert.StartsWith("ID=", respuesta)
            Dim leida = New WCFCatalogoAux3().Taller_Reparacion_ListKey(llave, Emp, 1, CLng(respuesta.Substring(3)))
            Assert.Equal("Televisor", leida.Articulo_Nombre)
            Assert.Equal(garantia, leida.Garantia)
        Next
    End Sub
End Class
