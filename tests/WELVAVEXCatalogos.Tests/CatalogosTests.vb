' Integration tests that run the catalogue classes against a live SQL Server database and then
' check the results by querying the tables directly. The Base module holds the shared pieces: the
' connection string, a new access object for each catalogue object, a company number for each
' test, and a parameterised query helper that both seeds rows and reads outcomes back. Each test
' works under its own company number or a GUID-suffixed code, so its rows stay apart from those of
' other tests. Many tests first delete their company's rows, because a later run can draw the same
' number. BitacoraSQLTests relies on its fixture to point the Mono registry at this database
' before any of its tests run.
Imports System.Data.SqlClient
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Catalogos
Imports Xunit

' Classes run one at a time: under MONO_IOMAP=all, Mono 6.8 can crash loading assemblies for several classes at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 11000-11999).</summary>
Public Module Base
    ''' <summary>
    ''' When the SQLSTANDIN_CONNECTION environment variable is set it replaces the built-in local
    ''' connection string. Every helper below and the registry fixture read this one value, so all
    ''' tests use the same database.
    ''' </summary>
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private _Ultima As Integer = New Random().Next(0, 900)

    Public Function Conexion() As Acceso_Generico
        ' Each call builds a new MSSQL access object wrapped in a new TTransaction and returns its
        ' Conexion, so catalogue objects created in a test never share one access object.
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>A company of this run's own, so that reruns and other projects do not share its rows.</summary>
    Public Function Empresa_Nueva() As Integer
        ' _Ultima starts somewhere in 0 to 899, so the first company of a run falls between 11001
        ' and 11900, and each later call adds one. For example, a start of 41 gives 11042 and then
        ' 11043. Interlocked.Increment makes the read and the add a single step.
        Return 11000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    ''' <summary>
    ''' Runs one statement and returns the first column of its first row. When the statement returns
    ''' no rows, as inserts, deletes and DDL do, the result is Nothing. Callers convert the result
    ''' with CInt, CDbl or CStr.
    ''' </summary>
    Public Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        ' Each call gets its own connection, and Using closes it even when ExecuteScalar throws. A
        ' bad seed statement therefore fails the test with the database's own exception.
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            ' Values bind by position: the first value becomes @p0, the next @p1, and so on. A
            ' statement's placeholders must be numbered in the order its values are passed.
            ' AddWithValue takes the SQL type from each .NET value, so a Date literal is sent as a
            ' date-time.
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function
End Module

