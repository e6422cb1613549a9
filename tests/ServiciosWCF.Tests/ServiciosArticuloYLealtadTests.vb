' Tests four services in turn: e-commerce articles by branch, loyalty filters, replication of
' dashboard levels, and article images. Each test seeds or clears its own company's rows through
' Leer and then calls the service. Each service call gets a key from Token, and each test also
' checks how a bad key is answered. Only the dashboard test touches rows beyond its own company:
' it snapshots the whole Nivel1 table and puts it back in Finally.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The jobs of Ecommerce, PlanLealtad, Dashboard and ConsultaArticulo no other file reaches, through
''' the service classes as the site creates them, with a token from the seeded login, over the
''' stand-in (every system's registry key points at it). Companies 25500-25599 are these tests' own.
''' </summary>
Public Class ServiciosArticuloYLealtadTests
    Implements IClassFixture(Of RegistroSistemas)

    ''' <summary>
    ''' Logs in anew on every call, so each service call in a test gets its own freshly issued key.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Leer(pSql As String, ParamArray pValores() As Object) As DataTable
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Dim vTabla As New DataTable
            ' Load drains the reader into the table before the connection closes at End Using, so
            ' the returned table stays readable.
            vTabla.Load(vComando.ExecuteReader())
            Return vTabla
        End Using
    End Function

    ' Ecommerce app lookups: the app lists the e-commerce articles a branch carries.
    <Fact>
    Public Sub Ecommerce_ListaArticuloxSucursal_DaLosArticulosDeLaSucursal()
        ' The branch links are cleared before the articles, and both before the inserts, so a
        ' re-run starts from neither.
        Leer("Delete From Eco_Articulo_x_Sucursal Where Emp_Id = 25501")
        Leer("Delete From Eco_Articulo Where Emp_Id = 25501")
        For Each vArticulo In {"A25501", "B25501"}
            Leer("Insert Into Eco_Articulo (Emp_Id, Articulo_Id) Values (25501, @p0)", vArticulo)
        Next
        Dim s = New WCFEcommerce()
        Assert.Equal("", s.ArticuloXSucursal_InsertaLDCOM(25501, New List(Of TRegArticuloXSucursal) From {
            New TRegArticuloXSucursal With {.Suc_Id = 1, .Articulo_Id = "A25501", .Precio1 = 100},
            New TRegArticuloXSucursal With {.Suc_Id = 2, .Articulo_Id = "B25501", .Precio1 = 200}}))

        ' Branch 1 was given only A25501 and branch 2 only B25501, so branch 1 lists exactly one
        ' article.
        Assert.Equal("A25501", s.ListaArticuloxSucursal(Token(), 25501, 1).Single().Articulo_Id)
        ' A branch with no articles answers Nothing rather than an empty list.
        Assert.Null(s.ListaArticuloxSucursal(Token(), 25501, 3))
        Assert.Null(s.ListaArticuloxSucursal("no-es-una-llave", 25501, 1))
    End Sub

    ' PlanLealtad member filters: a filter value recorded is in the filter lists, and removed leaves them.
    <Fact>
    Public Sub PlanLealtad_ElFiltroGrabadoSaleEnLaListaDeFiltros()
        Dim s = New WCFPlanLealtad()
        Dim vAlta = s.Filtro1_Insert(Token(), New TRegFiltro With {.Nombre = "Filtro 25502"})
        Assert.StartsWith("ID:", vAlta)
        ' The insert answers "ID:" and the new id, so Substring(3) drops the three-character
        ' prefix: "ID:42" gives 42.
        Dim vId = CInt(vAlta.Substring(3))
        Assert.Equal("Filtro 25502", s.Filtro_Lista(Token()).Filtro1.Single(Function(f) f.Id = vId).Nombre)

        Assert.Equal("", s.Filtro1_Delete(Token(), vId))
        Assert.DoesNotContain(s.Filtro_Lista(Token()).Filtro1, Function(f) f.Id = vId)
        ' This service spells its bad-key answer without accents, unlike the sync services.
        Assert.Equal("Conexion invalid!", s.Filtro1_Insert("no-es-una-llave", New TRegFiltro With {.Nombre = "Filtro 25502"}))
    End Sub

    ' Dashboard replication: the levels in use are read from the back office and replace the dashboard's table.
    <Fact>
    Public Sub Dashboard_Nivel1_SeReplicaConLasSucursalesQueLoUsan()
        ' Nivel1_Insert replaces the whole table (see the count check below), so every company's
        ' rows are saved here and restored in Finally.
        Dim vAntes = Leer("Select Emp_Id, Nivel1_Id, Nivel1_Nombre, Nivel1_Fec_Actualizacion From Nivel1")
        Try
            Leer("Delete From Sucursal Where Emp_Id = 25503")
            Leer("Delete From Nivel1 Where Emp_Id = 25503")
            Leer("Insert Into Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre) Values (25503, 1, 'Nivel 25503')")
            ' Level 2 has no branch using it, so the replicated list should leave it out.
            Leer("Insert Into Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre) Values (25503, 2, 'Sin sucursal 25503')")
            Leer("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Nivel1_Id) Values (25503, 1, 'Sucursal 25503', 1)")
            Dim s = New WCFDashboard()
            Dim vLista = s.Nivel1_ListaDashboard()
            Assert.Equal("Nivel 25503", vLista.Single(Function(n) n.Emp_id = 25503).Nombre)

            ' A wrong key replaces nothing.
            Assert.Equal("Conexion invalid!", s.Nivel1_Insert("no-es-una-llave", New List(Of TRegNivel1Dash)))
            ' The rejected call left both seeded levels in place.
            Assert.Equal(2, Leer("Select Nivel1_Id From Nivel1 Where Emp_Id = 25503").Rows.Count)

            ' Replacing with the list read above drops level 2; Single on the next line fails if
            ' it survived.
            Assert.Equal("", s.Nivel1_Insert(Token(), vLista))
            Dim vReplicado = Leer("Select Nivel1_Nombre, Nivel1_Fec_Actualizacion From Nivel1 Where Emp_Id = 25503").Rows.Cast(Of DataRow).Single()
            Assert.Equal("Nivel 25503", vReplicado("Nivel1_Nombre"))
            Assert.False(IsDBNull(vReplicado("Nivel1_Fec_Actualizacion")))
            ' The table now holds exactly the replicated list and nothing else.
            Assert.Equal(vLista.Count, Leer("Select Nivel1_Id From Nivel1").Rows.Count)
        Finally
            Leer("Delete From Sucursal Where Emp_Id = 25503")
            ' Clears all companies' rows, not just 25503's, because the snapshot brings every
            ' earlier row back, null dates included.
            Leer("Delete From Nivel1")
            For Each vFila As DataRow In vAntes.Rows
                Leer("Insert Into Nivel1 (Emp_Id, Nivel1_Id, Nivel1_Nombre, Nivel1_Fec_Actualizacion) Values (@p0, @p1, @p2, @p3)",
                     vFila("Emp_Id"), vFila("Nivel1_Id"), vFila("Nivel1_Nombre"), vFila("Nivel1_Fec_Actualizacion"))
            Next
        End Try
    End Sub

    ' ConsultaArticulo images: an image added gets its id in its name and one image is the main one.
    <Fact>
    Public Sub ConsultaArticulo_LaImagenAgregadaSeLista_YSoloUnaEsPrincipal()
        Leer("Delete From Articulo_Imagenes Where Emp_Id = 25504")
        Dim s = New WCFConsultaArticulo()
        Dim vPrimera = s.Articulo_Imagen_Insert(Token(), New TRegArticuloImagen With {.Emp_Id = 25504, .Articulo_Id = "A25504", .Path = "frente.jpg", .Principal = True})
        ' The stored name is the given one with "--" and digits put before the extension.
        Assert.Matches("^Path:frente--\d+\.jpg$", vPrimera)
        Dim vSegunda = s.Articulo_Imagen_Insert(Token(), New TRegArticuloImagen With {.Emp_Id = 25504, .Articulo_Id = "A25504", .Path = "lado.jpg", .Principal = False})
        ' Substring(5) strips "Path:" to get the stored name, which then marks the second image as
        ' the main one.
        Assert.Equal("", s.Articulo_Imagen_Actualizar_Principal(Token(), 25504, "A25504", vSegunda.Substring(5)))

        Dim vImagenes = s.Articulo_Imagen_List(Token(), New ParamFilter With {.Empresa = 25504, .Articulo = "A25504"}).Tables(0)
        Assert.Equal(2, vImagenes.Rows.Count)
        ' Making the second image main cleared the first one's flag: exactly one row is main, and
        ' it is the second.
        Assert.Equal(vSegunda.Substring(5), vImagenes.Select("Principal = True").Single()("Path"))
        Assert.Equal("Conexion invalid!", s.Articulo_Imagen_Insert("no-es-una-llave", New TRegArticuloImagen With {.Emp_Id = 25504, .Articulo_Id = "A25504", .Path = "x.jpg"}))
    End Sub
End Class
