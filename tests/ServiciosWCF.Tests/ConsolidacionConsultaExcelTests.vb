' Calls the dashboard, lookup, Excel-load and quotation services against a live database. Each
' test first rebuilds the rows it reads, then calls a service and checks the answer or queries the
' tables directly. Sucursal rebuilds company 40700's branch and the rows the branch points at, so
' each test that calls it starts from the same data. Ejecutar opens a new connection for each
' statement, and Token logs in again on every call.
Imports System.Data.SqlClient
Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' WCFDashboard's consolidation reads and its one-record sales entry, WCFConsultaArticulo's company and
''' branch lists, WCFCatalogoAux3's Excel load and WCFExpress's quotation read, through the services
''' as the site creates them. Company 40700 (branch 1, its zone, type and levels) is these tests' own.
''' </summary>
Public Class ConsolidacionConsultaExcelTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Most tests use this company. The ChatBot search uses company 13046 instead, and the Excel
    ''' load uses no company.
    ''' </summary>
    Private Const Emp As Integer = 40700

    ''' <summary>
    ''' Each call logs in again and returns only the key from the login result.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Runs one statement on its own connection and returns the first column of the first row, or
    ''' Nothing when no row comes back. Inserts and deletes also go through it, and their result is
    ''' ignored.
    ''' </summary>
    Private Shared Function Ejecutar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                ' Values bind by position: the i-th value after the SQL text becomes @pi, so each
                ' SQL text must use @p0, @p1 and so on in the same order as its arguments.
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The company with branch 1 and what the consolidation joins it to, made anew.</summary>
    Private Shared Sub Sucursal()
        ' Tables are cleared from the most dependent rows up to the company: tickets and user
        ' links first, then branches, then zone, type and levels 3 down to 1, and the company
        ' last.
        For Each vTabla In {"Ticket_Encabezado", "Seg_Sucursal_x_Usuario", "Sucursal", "Zona", "Tipo_Sucursal", "Nivel3", "Nivel2", "Nivel1", "Empresa"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = @p0", Emp)
        Next
        Ejecutar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa 40700')", Emp)
        Ejecutar("Insert Into Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre) Values (@p0, 1, 'N1')", Emp)
        Ejecutar("Insert Into Nivel2 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel2_Nombre) Values (@p0, 1, 1, 'N2')", Emp)
        Ejecutar("Insert Into Nivel3 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Nivel3_Nombre) Values (@p0, 1, 1, 1, 'N3')", Emp)
        Ejecutar("Insert Into Zona (Emp_Id, Zona_Id, Zona_Nombre) Values (@p0, 1, 'Norte')", Emp)
        Ejecutar("Insert Into Tipo_Sucursal (Emp_Id, TipoSucursal_Id, TipoSucursal_Nombre) Values (@p0, 1, 'Tienda')", Emp)
        ' The branch points at the level 1/1/1, zone 1 and type 1 rows inserted just above; it is
        ' active and its Cedi flag is 0.
        Ejecutar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Suc_Direccion, Cadena_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Zona_Id, TipoSucursal_Id, Suc_Activo, Suc_Cedi) " &
                 "Values (@p0, 1, 'Sucursal 40700', 'Centro', 1, 1, 1, 1, 1, 1, 1, 0)", Emp)
        Ejecutar("Insert Into Seg_Sucursal_x_Usuario (Emp_Id, Suc_Id, Usuario_Id) Values (@p0, 1, 1)", Emp)
    End Sub

    ' Consolidation: today's ticket of the branch and its month's goal come out of each read, and one
    ' sales record is added to those kept.
    <Fact>
    Public Sub Dashboard_Consolidacion()
        Sucursal()
        ' One ticket dated Now with 250 taxed, 0 exempt and no discount, so the daily and sales
        ' reads below must show 250 as Gravado for this company.
        Ejecutar("Insert Into Ticket_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Factura_Fecha, Factura_Exento_Bruto, Factura_Gravado_Bruto, Factura_Descuento, Factura_Impuesto) " &
                 "Values (@p0, 1, 1, 1, 1, @p1, 0, 250, 0, 32.5)", Emp, Now)
        Dim vMeta As New DataTable()
        ' The goal table has the columns Sucursal_Meta_Guardar takes. Its row gives branch 1 a
        ' Monto of 9000, a Merma of 2, an average ticket of 40 and 26 working days, the values the
        ' dashboard reads return.
        For Each vColumna In {"Suc_Id", "Monto", "Merma", "Monto_Ticket_Promedio", "Dias_Habiles"}
            vMeta.Columns.Add(vColumna, GetType(Double))
        Next
        vMeta.Rows.Add(1, 9000, 2, 40, 26)
        ' The period is the current year and month as yyyyMM, so the goal falls in the same month
        ' as the ticket dated Now.
        Assert.Equal("", New WCFCatalogoAux3().Sucursal_Meta_Guardar(Token(), Emp, Format(Today, "yyyyMM"), vMeta))

        Dim vServicio As New WCFDashboard()
        ' Each read returns rows for every company. The predicate keeps only this company's rows,
        ' and Assert.Single also fails if the company appears more than once.
        Assert.Equal(250.0, Assert.Single(vServicio.Consultar_Lista_Diario(), Function(r) r.Emp_Id = Emp).Gravado)
        Assert.Equal(250.0, Assert.Single(vServicio.Consultar_Ventas_Dashboard(), Function(r) r.Emp_Id = Emp).Gravado)
        Assert.Equal(9000.0, Assert.Single(vServicio.Consultar_Metas_Dashboard(), Function(r) r.Emp_Id = Emp).Meta_Monto)
        Assert.Equal(2.0, Assert.Single(vServicio.Consultar_Mermas_Dashboard(), Function(r) r.Emp_Id = Emp).Meta_Porc)
        Assert.Equal(40.0, Assert.Single(vServicio.Consultar_Ticket_Promedio_Dashboard(), Function(r) r.Emp_Id = Emp).TicketProm)

        ' A record for period 207001, which no other row in this test uses, so the 75 read back
        ' can only come from Regitros.
        Dim vVenta As New TRegVentasDashboard With {.Emp_Id = Emp, .Suc_Id = 1, .Periodo = "207001", .Suc_Nombre = "Sucursal 40700", .Suc_Direccion = "Centro",
            .Tipo_Sucursal_Nombre = "Tienda", .Zona_Nombre = "Norte", .Nivel1_Nombre = "N1", .Nivel2_Nombre = "N2", .Nivel3_Nombre = "N3", .Gravado = 75}
        ' Clears earlier runs' records so that the scalar read finds only this one.
        Ejecutar("Delete From DSB_Venta Where Emp_Id = @p0", Emp)
        Assert.Equal("", vServicio.Regitros(vVenta))
        Assert.Equal(75.0, CDbl(Ejecutar("Select Venta_Gravado From DSB_Venta Where Emp_Id = @p0 And Venta_Periodo = '207001'", Emp)))
    End Sub

    ' The branches' goals of a period: the answer serializes as WCF sends it.
    <Fact>
    Public Sub CatalogoAux3_SucursalMetaListarXPeriodo()
        Sucursal()
        Dim vMeta As New DataTable()
        For Each vColumna In {"Suc_Id", "Monto", "Merma", "Monto_Ticket_Promedio", "Dias_Habiles"}
            vMeta.Columns.Add(vColumna, GetType(Double))
        Next
        vMeta.Rows.Add(1, 7000, 3, 35, 24)
        ' Period 207002 is kept apart from the dashboard test's period, so the listing below reads
        ' this goal.
        Assert.Equal("", New WCFCatalogoAux3().Sucursal_Meta_Guardar(Token(), Emp, "207002", vMeta))

        Dim vTabla = New WCFCatalogoAux3().Sucursal_Meta_Listar_X_Periodo(Token(), Emp, "207002", 1)
        ' Serializes the table with DataContractSerializer into a throwaway stream. An exception
        ' there fails the test, which is how it checks that the table can be sent over WCF.
        Call New Runtime.Serialization.DataContractSerializer(GetType(DataTable)).WriteObject(New MemoryStream, vTabla)
        Assert.Equal(7000.0, CDbl(Assert.Single(vTabla.Rows.Cast(Of DataRow))("Monto")))
    End Sub

    ' The ChatBot search (the facade's Consultar_Articulo, which no service serves): the articles of the
    ' branch whose names are near the searched one, the nearest first, with the client's price and the
    ' branch's automatic discount, which an article excluded from it does not take.
    <Fact>
    Public Sub ChatBot_ConsultarArticulo_ElNombreMasParecidoPrimero()
        ' Company 13046: the work table holds the company in a SmallInt.
        Const vEmp As Integer = 13046
        ' Company 13046's articles, prices, parameters, client and every discount table are
        ' cleared, so the search sees only the two articles made below.
        For Each vTabla In {"Articulo_x_Sucursal", "Articulo", "Parametro", "Parametro_Sucursal", "Cliente", "Descuento_Venta", "Descuento_Venta_Sucursal",
                            "Descuento_Venta_Articulo", "Descuento_Venta_Articulo_Excluido"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmp)
        Next
        Dim vCodigos As New List(Of String)
        For Each vNombre In {"Silla rosada", "Silla roja"}
            Dim vArticulo As New TRegArticulo
            vArticulo.Initialize()
            vArticulo.Emp_Id = vEmp
            ' The random numeric suffix gives each run new codes, and Articulo_Insert echoes the
            ' code after ID:.
            vArticulo.Articulo_Id = "CH" & New Random().Next(10000000, 99999999)
            vArticulo.Nombre = vNombre
            vArticulo.Codigo_Padre = ""
            vArticulo.Venta_Bajo_Costo = True
            vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
            vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
            Assert.Equal("ID:" & vArticulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(Token(), vArticulo))
            Dim vPrecios As New TRegArticuloXSucursal
            vPrecios.Initialize()
            vPrecios.Emp_Id = vEmp : vPrecios.Suc_Id = 1 : vPrecios.Articulo_Id = vArticulo.Articulo_Id
            ' Both articles get Precio1 150 and cost 100 at branch 1, so the expected 150 for both
            ' rows is this price.
            vPrecios.Precio1 = 150 : vPrecios.Costo_Actual = 100 : vPrecios.Activo_Venta = True
            Assert.Equal("", New WCFCatalogoAux().AXS_Insert(Token(), vPrecios))
            ' Both articles join discount 1's article list; the exclusion inserted later applies
            ' only to the first.
            Ejecutar("Insert Into Descuento_Venta_Articulo (Emp_Id, Descuento_Id, Articulo_Id) Values (@p0, 1, @p1)", vEmp, vArticulo.Articulo_Id)
            vCodigos.Add(vArticulo.Articulo_Id)
        Next
        Ejecutar("Insert Into Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 'Utiliza_Tipo_Precio_Sucursal', 'NO')", vEmp)
        Ejecutar("Insert Into Parametro_Sucursal (Emp_Id, Suc_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 1, 'Tipo_Precio_Sucursal', '2')", vEmp)
        Ejecutar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre, Cliente_Precio) Values (@p0, 1, 'Cliente 13046', 1)", vEmp)
        ' Discount 1 takes 10, runs from yesterday to tomorrow over the whole day and on all seven
        ' day flags, and is automatic. It is not express, not client, not client type and not
        ' global, and it is linked to branch 1 next.
        Ejecutar("Insert Into Descuento_Venta (Emp_Id, Descuento_Id, Descuento_Monto, Descuento_Precio, Descuento_Precio_Default, Descuento_Fecha_Inicio, Descuento_Fecha_Final, " &
                 "Descuento_Hora_Inicio, Descuento_Hora_Final, Descuento_Dia1, Descuento_Dia2, Descuento_Dia3, Descuento_Dia4, Descuento_Dia5, Descuento_Dia6, Descuento_Dia7, " &
                 "Descuento_Aplica_Express, Descuento_Aplica_Automatico, Descuento_Aplica_Cliente, Descuento_Aplica_Tipo_Cliente, Descuento_Global) " &
                 "Values (@p0, 1, 10, 1, 0, @p1, @p2, '19000101 00:00', '19000101 23:59:59', 1, 1, 1, 1, 1, 1, 1, 0, 1, 0, 0, 0)", vEmp, Today.AddDays(-1), Today.AddDays(1))
        Ejecutar("Insert Into Descuento_Venta_Sucursal (Emp_Id, Descuento_Id, Suc_Id) Values (@p0, 1, 1)", vEmp)
        ' Excludes the first article, Silla rosada, which is why its Desc_Porcentaje is expected
        ' to be 0 while Silla roja gets 10.
        Ejecutar("Insert Into Descuento_Venta_Articulo_Excluido (Emp_Id, Descuento_Id, Articulo_Id) Values (@p0, 1, @p1)", vEmp, vCodigos(0))

        ' Calls the business facade directly rather than a service. The searched name is in lower
        ' case, while the stored name is Silla roja.
        Dim vDatos = New WELVAVEX.ControlBussness.TInterfazChatBot().Consultar_Articulo(
            New ParamFilter With {.Empresa = vEmp, .Sucursal = 1, .Articulo = "", .Nombre = "silla roja", .Cliente = 1}, New TRegCliente With {.Emp_Id = vEmp, .Cliente_Id = 1})
        Dim vFilas = vDatos.Tables("Articulos").Rows.Cast(Of DataRow).ToArray()
        ' vCodigos(1) is Silla roja, inserted second. It must come first as the nearest name,
        ' ahead of Silla rosada.
        Assert.Equal({vCodigos(1), vCodigos(0)}, vFilas.Select(Function(f) CStr(f("Articulo_Id"))).ToArray())
        Assert.Equal("Silla roja", CStr(vFilas(0)("Articulo_Nombre")))
        Assert.Equal({150.0, 150.0}, vFilas.Select(Function(f) CDbl(f("AxS_Precio"))).ToArray())
        Assert.Equal({10.0, 0.0}, vFilas.Select(Function(f) CDbl(f("Desc_Porcentaje"))).ToArray())
    End Sub

    ' Lists without a session key (companies; branches of a company) and the user's branches.
    <Fact>
    Public Sub ConsultaArticulo_ListasDeEmpresasYSucursales()
        Sucursal()
        Dim vServicio As New WCFConsultaArticulo()
        ' Empresa_List_Inicial takes no key and lists every company, so Contains is used instead
        ' of Single.
        Assert.Contains(vServicio.Empresa_List_Inicial(New ParamFilter()).Tables(0).Rows.Cast(Of DataRow), Function(r) CInt(r("Id")) = Emp AndAlso CStr(r("Nombre")) = "Empresa 40700")
        ' After Sucursal the company has only branch 1, so the list without a key must hold
        ' exactly one row.
        Assert.Equal("Sucursal 40700", CStr(Assert.Single(vServicio.Sucursal_List_Inicial(New ParamFilter With {.Empresa = Emp}).Tables(0).Rows.Cast(Of DataRow))("Nombre")))
        Dim vUsuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        ' Sucursal_List takes the whole login result rather than its key. EsCedi False matches the
        ' Cedi flag of 0 given to the branch.
        Assert.Equal("Sucursal 40700", Assert.Single(vServicio.Sucursal_List(vUsuario, New ParamFilter With {.Empresa = Emp, .EsCedi = False, .TipoFiltro = TParam.Ninguno})).Nombre)
    End Sub

    ' Article lookup: an article of the branch with its image is read with its classification and price.
    <Fact>
    Public Sub ConsultaArticulo_ArticuloImagenConsultar()
        Sucursal()
        For Each vTabla In {"Articulo_Imagenes", "Articulo_x_Sucursal", "Articulo", "Categoria_Articulo", "SubCategoria_Articulo", "Departamento", "Casa", "Marca", "Tipo_Articulo"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = @p0", Emp)
        Next
        ' The article's category, subcategory, department, house, brand and type ids are all 1,
        ' and the catalog rows inserted next supply those ids.
        Ejecutar("Insert Into Articulo (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Codigo_Hijo, Articulo_Factor_Unitario, Categoria_Id, SubCategoria_Id, Depto_Id, Casa_Id, Marca_Id, Tipo_Articulo_Id) " &
                 "Values (@p0, 'ART-40700', 'Cafe molido', '', 1, 1, 1, 1, 1, 1, 1)", Emp)
        For Each vCatalogo In {"Categoria_Articulo (Emp_Id, Categoria_Id, Categoria_Nombre) Values (@p0, 1, 'Bebidas')",
                               "SubCategoria_Articulo (Emp_Id, Categoria_Id, SubCategoria_Id, SubCategoria_Nombre) Values (@p0, 1, 1, 'Cafe')",
                               "Departamento (Emp_Id, Depto_Id, Depto_Nombre) Values (@p0, 1, 'Abarrotes')", "Casa (Emp_Id, Casa_Id, Casa_Nombre) Values (@p0, 1, 'Casa')",
                               "Marca (Emp_Id, Marca_Id, Marca_Nombre) Values (@p0, 1, 'Marca')", "Tipo_Articulo (Emp_Id, Tipo_Articulo_Id, Tipo_Articulo_Nombre) Values (@p0, 1, 'Normal')",
                               "Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1) Values (@p0, 1, 'ART-40700', 99)"}
            ' Each text completes Insert Into and binds only @p0, so the one company argument
            ' serves every statement.
            Ejecutar("Insert Into " & vCatalogo, Emp)
        Next
        Dim vServicio As New WCFConsultaArticulo()
        ' The image insert answers with a Path: prefix, not ID:.
        Assert.StartsWith("Path:", vServicio.Articulo_Imagen_Insert(Token(), New TRegArticuloImagen With {.Emp_Id = Emp, .Articulo_Id = "ART-40700", .Path = "cafe.jpg", .Principal = True}))

        Dim vGeneral = vServicio.Articulo_Imagen_Consultar(Token(), Emp, 1, "ART-40700").Tables("General").Rows(0)
        ' The price is compared as text, so the 99 set in Articulo_x_Sucursal must come back as
        ' the string 99.
        Assert.Equal({"Cafe molido", "Bebidas", "99"}, {CStr(vGeneral("Articulo_Nombre")), CStr(vGeneral("Categoria_Nombre")), CStr(vGeneral("AxS_Precio1"))})
    End Sub

    ' Excel load: the rows of the Codigos sheet of a workbook, its first row naming the columns.
    <Fact>
    Public Sub CatalogoAux3_CargaArchivo_LeeLaHojaCodigos()
        Dim vArchivo = Path.Combine(Path.GetTempPath(), "codigos-" & Guid.NewGuid.ToString("N") & ".xls")
        Dim vLibro As New NPOI.HSSF.UserModel.HSSFWorkbook()
        ' An earlier sheet, Otra, comes first in the workbook, so the load passes only if it picks
        ' the Codigos sheet by name.
        vLibro.CreateSheet("Otra").CreateRow(0).CreateCell(0).SetCellValue("x")
        Dim vHoja = vLibro.CreateSheet("Codigos")
        For Each vFila In {New Object() {"Articulo_Id", "Precio"}, New Object() {"A-1", 10.5}, New Object() {"A-2", 20.0}}
            ' PhysicalNumberOfRows counts the rows already made, so rows land at 0, 1 and 2: the
            ' header, then the two data rows.
            Dim vNueva = vHoja.CreateRow(vHoja.PhysicalNumberOfRows)
            vNueva.CreateCell(0).SetCellValue(CStr(vFila(0)))
            ' Prices go in as numeric cells; only string values are written as text.
            If TypeOf vFila(1) Is String Then vNueva.CreateCell(1).SetCellValue(CStr(vFila(1))) Else vNueva.CreateCell(1).SetCellValue(CDbl(vFila(1)))
        Next
        Using vFlujo = File.Create(vArchivo)
            vLibro.Write(vFlujo)
        End Using

        Dim vTabla = New WCFCatalogoAux3().Carga_Archivo(vArchivo).Tables(0)
        File.Delete(vArchivo)
        ' Concatenating the Double 20.0 gives 20, hence A-2:20.
        Assert.Equal({"A-1:10.5", "A-2:20"}, vTabla.Rows.Cast(Of DataRow).Select(Function(r) r("Articulo_Id") & ":" & CDbl(r("Precio"))).ToArray())
    End Sub

    ' Quotation read: a quotation saved through the service is read back by its key.
    <Fact>
    Public Sub Express_Cotizacion_ListKey()
        Dim vDatos As New DataSet
        Dim vEncabezado = vDatos.Tables.Add("Encabezado")
        For Each vColumna In {"Emp_Id", "CC_id", "Suc_Id", "Cotizacion_Precio_total", "Cotizacion_Cliente", "Cotizacion_Contacto",
                              "Cotizacion_Direccion", "Cotizacion_Email", "Cotizacion_Telefono", "Cotizacion_Usuario", "Cotizacion_Fec_ingreso", "Agencia_Id"}
            vEncabezado.Columns.Add(vColumna, GetType(Object))
        Next
        ' The price total of 80 matches the single detail line, 2 at 40.
        vEncabezado.Rows.Add(Emp, 1, 1, 80.0, "Cliente 40700", "Contacto", "Direccion", "c@x.com", "5555", "admin", Today, 1)
        Dim vDetalle = vDatos.Tables.Add("Detalle")
        For Each vColumna In {"Articulo_Id", "Cotizacion_cantidad", "Cotizacion_Precio"}
            vDetalle.Columns.Add(vColumna, GetType(Double))
        Next
        vDetalle.Rows.Add(1, 2, 40)
        Dim vRespuesta = New WCFExpress().Cotizacion_Insert(Token(), vDatos)
        Assert.StartsWith("ID:", vRespuesta)

        ' Reads the quotation back using the number that follows ID: in the insert's answer.
        Dim vLeida = New WCFExpress().Cotizacion_ListKey(Token(), Emp, 1, 0, CInt(vRespuesta.Substring(3)))
        Dim vFila = vLeida.Tables("Encabezado").Rows(0)
        Assert.Equal({"Cliente 40700", "admin"}, {CStr(vFila("Cotizacion_Cliente")), CStr(vFila("Cotizacion_Usuario"))})
    End Sub
End Class