''' <summary>
''' Tests for articles, their branch and warehouse rows, lots, barcodes, shelf positions, images,
''' gallery and substitutes.
''' </summary>
Public Class ArticuloTests

    ''' <summary>
    ''' Builds an unsaved article in memory with a code, both names and Precio1 set to 1500.
    ''' Initialize runs before the assignments, so the fields set here are the ones each test
    ''' controls. Several tests later compare against that 1500.
    ''' </summary>
    Private Function Articulo_Nuevo(pEmpresa As Integer, pCodigo As String, pNombre As String) As TArticulo
        Dim vArticulo As New TArticulo(Conexion())
        vArticulo.Col.Initialize()
        With vArticulo.Col
            .Emp_Id = pEmpresa
            .Articulo_Id = pCodigo
            .Nombre = pNombre
            .Nombre_Corto = pNombre
            .Precio1 = 1500
            .Articulo_Nuevo_Eco_FecInicial = #1/1/1900#
            .Articulo_Nuevo_Eco_FecFinal = #1/1/1900#
        End With
        Return vArticulo
    End Function

    ''' <summary>
    ''' Inserting a child article should copy the parent's branch price but not its warehouse stock.
    ''' </summary>
    <Fact>
    Public Sub ArticuloHijo_QuedaEnLasSucursalesYBodegasDelPadre()
        Dim vEmpresa = Empresa_Nueva()
        ' The parent code is "P" plus 12 hex characters of a new GUID. The child reuses the same
        ' 12 characters after an "H", so the pair is unique to this run and easy to match in the
        ' tables.
        Dim vPadre = "P" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim vHijo = "H" & vPadre.Substring(1)
        Assert.True(Articulo_Nuevo(vEmpresa, vPadre, "Caja de 12").Insert())
        ' Only the parent gets a row at branch 3 (price 1200) and warehouse 4 (stock 10). The
        ' child's rows can only come from InsertarHijo.
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1) Values (@p0, 3, @p1, 1200)", vEmpresa, vPadre)
        Escalar("Insert Into Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia) Values (@p0, 3, 4, @p1, 10)", vEmpresa, vPadre)
        Dim vArticulo = Articulo_Nuevo(vEmpresa, vHijo, "Unidad")
        ' Codigo_Padre names the article the child is built from. Passing MSG_Error as the
        ' assertion message shows the failure reason when InsertarHijo returns False.
        vArticulo.Col.Codigo_Padre = vPadre
        Assert.True(vArticulo.InsertarHijo(), vArticulo.MSG_Error)
        ' The expected values split the copy: the price 1200 comes over from the parent, but the
        ' stock reads 0 instead of the parent's 10.
        Assert.Equal(1200.0, CDbl(Escalar("Select AxS_Precio1 From Articulo_x_Sucursal Where Emp_Id = @p0 And Suc_Id = 3 And Articulo_Id = @p1", vEmpresa, vHijo)))
        Assert.Equal(0.0, CDbl(Escalar("Select AxB_Existencia From Articulo_x_Bodega Where Emp_Id = @p0 And Suc_Id = 3 And Bodega_Id = 4 And Articulo_Id = @p1", vEmpresa, vHijo)))
    End Sub

    ''' <summary>
    ''' Insert, lookup through an equivalent code, and Modify on an article, each checked both
    ''' through the class and in Articulo_Info.
    ''' </summary>
    <Fact>
    Public Sub Alta_ConsultaPorEquivalente_YCambio()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = "A" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim vArticulo = Articulo_Nuevo(vEmpresa, vCodigo, "Arroz 1kg")
        Assert.True(vArticulo.Insert(), vArticulo.MSG_Error)
        Assert.Equal("Arroz 1kg", Escalar("Select Articulo_Nombre From Articulo_Info Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo))

        ' A scanned equivalent code finds the base article.
        Escalar("Insert Into Articulo_Equivalente (Emp_Id, Articulo_Id, Equivalente_Id, Equivalente_Principal) Values (@p0, @p1, @p2, 0)", vEmpresa, vCodigo, "E" & vCodigo)
        ' A separate object with only the key fields set, so every other value it shows must have
        ' come from ListKey.
        Dim vConsulta As New TArticulo(Conexion())
        vConsulta.Col.Emp_Id = vEmpresa
        vConsulta.Col.Articulo_Id = "E" & vCodigo
        ' Given the equivalent code "E"+code, ListKey is expected to load the base article and
        ' overwrite Col.Articulo_Id with the base code. That is why the following Modify changes
        ' the base article and not the equivalent.
        Assert.True(vConsulta.ListKey(), vConsulta.MSG_Error)
        Assert.Equal(vCodigo, vConsulta.Col.Articulo_Id)
        Assert.Equal("Arroz 1kg", vConsulta.Col.Nombre)
        Assert.Equal(1500.0, CDbl(vConsulta.Col.Precio1))

        vConsulta.Col.Nombre = "Arroz blanco 1kg"
        Assert.True(vConsulta.Modify(), vConsulta.MSG_Error)
        ' A second object reads the article back from the database. This shows the new name was
        ' stored, not just kept in vConsulta's memory.
        Dim vOtra As New TArticulo(Conexion())
        vOtra.Col.Emp_Id = vEmpresa
        vOtra.Col.Articulo_Id = vCodigo
        Assert.True(vOtra.ListKey())
        Assert.Equal("Arroz blanco 1kg", vOtra.Col.Nombre)
        ' The name is also checked in Articulo_Info, because Modify must keep that table in step
        ' with Articulo.
        Assert.Equal("Arroz blanco 1kg", Escalar("Select Articulo_Nombre From Articulo_Info Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo))

        ' An unknown code is no error: False with an empty message.
        vOtra.Col.Articulo_Id = "NO" & vCodigo
        Assert.False(vOtra.ListKey())
        Assert.Equal("", vOtra.MSG_Error)
    End Sub

    ''' <summary>
    ''' A second Insert with an existing code must fail, report why, and leave no partial rows
    ''' behind.
    ''' </summary>
    <Fact>
    Public Sub Alta_Repetida_VuelveFalse_ConElMensaje_YNoDejaMedioArticulo()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = "D" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.True(Articulo_Nuevo(vEmpresa, vCodigo, "Frijol").Insert())
        ' The first insert's Articulo_Info row is removed. After this, an Articulo_Info row for
        ' the code could only come from the failed second insert.
        Escalar("Delete From Articulo_Info Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)

        Dim vRepetido = Articulo_Nuevo(vEmpresa, vCodigo, "Frijol rojo")
        ' The Articulo row already exists, so this insert fails on Articulo even though
        ' Articulo_Info has room for it.
        Assert.False(vRepetido.Insert())
        Assert.False(String.IsNullOrEmpty(vRepetido.MSG_Error))
        ' The failed insert is rolled back as a whole: no Articulo_Info row without its Articulo row.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Articulo_Info Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)))
        ' The surviving Articulo row still holds the first insert's name "Frijol", not "Frijol
        ' rojo". This shows the failed insert changed nothing there.
        Assert.Equal("Frijol", Escalar("Select Articulo_Nombre From Articulo Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo))
    End Sub

    ''' <summary>
    ''' An article whose warranty-time column is Null must still load, with Tiempo_Garantia read as
    ''' 0.
    ''' </summary>
    <Fact>
    Public Sub Consulta_DeArticuloSinTiempoDeGarantia_LoCarga()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = "G" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.True(Articulo_Nuevo(vEmpresa, vCodigo, "Licuadora").Insert())
        ' The column is set to Null directly in the database. This way ListKey meets a Null
        ' whatever value Insert wrote.
        Escalar("Update Articulo Set Articulo_Tiempo_Garantia = Null Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vCodigo)
        Dim vConsulta As New TArticulo(Conexion())
        vConsulta.Col.Emp_Id = vEmpresa
        vConsulta.Col.Articulo_Id = vCodigo
        Assert.True(vConsulta.ListKey(), vConsulta.MSG_Error)
        Assert.Equal("Licuadora", vConsulta.Col.Nombre)
        Assert.Equal(0, vConsulta.Col.Tiempo_Garantia)
    End Sub

    ''' <summary>
    ''' Reading a lot through TArticuloXBodega must keep the fractional stock and the expiry date.
    ''' </summary>
    <Fact>
    Public Sub Lote_DaSuExistenciaConDecimales()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = "L" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The lot row is written straight to the table with a stock of 2.75. A reader that rounded
        ' or truncated would give 3 or 2 and fail the next assertion.
        Escalar("Insert Into Articulo_x_Bodega_x_Lote (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Lote_Numero, Lote_Existencia, Lote_Fecha_Vencimiento) " &
                "Values (@p0, 3, 4, @p1, 'L-01', 2.75, @p2)", vEmpresa, vCodigo, #6/30/2027#)
        Dim vBodega As New TArticuloXBodega(Conexion())
        vBodega.Col.Emp_Id = vEmpresa
        vBodega.Col.Suc_Id = 3
        vBodega.Col.Bodega_Id = 4
        vBodega.Col.Articulo_Id = vCodigo
        ' The Col key fields (company, branch 3, warehouse 4, article) plus the lot number "L-01"
        ' select the row. The result lands in ColxLote, not Col.
        Assert.True(vBodega.Detalle_x_Lote("L-01"), vBodega.MSG_Error)
        Assert.Equal(2.75, vBodega.ColxLote.Existencia)
        Assert.Equal(#6/30/2027#, vBodega.ColxLote.Fecha_Vencimiento)
    End Sub

    ''' <summary>
    ''' Barcode validation needs no rows, so it runs without a company of its own.
    ''' </summary>
    <Fact>
    Public Sub CodigoDeBarras_CalculaElDigito_YRechazaLoInvalido()
        Dim vArticulo As New TArticulo(Conexion())
        ' The expected Codigo_Validado follows the GTIN check digit. Weighting the first 12 digits
        ' by 1 and 3 in turn gives 4+0+0+18+3+24+1+9+3+9+9+9 = 89, and (10 - 89 mod 10) mod 10 =
        ' 1, so the last digit becomes 1.
        Assert.True(vArticulo.Validar_Codigo_Barra("4006381333930", "GTIN", True))
        Assert.Equal("4006381333931", vArticulo.Codigo_Validado)
        ' Three inputs are rejected: a 5-digit code, whose message must name GTIN; a code with a
        ' non-digit character; and the type name written in lower case, which shows the type is
        ' compared case-sensitively.
        Assert.False(vArticulo.Validar_Codigo_Barra("12345", "GTIN", True))
        Assert.Contains("GTIN", vArticulo.MSG_Error)
        Assert.False(vArticulo.Validar_Codigo_Barra("40063813339X0", "GTIN", True))
        Assert.False(vArticulo.Validar_Codigo_Barra("4006381333930", "gtin", True))
    End Sub

    ''' <summary>
    ''' Assigning a shelf position must touch only the articles that match both the warehouse and
    ''' the department in the XML filter.
    ''' </summary>
    <Fact>
    Public Sub Posicion_SeAsignaSoloEnLaBodegaYElDepartamentoDelFiltro()
        Dim vEmpresa = Empresa_Nueva()
        ' Each row is {article, department, warehouse}. P1 is department 2 in warehouse 4, P2 is
        ' department 5 in warehouse 4, and P3 is department 2 in warehouse 6. Only P1 matches the
        ' filter below on both counts.
        For Each vFila In {New Object() {"P1", 2, 4}, New Object() {"P2", 5, 4}, New Object() {"P3", 2, 6}}
            ' In this insert @p1 is the article and @p2 the department. In the next insert @p1 is
            ' the warehouse and @p2 the article, so the array elements are bound in a different
            ' order in each statement.
            Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Categoria_Id, Depto_Id) Values (@p0, @p1, 7, @p2)", vEmpresa, vFila(0), vFila(1))
            Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id) Values (@p0, 3, @p1, @p2)", vEmpresa, vFila(2), vFila(0))
        Next
        Dim vBodega As New TArticuloXBodega(Conexion())
        ' The filter names company, branch 3, warehouse 4, department 2 and category 7, the same
        ' category every seeded article has. X_id and X_nombre give the position to write,
        ' "Pasillo 1".
        Assert.True(vBodega.Asigna_Posicion_Articulo("<?xml version=""1.0""?><Filtro><Empresa v=""" & vEmpresa & """/><Sucursales v=""3""/><Bodega v=""4""/>" &
            "<Departamento v=""2""/><Categoria v=""7""/><OverFlow v=""0""/><X_id v=""1""/><X_nombre v=""Pasillo 1""/></Filtro>"), vBodega.MSG_Error)
        Assert.Equal("Pasillo 1", Escalar("Select AxB_Posicion_A1 From Articulo_X_Bodega Where Emp_Id = @p0 And Articulo_Id = 'P1'", vEmpresa))
        ' Exactly one non-null position in the whole company proves P2 and P3 were left alone.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Articulo_X_Bodega Where Emp_Id = @p0 And AxB_Posicion_A1 Is Not Null", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Renaming a position node changes only the rows that carry that node's id, and only at that
    ''' level.
    ''' </summary>
    <Fact>
    Public Sub Posicion_RenombrarUnNodo_NoTocaLasDemasPosiciones()
        Dim vEmpresa = Empresa_Nueva()
        For Each vFila In {New Object() {"N1", 1}, New Object() {"N2", 2}}
            ' N1 sits under A1 node 1 and N2 under A1 node 2. Both share B1 node 9 "Altillo",
            ' which must survive unchanged.
            Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Posicion_A1_id, AxB_Posicion_A1, AxB_Posicion_B1_id, AxB_Posicion_B1) " &
                    "Values (@p0, 3, 4, @p1, @p2, 'Pasillo', 9, 'Altillo')", vEmpresa, vFila(0), vFila(1))
        Next
        Dim vBodega As New TArticuloXBodega(Conexion())
        vBodega.Col.Emp_Id = vEmpresa
        vBodega.Col.Suc_Id = 3
        vBodega.Col.Bodega_Id = 4
        ' AxB_Posicion_A1_id 1 selects the node and AxB_Posicion_A1 carries its new name. Only N1
        ' has id 1 at that level.
        vBodega.Col.AxB_Posicion_A1_id = 1
        vBodega.Col.AxB_Posicion_A1 = "Pasillo uno"
        Assert.True(vBodega.Actualiza_Posicion_Articulo_Nodo(), vBodega.MSG_Error)
        Assert.Equal("Pasillo uno", Escalar("Select AxB_Posicion_A1 From Articulo_X_Bodega Where Emp_Id = @p0 And Articulo_Id = 'N1'", vEmpresa))
        Assert.Equal("Pasillo", Escalar("Select AxB_Posicion_A1 From Articulo_X_Bodega Where Emp_Id = @p0 And Articulo_Id = 'N2'", vEmpresa))
        ' Both rows still have B1 id 9 named "Altillo", so the rename did not spill into the other
        ' level.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Articulo_X_Bodega Where Emp_Id = @p0 And AxB_Posicion_B1_id = 9 And AxB_Posicion_B1 = 'Altillo'", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Image inserts rewrite each file name to carry the new image id, and removing a non-principal
    ''' image keeps the single principal.
    ''' </summary>
    <Fact>
    Public Sub Imagenes_GuardanSuExtension_YQuedaUnaSolaPrincipal()
        Dim vEmpresa = Empresa_Nueva()
        ' One TArticuloImagen is reused for all three inserts. After the loop, Col holds the last
        ' image, "atras.png", with the id its Insert assigned.
        Dim vImagen As New TArticuloImagen(Conexion())
        For Each vFila In {New Object() {"lado.png", False}, New Object() {"frente.v2.jpg", True}, New Object() {"atras.png", False}}
            vImagen.Col.Emp_Id = vEmpresa
            vImagen.Col.Articulo_Id = "IMG"
            vImagen.Col.Path = vFila(0)
            vImagen.Col.Principal = vFila(1)
            Assert.True(vImagen.Insert(), vImagen.MSG_Error)
        Next
        ' The expected path puts "--" and the new id before the extension. For example, id 57
        ' turns "atras.png" into "atras--57.png".
        Assert.Equal("atras--" & vImagen.Col.Imagen_Id & ".png", vImagen.Col.Path)
        ' "frente.v2.jpg" must become "frente.v2--<id>.jpg": only the text after the last dot is
        ' treated as the extension.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Articulo_Imagenes Where Emp_Id = @p0 And Imagen_Path Like 'frente.v2--%.jpg'", vEmpresa)))
        ' Removing an image that is not the principal one leaves the principal one alone.
        Assert.True(vImagen.Remove(), vImagen.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Articulo_Imagenes Where Emp_Id = @p0 And Imagen_Principal = 1", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Linking gallery pictures to an article adds the chosen principal and the selected extras,
    ''' and nothing else.
    ''' </summary>
    <Fact>
    Public Sub Galeria_AsociarImagenes_AgregaLasSeleccionadas()
        Dim vEmpresa = Empresa_Nueva()
        Dim vIds As New List(Of Integer)
        ' The database assigns each gallery row's id, so the id is read back by name right after
        ' the insert.
        For Each vNombre In {"G--1.jpg", "G--2.jpg", "G--3.jpg"}
            Escalar("Insert Into Articulo_Galeria (Emp_Id, Articulo_Id, Nombre, Principal, Auto_Asocia) Values (@p0, 'G', @p1, 0, 0)", vEmpresa, vNombre)
            vIds.Add(CInt(Escalar("Select Articulo_Galeria_Id From Articulo_Galeria Where Emp_Id = @p0 And Nombre = @p1", vEmpresa, vNombre)))
        Next
        Dim vArticulo As New WELVAVEX.AccesoTablas.TRegArticulo With {.Emp_Id = vEmpresa, .Articulo_Id = "G"}
        Dim vGaleria As New TArticuloGaleria(Conexion())
        ' The first argument is the principal, G--1. The list holds only G--2, so G--3 is neither
        ' principal nor selected and must not be linked.
        Assert.True(vGaleria.Asociar_ImagenesyPrincipal(vIds(0), vArticulo, New List(Of TRegArticuloGaleria) From {New TRegArticuloGaleria With {.Id = vIds(1)}}), vGaleria.MSG_Error)
        ' Exactly two image rows, G--1 and G--2, and the principal one is G--1.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Articulo_Imagenes Where Emp_Id = @p0 And Articulo_Id = 'G' And Imagen_Path In ('G--1.jpg', 'G--2.jpg')", vEmpresa)))
        Assert.Equal("G--1.jpg", Escalar("Select Imagen_Path From Articulo_Imagenes Where Emp_Id = @p0 And Imagen_Principal = 1", vEmpresa))
    End Sub

    ''' <summary>
    ''' Modify on a substitute detail changes its type from "G" to "E" for the same key.
    ''' </summary>
    <Fact>
    Public Sub ArticuloSustitutoDetalle_Modify_CambiaElTipo()
        Dim vDetalle As New TArticuloSustitutoDetalle(Conexion())
        ' A new company number keeps the fixed key (substitute 1, article "A1") from meeting rows
        ' left by other runs.
        vDetalle.Col.Emp_Id = Empresa_Nueva()
        vDetalle.Col.Sustituto_Id = 1
        vDetalle.Col.Articulo_Id = "A1"
        vDetalle.Col.Sustituto_Tipo = "G"
        Assert.True(vDetalle.Insert(), vDetalle.MSG_Error)
        vDetalle.Col.Sustituto_Tipo = "E"
        Assert.True(vDetalle.Modify(), vDetalle.MSG_Error)
        Assert.Equal("E", Escalar("Select Sustituto_Tipo From Articulo_Sustituto_Detalle Where Emp_Id = @p0 And Sustituto_Id = 1 And Articulo_Id = 'A1'", vDetalle.Col.Emp_Id))
    End Sub
End Class

''' <summary>
''' Tests for smaller catalogue classes: customs, exchange rates, resolutions, FTP, favourites,
''' roles, bonuses, categories, cards, commissions, discounts, DataMatrix, licences, chains, custom
''' fields, features, error log and bulk upload checks.
''' </summary>
Public Class CatalogoTests

    ''' <summary>
    ''' Customs offices get ids numbered per company, each one more than the last.
    ''' </summary>
    <Fact>
    Public Sub Aduana_TomaElSiguienteNumeroDeSuEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Dim vIds As New List(Of Integer)
        For Each vNombre In {"Peñas Blancas", "Paso Canoas"}
            ' A new TAduana for each name, with Initialize before the fields, so the second insert
            ' carries nothing over from the first.
            Dim vAduana As New TAduana(Conexion())
            vAduana.Col.Initialize()
            vAduana.Col.Emp_Id = vEmpresa
            vAduana.Col.Nombre = vNombre
            Assert.True(vAduana.Insert(), vAduana.MSG_Error)
            vIds.Add(CInt(Escalar("Select Aduana_Id From Aduana Where Emp_Id = @p0 And Aduana_Nombre = @p1", vEmpresa, vNombre)))
        Next
        ' The second id must be the first plus one, for example 1 then 2, and also the company's
        ' highest id.
        Assert.Equal(vIds(0) + 1, vIds(1))
        Dim vMaximo = CInt(Escalar("Select Max(Aduana_Id) From Aduana Where Emp_Id = @p0", vEmpresa))
        Assert.Equal(vIds(1), vMaximo)
    End Sub

    ''' <summary>
    ''' Currency conversion uses the latest rate on or before the requested date.
    ''' </summary>
    <Fact>
    Public Sub Cambio_De_Moneda_UsaLaTasaVigenteEnLaFecha()
        Dim vEmpresa = Empresa_Nueva()
        ' The company's rows in these tables are cleared first, since a later run can draw the
        ' same company number.
        Escalar("Delete From Moneda_Cambio Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Parametro Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Empresa Where Emp_Id = @p0", vEmpresa)
        Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa de prueba')", vEmpresa)
        ' Parameters name currency 1 as the local one and currency 2 as the dollar. The rates
        ' below are for currency 2.
        Escalar("Insert Into Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 'Moneda_Local', '1')", vEmpresa)
        Escalar("Insert Into Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 'Moneda_Dolar', '2')", vEmpresa)
        ' Three rates for currency 2 are seeded: 500 from 1 January, 520 from 1 March and 999 from
        ' 1 June 2026. The 999 lies after every date asked below, so it must never be chosen.
        For Each vTasa In {New Object() {#1/1/2026#, 500.0}, New Object() {#3/1/2026#, 520.0}, New Object() {#6/1/2026#, 999.0}}
            Escalar("Insert Into Moneda_Cambio (Emp_Id, Moneda_Id, Fecha_Id, Cambio_Monto) Values (@p0, 2, @p1, @p2)", vEmpresa, vTasa(0), vTasa(1))
        Next

        Dim vCambio As New TMonedaCambio(Conexion())
        ' From local to dollar on 1 April uses the 1 March rate: 52000 / 520 = 100. From dollar to
        ' local on 1 February uses the 1 January rate: 10 × 500 = 5000. The third argument
        ' compares to six decimal places.
        Assert.Equal(100.0, vCambio.Aplica_Cambio(vEmpresa, 1, 2, #4/1/2026#, 52000.0), 6)
        Assert.Equal(5000.0, vCambio.Aplica_Cambio(vEmpresa, 2, 1, #2/1/2026#, 10.0), 6)
        ' The local currency's differential is expected to be 1 whatever the date.
        Assert.Equal(1.0, vCambio.Devuelve_Diferencial(vEmpresa, #4/1/2026#, 1))
        ' No rate on or before the date: -1.
        Assert.Equal(-1.0, vCambio.Devuelve_Diferencial(vEmpresa, #12/1/2025#, 2))
    End Sub

    ''' <summary>
    ''' Activating a branch resolution retires the active one, starts the next pending one and
    ''' leaves later pending ones as they are.
    ''' </summary>
    <Fact>
    Public Sub Resolucion_ActivaLaPendienteSiguiente_YVenceLaActual()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Sucursal_Resolucion Where Emp_Id = @p0", vEmpresa)
        ' The rows are {detail, state, first doc, last doc, expiry}. Row 1 is active (AC) for
        ' 1–100, and rows 2 and 3 are pending (PE) for 101–200 and 201–300. All expire a year from
        ' today, so expiry cannot decide which row is chosen.
        For Each vFila In {New Object() {1, "AC", 1, 100, Today.AddYears(1)}, New Object() {2, "PE", 101, 200, Today.AddYears(1)},
                           New Object() {3, "PE", 201, 300, Today.AddYears(1)}}
            Escalar("Insert Into Sucursal_Resolucion (Emp_Id, Suc_Id, SubDoc_Tipo_Consecutivo, Detalle_Id, Resolucion_Estado, Resolucion_Doc_Inicio, Resolucion_Doc_Final, Resolucion_Fec_Vencimiento) " &
                    "Values (@p0, 1, 'FAC', @p1, @p2, @p3, @p4, @p5)", vEmpresa, vFila(0), vFila(1), vFila(2), vFila(3), vFila(4))
        Next
        Dim vResolucion As New TSucursalResolucion(Conexion())
        vResolucion.Col.Emp_Id = vEmpresa
        vResolucion.Col.Suc_Id = 1
        vResolucion.Col.SubDoc_Tipo_Consecutivo = "FAC"
        ' The key is company, branch 1 and document type "FAC". The detail to activate is not
        ' named, so the method must pick it.
        Assert.True(vResolucion.Activa_Resolucion_Sucursal(), vResolucion.MSG_Error)
        ' The reload gives the new active range, which starts numbering at its first document.
        Assert.Equal(2, vResolucion.Col.Detalle_Id)
        ' The new active row, detail 2, starts its next number at 101, its own first document.
        ' Detail 1 becomes "IN" and detail 3 stays "PE".
        Assert.Equal(101L, CLng(Escalar("Select Resolucion_Doc_Sig_Numero From Sucursal_Resolucion Where Emp_Id = @p0 And Detalle_Id = 2", vEmpresa)))
        Assert.Equal("IN", CStr(Escalar("Select Resolucion_Estado From Sucursal_Resolucion Where Emp_Id = @p0 And Detalle_Id = 1", vEmpresa)))
        Assert.Equal("PE", CStr(Escalar("Select Resolucion_Estado From Sucursal_Resolucion Where Emp_Id = @p0 And Detalle_Id = 3", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Listing FTP providers by key id must return only the filtering company's row, even when
    ''' another company uses the same id.
    ''' </summary>
    <Fact>
    Public Sub ProveedorFtp_ListaPorNumero_SoloDeSuEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Dim vOtra = Empresa_Nueva()
        ' Both companies get Ftp_Id 1, so only the Empresa part of the filter can separate
        ' "ftp.propio" from "ftp.ajeno".
        For Each vFila In {New Object() {vEmpresa, "ftp.propio"}, New Object() {vOtra, "ftp.ajeno"}}
            Escalar("Delete From Proveedor_Ftp Where Emp_Id = @p0", vFila(0))
            Escalar("Insert Into Proveedor_Ftp (Emp_Id, Ftp_Id, Ftp_Nombre) Values (@p0, 1, @p1)", vFila(0), vFila(1))
        Next
        Dim vFtp As New TProveedor_Ftp(Conexion())
        Dim vFiltro As New WELVAVEX.AccesoTablas.ParamFilter With {.TipoFiltro = TParam.ClaveId, .Id = 1, .Empresa = vEmpresa}
        Assert.True(vFtp.List(vFiltro), vFtp.MSG_Error)
        Assert.Equal(1, vFtp.Data.Tables(0).Rows.Count)
        ' The listed column is read as "Nombre", not the table's Ftp_Nombre.
        Assert.Equal("ftp.propio", vFtp.Data.Tables(0).Rows(0)("Nombre"))
    End Sub

    ''' <summary>
    ''' Moving the first favourite up or the last one down succeeds without changing the order. A
    ''' move in the middle swaps the two neighbours.
    ''' </summary>
    <Fact>
    Public Sub Favoritos_ElPrimeroNoSube_YElUltimoNoBaja()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From PV_Favoritos_Articulos Where Emp_Id = @p0", vEmpresa)
        ' Two favourites in category 5: CAFE at position 1 and TE at position 2.
        For Each vFila In {New Object() {"CAFE", 1}, New Object() {"TE", 2}}
            Escalar("Insert Into PV_Favoritos_Articulos (Emp_Id, Categoria_Id, Articulo_Id, Articulo_Orden) Values (@p0, 5, @p1, @p2)", vEmpresa, vFila(0), vFila(1))
        Next
        Dim vFavorito As New TArticuloFavoritos(Conexion())
        vFavorito.Col.Emp_Id = vEmpresa
        vFavorito.Col.Categoria_Id = 5
        vFavorito.Col.Articulo_Id = "CAFE"
        ' Both edge moves must still return True. The asserts after them show the positions stayed
        ' 1 and 2.
        Assert.True(vFavorito.Subir_Nivel(), vFavorito.MSG_Error)
        vFavorito.Col.Articulo_Id = "TE"
        Assert.True(vFavorito.Bajar_Nivel(), vFavorito.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Articulo_Orden From PV_Favoritos_Articulos Where Emp_Id = @p0 And Articulo_Id = 'CAFE'", vEmpresa)))
        Assert.Equal(2, CInt(Escalar("Select Articulo_Orden From PV_Favoritos_Articulos Where Emp_Id = @p0 And Articulo_Id = 'TE'", vEmpresa)))
        ' A move inside the run still swaps the two neighbours.
        Assert.True(vFavorito.Subir_Nivel(), vFavorito.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Articulo_Orden From PV_Favoritos_Articulos Where Emp_Id = @p0 And Articulo_Id = 'TE'", vEmpresa)))
        Assert.Equal(2, CInt(Escalar("Select Articulo_Orden From PV_Favoritos_Articulos Where Emp_Id = @p0 And Articulo_Id = 'CAFE'", vEmpresa)))
    End Sub

    ''' <summary>
    ''' The dashboard listing of company roles includes only roles with a menu permission in module
    ''' 38.
    ''' </summary>
    <Fact>
    Public Sub Dashboard_ListaSoloLosRolesConPermisoDelModulo()
        Dim vEmpresa = Empresa_Nueva()
        ' Role ids are derived from the company so each run has its own pair. For company 11005
        ' they are 911005 with the permission and 811005 without.
        Dim vConPermiso = 900000 + vEmpresa
        Dim vSinPermiso = 800000 + vEmpresa
        Escalar("Delete From Seg_Empresa_x_Rol Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Seg_Menu_x_Rol Where Rol_Id In (@p0, @p1)", vConPermiso, vSinPermiso)
        Escalar("Insert Into Seg_Empresa_x_Rol (Emp_Id, Rol_Id, ExR_Fec_Actualizacion) Values (@p0, @p1, @p2)", vEmpresa, vConPermiso, Today)
        Escalar("Insert Into Seg_Empresa_x_Rol (Emp_Id, Rol_Id, ExR_Fec_Actualizacion) Values (@p0, @p1, @p2)", vEmpresa, vSinPermiso, Today)
        ' Both roles belong to the company. They differ only in module, 38 against 12, so module
        ' 12 alone must not qualify a role.
        Escalar("Insert Into Seg_Menu_x_Rol (Modulo_Id, Menu_Id, Rol_Id) Values (38, 1, @p0)", vConPermiso)
        Escalar("Insert Into Seg_Menu_x_Rol (Modulo_Id, Menu_Id, Rol_Id) Values (12, 1, @p0)", vSinPermiso)
        ' The listing takes no company filter, so the asserts look for this company's pair among
        ' whatever else the database holds.
        Dim vRoles = New TSegEmpresaXRolDash(Conexion()).SegEmpresaXRol_ListaDashboard()
        Assert.NotNull(vRoles)
        Assert.Contains(vRoles, Function(r) r.Emp_Id = vEmpresa AndAlso r.Rol_Id = vConPermiso)
        Assert.DoesNotContain(vRoles, Function(r) r.Emp_Id = vEmpresa AndAlso r.Rol_Id = vSinPermiso)
    End Sub

    ''' <summary>
    ''' A bonus table with a bad row must not be saved, and the stored bonuses must stay as they
    ''' were.
    ''' </summary>
    <Fact>
    Public Sub Bonificaciones_ConUnaFilaQueNoEntra_ConservaLasAnteriores()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Articulo_Bonificacion Where emp_id = @p0", vEmpresa)
        ' One existing bonus for supplier 7 and article ARROZ: quantity 10, bonus 1.
        Escalar("Insert Into Articulo_Bonificacion (emp_id, Prov_Id, Articulo_Id, Bonificacion_Cantidad, Bonificacion_Bonificacion) Values (@p0, 7, 'ARROZ', 10, 1)", vEmpresa)
        Dim vEscalones As New DataTable()
        vEscalones.Columns.Add("Cantidad", GetType(Double))
        vEscalones.Columns.Add("Bonificación", GetType(Double))
        vEscalones.Rows.Add(20.0, 3.0)
        ' The second step has no bonus value (DBNull), which makes GuardarBonificaciones return
        ' False. The valid first step (20 → 3) must not be saved either.
        vEscalones.Rows.Add(50.0, DBNull.Value)
        Dim vBonificacion As New TArticuloBonificacion(Conexion())
        vBonificacion.Col.Emp_Id = vEmpresa
        vBonificacion.Col.Prov_Id = 7
        vBonificacion.Col.Articulo_id = "ARROZ"
        Assert.False(vBonificacion.GuardarBonificaciones(vEscalones))
        ' Still one row holding quantity 10, so the old bonus was neither removed nor replaced.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Articulo_Bonificacion Where emp_id = @p0", vEmpresa)))
        Assert.Equal(10.0, CDbl(Escalar("Select Bonificacion_Cantidad From Articulo_Bonificacion Where emp_id = @p0", vEmpresa)))
    End Sub

    ''' <summary>
    ''' A category with no images or subcategories still comes back from both list methods, with
    ''' empty values instead of failures.
    ''' </summary>
    <Fact>
    Public Sub Categoria_SinImagenesNiSubcategorias_SeLista()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Categoria_Articulo Where Emp_Id = @p0", vEmpresa)
        Dim vCategoria As New TCategoriaArticulo(Conexion())
        vCategoria.Col.Emp_Id = vEmpresa
        vCategoria.Col.Nombre = "Lácteos"
        ' Insert fills Col.Categoria_Id, which the filter below uses to select this category
        ' alone.
        Assert.True(vCategoria.Insert(), vCategoria.MSG_Error)
        Dim vFiltro As New WELVAVEX.AccesoTablas.ParamFilter With {.Empresa = vEmpresa, .TipoFiltro = TParam.Id, .Id = vCategoria.Col.Categoria_Id}
        Dim vLista = vCategoria.Lista(vFiltro)
        Assert.NotNull(vLista)
        ' With no image the menu image path reads as an empty string, and the single sub-level
        ' entry has SubCategoria_Id 0.
        Assert.Equal("", Assert.Single(vLista).Imagen_Path_Menu)
        Dim vNiveles = vCategoria.ListaSubNiveles(vFiltro)
        Assert.NotNull(vNiveles)
        Assert.Equal(0, Assert.Single(vNiveles).SubCategoria_Id)
    End Sub

    ''' <summary>
    ''' Linking cards updates a customer's card with the same card id and adds cards that are new.
    ''' </summary>
    <Fact>
    Public Sub ClienteTarjeta_AlAsociar_CambiaLaTarjetaExistente_YAgregaLaNueva()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Cliente_Tarjeta Where Emp_Id = @p0", vEmpresa)
        ' The existing card: detail 1, card 1, named Visa.
        Escalar("Insert Into Cliente_Tarjeta (Emp_Id, Cliente_Id, Tarjeta_Detalle_Id, Tarjeta_Id, Tarjeta_Nombre, Tarjeta_Numero) Values (@p0, 1, 1, 1, 'Visa', '4111')", vEmpresa)
        Dim vDatos As New DataSet()
        ' Columns added by name alone are string-typed, so numbers such as the company go in as
        ' text. "Excluir" stays empty, so nothing is removed.
        For Each vTabla In {"Asociar", "Excluir"}
            vDatos.Tables.Add(vTabla)
            For Each vColumna In {"Emp_Id", "Cliente_Id", "Tarjeta_Id", "Tarjeta_Nombre", "Tarjeta_Numero", "Tarjeta_Vence", "Tarjeta_Codigo"}
                vDatos.Tables(vTabla).Columns.Add(vColumna)
            Next
        Next
        ' The first row is a new card 2 (Master). The second repeats card 1 with the name "Visa
        ' Oro", which should update detail 1 and not add a duplicate.
        vDatos.Tables(0).Rows.Add(vEmpresa, 1, 2, "Master", "5500", "12/30", "321")
        vDatos.Tables(0).Rows.Add(vEmpresa, 1, 1, "Visa Oro", "4111", "11/29", "123")
        Dim vTarjeta As New TClienteTarjeta(Conexion())
        vTarjeta.Data = vDatos
        Assert.True(vTarjeta.Asociar_Tarjetas(), vTarjeta.MSG_Error)
        ' Detail 1 now reads "Visa Oro" and the new card took detail 2.
        Assert.Equal("Visa Oro", Escalar("Select Tarjeta_Nombre From Cliente_Tarjeta Where Emp_Id = @p0 And Tarjeta_Detalle_Id = 1", vEmpresa))
        Assert.Equal("Master", Escalar("Select Tarjeta_Nombre From Cliente_Tarjeta Where Emp_Id = @p0 And Tarjeta_Detalle_Id = 2", vEmpresa))
    End Sub

    ''' <summary>
    ''' A second payment-method list updates the methods already saved and adds the new one.
    ''' </summary>
    <Fact>
    Public Sub ComisionFormaPago_UnaFormaNueva_SeAgregaALasGuardadas()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Comision_Forma_Pago Where Emp_Id = @p0", vEmpresa)
        ' Each array holds pairs of {payment method, percentage}, read two at a time by the Step 2
        ' loop. The first save is method 1 at 5%. The second is method 1 at 6% and method 2 at 3%.
        For Each vFormas In {New Object() {1, 5.0}, New Object() {1, 6.0, 2, 3.0}}
            Dim vLista As New List(Of TRegComisionFormaPago)
            For i = 0 To vFormas.Length - 1 Step 2
                vLista.Add(New TRegComisionFormaPago With {.FP_Id = vFormas(i), .Porcentaje = vFormas(i + 1)})
            Next
            Dim vComision As New TComisionFormaPago(Conexion())
            vComision.Col.Emp_Id = vEmpresa
            Assert.True(vComision.InsertaLista(vLista), vComision.MSG_Error)
        Next
        ' Method 1 ends at 6 and method 2 at 3, so the second list updated method 1 instead of
        ' failing on it.
        Assert.Equal(6.0, CDbl(Escalar("Select FP_Porcentaje From Comision_Forma_Pago Where Emp_Id = @p0 And FP_Id = 1", vEmpresa)))
        Assert.Equal(3.0, CDbl(Escalar("Select FP_Porcentaje From Comision_Forma_Pago Where Emp_Id = @p0 And FP_Id = 2", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Profit commissions list their percentage, and changing a branch commission range touches
    ''' only the row with the same minimum.
    ''' </summary>
    <Fact>
    Public Sub Comisiones_ListaLasUtilidades_YCambiaSoloElRangoDeSuMinimo()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Comision_Utilidad (Emp_Id, Rango_Id, Categoria_Id, Comision_Porcentaje) Values (@p0, 2, 5, 1.5)", vEmpresa)
        Dim vUtilidades = New TComisionUtilidad(Conexion()).Lista(New ParamFilter With {.Empresa = vEmpresa})
        Assert.NotNull(vUtilidades)
        Assert.Equal(1.5, Assert.Single(vUtilidades).Porcentaje)

        ' Two ranges for commission 4 at branch 1: 0–1000 at 1% and 1000–5000 at 2%.
        For Each vRango In {New Object() {0.0, 1000.0, 1.0}, New Object() {1000.0, 5000.0, 2.0}}
            Escalar("Insert Into COMI_Comision_X_Sucursal (Emp_id, Suc_id, Comision_id, Comision_Rango_Minimo, Comision_Rango_Maximo, Porcentaje) Values (@p0, 1, 4, @p1, @p2, @p3)",
                    vEmpresa, vRango(0), vRango(1), vRango(2))
        Next
        Dim vSucursal As New TComision_X_Sucursal(Conexion())
        With vSucursal.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Comision_Id = 4
            ' The minimum 1000 picks the second range. Its maximum becomes 8000 and its percentage
            ' 3, while the 0–1000 row keeps 1%.
            .Minimo = 1000
            .Maximo = 8000
            .Porcentaje = 3
        End With
        Assert.True(vSucursal.Modify(), vSucursal.MSG_Error)
        Assert.Equal(1.0, CDbl(Escalar("Select Porcentaje From COMI_Comision_X_Sucursal Where Emp_id = @p0 And Comision_Rango_Minimo = 0", vEmpresa)))
        Assert.Equal(3.0, CDbl(Escalar("Select Porcentaje From COMI_Comision_X_Sucursal Where Emp_id = @p0 And Comision_Rango_Minimo = 1000", vEmpresa)))
    End Sub

    ''' <summary>
    ''' A new department without images appears when the company's departments are listed.
    ''' </summary>
    <Fact>
    Public Sub Departamento_Nuevo_SinImagenes_SaleEnLaLista()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDepto As New TDepartamento(Conexion())
        vDepto.Col.Emp_Id = vEmpresa
        vDepto.Col.Nombre = "Abarrotes"
        Assert.True(vDepto.Insert(), vDepto.MSG_Error)
        ' A separate object does the listing, so the result comes from the database and not from
        ' vDepto's state.
        Dim vLista = New TDepartamento(Conexion()).Lista(New ParamFilter With {.TipoFiltro = TParam.Empresa, .Empresa = vEmpresa})
        Assert.NotNull(vLista)
        Assert.Equal("Abarrotes", Assert.Single(vLista).Nombre)
    End Sub

    ''' <summary>
    ''' A discount of type 6 loads through ListKey and can then be renamed with Modify.
    ''' </summary>
    <Fact>
    Public Sub Descuento_DeTarjetas_SinPrecioPorDefecto_SeCargaYSeModifica()
        Dim vEmpresa = Empresa_Nueva()
        ' One date value, 1 January 2026, fills the start and end dates and both hour columns. All
        ' seven day flags are set and the discount is not global.
        Escalar("Insert Into Descuento_Venta (Emp_Id, Descuento_Id, Tipo_Id, Descuento_Nombre, Descuento_Monto, Descuento_Monto_Credito, Descuento_Fecha_Inicio, Descuento_Fecha_Final, " &
                "Descuento_Hora_Inicio, Descuento_Hora_Final, Descuento_Dia1, Descuento_Dia2, Descuento_Dia3, Descuento_Dia4, Descuento_Dia5, Descuento_Dia6, Descuento_Dia7, Descuento_Global) " &
                "Values (@p0, 1, 6, 'Tarjeta oro', 10, 0, @p1, @p1, @p1, @p1, 1, 1, 1, 1, 1, 1, 1, 0)", vEmpresa, #1/1/2026#)
        Dim vDescuento As New TDescuento(Conexion())
        vDescuento.Col.Emp_Id = vEmpresa
        vDescuento.Col.Descuento_Id = 1
        Assert.True(vDescuento.ListKey(), vDescuento.MSG_Error)
        vDescuento.Col.Nombre = "Tarjeta platino"
        Assert.True(vDescuento.Modify(), vDescuento.MSG_Error)
        Assert.Equal("Tarjeta platino", Escalar("Select Descuento_Nombre From Descuento_Venta Where Emp_Id = @p0 And Descuento_Id = 1", vEmpresa))
    End Sub

    ''' <summary>
    ''' A DataMatrix lot read is expected to drop its identifier and stop before the data that
    ''' follows.
    ''' </summary>
    <Fact>
    Public Sub DataMatrix_ElLoteSeguidoDeOtroDato_SeLeeSinSuIdentificador()
        Dim vEmpresa = Empresa_Nueva()
        ' Format 1 has one field: identifier "10", content "Lote", up to 20 characters, no zero
        ' padding, no exact length and no next identifier.
        Escalar("Insert Into Formato_DataMatrix_Encabezado (Id_Formato, Descripcion_Formato, Formato_Interno, Emp_Id) Values (1, 'Lote', 0, @p0)", vEmpresa)
        Escalar("Insert Into Formato_DataMatrix_Detalle (Id_Formato, Identificador, Contenido, Cantidad_Caracteres, Orden, Rellenar_Ceros_Izquierda, Cantidad_Caracteres_Exacta, Identificador_Siguiente, Emp_Id) " &
                "Values (1, '10', 'Lote', 20, 1, 0, 0, '', @p0)", vEmpresa)
        Dim vDataMatrix As New TDataMatrix(Conexion())
        ' The code is "10", then "LOTE7", then "$21X". The expected lot is "LOTE7", with neither
        ' the leading "10" nor anything from the "$" on. On failure the message comes from
        ' Col.MsjError, not MSG_Error.
        Assert.True(vDataMatrix.Validar_DataMatrix(vEmpresa, "10LOTE7$21X", 1, False), vDataMatrix.Col.MsjError)
        Assert.Equal("LOTE7", vDataMatrix.Col.Lote)
    End Sub

    ''' <summary>
    ''' A company with no licence rows is refused, and the exact message text is checked.
    ''' </summary>
    <Fact>
    Public Sub SinLicencia_LaSucursalSeRechaza()
        Dim vLicencia As New TLicencia(Conexion())
        Assert.False(vLicencia.Verificar_Licencia(Empresa_Nueva(), 11001))
        Assert.Equal("No existe la licencia asociada a la sucursal", vLicencia.MSG_Error)
    End Sub

    ''' <summary>
    ''' A chain without a manager lists with an empty manager, and its entry types are written back
    ''' as edited in Data.
    ''' </summary>
    <Fact>
    Public Sub Cadena_SinGerenteSeLista_YSusTiposDeAsientoSeGuardanComoSeListan()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Cadena Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Cadena_Tipo_Asientos Where Emp_id = @p0", vEmpresa)
        Escalar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre) Values (@p0, 1, 'Norte')", vEmpresa)
        Escalar("Insert Into Cadena_Tipo_Asientos (Emp_id, Cadena_id, Tipo_Asiento_Def, Tipo_Asiento_id, Tipo_Asiento_Descripcion) Values (@p0, 1, 'VENTAS', 3, 'Ventas')", vEmpresa)
        Dim vCadena As New TCadena(Conexion())
        ' The filter has only Empresa and Id 1. The same filter is used for both the chain list
        ' and the entry-type list.
        Dim vFiltro As New WELVAVEX.AccesoTablas.ParamFilter With {.Empresa = vEmpresa, .Id = 1}
        Dim vLista = vCadena.Lista(vFiltro)
        Assert.NotNull(vLista)
        Assert.Equal("", vLista(0).Gerente)
        Assert.True(vCadena.ListTipoAsientos(vFiltro), vCadena.MSG_Error)
        ' The loaded row's Tipo_Asiento_id goes from 3 to 7 in memory. InsertTipoAsientos must
        ' write that edited DataSet, as the query for 7 shows.
        vCadena.Data.Tables(0).Rows(0)("Tipo_Asiento_id") = 7
        Assert.True(vCadena.InsertTipoAsientos(), vCadena.MSG_Error)
        Assert.Equal(7, CInt(Escalar("Select Tipo_Asiento_id From Cadena_Tipo_Asientos Where Emp_id = @p0 And Tipo_Asiento_Def = 'VENTAS'", vEmpresa)))
    End Sub

    ''' <summary>
    ''' Removing a custom field deletes only the filtering company's row, not another company's
    ''' field with the same table and field ids.
    ''' </summary>
    <Fact>
    Public Sub CampoCustom_AlBorrarlo_QuedaElDeOtraEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Dim vOtra = Empresa_Nueva()
        ' Both companies get table 1, field 2, "Color", so the company is the only thing that
        ' tells them apart.
        For Each vEmp In {vEmpresa, vOtra}
            Escalar("Delete From Campo_Custom Where Emp_Id = @p0", vEmp)
            Escalar("Insert Into Campo_Custom (Emp_Id, Tabla_Id, Campo_Id, Campo_Nombre, Campo_Tipo) Values (@p0, 1, 2, 'Color', 1)", vEmp)
        Next
        Dim vCampo As New TCampoCustom(Conexion())
        vCampo.Col.Emp_Id = vEmpresa
        vCampo.Col.Tabla_Id = 1
        vCampo.Col.Campo_Id = 2
        Assert.True(vCampo.Remove(), vCampo.MSG_Error)
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Campo_Custom Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Campo_Custom Where Emp_Id = @p0", vOtra)))
    End Sub

    ''' <summary>
    ''' Features nest group → subgroup → detail, and a detail without an image lists under its group
    ''' with an empty image.
    ''' </summary>
    <Fact>
    Public Sub Caracteristicas_UnDetalleSinImagen_SeListaEnSuGrupo()
        Dim vGrupo As New TCaracteristicaGrupo(Conexion())
        vGrupo.Col.Emp_Id = Empresa_Nueva()
        vGrupo.Col.Nombre = "Talla"
        Assert.True(vGrupo.Insert(), vGrupo.MSG_Error)
        Dim vSubGrupo As New TCaracteristicaSubGrupo(Conexion())
        ' Each Insert fills Col.Id, and the next level takes its parent's id from there. The three
        ' inserts must run in this order.
        vSubGrupo.Col.CaracterGrupo_Id = vGrupo.Col.Id
        vSubGrupo.Col.Nombre = "Camisa"
        Assert.True(vSubGrupo.Insert(), vSubGrupo.MSG_Error)
        Dim vDetalle As New TCaracteristicaSubGrupoDetalle(Conexion())
        vDetalle.Col.CaracterSubGrupo_Id = vSubGrupo.Col.Id
        vDetalle.Col.Nombre = "M"
        Assert.True(vDetalle.Insert(), vDetalle.MSG_Error)
        ' The list is asked for by group id, two levels above the detail, so it has to join
        ' through the subgroup.
        Dim vLista = vDetalle.Lista_Grupo(vGrupo.Col.Id)
        Assert.NotNull(vLista)
        Assert.Equal("M", Assert.Single(vLista).Nombre)
        Assert.Equal("", vLista(0).Imagen)
    End Sub

    ''' <summary>
    ''' Two logged errors for a company come back when that company's errors are listed.
    ''' </summary>
    <Fact>
    Public Sub ErrorMsg_List_DaLosErroresDeLaEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Error_Msg Where Emp_id = @p0", vEmpresa)
        Dim vErrores As New TErrorMsg(Conexion())
        For Each vMsg In {"Falla 1", "Falla 2"}
            ' Col is replaced by a new record each time, so the second insert does not reuse the
            ' first record's values.
            vErrores.Col = New TRegErrorMsg With {.MSG = vMsg, .Fecha = Now, .Emp_id = vEmpresa}
            Assert.True(vErrores.Insert(), vErrores.MSG_Error)
        Next
        Assert.True(vErrores.List(New ParamFilter With {.Empresa = vEmpresa}), vErrores.MSG_Error)
        Assert.Equal(2, vErrores.Data.Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' A bulk-upload value outside the allowed list is flagged only on its own row.
    ''' </summary>
    <Fact>
    Public Sub CargaMasiva_ValorFueraDeLaLista_SeMarcaSoloEnSuFila()
        ' The uploads name their staging index after the staging table, which the stand-in cannot create, so the
        ' check runs on a staging table of its own.
        Dim vTabla = "Temp_Valida_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The table has the line number, the value column "estado" and an error column that starts
        ' empty on every row.
        Escalar("Create Table " & vTabla & " (Linea varchar(10), estado varchar(500), MsgError varchar(500))")
        Escalar("Insert Into " & vTabla & " (Linea, estado, MsgError) Values ('1', 'A', ''), ('2', 'Z', '')")
        Try
            ' The check is private, so reflection finds it by name. If it is renamed, GetMethod
            ' returns Nothing and Invoke fails the test with a null reference. The arguments are
            ' column, 1, the quoted allowed values, table and column type.
            GetType(TCargaXTabla).GetMethod("Validar_Varchar_Text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(New TCargaXTabla(Conexion()), {"estado", 1, "'A','I'", vTabla, "varchar"})
            Assert.Equal(1, CInt(Escalar("Select Count(*) From " & vTabla & " Where MsgError <> ''")))
            Assert.Equal("2", Escalar("Select Linea From " & vTabla & " Where MsgError <> ''"))
        Finally
            ' The table name is unique to this run, and Finally drops it even when an assertion
            ' fails.
            Escalar("Drop Table " & vTabla)
        End Try
    End Sub
End Class

''' <summary>
''' Tests for service and card authorizers and the price log.
''' </summary>
Public Class AutorizadorYPreciosTests

    <Fact>
    Public Sub AutorizadorDeServicio_TrasEl1000SigueEl1001()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Autorizador_Servicio Where Emp_Id = @p0", vEmpresa)
        Dim vAutorizador As New TAutorizadorServicio(Conexion())
        vAutorizador.Col.Emp_Id = vEmpresa
        ' No rows after the delete gives 1000. Once 1000 is inserted directly, the next call reads
        ' 1001, so each call queries the table again.
        Assert.Equal(1000L, vAutorizador.Consecutivo())
        Escalar("Insert Into Autorizador_Servicio (Emp_Id, Autorizador_Id, Autorizador_Nombre) Values (@p0, 1000, 'Recargas')", vEmpresa)
        Assert.Equal(1001L, vAutorizador.Consecutivo())
    End Sub

    ''' <summary>
    ''' The recharge confirmation flag of an authorizer-chain link survives an insert and a fresh
    ''' read.
    ''' </summary>
    <Fact>
    Public Sub AutorizadorPorCadena_GuardaLaConfirmacionDeRecargas()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Autorizador_Servicio_x_Cadena Where Emp_Id = @p0", vEmpresa)
        Dim vCadena As New TAutorizadorServicioXCadena(Conexion())
        vCadena.Col.Initialize()
        vCadena.Col.Emp_Id = vEmpresa
        vCadena.Col.Autorizador_Id = 1001
        vCadena.Col.Cadena_Id = 2
        vCadena.Col.Autorizador_Terminal = "7"
        vCadena.Col.Autorizador_Activa_Confirmacion_Recargas = True
        Assert.True(vCadena.Insert(), vCadena.MSG_Error)
        ' A second object with only the key (company, authorizer 1001, chain 2) shows the flag
        ' came from the database.
        Dim vLeida As New TAutorizadorServicioXCadena(Conexion())
        vLeida.Col.Emp_Id = vEmpresa
        vLeida.Col.Autorizador_Id = 1001
        vLeida.Col.Cadena_Id = 2
        Assert.True(vLeida.ListKey(), vLeida.MSG_Error)
        Assert.True(vLeida.Col.Autorizador_Activa_Confirmacion_Recargas)
    End Sub

    ''' <summary>
    ''' An authorizer log row can be read by company and authorizer, changed and saved again.
    ''' </summary>
    <Fact>
    Public Sub BitacoraDeAutorizador_LeidaYCambiada_CambiaSuFila()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Autorizador_Servicio_Bitacora Where Emp_Id = @p0", vEmpresa)
        Dim vBitacora As New TAutorizadorServicioBitacora(Conexion())
        vBitacora.Col.Initialize()
        vBitacora.Col.Emp_Id = vEmpresa
        vBitacora.Col.Autorizador_Id = 1001
        vBitacora.Col.Estado = "PE"
        vBitacora.Col.Fecha_Respuesta_Autorizador = Now
        Assert.True(vBitacora.Insert(), vBitacora.MSG_Error)
        Dim vLeida As New TAutorizadorServicioBitacora(Conexion())
        vLeida.Col.Emp_Id = vEmpresa
        vLeida.Col.Autorizador_Id = 1001
        Assert.True(vLeida.ListKey(), vLeida.MSG_Error)
        ' The state goes from "PE" to "TE" with a new reply time. The final query reads the stored
        ' state column directly.
        vLeida.Col.Estado = "TE"
        vLeida.Col.Fecha_Respuesta_Autorizador = Now
        Assert.True(vLeida.Modify(), vLeida.MSG_Error)
        Assert.Equal("TE", Escalar("Select Bitacora_Estado From Autorizador_Servicio_Bitacora Where Emp_Id = @p0", vEmpresa))
    End Sub

    ''' <summary>
    ''' For a register, the terminal returned depends on the authorizer's mode: one terminal per
    ''' operation, or one for the whole register.
    ''' </summary>
    <Fact>
    Public Sub Terminal_DeLaCaja_EsLaDeLaOperacionPedida()
        Dim vEmpresa = Empresa_Nueva()
        For Each vTabla In {"Autorizador_Tarjeta", "Autorizador_X_Tarjeta", "Autorizador_Tarjeta_Operacion", "Autorizador_X_Sucursal", "Autorizador_X_Caja"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmpresa)
        Next
        ' Authorizer 1 keeps a terminal per operation (kind 1), authorizer 2 one per register (kind 0).
        For Each vAutorizador In {1, 2}
            ' 2 - vAutorizador stores 1 for authorizer 1 and 0 for authorizer 2. Both authorizers
            ' serve card 5 at branch 1 and offer operations 1 and 2.
            Escalar("Insert Into Autorizador_Tarjeta (Emp_Id, Autorizador_Id, Autorizador_Codigo, Autorizador_Terminal_Operacion) Values (@p0, @p1, 'A', @p2)", vEmpresa, vAutorizador, 2 - vAutorizador)
            Escalar("Insert Into Autorizador_X_Tarjeta (Emp_Id, Autorizador_Id, Tarjeta_Id) Values (@p0, @p1, 5)", vEmpresa, vAutorizador)
            Escalar("Insert Into Autorizador_X_Sucursal (Emp_Id, Autorizador_Id, Suc_Id, AxS_Sucursal_Codigo) Values (@p0, @p1, 1, 'S1')", vEmpresa, vAutorizador)
            For Each vOperacion In {"1", "2"}
                Escalar("Insert Into Autorizador_Tarjeta_Operacion (Emp_Id, Autorizador_Id, Tarjeta_Operacion_Id) Values (@p0, @p1, @p2)", vEmpresa, vAutorizador, vOperacion)
            Next
        Next
        For Each vOperacion In {"1", "2"}
            ' Register 3 under authorizer 1 has terminal T1 for operation 1 and T2 for operation
            ' 2.
            Escalar("Insert Into Autorizador_X_Caja (Emp_Id, Autorizador_Id, Suc_Id, Caja_Id, AxC_Caja_Terminal, Tarjeta_Operacion_Id) Values (@p0, 1, 1, 3, @p1, @p2)", vEmpresa, "T" & vOperacion, vOperacion)
        Next
        ' Register 3 under authorizer 2 has a single terminal T0, stored against operation "0".
        Escalar("Insert Into Autorizador_X_Caja (Emp_Id, Autorizador_Id, Suc_Id, Caja_Id, AxC_Caja_Terminal, Tarjeta_Operacion_Id) Values (@p0, 2, 1, 3, 'T0', '0')", vEmpresa)
        Dim vCaja As New TAutorizadorXCaja(Conexion())
        For Each vCaso In {New Object() {1, "T2"}, New Object() {2, "T0"}}
            ' The arguments are company, branch 1, register 3, the authorizer, card 5 and 2, the
            ' value matching the operation 2 row. Authorizer 1 must give only T2, and authorizer 2
            ' only T0 even though operation 2 was asked for.
            Assert.True(vCaja.Datos_Terminal(vEmpresa, 1, 3, vCaso(0), 5, 2), vCaja.MSG_Error)
            ' Comparing against a one-element array checks both the terminal and that exactly one
            ' row came back.
            Assert.Equal({CStr(vCaso(1))}, (From vFila As DataRow In vCaja.Data.Tables(0).Rows Select CStr(vFila("Caja_Terminal"))).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Restoring a price log puts back the logged previous prices only in the log's own company.
    ''' </summary>
    <Fact>
    Public Sub BitacoraDePrecios_RestauraSoloLaDeSuEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        Dim vOtra = Empresa_Nueva()
        ' Each company has CAFE at branch 1 and log 1 for it. The current and previous prices are
        ' 150 and 100 for this company, and 250 and 200 for the other. Only the company keeps the
        ' two logs apart.
        For Each vFila In {New Object() {vEmpresa, 150.0, 100.0}, New Object() {vOtra, 250.0, 200.0}}
            Escalar("Delete From Articulo_x_Sucursal Where Emp_Id = @p0", vFila(0))
            Escalar("Delete From AXS_Bitacora_Precio_Detalle Where Emp_Id = @p0", vFila(0))
            Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1) Values (@p0, 1, 'CAFE', @p1)", vFila(0), vFila(1))
            Escalar("Insert Into AXS_Bitacora_Precio_Detalle (Emp_Id, Bitacora_Id, Suc_Id, Articulo_Id, Articulo_Precio1_Ant) Values (@p0, 1, 1, 'CAFE', @p1)", vFila(0), vFila(2))
        Next
        Dim vBitacora As New TBitacoraPrecios(Conexion())
        vBitacora.Col.Emp_Id = vEmpresa
        vBitacora.Col.Bitacora_Id = 1
        Assert.True(vBitacora.Restaurar_Bitacora(), vBitacora.MSG_Error)
        ' This company goes back to 100. The other keeps 250; had it been restored it would show
        ' 200.
        Assert.Equal(100.0, CDbl(Escalar("Select AxS_Precio1 From Articulo_x_Sucursal Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal(250.0, CDbl(Escalar("Select AxS_Precio1 From Articulo_x_Sucursal Where Emp_Id = @p0", vOtra)))
    End Sub
End Class

''' <summary>
''' TBitacoraSQL writes through the synchronizer's connection (HKLM\Software\CyvoDor\Sincronizador):
''' the fixture writes that key in a Mono registry folder of its own, pointing at the stand-in.
''' </summary>
Public Class RegistroSincronizador
    ''' <summary>
    ''' xUnit builds this once before BitacoraSQLTests runs. It writes a registry key for the
    ''' synchronizer under a temp folder named after the process id, so concurrent processes don't
    ''' overwrite each other's key.
    ''' </summary>
    Public Sub New()
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "catalogos-tests-" & Process.GetCurrentProcess().Id)
        ' The folder layout and lower-case key names are those Mono's file-backed registry uses
        ' for LocalMachine\Software under that key.
        Dim vLlave = Path.Combine(vCarpeta, "LocalMachine", "software", "cyvodor", "sincronizador")
        Directory.CreateDirectory(vLlave)
        ' Conexion holds this suite's connection string, XML-escaped so characters such as & or <
        ' stay valid in values.xml. Tipo is set to MSSQL.
        File.WriteAllText(Path.Combine(vLlave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        ' Setting MONO_REGISTRY_PATH redirects Mono's registry to this folder. It must be set
        ' before the key is read.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", vCarpeta)
    End Sub
End Class

''' <summary>
''' The fixture interface makes xUnit build RegistroSincronizador, and so set up the registry,
''' before any test here runs.
''' </summary>
Public Class BitacoraSQLTests
    Implements IClassFixture(Of RegistroSincronizador)

    <Fact>
    Public Sub Guardar_EscribeCadaSentencia_YLuegoLasOlvida()
        ' A unique reference marks this run's log rows, since the company here is fixed at 11000.
        Dim vReferencia = "R" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim vBitacora As New TBitacoraSQL()
        vBitacora.Concepto = "TArticulo"
        ' The last five arguments are company 11000, branch 1, register 2, warehouse 3 and the
        ' reference. The final query checks all of them.
        vBitacora.Add("Articulo_Equivalente", "Delete From Articulo_Equivalente Where Emp_Id = 11000", 11000, 1, 2, 3, vReferencia)
        vBitacora.Add("Articulo_Atributo", "Delete From Articulo_Atributo Where Emp_Id = 11000", 11000, 1, 2, 3, vReferencia)
        ' Two added statements give two log rows with the concept "TArticulo", and each
        ' statement's text is stored as given.
        Assert.True(vBitacora.Guardar(), vBitacora.MSG_Error)
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Bitacora_SQL Where Bitacora_Referencia = @p0 And Bitacora_Concepto = 'TArticulo' And Emp_Id = 11000 And Suc_Id = 1 And Caja_Id = 2 And Bodega_Id = 3", vReferencia)))
        Assert.Equal("Delete From Articulo_Equivalente Where Emp_Id = 11000", Escalar("Select Bitacora_Sentencia From Bitacora_SQL Where Bitacora_Referencia = @p0 And Tabla_Nombre = 'Articulo_Equivalente'", vReferencia))
        ' A second Guardar still succeeds but writes nothing: the count stays 2, so statements
        ' already saved are not saved again.
        Assert.True(vBitacora.Guardar())
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Bitacora_SQL Where Bitacora_Referencia = @p0", vReferencia)))
    End Sub
End Class

''' <summary>
''' Tests for article-per-branch queries: branch location and price detail.
''' </summary>
Public Class ArticuloXSucursalTests

    <Fact>
    Public Sub Localizacion_PoneCadaSucursalEnSuNivel3()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa')", vEmpresa)
        Escalar("Insert Into Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre) Values (@p0, 1, 'Pais')", vEmpresa)
        Escalar("Insert Into Nivel2 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel2_Nombre) Values (@p0, 1, 1, 'Region')", vEmpresa)
        ' Two third-level places, 1 Norte and 2 Sur, share one country and one region. Branch 1 is
        ' linked to place 1 and branch 2 to place 2.
        Escalar("Insert Into Nivel3 (Emp_Id, Nivel1_Id, Nivel2_Id, Nivel3_Id, Nivel3_Nombre) Values (@p0, 1, 1, 1, 'Norte'), (@p0, 1, 1, 2, 'Sur')", vEmpresa)
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Suc_CEDI, Nivel1_Id, Nivel2_Id, Nivel3_Id) Values (@p0, 1, 'Norte', 0, 1, 1, 1), (@p0, 2, 'Sur', 0, 1, 1, 2)", vEmpresa)

        Dim vAxS As New TArticuloXSucursal(Conexion())
        ' The filter has the company, EsCedi True and article "X", which has no rows of its own.
        Assert.True(vAxS.ObtenerLocalizacion(New ParamFilter With {.Empresa = vEmpresa, .EsCedi = True, .Articulo = "X"}), vAxS.MSG_Error)
        Assert.Equal(2, vAxS.Data.Tables(0).Rows.Count)
        For Each vFila As DataRow In vAxS.Data.Tables(0).Rows
            ' The branches and places were numbered alike on purpose, so each row's Nivel3_Id must
            ' equal its Suc_Id.
            Assert.Equal(CInt(vFila("Nivel3_Id")), CInt(vFila("Suc_Id")))
        Next
    End Sub

    <Fact>
    Public Sub PreciosPorSucursal_ArticuloSinImpuesto_TieneDetalleDeNiveles()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = "X" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Parametro_Generales has no company column, so the row is added only when no
        ' 'Precio1_name' exists yet. Runs after the first reuse that row.
        Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Select 'Precio1_name', 'Detalle' Where Not Exists (Select 1 From Parametro_Generales Where Parametro_Nombre = 'Precio1_name')")
        Escalar("Insert Into Parametro (Emp_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 'Forma_Precio_Ult_Costo', 'NO')", vEmpresa)
        ' Branch 7 has price 100, margin 25% and current cost 80, and the figures agree: 80 plus
        ' 25% is 100. No price is fixed.
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Margen1, AxS_Costo_Actual, AxS_Precio_Fijo) Values (@p0, 7, @p1, 100, 25, 80, 0)", vEmpresa, vCodigo)
        Dim vPrecios As New TArticuloXSucursal(Conexion())
        vPrecios.Col.Emp_Id = vEmpresa
        vPrecios.Col.Articulo_Id = vCodigo
        Assert.True(vPrecios.Lista_Precios_Costo_x_Sucursal(), vPrecios.MSG_Error)
        ' The result comes back as a table named AXS_PRECIOS_DETALLE inside Data, with one row
        ' whose total is 100, since no tax is added.
        Dim vDetalle = vPrecios.Data.Tables("AXS_PRECIOS_DETALLE")
        Assert.Equal(1, vDetalle.Rows.Count)
        Assert.Equal(100.0, CDbl(vDetalle.Rows(0)("Precio_Total")))
    End Sub
End Class

''' <summary>
''' Insurer and agreement link tables: values changed after an insert are saved by Modify.
''' </summary>
Public Class AseguradoraTests

    <Fact>
    Public Sub ArticuloDeAseguradora_GuardaElDescuentoCambiado()
        Dim vEnlace As New TAseguradoraArticulo(Conexion())
        ' A new company number is used as the insurer id, so each run links a fresh insurer.
        vEnlace.Col.Aseguradora_Id = Empresa_Nueva()
        vEnlace.Col.Articulo_Id = "A1"
        vEnlace.Col.Articulo_Descuento = 5
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        vEnlace.Col.Articulo_Descuento = 12
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        ' Insert fills Col.Id, and the stored discount is looked up by that id to confirm the
        ' change from 5 to 12.
        Assert.Equal(12.0, CDbl(Escalar("Select Aseguradora_Articulo_Descuento From Aseguradora_Articulo Where Aseguradora_Articulo_Id = @p0", vEnlace.Col.Id)))
    End Sub

    <Fact>
    Public Sub ConvenioXArticulo_Modify_CambiaElArticulo()
        Dim vEnlace As New TConvenioXArticulo(Conexion())
        ' As above, a fresh number is used as the agreement id. Modify switches the article from
        ' A1 to A2 on the row Insert created.
        vEnlace.Col.Convenio_Id = Empresa_Nueva()
        vEnlace.Col.Articulo_Id = "A1"
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        vEnlace.Col.Articulo_Id = "A2"
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        Assert.Equal("A2", Escalar("Select Articulo_Id From Convenio_x_Articulo Where Convenio_x_Articulo_Id = @p0", vEnlace.Col.Id))
    End Sub

    <Fact>
    Public Sub ConvenioXCadena_Modify_CambiaElCliente()
        Dim vEnlace As New TConvenioXCadena(Conexion())
        ' The customer goes from 10 to 20 while the chain stays 1. The row is found again through
        ' the id Insert filled in.
        vEnlace.Col.Convenio_Id = Empresa_Nueva()
        vEnlace.Col.Cadena_Id = 1
        vEnlace.Col.Cliente_Id = 10
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        vEnlace.Col.Cliente_Id = 20
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        Assert.Equal(20, CInt(Escalar("Select Cliente_Id From Convenio_x_Cadena Where Convenio_x_Cadena_Id = @p0", vEnlace.Col.Id)))
    End Sub
End Class
