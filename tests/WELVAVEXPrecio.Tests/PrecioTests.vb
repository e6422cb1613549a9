' Runs xUnit tests against a SQL Server database for branch prices, pricing policies, rounding and
' cost import, each test working in a company number of its own. Conexion wraps a newly built SQL
' Server access object in a TTransaction, and Precio and Politica fill a price or policy row with
' fixed values before a test changes it or calls it. Escalar runs parameterized SQL on a separate
' connection. It seeds rows the tested classes are not asked to insert, and it reads columns back
' to check what they wrote. Tests share state only through the counter that hands out company
' numbers.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports Xunit

''' <summary>Prices per branch and pricing policies, in companies 28000-28999 of the SQL Server stand-in.</summary>
Public Class PrecioTests
    ''' <summary>
    ''' The SQLSTANDIN_CONNECTION environment variable overrides the built-in local connection
    ''' string, so the tests can point at another server without a rebuild.
    ''' </summary>
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private Shared _Ultima As Integer = New Random().Next(0, 900)

    ''' <summary>
    ''' Each call builds a new access object and transaction and returns its Conexion, so every
    ''' price or policy object in a test is created on a connection object of its own.
    ''' </summary>
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Empresa_Nueva() As Integer
        ' Interlocked.Increment reads and raises the counter in one atomic step, so tests running
        ' on parallel threads never get the same number. With _Ultima at 41 the call returns
        ' 28042.
        Return 28000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                ' AddWithValue infers the SQL type from each .NET value, so callers pass an
                ' Integer, Decimal or String to match the column.
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Builds a branch price keyed by company, branch and article, in state P, with a price in
    ''' force of 900. Only Precio1 varies by caller, and tests pass 0 when they only need the key,
    ''' since ListKey then overwrites it with the stored value.
    ''' </summary>
    Private Shared Function Precio(pEmpresa As Integer, pSucursal As Integer, pArticulo As String, pPrecio1 As Decimal) As TPrecioArticuloXSucursal
        Dim vPrecio As New TPrecioArticuloXSucursal(Conexion())
        vPrecio.Col.Initialize()
        With vPrecio.Col
            .Emp_Id = pEmpresa
            .Suc_Id = pSucursal
            .Articulo_Id = pArticulo
            .PAxS_Precio1 = pPrecio1
            ' This 900 comes back later as Precio_Actual in the calculated listing and as
            ' Precio1_Anterior after authorizing. The policy test also raises it to 1015.
            .PAxS_Precio1_Actual = 900
            ' P is the state that the branch list filter asks for, and it is also the state that
            ' authorizing turns into A.
            .PAxS_Estado = "P"
            .PAxS_Fecha_Calculo = #1/15/2026#
        End With
        Return vPrecio
    End Function

    ''' <summary>
    ''' The same article gets 1000 in branch 1 and 1100 in branch 2. The test changes and then
    ''' removes the branch 1 row, and after each step it checks that branch 2 still holds 1100 and
    ''' still exists.
    ''' </summary>
    <Fact>
    Public Sub PrecioPorSucursal_SeCambiaYSeBorraSoloEnSuSucursal()
        Dim vEmpresa = Empresa_Nueva()
        ' A random 12-character article id keeps reruns apart, since these tests delete nothing
        ' before they start.
        Dim vArticulo = "P" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, @p1, 'Azucar 2kg')", vEmpresa, vArticulo)
        Assert.True(Precio(vEmpresa, 1, vArticulo, 1000).Insert())
        Assert.True(Precio(vEmpresa, 2, vArticulo, 1100).Insert())

        Dim vSucursal1 = Precio(vEmpresa, 1, vArticulo, 0)
        ' ListKey finds the row by the key fields that Precio set and replaces the 0 passed for
        ' Precio1 with the stored 1000.
        Assert.True(vSucursal1.ListKey(), vSucursal1.MSG_Error)
        Assert.Equal(1000D, vSucursal1.Col.PAxS_Precio1)
        vSucursal1.Col.PAxS_Precio1 = 1250
        Assert.True(vSucursal1.Modify(), vSucursal1.MSG_Error)

        ' A fresh object reads the row again, so the check sees what Modify stored and not the
        ' value left in vSucursal1's columns.
        Dim vConsulta = Precio(vEmpresa, 1, vArticulo, 0)
        Assert.True(vConsulta.ListKey())
        Assert.Equal(1250D, vConsulta.Col.PAxS_Precio1)
        vConsulta = Precio(vEmpresa, 2, vArticulo, 0)
        Assert.True(vConsulta.ListKey())
        Assert.Equal(1100D, vConsulta.Col.PAxS_Precio1)

        ' The branch list holds the branch's prices in the asked state only.
        Dim vLista = Precio(vEmpresa, 1, vArticulo, 0)
        Assert.True(vLista.List(New ParamFilter With {.Empresa = vEmpresa, .Sucursal = 1, .Estado = "P"}))
        Assert.Equal(1, vLista.Data.Tables(0).Rows.Count)
        ' The list gives the price under the column name Precio1, not PAxS_Precio1.
        Assert.Equal(1250D, CDec(vLista.Data.Tables(0).Rows(0)("Precio1")))
        Assert.True(vLista.List(New ParamFilter With {.Empresa = vEmpresa, .Sucursal = 1, .Estado = "A"}))
        Assert.Equal(0, vLista.Data.Tables(0).Rows.Count)

        Assert.True(Precio(vEmpresa, 1, vArticulo, 0).Remove())
        vConsulta = Precio(vEmpresa, 1, vArticulo, 0)
        ' A missing key makes ListKey return False with the message No hay datos rather than
        ' throw.
        Assert.False(vConsulta.ListKey())
        Assert.Equal("No hay datos", vConsulta.MSG_Error)
        Assert.True(Precio(vEmpresa, 2, vArticulo, 0).ListKey())
    End Sub

    ''' <summary>
    ''' A second insert with the same company, branch and article must fail even though its price
    ''' differs, and it must report the failure through a non-empty MSG_Error.
    ''' </summary>
    <Fact>
    Public Sub PrecioRepetido_VuelveFalse_ConElMensaje()
        Dim vEmpresa = Empresa_Nueva()
        Dim vArticulo = "R" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.True(Precio(vEmpresa, 1, vArticulo, 10).Insert())
        Dim vRepetido = Precio(vEmpresa, 1, vArticulo, 20)
        Assert.False(vRepetido.Insert())
        Assert.False(String.IsNullOrEmpty(vRepetido.MSG_Error))
    End Sub

    ''' <summary>
    ''' Builds a policy valid for one calendar year that raises price level 1 into level 2 by 12.5
    ''' percent. Insert fills Politica_Id and Politica_Orden, as the next test reads them back after
    ''' inserting.
    ''' </summary>
    Private Shared Function Politica(pEmpresa As Integer, pNombre As String) As TPrecioPolitica
        Dim vPolitica As New TPrecioPolitica(Conexion())
        vPolitica.Col.Initialize()
        With vPolitica.Col
            .Emp_Id = pEmpresa
            .Politica_Nombre = pNombre
            .Politica_Fecha_Inicio = #1/1/2026#
            .Politica_Fecha_Final = #12/31/2026#
            .Politica_Porcentaje_Monto_Aplicar = 12.5D
            .Politica_Precio_Origen = "1"
            .Politica_Precio_Destino = "2"
            ' Tests that filter policies by branch add their own Precio_Politica_X_Sucursal rows
            ' with raw SQL instead of relying on this list.
            .sucursales = "1,2"
        End With
        Return vPolitica
    End Function

    ''' <summary>
    ''' Ids and order numbers count up within the company, so the second insert gets the first one's
    ''' values plus 1. Removing the first policy must also delete its branch links, while the second
    ''' policy keeps its own link.
    ''' </summary>
    <Fact>
    Public Sub Politica_NumeraYOrdenaEnSuEmpresa_YAlBorrarseLlevaSusSucursales()
        Dim vEmpresa = Empresa_Nueva()
        Dim vPrimera = Politica(vEmpresa, "Margen 12.5")
        Assert.True(vPrimera.Insert(), vPrimera.MSG_Error)
        Dim vSegunda = Politica(vEmpresa, "Redondeo")
        Assert.True(vSegunda.Insert(), vSegunda.MSG_Error)
        Assert.Equal(vPrimera.Col.Politica_Id + 1, vSegunda.Col.Politica_Id)
        Assert.Equal(vPrimera.Col.Politica_Orden + 1, vSegunda.Col.Politica_Orden)

        ' The empty name shows that ListKey fills Politica_Nombre from the row found by company
        ' and Politica_Id alone.
        Dim vConsulta = Politica(vEmpresa, "")
        vConsulta.Col.Politica_Id = vPrimera.Col.Politica_Id
        Assert.True(vConsulta.ListKey(), vConsulta.MSG_Error)
        Assert.Equal("Margen 12.5", vConsulta.Col.Politica_Nombre)
        Assert.Equal(12.5D, vConsulta.Col.Politica_Porcentaje_Monto_Aplicar)

        ' Each policy gets one link to branch 1, so the removal check can tell the removed
        ' policy's links from the other policy's link.
        Escalar("Insert Into Precio_Politica_X_Sucursal (Emp_Id, Politica_Id, Suc_Id) Values (@p0, @p1, 1)", vEmpresa, vPrimera.Col.Politica_Id)
        Escalar("Insert Into Precio_Politica_X_Sucursal (Emp_Id, Politica_Id, Suc_Id) Values (@p0, @p1, 1)", vEmpresa, vSegunda.Col.Politica_Id)
        Assert.True(vConsulta.Remove(), vConsulta.MSG_Error)
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Precio_Politica_X_Sucursal Where Emp_Id = @p0 And Politica_Id = @p1", vEmpresa, vPrimera.Col.Politica_Id)))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Precio_Politica Where Emp_Id = @p0 And Politica_Id = @p1", vEmpresa, vPrimera.Col.Politica_Id)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Precio_Politica_X_Sucursal Where Emp_Id = @p0 And Politica_Id = @p1", vEmpresa, vSegunda.Col.Politica_Id)))
    End Sub

    ' The names of the company's policies as Listar gives them, in their order.
    Private Shared Function Nombres(pPolitica As TPrecioPolitica, pEmpresa As Integer, pSucursal As Integer) As String
        ' A branch of 0 lists every policy of the company. Branch 1 lists only those linked to it,
        ' which is why the next test expects A,B,C and then A,C.
        Dim vLista = pPolitica.Listar(pEmpresa, 0, pSucursal)
        Assert.True(vLista IsNot Nothing, pPolitica.MSG_Error)
        ' The rows come in the table Tabla. Joining the names with commas lets a whole order be
        ' compared as one string, such as A,B,C.
        Return String.Join(",", vLista.Tables("Tabla").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Politica_Nombre"))))
    End Function

    ''' <summary>
    ''' Policies A, B and C are created in that order and linked to branches 1, 2 and 1. Every move
    ''' method returns an empty string on success, and after each move the full listing is checked
    ''' for the new order.
    ''' </summary>
    <Fact>
    Public Sub Politica_SeListaYSeRecorreEnSuOrden()
        Dim vEmpresa = Empresa_Nueva()
        Dim vIds As New List(Of Integer)
        For Each vNombre In {"A", "B", "C"}
            Dim vNueva = Politica(vEmpresa, vNombre)
            Assert.True(vNueva.Insert(), vNueva.MSG_Error)
            vIds.Add(vNueva.Col.Politica_Id)
            Escalar("Insert Into Precio_Politica_X_Sucursal (Emp_Id, Politica_Id, Suc_Id) Values (@p0, @p1, @p2)", vEmpresa, vNueva.Col.Politica_Id, If(vNombre = "B", 2, 1))
        Next
        Dim vPolitica As New TPrecioPolitica(Conexion())
        Assert.Equal("A,B,C", Nombres(vPolitica, vEmpresa, 0))
        Assert.Equal("A,C", Nombres(vPolitica, vEmpresa, 1))

        ' Siguiente over all branches swaps A with the policy after it, so A,B,C becomes B,A,C.
        Assert.Equal("", vPolitica.Siguiente(vEmpresa, 0, 0, vIds(0)))
        Assert.Equal("B,A,C", Nombres(vPolitica, vEmpresa, 0))
        ' Within branch 1, C's previous policy is A.
        Assert.Equal("", vPolitica.Anterior(vEmpresa, 0, 1, vIds(2)))
        ' C and A trade places even though B lies between them in the full list, so B,A,C becomes
        ' B,C,A.
        Assert.Equal("B,C,A", Nombres(vPolitica, vEmpresa, 0))
        ' Ultimo sends B to the end, turning B,C,A into C,A,B, and Primero then brings it back to
        ' the front.
        Assert.Equal("", vPolitica.Ultimo(vEmpresa, vIds(1)))
        Assert.Equal("C,A,B", Nombres(vPolitica, vEmpresa, 0))
        Assert.Equal("", vPolitica.Primero(vEmpresa, vIds(1)))
        Assert.Equal("B,C,A", Nombres(vPolitica, vEmpresa, 0))
        ' Posicion puts A at position 2, so B,C,A becomes B,A,C and C moves down one place.
        Assert.Equal("", vPolitica.Posicion(vEmpresa, vIds(0), 2))
        Assert.Equal("B,A,C", Nombres(vPolitica, vEmpresa, 0))

        ' Multiplying every order by ten leaves gaps such as 10, 20, 30. Reordena_Politica must
        ' close them back to 1, 2, 3 without changing the sequence.
        Escalar("Update Precio_Politica Set Politica_Orden = Politica_Orden * 10 Where Emp_Id = @p0", vEmpresa)
        Assert.Equal("", vPolitica.Reordena_Politica(vEmpresa))
        Assert.Equal("1,2,3", String.Join(",", vPolitica.Listar(vEmpresa, 0, 0).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Politica_Orden")))))
    End Sub

    ''' <summary>
    ''' A pending price of 1000 over a price in force of 900 shows in the calculated listing.
    ''' Authorizing then makes 1000 the price in force, keeps 900 as the previous price and sets the
    ''' state to A.
    ''' </summary>
    <Fact>
    Public Sub PrecioCalculado_SeListaYAlAutorizarseQuedaVigente()
        Dim vEmpresa = Empresa_Nueva()
        Dim vArticulo = "C" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, @p1, 'Cafe 1kg')", vEmpresa, vArticulo)
        Assert.True(Precio(vEmpresa, 1, vArticulo, 1000).Insert())

        Dim vPrecio As New TPrecioArticuloXSucursal(Conexion())
        ' Single fails the test unless the listing holds exactly one row.
        Dim vFila = vPrecio.Listar(vEmpresa, 1, 0, 0, "P", 1).Tables("Tabla").Rows.Cast(Of DataRow)().Single()
        Assert.Equal(1000D, CDec(vFila("Precio_Calculado")))
        Assert.Equal(900D, CDec(vFila("Precio_Actual")))
        ' The V set here is the value that PAxS_Precio1_Estado holds once Autorizar has run.
        Assert.Equal("", New TPrecioArticuloXSucursal(Conexion()).Estado(vEmpresa, 1, vArticulo, 1, "V"))

        Assert.True(New TPrecioArticuloXSucursal(Conexion()).Autorizar(vEmpresa, 1, vArticulo))
        Dim vVigente = Precio(vEmpresa, 1, vArticulo, 0)
        Assert.True(vVigente.ListKey(), vVigente.MSG_Error)
        Assert.Equal(1000D, vVigente.Col.PAxS_Precio1_Actual)
        Assert.Equal("A", vVigente.Col.PAxS_Estado)
        ' Filtering by company and article alone matches one row, because only branch 1 was
        ' inserted for this article.
        Assert.Equal(900D, CDec(Escalar("Select PAxS_Precio1_Anterior From Precio_Articulo_x_Sucursal Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vArticulo)))
        Assert.Equal("V", CStr(Escalar("Select PAxS_Precio1_Estado From Precio_Articulo_x_Sucursal Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vArticulo)))
    End Sub

    ' The policy raises the origin price in force by its percentage (12.5) into the destination level and rounds it
    ' up to a multiple of 5: 900 gives 1012.5, then 1015.
    <Fact>
    Public Sub PoliticaCalculo_PoneElPrecioDestinoRedondeado()
        Dim vEmpresa = Empresa_Nueva()
        Dim vArticulo = "K" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, @p1, 'Arroz 1kg')", vEmpresa, vArticulo)
        ' The test seeds rounding type 1 directly and confirms through Comprobar that it turns
        ' 1012.5 into 1015 before the policy uses it.
        Escalar("Insert Into Tipo_Redondeo (Emp_Id, Tipo_Redondeo_id, Tipo_Redondeo_Nombre, Tipo_Redondeo_Escala_Inicial, Tipo_Redondeo_Escala_Final, Tipo_Redondeo_Tipo) Values (@p0, 1, 'A 5', 0, 5, 'A')", vEmpresa)
        Assert.Equal(1015D, New TTipoRedondeo(Conexion()).Comprobar(vEmpresa, 1, 1012.5D))
        Dim vPolitica = Politica(vEmpresa, "Margen")
        ' Because the policy carries rounding type 1, its result is expected to be rounded
        ' already.
        vPolitica.Col.Tipo_Redondeo_Id = 1
        Assert.True(vPolitica.Insert(), vPolitica.MSG_Error)
        ' Only branch 1 is linked, so the branch 2 row is the control whose Precio2 must stay at
        ' 0.
        Escalar("Insert Into Precio_Politica_X_Sucursal (Emp_Id, Politica_Id, Suc_Id) Values (@p0, @p1, 1)", vEmpresa, vPolitica.Col.Politica_Id)
        Assert.True(Precio(vEmpresa, 1, vArticulo, 0).Insert())
        Assert.True(Precio(vEmpresa, 2, vArticulo, 0).Insert())

        Assert.Equal("", New TPrecioPolitica(Conexion()).Calculo(vEmpresa, 0, vPolitica.Col.Politica_Id))
        Dim vCalculado = Precio(vEmpresa, 1, vArticulo, 0)
        Assert.True(vCalculado.ListKey(), vCalculado.MSG_Error)
        Assert.Equal(1015D, vCalculado.Col.PAxS_Precio2)
        ' The result goes to level 2 while the state stays P, so the calculated price still waits
        ' for authorization.
        Assert.Equal("P", vCalculado.Col.PAxS_Estado)
        Assert.Equal(0D, CDec(Escalar("Select PAxS_Precio2 From Precio_Articulo_x_Sucursal Where Emp_Id = @p0 And Suc_Id = 2", vEmpresa)))
    End Sub

    ' A supplier cost above the net cost in force enters the cost import, and authorizing it makes it the calculated cost.
    <Fact>
    Public Sub ImportacionCosto_ListaElCostoMayorYAlAutorizarloLoCalcula()
        Dim vEmpresa = Empresa_Nueva()
        Dim vArticulo = "I" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, @p1, 'Leche 1l')", vEmpresa, vArticulo)
        Assert.True(Precio(vEmpresa, 1, vArticulo, 0).Insert())
        ' Supplier 7 is linked to the article first in order, with a cost of 500 at agency 1.
        Escalar("Insert Into Precio_Articulo_X_Proveedor (Emp_Id, Articulo_Id, Prov_Id, PAxP_Orden) Values (@p0, @p1, 7, 1)", vEmpresa, vArticulo)
        Escalar("Insert Into Articulo_x_Proveedor_Agencia (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id, AxPA_Costo) Values (@p0, @p1, 7, 1, 500)", vEmpresa, vArticulo)

        Dim vImportacion As New TPrecioArticuloImportacioncosto(Conexion())
        ' Generar returns an empty string on success. It leaves a table Encabezado whose first row
        ' counts the articles found and holds the import id that Autorizo needs.
        Assert.Equal("", vImportacion.Generar(vEmpresa, "admin"))
        Dim vEncabezado = vImportacion.Data.Tables("Encabezado").Rows(0)
        Assert.Equal(1, CInt(vEncabezado("Articulos")))
        Assert.Equal("", New TPrecioArticuloImportacioncosto(Conexion()).Autorizo(vEmpresa, CInt(vEncabezado("Articulo_Importacion_id")), vArticulo))
        Assert.Equal(500D, CDec(Escalar("Select PAxS_CostoNeto From Precio_Articulo_x_Sucursal Where Emp_Id = @p0 And Articulo_Id = @p1", vEmpresa, vArticulo)))
        ' The company's row in Precio_Articulo_Exceden_Costo is expected in state A once the cost
        ' is authorized.
        Assert.Equal("A", CStr(Escalar("Select Art_Exc_Estado From Precio_Articulo_Exceden_Costo Where Emp_Id = @p0", vEmpresa)))
    End Sub
End Class
