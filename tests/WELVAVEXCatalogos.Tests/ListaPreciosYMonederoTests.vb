' Integration tests for price lists, loyalty wallet plans and cards, currencies and exchange
' rates, tariff codes by country, complaint reasons and related link tables. Each test clears and
' reseeds its rows with Escalar and runs one or two calls on the class under test. It then reads
' the outcome back from the database or from the instance's Col record. Several tests cover wizard
' filters and repeated calls: a repeated insert must replace rows rather than duplicate them, and
' a filter must reactivate only the matching articles or clients while the others stay 'I'.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Xunit

Public Class ListaPreciosYMonederoTests

    <Fact>
    Public Sub ListaPrecios_ClientesYaActivosEnLaMismaLista_SeConservan()
        Dim vEmpresa = Empresa_Nueva()
        ' Leaves client 501 as the only active member of list 1 before the call.
        Escalar("Delete From PV_Lista_Precios_Clientes Where Emp_Id = @p0", vEmpresa)
        Escalar("Insert Into PV_Lista_Precios_Clientes (Emp_Id, ListaP_Id, Cliente_Id, Cliente_Estado) Values (@p0, 1, 501, 'A')", vEmpresa)
        Dim vClientes As New DataSet
        ' A single table with an integer Id column, one row per client, is the shape passed to
        ' Agregar_Clientes; 501 is already on the list and 502 is new.
        vClientes.Tables.Add().Columns.Add("Id", GetType(Integer))
        vClientes.Tables(0).Rows.Add(501)
        vClientes.Tables(0).Rows.Add(502)
        Dim vLista As New TListaPrecios(Conexion())
        vLista.Col.Emp_Id = vEmpresa
        vLista.Col.ListaP_Id = 1
        ' As the facade does: a fresh instance, and an empty message is success.
        vLista.Agregar_Clientes(vClientes)
        Assert.Equal("", vLista.MSG_Error)
        ' Two active rows means 501 was kept once and 502 was added; a duplicated or deactivated
        ' 501 would change the count.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From PV_Lista_Precios_Clientes Where Emp_Id = @p0 And ListaP_Id = 1 And Cliente_Estado = 'A'", vEmpresa)))
    End Sub

    <Fact>
    Public Sub ListaPrecios_AsistenteConTodosLosArticulos_ReactivaSoloLosDeLaCategoria()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCodigo = Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Delete From PV_Lista_Precios_Detalle Where Emp_Id = @p0", vEmpresa)
        Escalar("Insert Into Categoria_Articulo (Emp_Id, Categoria_Id) Values (@p0, 1)", vEmpresa)
        For Each vSub In {1, 2}
            ' Consecutivo is vEmpresa * 10 + sub; for a company key of 5 this gives 51 and 52, and
            ' the filter below passes the first of these as Categorias.
            Escalar("Insert Into SubCategoria_Articulo (Emp_Id, Categoria_Id, SubCategoria_Id, Consecutivo) Values (@p0, 1, @p1, @p2)", vEmpresa, vSub, vEmpresa * 10 + vSub)
            ' Each article code is the subcategory digit followed by the shared code, "1" &
            ' vCodigo and "2" & vCodigo, and each article is placed in its own subcategory.
            Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Categoria_Id, SubCategoria_Id) Values (@p0, @p1, 1, @p2)", vEmpresa, vSub & vCodigo, vSub)
            ' Both articles start inactive in list 1.
            Escalar("Insert Into PV_Lista_Precios_Detalle (Emp_Id, ListaP_Id, Articulo_Id, Detalle_Estado) Values (@p0, 1, @p1, 'I')", vEmpresa, vSub & vCodigo)
        Next
        Dim vLista As New TListaPrecios(Conexion())
        vLista.Col.Emp_Id = vEmpresa
        vLista.Col.ListaP_Id = 1
        Dim vFiltro As New ParamFilter With {.Empresa = vEmpresa, .Id = 1, .Articulos = "Todos", .Casas = "Todas",
            .Categorias = CStr(vEmpresa * 10 + 1), .Proveedores = "Todos"}
        Assert.True(vLista.Ejecutar_Articulos_Wizard(vFiltro), vLista.MSG_Error)
        Dim vSql = "Select Detalle_Estado From PV_Lista_Precios_Detalle Where Emp_Id = @p0 And ListaP_Id = 1 And Articulo_Id = @p1"
        ' Only the article whose subcategory Consecutivo was passed goes back to 'A'; the other
        ' one stays 'I'.
        Assert.Equal("A", CStr(Escalar(vSql, vEmpresa, "1" & vCodigo)))
        Assert.Equal("I", CStr(Escalar(vSql, vEmpresa, "2" & vCodigo)))
    End Sub

    <Fact>
    Public Sub ListaPreciosClientes_AsistentePorTipo_ReactivaSoloEseTipo()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Cliente Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From PV_Lista_Precios_Clientes Where Emp_Id = @p0", vEmpresa)
        For Each vTipo In {1, 2}
            ' Clients 601 and 602 get Tipo_Id 1 and 2 respectively, and both start inactive in
            ' list 1.
            Escalar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre, Tipo_Id) Values (@p0, @p1, 'Cliente', @p2)", vEmpresa, 600 + vTipo, vTipo)
            Escalar("Insert Into PV_Lista_Precios_Clientes (Emp_Id, ListaP_Id, Cliente_Id, Cliente_Estado) Values (@p0, 1, @p1, 'I')", vEmpresa, 600 + vTipo)
        Next
        Dim vLista As New TListaPreciosCliente(Conexion())
        Assert.True(vLista.Ejecutar_Clientes_Wizard(New ParamFilter With {.Empresa = vEmpresa, .Id = 1, .Clientes = "Todos", .Filtro = "1"}), vLista.MSG_Error)
        Dim vSql = "Select Cliente_Estado From PV_Lista_Precios_Clientes Where Emp_Id = @p0 And ListaP_Id = 1 And Cliente_Id = @p1"
        Assert.Equal("A", CStr(Escalar(vSql, vEmpresa, 601)))
        Assert.Equal("I", CStr(Escalar(vSql, vEmpresa, 602)))
    End Sub

    <Fact>
    Public Sub MonederoPlan_ReemplazarCategorias_NoDuplicaLasAnteriores()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Monedero_Plan_Categorias Where Emp_Id = @p0", vEmpresa)
        Dim vCategorias As New List(Of TRegMonederoPlanCategoria)
        For Each vId In {1, 2}
            vCategorias.Add(New TRegMonederoPlanCategoria With {.Categoria_Id = vId, .Porcentaje = 5})
        Next
        ' The same two categories are inserted twice, each time through a new instance, so the
        ' second pass must replace the first.
        For i = 1 To 2
            Dim vPlan As New TMonederoPlanCategoria(Conexion())
            vPlan.Col.Empresa_Id = vEmpresa
            vPlan.Col.Monedero_Id = 7
            Assert.True(vPlan.InsertarCategoriasMonedero(vCategorias), vPlan.MSG_Error)
        Next
        ' Two rows rather than four after the second pass.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Monedero_Plan_Categorias Where Emp_Id = @p0 And Monedero_Id = 7", vEmpresa)))
    End Sub

    <Fact>
    Public Sub MonederoTarjeta_DigitadaEnFormaDePago_SeCarga()
        Dim vEmpresa = Empresa_Nueva()
        Dim vTarjeta = "M" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Escalar("Delete From Monedero_Plan Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Monedero_Plan_Sucursal Where Emp_Id = @p0", vEmpresa)
        ' The plan runs from yesterday to 30 days ahead, so today falls inside it; the next insert
        ' ties it to branch 3.
        Escalar("Insert Into Monedero_Plan (Emp_Id, Monedero_Id, Monedero_Estado, Monedero_Desde, Monedero_Limite_Uso, Monedero_Acum_Sig_Compra) Values (@p0, 1, 1, @p1, @p2, 1)",
                vEmpresa, Today.AddDays(-1), Today.AddDays(30))
        Escalar("Insert Into Monedero_Plan_Sucursal (Emp_Id, Monedero_Id, Suc_Id) Values (@p0, 1, 3)", vEmpresa)
        ' A card at branch 3 with balance 250 and first name Ana; @p2, today, fills the
        ' activation, entry and last purchase dates.
        Escalar("Insert Into Monedero_Tarjetas (Emp_Id, Monedero_Id, MonederoTarj_Id, MonederoTarj_Activa, MonederoTarj_Activacion, MonederoTarj_Cliente_Id, " &
                "MonederoTarj_Suc_Id, MonederoTarj_Caja_Id, MonederoTarj_Usuario_Id, MonederoTarj_Saldo, Monedero_Primer_Nombre, MonederoTarj_Ingreso, MonederoTarj_UltCompra, Monedero_Fecha_Nacimiento, " &
                "MonederoTarj_Acumulado, MonederoTarj_Cancelado, MonederoTarj_Mon_Compra, Monedero_Nivel1, Monedero_Nivel2, Monedero_Nivel3, Monedero_Nivel4) " &
                "Values (@p0, 1, @p1, 1, @p2, 0, 3, 1, 1, 250, 'Ana', @p2, @p2, @p3, 0, 0, 0, '1', '1', '1', '1')",
                vEmpresa, vTarjeta, Today, #5/4/1990#)
        Dim vMonedero As New TMonederoTarjeta(Conexion())
        ' The 3 passed here matches the branch on both plan and card; the outcome is read from
        ' Col.MSG, empty on success, and from the card fields loaded into Col.
        vMonedero.Verificar_TarjetaDigitadoPantallaFP(vEmpresa, 3, 1, 1, vTarjeta)
        Assert.Equal("", vMonedero.Col.MSG)
        Assert.Equal(vTarjeta, vMonedero.Col.MonederoTarj_id)
        Assert.Equal("Ana", vMonedero.Col.Primer_Nombre)
    End Sub

    <Fact>
    Public Sub MonedaCambio_CargadaPorFecha_ModificaEsaTasa()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Moneda_Cambio Where Emp_Id = @p0", vEmpresa)
        ' Two rates for currency 2: 500 on 1 January and 520 on 1 March 2026.
        Escalar("Insert Into Moneda_Cambio (Emp_Id, Moneda_Id, Fecha_Id, Cambio_Monto) Values (@p0, 2, @p1, 500)", vEmpresa, #1/1/2026#)
        Escalar("Insert Into Moneda_Cambio (Emp_Id, Moneda_Id, Fecha_Id, Cambio_Monto) Values (@p0, 2, @p1, 520)", vEmpresa, #3/1/2026#)
        Dim vCambio As New TMonedaCambio(Conexion())
        vCambio.Col.Emp_Id = vEmpresa
        vCambio.Col.Moneda_Id = 2
        ' No rate exists for 1 April. ListKey is expected to load the 1 March rate, the later of
        ' the two earlier dates, and Modify then writes 530 onto that row.
        vCambio.Col.Fecha_Id = #4/1/2026#
        Assert.True(vCambio.ListKey(), vCambio.MSG_Error)
        vCambio.Col.Monto = 530
        Assert.True(vCambio.Modify(), vCambio.MSG_Error)
        Assert.Equal(530.0, CDbl(Escalar("Select Cambio_Monto From Moneda_Cambio Where Emp_Id = @p0 And Fecha_Id = @p1", vEmpresa, #3/1/2026#)))
    End Sub

    <Fact>
    Public Sub Moneda_SinCodigoDeInterfaz_SeCarga()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Moneda Where Emp_Id = @p0", vEmpresa)
        ' Only the name and the local and active flags are set; ListKey must still load the record
        ' and its name.
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Moneda_Local, Moneda_Activa) Values (@p0, 2, 'Dolar', 0, 1)", vEmpresa)
        Dim vMoneda As New TMoneda(Conexion())
        vMoneda.Col.Emp_Id = vEmpresa
        vMoneda.Col.Moneda_Id = 2
        Assert.True(vMoneda.ListKey(), vMoneda.MSG_Error)
        Assert.Equal("Dolar", vMoneda.Col.Nombre)
    End Sub

    <Fact>
    Public Sub NaucaPorPais_ListKey_CargaLaTarifa()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Pais Where Emp_Id = @p0", vEmpresa)
        Escalar("Delete From Nauca_x_Pais Where Emp_Id = @p0", vEmpresa)
        ' Pais_Id is the number 506 in Pais but the text '506' in Nauca_x_Pais, matching the
        ' string keys set on Col below.
        Escalar("Insert Into Pais (Emp_Id, Pais_Id, Pais_Nombre) Values (@p0, 506, 'Costa Rica')", vEmpresa)
        Escalar("Insert Into Nauca_x_Pais (Emp_Id, Nauca_Id, Pais_Id, Nauca_DAI) Values (@p0, '0101', '506', 14)", vEmpresa)
        Dim vNauca As New TNauca_x_Pais(Conexion())
        vNauca.Col.Emp_Id = vEmpresa
        vNauca.Col.Nauca_Id = "0101"
        vNauca.Col.Pais_Id = "506"
        Assert.True(vNauca.ListKey(), vNauca.MSG_Error)
        ' The stored Nauca_DAI of 14 must reach Col.DAI.
        Assert.Equal(14.0, CDbl(vNauca.Col.DAI))
    End Sub

    <Fact>
    Public Sub MotivoReclamo_ListaTodos_ConMotivoNuncaModificado()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Motivo_Reclamo Where Emp_Id = @p0", vEmpresa)
        ' Only creation fields are filled and no modification data is set, which Lista_Todos must
        ' handle.
        Escalar("Insert Into Motivo_Reclamo (Emp_Id, Motivo_Id, Motivo_Descripcion, Motivo_AplicaEn, Motivo_Activo, Motivo_Fecha_Creacion, Motivo_Usuario_Creacion) " &
                "Values (@p0, 1, 'Vencido', '1', 1, @p1, 1)", vEmpresa, Today)
        Dim vMotivo As New TMotivoReclamo(Conexion())
        Dim vLista = vMotivo.Lista_Todos(New ParamFilter With {.Empresa = vEmpresa})
        ' The test treats a Nothing result as failure and shows MSG_Error as the reason.
        Assert.True(vLista IsNot Nothing, vMotivo.MSG_Error)
        Assert.Equal("Vencido", vLista.Single().Descripcion)
    End Sub

    <Fact>
    Public Sub MonederoCobroAdministrativoDetalle_Modify_ActualizaLaFecha()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Delete From Monedero_Cobro_Administrativo_Detalle Where Emp_Id = @p0", vEmpresa)
        ' Seeds a 2020 timestamp, so a later value proves that Modify wrote a new one.
        Escalar("Insert Into Monedero_Cobro_Administrativo_Detalle (Emp_Id, Cobro_Id, Monedero_Id, Fec_Actualizacion) Values (@p0, 1, 2, @p1)", vEmpresa, #1/1/2020#)
        Dim vDetalle As New TMonederoCobroAdministrativoDetalle(Conexion())
        ' Col is replaced by a record holding only the three key fields.
        vDetalle.Col = New TRegMonederoCobroAdministrativoDetalle With {.Emp_id = vEmpresa, .Cobro_Id = 1, .Monedero_Id = 2}
        Assert.True(vDetalle.Modify(), vDetalle.MSG_Error)
        Assert.True(CDate(Escalar("Select Fec_Actualizacion From Monedero_Cobro_Administrativo_Detalle Where Emp_Id = @p0", vEmpresa)) > #1/1/2020#)
        ' Lista with a Nothing filter is expected to yield exactly one record, with Monedero_Id 2.
        Assert.Equal(2, Assert.Single(vDetalle.Lista(Nothing)).Monedero_Id)
    End Sub

    <Fact>
    Public Sub MonederoXCadena_Modify_CambiaElCliente()
        ' Random.Next excludes its upper bound, so the id falls between 100000 and
        ' Integer.MaxValue - 1; the random key keeps this run's row apart, because the lookup
        ' below filters on Monedero_Id alone.
        Dim vMonedero = New Random().Next(100000, Integer.MaxValue)
        Dim vEnlace As New TMonederoXCadena(Conexion())
        vEnlace.Col = New TRegMonederoPlanXCadena With {.Monedero_Id = vMonedero, .Cadena_Id = 3, .Cliente_Id = 10, .Usuario_Id = 1}
        Assert.True(vEnlace.Insert(), vEnlace.MSG_Error)
        ' ListKey_Cliente reloads the link before Modify changes Cliente_Id from 10 to 11.
        Assert.True(vEnlace.ListKey_Cliente(), vEnlace.MSG_Error)
        vEnlace.Col.Cliente_Id = 11
        Assert.True(vEnlace.Modify(), vEnlace.MSG_Error)
        Assert.Equal(11, CInt(Escalar("Select Cliente_Id From Monedero_Plan_x_Cadena Where Monedero_Id = @p0", vMonedero)))
    End Sub
End Class
