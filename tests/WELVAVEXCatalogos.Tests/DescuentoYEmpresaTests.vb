' Integration tests that run discount, company range and economic activity table classes against
' the database through Conexion. They then read the stored rows back with Escalar, a scalar query
' with @p0-style parameters. Each test takes a key from Empresa_Nueva, fills the class's Col
' record and calls Insert, ListKey, Modify, Remove or SalvarRangos. It then asserts on the
' returned Boolean, using MSG_Error as the failure text, and on the rows left in the table.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class DescuentoYEmpresaTests

    <Fact>
    Public Sub DescuentoCategoria_ListKeyYRemove_BorraLaFila()
        Dim vEmpresa = Empresa_Nueva()
        Dim vAlta As New TDescuentoVentaCategoria(Conexion())
        vAlta.Col.Emp_Id = vEmpresa
        vAlta.Col.Descuento_Id = 7
        vAlta.Col.Categoria_Id = 3
        Assert.True(vAlta.Insert(), vAlta.MSG_Error)

        ' A fresh instance is given only the key values, so ListKey followed by Remove is tested
        ' the way a caller that never inserted would use it.
        Dim vBorrar As New TDescuentoVentaCategoria(Conexion())
        vBorrar.Col.Emp_Id = vEmpresa
        vBorrar.Col.Descuento_Id = 7
        vBorrar.Col.Categoria_Id = 3
        Assert.True(vBorrar.ListKey(), vBorrar.MSG_Error)
        Assert.True(vBorrar.Remove(), vBorrar.MSG_Error)
        ' The count is filtered on Emp_Id alone, so the single row inserted above must be gone.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Descuento_Venta_Categoria Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub DescuentoCliente_Insert_GuardaElCliente()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDescuento As New TDescuentoVentaCliente(Conexion())
        vDescuento.Col.Emp_Id = vEmpresa
        vDescuento.Col.Cliente_Id = 42
        Assert.True(vDescuento.Insert(), vDescuento.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Descuento_Venta_Cliente Where Emp_Id = @p0 And Cliente_Id = 42", vEmpresa)))
    End Sub

    <Fact>
    Public Sub EmpresaMinMax_SalvarRangosListados_CambiaElRango()
        Dim vEmpresa = Empresa_Nueva()
        ' Seeds one range row with Maximo 10 directly, so List has exactly one row to return.
        Escalar("Insert Into Empresa_Min_Max (Emp_Id, PV_Min, PV_Max, Rotacion_Dias, Minimo, Maximo) Values (@p0, 0, 100, 1, 5, 10)", vEmpresa)
        Dim vRangos As New TEmpresaMinMax(Conexion())
        Dim vParam As New ParamFilter
        vParam.Empresa = vEmpresa
        Assert.True(vRangos.List(vParam), vRangos.MSG_Error)
        ' The edit goes into the listed DataTable under its display column "Máximo", not into Col;
        ' SalvarRangos is expected to persist it, turning 10 into 20.
        vRangos.Data.Tables(0).Rows(0)("Máximo") = 20
        vRangos.Col.Emp_Id = vEmpresa
        Assert.True(vRangos.SalvarRangos(), vRangos.MSG_Error)
        Assert.Equal(20.0, CDbl(Escalar("Select Maximo From Empresa_Min_Max Where Emp_Id = @p0", vEmpresa)))
        ' The stored Rotacion_Dias of 1 is expected back from Lista as the text "Días".
        Assert.Equal("Días", vRangos.Lista(vParam).Single().Rotacion_Dias)
    End Sub

    <Fact>
    Public Sub ActividadEconomica_Modify_SoloRenombraLaSuya()
        Dim vEmpresa = Empresa_Nueva()
        ' The two activities share company and name and differ only in Actividad_Id, so a Modify
        ' keyed on the company alone would also rename A2.
        For Each vId In {"A1", "A2"}
            Dim vAlta As New TFEActividadEconomica(Conexion())
            vAlta.Col.Emp_id = vEmpresa
            vAlta.Col.Actividad_Id = vId
            vAlta.Col.Actividad_Nombre = "Comercio"
            Assert.True(vAlta.Insert(), vAlta.MSG_Error)
        Next
        Dim vCambio As New TFEActividadEconomica(Conexion())
        vCambio.Col.Emp_id = vEmpresa
        vCambio.Col.Actividad_Id = "A1"
        vCambio.Col.Actividad_Nombre = "Servicios"
        Assert.True(vCambio.Modify(), vCambio.MSG_Error)
        Assert.Equal("Comercio", Escalar("Select Actividad_Nombre From FE_Actividad_Economica Where Emp_Id = @p0 And Actividad_Id = 'A2'", vEmpresa))
    End Sub

    <Fact>
    Public Sub DescuentoDepartamento_Modify_SellaLaFecha()
        Dim vDepto As New TDescuentoVentaDepartamento(Conexion())
        vDepto.Col.Emp_Id = Empresa_Nueva()
        vDepto.Col.Descuento_Id = 7
        vDepto.Col.Depto_Id = 3
        Assert.True(vDepto.Insert(), vDepto.MSG_Error)
        ' Clears the stamp by hand, so the assertion below can only pass if Modify writes it
        ' again.
        Escalar("Update Descuento_Venta_Departamento Set Descuento_Fec_Actualizacion = Null Where Emp_Id = @p0", vDepto.Col.Emp_Id)
        Assert.True(vDepto.Modify(), vDepto.MSG_Error)
        Assert.False(IsDBNull(Escalar("Select Descuento_Fec_Actualizacion From Descuento_Venta_Departamento Where Emp_Id = @p0", vDepto.Col.Emp_Id)))
    End Sub

    <Fact>
    Public Sub DescuentoLaboratorioCadena_Modify_CambiaElCliente()
        Dim vEnlace As New TDescuentoVentaLaboratorioCadena(Conexion())
        vEnlace.Col.DescuentoVenta = Empresa_Nueva()
        vEnlace.Col.Cadena = 1
        vEnlace.Col.Cliente = 10
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        vEnlace.Col.Cliente = 20
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        ' The test never sets Col.Id; this lookup relies on Insert having filled it.
        Assert.Equal(20, CInt(Escalar("Select Cliente_Id From Laboratorio_Descuento_Venta_Cadena Where Laboratorio_Descuento_Venta_Cadena_Id = @p0", vEnlace.Col.Id)))
    End Sub

End Class
