' Database-backed tests of the e-commerce table objects for article pictures, branches, shipping
' charges by level and substitute article groups, each run under a fresh company from
' Empresa_Nueva. Rows are written through Insert or the push methods, or seeded with Escalar, and
' the outcome is checked by reading or counting rows with Escalar. Several tests check that a
' key-based Modify or Remove touches only its own row when other rows share part of their data.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Ecommerce
Imports Xunit

''' <summary>Article pictures, branches and shipping charges of part 018.</summary>
Public Class ImagenSucursalYGastoEnvioTests

    ''' <summary>Removing a picture by its id keeps another article's picture with the same path.</summary>
    <Fact>
    Public Sub ArticuloImagenes_Remove_BorraSoloLaImagenDeSuId()
        Dim vEmpresa = Empresa_Nueva()
        Dim vPrimera As New TEcoArticuloImagenes(Conexion())
        ' Both articles get a picture with the same path, comun.jpg, so the counts below separate
        ' removal by id from removal by path.
        vPrimera.Col = New TRegEcoArticuloImagenes With {.Emp_Id = vEmpresa, .Articulo_Id = "A1", .Imagen_Path = "comun.jpg", .Imagen_Principal = True}
        Assert.True(vPrimera.Insert(), vPrimera.MSG_Error)
        Dim vSegunda As New TEcoArticuloImagenes(Conexion())
        vSegunda.Col = New TRegEcoArticuloImagenes With {.Emp_Id = vEmpresa, .Articulo_Id = "A2", .Imagen_Path = "comun.jpg", .Imagen_Principal = True}
        Assert.True(vSegunda.Insert(), vSegunda.MSG_Error)

        Assert.True(vPrimera.Remove(), vPrimera.MSG_Error)

        ' A1 drops to zero rows while A2 keeps its single row.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Eco_Articulo_Imagenes Where Emp_Id = @p0 And Articulo_Id = 'A1'", vEmpresa)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Eco_Articulo_Imagenes Where Emp_Id = @p0 And Articulo_Id = 'A2'", vEmpresa)))
    End Sub

    ''' <summary>A branch that no longer comes from the main system is made inactive by the next push.</summary>
    <Fact>
    Public Sub Sucursal_InsertaLDCOM_InactivaLaQueNoLlega()
        Dim vEmpresa = Empresa_Nueva()
        Dim vSucursal As New TEcoSucursal(Conexion())
        Assert.True(vSucursal.Sucursal_InsertaLDCOM(vEmpresa, New List(Of TRegSucursal) From {
            New TRegSucursal With {.Emp_Id = vEmpresa, .Suc_Id = 1, .Nombre = "Uno"},
            New TRegSucursal With {.Emp_Id = vEmpresa, .Suc_Id = 2, .Nombre = "Dos"}}), vSucursal.MSG_Error)

        ' The second push lists only branch 2. Branch 1 therefore stays in Eco_Sucursal but is set
        ' to I, while branch 2 remains A.
        Assert.True(vSucursal.Sucursal_InsertaLDCOM(vEmpresa, New List(Of TRegSucursal) From {
            New TRegSucursal With {.Emp_Id = vEmpresa, .Suc_Id = 2, .Nombre = "Dos"}}), vSucursal.MSG_Error)

        Assert.Equal("I", Escalar("Select Suc_Estado From Eco_Sucursal Where Emp_Id = @p0 And Suc_Id = 1", vEmpresa))
        Assert.Equal("A", Escalar("Select Suc_Estado From Eco_Sucursal Where Emp_Id = @p0 And Suc_Id = 2", vEmpresa))
    End Sub

    ''' <summary>A shipping charge by level loaded with ListKey is deleted by Remove.</summary>
    <Fact>
    Public Sub GastoEnvioXNivel_ListKeyYRemove_BorraLaFila()
        Dim vEmpresa = Empresa_Nueva()
        Dim vNuevo As New TEcoGastoEnvioXNivel(Conexion())
        vNuevo.Col = New TRegEcoGastoEnvioXNivel With {.Emp_Id = vEmpresa, .Suc_Id = 1, .Nivel1_Id = 1, .Nivel2_Id = 2, .Nivel3_Id = 3, .Gasto_Id = 4, .CallCenter_Id = 5, .Zona_Id = 6}
        Assert.True(vNuevo.Insert(), vNuevo.MSG_Error)

        Dim vGasto As New TEcoGastoEnvioXNivel(Conexion())
        ' Only the company, branch and three level ids are set before ListKey. The charge, call
        ' center and zone values of the inserted row are left unset on this object.
        vGasto.Col = New TRegEcoGastoEnvioXNivel With {.Emp_Id = vEmpresa, .Suc_Id = 1, .Nivel1_Id = 1, .Nivel2_Id = 2, .Nivel3_Id = 3}
        Assert.True(vGasto.ListKey(), vGasto.MSG_Error)
        Assert.True(vGasto.Remove(), vGasto.MSG_Error)

        ' The count covers the whole company, so zero means the single inserted row was deleted.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Eco_Gasto_Envio_X_Nivel Where Emp_Id = @p0", vEmpresa)))
    End Sub
    ''' <summary>A product in two substitute groups gets the other products of both groups as its substitutes.</summary>
    <Fact>
    Public Sub ArticuloSustituto_ConsultarSustitutosPorArticulo_LeeTodosSusGrupos()
        Dim vEmpresa = Empresa_Nueva()
        ' Article ids start with S and the company number, so each run's articles differ; the
        ' category id reuses the company number as well.
        Dim vBase = "S" & vEmpresa
        For Each vOtro In {"Y", "Z"}
            Escalar("Insert Into Eco_Articulo (Emp_Id, Articulo_Id, Articulo_Nombre, Categoria_Id, Articulo_Precio1) Values (@p0, @p1, @p1, @p0, 10)", vEmpresa, vBase & vOtro)
        Next
        Escalar("Insert Into Eco_Categoria_Articulo (Emp_Id, Categoria_Id, Categoria_Nombre) Values (@p0, @p0, 'Sustitutos')", vEmpresa)
        For Each vOtro In {"Y", "Z"}
            Dim vGrupo As New TEcoArticuloSustituto(Conexion())
            ' Both groups name article X as their base, and each group gets one detail article: Y
            ' for the first group and Z for the second.
            vGrupo.Col = New TRegEcoArticuloSustituto With {.Emp_Id = vEmpresa, .Nombre = "Grupo " & vOtro, .Estado = "SI", .Articulo_Id = vBase & "X"}
            Assert.True(vGrupo.Insert(), vGrupo.MSG_Error)
            Dim vDetalle As New TEcoArticuloSustutitoDetalle(Conexion())
            vDetalle.Col.Emp_Id = vEmpresa
            ' The detail is tied to its group through the Sustituto_Id that the group's Insert
            ' left in Col.
            vDetalle.Col.Sustituto_Id = vGrupo.Col.Sustituto_Id
            vDetalle.Col.Articulo_Id = vBase & vOtro
            Assert.True(vDetalle.Insert(), vDetalle.MSG_Error)
        Next

        Dim vSustituto As New TEcoArticuloSustituto(Conexion())
        vSustituto.Col = New TRegEcoArticuloSustituto With {.Emp_Id = vEmpresa, .Articulo_Id = vBase & "X"}
        ' Only the company and the base article are set before the query. The ids are sorted
        ' before comparing, because the order of the returned rows is not checked.
        Dim vLista = vSustituto.Consultar_Sustitutos_Por_Articulo(1)

        Assert.NotNull(vLista)
        Assert.Equal({vBase & "Y", vBase & "Z"}, vLista.Select(Function(r) r.Articulo_Id).OrderBy(Function(a) a).ToArray())
    End Sub

    ''' <summary>Modifying one zone row of a shipping rule leaves the rule's other zone rows as they were.</summary>
    <Fact>
    Public Sub GastoEnvioXNivel2_Modify_CambiaSoloSuFila()
        Dim vEmpresa = Empresa_Nueva()
        For Each vNivel In {1, 2}
            Dim vNuevo As New TEcoGastoEnvioXNivel2(Conexion())
            ' Two rows under Gasto_Id 7 differ only in their levels, (1, 10) and (2, 20).
            vNuevo.Col = New TRegEcoGastoEnvioXNivel2 With {.Emp_Id = vEmpresa, .Gasto_Id = 7, .Nivel1_Id = vNivel, .Nivel2_Id = vNivel * 10}
            Assert.True(vNuevo.Insert(), vNuevo.MSG_Error)
        Next

        Dim vGasto As New TEcoGastoEnvioXNivel2(Conexion())
        vGasto.Col = New TRegEcoGastoEnvioXNivel2 With {.Emp_Id = vEmpresa, .Gasto_Id = 7, .Nivel1_Id = 1, .Nivel2_Id = 10}
        ' After Modify addresses the (1, 10) row, each level pair still has exactly one row, so
        ' the other zone row was neither overwritten nor duplicated.
        Assert.True(vGasto.Modify(), vGasto.MSG_Error)

        Assert.Equal(1, CInt(Escalar("Select Count(*) From Eco_Gasto_Envio_X_Nivel2 Where Emp_Id = @p0 And Gasto_Id = 7 And Nivel1_Id = 1 And Nivel2_Id = 10", vEmpresa)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Eco_Gasto_Envio_X_Nivel2 Where Emp_Id = @p0 And Gasto_Id = 7 And Nivel1_Id = 2 And Nivel2_Id = 20", vEmpresa)))
    End Sub
End Class
