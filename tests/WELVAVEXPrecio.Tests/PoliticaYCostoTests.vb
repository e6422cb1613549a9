' Checks the price tables: a change or delete must touch only the row asked for, and one object
' must give the same result on repeated calls. Rows go into companies from 28400 upwards. Fixtures
' are written either through the table classes or with Escalar, which uses plain SqlClient. The
' manager objects are built on Conexion(), which opens a new connection chain for each object.
' Several cases read back with ListKey or List after each write, and those reads show which rows
' changed.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports Xunit

''' <summary>Price tables that change or delete only the row asked for, and calls repeated on one
''' object, in companies 28400-28499 of the SQL Server stand-in.</summary>
Public Class PoliticaYCostoTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private Shared _Ultima As Integer = New Random().Next(0, 85)

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Empresa_Nueva() As Integer
        ' Each call within a run returns a different company because Interlocked increments the
        ' shared start. A start of 40 gives 28441 and then 28442.
        Return 28400 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Every row gets supplier 7 and state P, so only the import, the article and the net cost vary
    ''' between calls.
    ''' </summary>
    Private Shared Function Exceso(pEmpresa As Integer, pImportacion As Long, pArticulo As String, pCosto As Decimal) As TPrecioArticuloExcedenCosto
        Dim vExceso As New TPrecioArticuloExcedenCosto(Conexion())
        With vExceso.Col
            .Emp_Id = pEmpresa
            .Articulo_Importacion_id = pImportacion
            .Articulo_id = pArticulo
            .Prov_id = 7
            .Art_Exc_Costo_Neto = pCosto
            .Art_Exc_Estado = "P"
        End With
        Return vExceso
    End Function

    <Fact>
    Public Sub ExcedenCosto_SeCambiaYSeBorraSoloSuArticulo()
        Dim vEmpresa = Empresa_Nueva()
        Assert.True(Exceso(vEmpresa, 1, "A1", 500).Insert())
        Assert.True(Exceso(vEmpresa, 2, "A1", 600).Insert())
        Dim vCambio = Exceso(vEmpresa, 1, "A1", 550)
        vCambio.Col.Art_Exc_Estado = "A"
        Assert.True(vCambio.Modify(), vCambio.MSG_Error)

        ' The lookups pass an empty article and are expected to find the row by company and import
        ' alone.
        Dim vConsulta = Exceso(vEmpresa, 1, "", 0)
        Assert.True(vConsulta.ListKey(), vConsulta.MSG_Error)
        Assert.Equal(550D, vConsulta.Col.Art_Exc_Costo_Neto)
        Assert.Equal("A", vConsulta.Col.Art_Exc_Estado)
        vConsulta = Exceso(vEmpresa, 2, "", 0)
        Assert.True(vConsulta.ListKey(), vConsulta.MSG_Error)
        Assert.Equal(600D, vConsulta.Col.Art_Exc_Costo_Neto)
        Assert.Equal("P", vConsulta.Col.Art_Exc_Estado)

        ' After import 1 is removed, its ListKey fails while import 2 still loads.
        Assert.True(Exceso(vEmpresa, 1, "A1", 0).Remove())
        Assert.False(Exceso(vEmpresa, 1, "", 0).ListKey())
        Assert.True(Exceso(vEmpresa, 2, "", 0).ListKey())
    End Sub

    ' The link tables of a policy, each with the key (company, policy, linked id) in Col.
    Private Shared ReadOnly _Enlaces As Func(Of Integer, Integer, Integer, TManagerTable)() = {
        Function(e, p, x) New TPrecioPoliticaZona(Conexion()) With {.Col = New TRegPrecioPoliticaZona With {.Emp_Id = e, .Politica_Id = p, .Zona_Id = x}},
        Function(e, p, x) New TPrecioPoliticaTipoArticulo(Conexion()) With {.Col = New TRegPrecioPoliticaTipoArticulo With {.Emp_Id = e, .Politica_Id = p, .Tipo_Articulo_Id = x}},
        Function(e, p, x) New TPrecioPoliticaSucursal(Conexion()) With {.Col = New TRegPrecioPoliticaSucursal With {.Emp_Id = e, .Politica_Id = p, .Suc_Id = x}},
        Function(e, p, x) New TPrecioPoliticaArticulo(Conexion()) With {.Col = New TRegPrecioPoliticaArticulo With {.Emp_Id = e, .Politica_Id = p, .Articulo_Id = CStr(x), .Politica_Articulo_Monto_Aplicar = 5}},
        Function(e, p, x) New TPrecioPoliticaArticuloExcepcion(Conexion()) With {.Col = New TRegPrecioPoliticaArticuloExcepcion With {.Emp_Id = e, .Politica_Id = p, .Articulo_Id = CStr(x)}},
        Function(e, p, x) New TPrecioPoliticaCasa(Conexion()) With {.Col = New TRegPrecioPoliticaCasa With {.Emp_Id = e, .Politica_Id = p, .Casa_Id = x}}}

    <Fact>
    Public Sub EnlaceDePolitica_ModifyNoTocaLosDeOtraPolitica()
        Dim vEmpresa = Empresa_Nueva()
        For Each vEnlace In _Enlaces
            ' Each link type gets links (1,1) and (2,2); the Modify of (1,1) must leave both
            ' findable. The type name appears in the assertion message.
            Assert.True(vEnlace(vEmpresa, 1, 1).Insert())
            Assert.True(vEnlace(vEmpresa, 2, 2).Insert())
            Dim vCambio = vEnlace(vEmpresa, 1, 1)
            Assert.True(vCambio.Modify(), vCambio.MSG_Error)
            Assert.True(vEnlace(vEmpresa, 1, 1).ListKey(), vCambio.GetType().Name)
            Assert.True(vEnlace(vEmpresa, 2, 2).ListKey(), vCambio.GetType().Name)
        Next

        ' A loaded house link takes the new house; the other policy keeps its own.
        Dim vCasas = _Enlaces(5)
        Dim vCasa = DirectCast(vCasas(vEmpresa, 1, 1), TPrecioPoliticaCasa)
        Assert.True(vCasa.ListKey(), vCasa.MSG_Error)
        vCasa.Col.Casa_Id = 3
        ' The house link is loaded first and then its house is changed to 3, so Modify must move
        ' the row from house 1 to house 3.
        Assert.True(vCasa.Modify(), vCasa.MSG_Error)
        Assert.True(vCasas(vEmpresa, 1, 3).ListKey())
        Assert.False(vCasas(vEmpresa, 1, 1).ListKey())
        Assert.True(vCasas(vEmpresa, 2, 2).ListKey())
    End Sub

    <Fact>
    Public Sub LlamadaRepetida_EnElMismoObjeto_DaSuResultado()
        Dim vEmpresa = Empresa_Nueva()
        Dim vRegla As New TTipoRedondeo(Conexion())
        With vRegla.Col
            .Emp_Id = vEmpresa
            .Nombre = "A 5"
            .TipoRedondeo_Escala_Final = 5
            .TipoRedondeo_Tipo = "A"
        End With
        Assert.True(vRegla.Insert(), vRegla.MSG_Error)
        Dim vRedondeo As New TTipoRedondeo(Conexion())
        ' Both expected results are the next multiple of 5 above the input: 1012.5 gives 1015 and
        ' 1017 gives 1020. Insert filled TipoRedondeo_Id on vRegla.Col, and the same vRedondeo
        ' object makes both calls.
        Assert.Equal(1015D, vRedondeo.Comprobar(vEmpresa, vRegla.Col.TipoRedondeo_Id, 1012.5D))
        Assert.Equal(1020D, vRedondeo.Comprobar(vEmpresa, vRegla.Col.TipoRedondeo_Id, 1017D))

        Dim vArticulo = "L" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, @p1, 'Frijol 1kg')", vEmpresa, vArticulo)
        Dim vNuevo As New TPrecioArticuloXSucursal(Conexion())
        vNuevo.Col.Initialize()
        With vNuevo.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Articulo_Id = vArticulo
            .PAxS_Precio1 = 1000
            .PAxS_Estado = "P"
            .PAxS_Fecha_Calculo = #1/15/2026#
        End With
        Assert.True(vNuevo.Insert(), vNuevo.MSG_Error)
        Dim vPrecio As New TPrecioArticuloXSucursal(Conexion())
        ' Two passes on one object: each Listar and Consultar must still find the single pending
        ' price row.
        For i = 1 To 2
            Assert.Equal(1, vPrecio.Listar(vEmpresa, 1, 0, 0, "P", 1).Tables("Tabla").Rows.Count)
            Assert.Equal(1, vPrecio.Consultar(vEmpresa, 1, 0, vArticulo).Tables("Tabla").Rows.Count)
        Next

        Dim vImportacion As New TPrecioArticuloImportacioncosto(Conexion())
        Assert.Equal("", vImportacion.Generar(vEmpresa, "admin"))
        Assert.Equal("", vImportacion.Generar(vEmpresa, "admin"))
        ' The company is new, so two calls to Generar number the import 1 and then 2, and the
        ' header left in Data is the second.
        Assert.Equal(2L, CLng(vImportacion.Data.Tables("Encabezado").Rows(0)("Articulo_Importacion_id")))
    End Sub

    Private Shared Function Importacion(pEmpresa As Integer, pId As Long) As TPrecioArticuloImportacioncosto
        Dim vImportacion As New TPrecioArticuloImportacioncosto(Conexion())
        vImportacion.Col.Emp_Id = pEmpresa
        vImportacion.Col.Articulo_Importacion_id = pId
        Return vImportacion
    End Function

    Private Shared Function Hay(pEmpresa As Integer, pId As Long) As Boolean
        Dim vLista = Importacion(pEmpresa, 0)
        Assert.True(vLista.List(New ParamFilter With {.Empresa = pEmpresa, .Id = pId}), vLista.MSG_Error)
        ' True only when the filter by company and id returns exactly one row.
        Return vLista.Data.Tables(0).Rows.Count = 1
    End Function

    <Fact>
    Public Sub ImportacionCosto_SeNumeraYSeCambiaOBorraSoloLaSuya()
        Dim vEmpresa = Empresa_Nueva()
        Dim vOtra = Empresa_Nueva()
        ' Imports are numbered per company: vEmpresa gets ids 1 and 2, and vOtra gets its own id
        ' 1.
        For Each vCompania In {vEmpresa, vEmpresa, vOtra}
            Dim vNueva = Importacion(vCompania, 0)
            Assert.True(vNueva.Insert(), vNueva.MSG_Error)
        Next
        Assert.True(Hay(vEmpresa, 2))
        Assert.True(Importacion(vEmpresa, 1).Modify())
        Assert.True(Importacion(vEmpresa, 1).Remove())
        ' Changing and removing import 1 of vEmpresa leaves its import 2 and vOtra's import 1 in
        ' place.
        Assert.False(Hay(vEmpresa, 1))
        Assert.True(Hay(vEmpresa, 2))
        Assert.True(Hay(vOtra, 1))

        ' The supplier of an article keeps the order it is given.
        Dim vProveedor As New TPrecioArticuloXProveedor(Conexion())
        vProveedor.Col = New TRegPrecioArticuloXProveedor With {.Emp_Id = vEmpresa, .Articulo_Id = "X1", .Prov_Id = 7, .PAxP_Orden = 1}
        Assert.True(vProveedor.Insert(), vProveedor.MSG_Error)
        vProveedor.Col.PAxP_Orden = 3
        Assert.True(vProveedor.Modify(), vProveedor.MSG_Error)
        Assert.Equal(3, CInt(Escalar("Select PAxP_Orden From Precio_Articulo_X_Proveedor Where Emp_Id = @p0 And Articulo_Id = 'X1'", vEmpresa)))
    End Sub

    <Fact>
    Public Sub RankingDeProveedores_ElPrimeroNoSubeNiElUltimoBaja()
        Dim vEmpresa = Empresa_Nueva()
        For Each vProv In {7, 8}
            Dim vNuevo As New TPrecioTipoArticuloXProveedorOrden(Conexion())
            vNuevo.Col = New TRegPrecioTipoArticuloXProveedorOrden With {.Emp_Id = vEmpresa, .Tipo_Articulo_Id = 3, .Prov_Id = vProv}
            ' Insert_unitario places supplier 7 at order 1 and supplier 8 at order 2, the orders
            ' set on Col below.
            Assert.True(vNuevo.Insert_unitario(), vNuevo.MSG_Error)
        Next
        Dim vRanking As New TPrecioTipoArticuloXProveedorOrden(Conexion())
        vRanking.Col = New TRegPrecioTipoArticuloXProveedorOrden With {.Emp_Id = vEmpresa, .Tipo_Articulo_Id = 3, .Prov_Id = 7, .Articulo_Proveedor_Orden = 1}
        ' The first-ranked supplier cannot move up; the call returns False and Col still names
        ' supplier 7.
        Assert.False(vRanking.Subir_Nivel())
        Assert.Equal(7, vRanking.Col.Prov_Id)
        vRanking.Col.Prov_Id = 8
        vRanking.Col.Articulo_Proveedor_Orden = 2
        ' The last-ranked supplier cannot move down, but moving it up swaps it with supplier 7, so
        ' order 1 then holds 8 and order 2 holds 7.
        Assert.False(vRanking.Bajar_Nivel())
        Assert.True(vRanking.Subir_Nivel(), vRanking.MSG_Error)
        Assert.Equal(8, vRanking.ListKeyXOrden(1).Prov_Id)
        Assert.Equal(7, vRanking.ListKeyXOrden(2).Prov_Id)
    End Sub
End Class
