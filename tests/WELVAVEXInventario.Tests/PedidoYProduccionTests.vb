Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports Xunit

''' <summary>Orders, special orders, production components and claims: companies 28200-28299.</summary>
Public Class PedidoYProduccionTests
    ''' <summary>
    ''' Shared by every case of the class and started at random, so separate runs against the same
    ''' database tend to begin at different companies.
    ''' </summary>
    Private Shared _Siguiente As Integer = New Random().Next(0, 100)

    ''' <summary>A company no other case of this run uses.</summary>
    Private Function Empresa_Nueva() As Integer
        ' Mod binds before +, so the result is 28200 plus the incremented counter modulo 100 and
        ' stays within 28200-28299. For example, a counter of 57 gives 28258, and a counter of 99
        ' gives 28200. Interlocked keeps cases running in parallel from reading the same count.
        Return 28200 + System.Threading.Interlocked.Increment(_Siguiente) Mod 100
    End Function

    ''' <summary>An article of the branch with one sales tax of 13% and no image.</summary>
    Private Sub Articulo_Sin_Imagen(pEmpresa As Integer, pArticulo As String)
        ' The article id is also written as its main code, and no image column is set, which is
        ' the case the first test needs.
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Codigo_Principal, Articulo_Decimales) Values (@p0, @p1, 'Articulo 88', @p1, 0)", pEmpresa, pArticulo)
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Costo_Actual) Values (@p0, 1, @p1, 100, 50)", pEmpresa, pArticulo)
        Escalar("Insert Into Impuesto_Articulo (Emp_id, Articulo_Id, Impuesto_id) Values (@p0, @p1, 1)", pEmpresa, pArticulo)
        ' Tax 1 at 13 percent applies to sales in branch 1, which makes the branch price of 100
        ' list as 113.
        Escalar("Insert Into Impuesto_Sucursal (Emp_id, Impuesto_id, Suc_Id, Impuesto_Aplica_Venta, Impuesto_Porcentaje) Values (@p0, 1, 1, 1, 13)", pEmpresa)
    End Sub

    <Fact>
    Public Sub DetalleListaEntradaInventario_ListaLaLineaCuyoArticuloNoTieneImagen()
        Dim vEmpresa = Empresa_Nueva()
        Articulo_Sin_Imagen(vEmpresa, "A88")
        ' The same article line goes into both the local order detail and the order detail, so one
        ' fixture serves both classes below.
        Escalar("Insert Into Orden_Local_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Estado) Values (@p0, 1, 1, 1, 'A88', 5, 'GU')", vEmpresa)
        Escalar("Insert Into Pedido_Detalle (Emp_Id, Suc_Id, Pedido_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Estado) Values (@p0, 1, 1, 1, 'A88', 5, 'GU')", vEmpresa)

        Dim vOrden As New TOrdenLocal(Conexion())
        vOrden.Col.Emp_Id = vEmpresa
        vOrden.Col.Suc_Id = 1
        vOrden.Col.Orden_Id = 1
        ' Col carries only the header keys; the method loads the lines into the table named
        ' Detalle of Data.
        Assert.True(vOrden.Detalle_Lista_Entrada_Inventario(), vOrden.MSG_Error)
        Dim vLineas = vOrden.Data.Tables("Detalle")
        Assert.Equal(1, vLineas.Rows.Count)
        ' The missing image must come back as an empty string, not DBNull, or Assert.Equal fails.
        Assert.Equal("", vLineas.Rows(0)("Imagen_Url"))
        ' 113 is the branch price of 100 plus the 13 percent sales tax: 100 × 1.13.
        Assert.Equal(113.0, CDbl(vLineas.Rows(0)("Precio")))

        Dim vPedido As New TPedido(Conexion())
        vPedido.Col.Emp_Id = vEmpresa
        vPedido.Col.Suc_Id = 1
        vPedido.Col.Pedido_Id = 1
        Assert.True(vPedido.Detalle_Lista_Entrada_Inventario(), vPedido.MSG_Error)
        Assert.Equal(1, vPedido.Data.Tables("Detalle").Rows.Count)
        Assert.Equal("", vPedido.Data.Tables("Detalle").Rows(0)("Imagen_Url"))
    End Sub

    <Fact>
    Public Sub Pedido_ExistenciaYBodegaDelCedi_SeLeenDeLaBodegaDelCedi()
        Dim vEmpresa = Empresa_Nueva()
        ' The branch 1 orders from CEDI 2; the branch's warehouse is 1, the CEDI's is 3.
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Estado, Pedido_Fecha_Crea) Values (@p0, 1, 1, 2, 3, 'GU', getdate())", vEmpresa)
        Escalar("Insert Into Pedido_Detalle (Emp_Id, Suc_Id, Pedido_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Estado) Values (@p0, 1, 1, 1, 'A88', 5, 'GU')", vEmpresa)
        ' Both warehouses are numbered 3, one under CEDI branch 2 and one under branch 1, so the
        ' listed name shows which branch the join uses.
        Escalar("Insert Into Bodega (Emp_Id, Suc_Id, Bodega_Id, Bodega_Nombre) Values (@p0, 2, 3, 'Bodega del Cedi')", vEmpresa)
        Escalar("Insert Into Bodega (Emp_Id, Suc_Id, Bodega_Id, Bodega_Nombre) Values (@p0, 1, 3, 'Bodega de la sucursal')", vEmpresa)
        ' The CEDI warehouse holds 10 with 4 committed, so the expected CEDI stock is 10 - 4 = 6.
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (@p0, 2, 3, 'A88', 10, 4)", vEmpresa)
        ' This row is in the CEDI branch but in warehouse 1, the branch's own number; its 99 must
        ' not reach the order line.
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (@p0, 2, 1, 'A88', 99, 0)", vEmpresa)

        Dim vParam As New ParamFilter()
        vParam.Empresa = vEmpresa : vParam.Sucursal = 1 : vParam.Bodega = 1
        ' The filter carries both the branch warehouse 1 and the CEDI warehouse 3, so reading the
        ' wrong one shows up as 99 or a wrong name.
        vParam.CEDI = 2 : vParam.BodegaCEDI = 3 : vParam.Pedido = 1 : vParam.Estado = "TO"

        Dim vPedido As New TPedido(Conexion())
        Assert.True(vPedido.Actualizar_Existencia_Cedi(vParam), vPedido.MSG_Error)
        Assert.Equal(6.0, CDbl(Escalar("Select Detalle_Existencia_CEDI From Pedido_Detalle Where Emp_Id = @p0 And Pedido_Id = 1", vEmpresa)))

        Dim vLista As New TPedido(Conexion())
        Assert.True(vLista.ListaDashboardInvWeb(vParam), vLista.MSG_Error)
        Assert.Equal(1, vLista.Data.Tables(0).Rows.Count)
        Assert.Equal("Bodega del Cedi", vLista.Data.Tables(0).Rows(0)("Bodega_Nombre"))
    End Sub

    <Fact>
    Public Sub Pedido_Anular_ConInterfazDeTercero_AnulaElPedidoSinInterfaz()
        Dim vEmpresa = Empresa_Nueva()
        ' The CEDI 2 has the third-party interface on; the order's interface state is the default NA.
        Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa 88')", vEmpresa)
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (@p0, 2, 'Cedi 88')", vEmpresa)
        ' These two branch parameters switch on the third-party interface for CEDI 2, the branch
        ' the order is placed with.
        Escalar("Insert Into Parametro_Sucursal (Emp_Id, Suc_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 2, 'Interfaz_Tercero', 'SI')", vEmpresa)
        Escalar("Insert Into Parametro_Sucursal (Emp_Id, Suc_Id, Parametro_Nombre, Parametro_Valor) Values (@p0, 2, 'Interfaz_Cedi_Tipo', 'Tercero')", vEmpresa)
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Estado) Values (@p0, 1, 1, 2, 3, 'GU')", vEmpresa)

        Dim vPedido As New TPedido(Conexion())
        With vPedido.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Pedido_Id = 1
            .CEDI_Id = 2
            .Bodega_Cedi = 3
            .Usuario_Anula = 7
        End With
        ' The keys and the cancelling user go in through Col; only the header's state is checked
        ' afterwards.
        Assert.True(vPedido.Anular(), vPedido.MSG_Error)
        Assert.Equal("AN", Escalar("Select Pedido_Estado From Pedido_Encabezado Where Emp_Id = @p0 And Pedido_Id = 1", vEmpresa))
    End Sub

    <Fact>
    Public Sub PedidoEspecial_Insert_SinLineas_NoGuardaLaOrden()
        Dim vEmpresa = Empresa_Nueva()
        Dim vEncabezado As New DataTable("Encabezado")
        ' The header columns are Integer except the state and the due date added below.
        For Each vColumna In {"Emp_Id", "Suc_Id", "Cliente_Id", "Pedido_Usuario_Crea", "Pedido_Usuario_Aplica"}
            vEncabezado.Columns.Add(vColumna, GetType(Integer))
        Next
        vEncabezado.Columns.Add("Pedido_Estado", GetType(String))
        vEncabezado.Columns.Add("Pedido_Fecha_Vencimiento", GetType(Date))
        vEncabezado.Rows.Add(vEmpresa, 1, 5, 7, 0, "GU", New Date(2027, 1, 31))
        ' The detail table has columns but no rows, which is the case under test.
        Dim vDetalle As New DataTable("Detalle")
        vDetalle.Columns.Add("Articulo_Id", GetType(String))
        vDetalle.Columns.Add("Articulo_Nombre", GetType(String))
        vDetalle.Columns.Add("Detalle_TipoLinea", GetType(Integer))
        vDetalle.Columns.Add("Detalle_Cantidad", GetType(Double))
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vDatos.Tables.Add(vDetalle)

        Dim vPedido As New TPedidoEspecial(Conexion())
        vPedido.Data = vDatos
        Assert.False(vPedido.Insert())
        Assert.Equal("No hay detalle", vPedido.MSG_Error)
        ' A count of zero shows the header was not written before the empty detail was rejected.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From INV_Pedidos_Esp_Encabezado Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub ProduccionComposicion_Insert_GuardaTodasLasLineas()
        Dim vEmpresa = Empresa_Nueva()
        Dim vTabla As New DataTable("Composicion")
        vTabla.Columns.Add("Emp_Id", GetType(Integer))
        vTabla.Columns.Add("Articulo_Id", GetType(String))
        vTabla.Columns.Add("Articulo_Id_Primario", GetType(String))
        vTabla.Columns.Add("Ajuste_Cantidad", GetType(Double))
        ' Two components of product P88; the rows carry the company but not the adjustment, which
        ' comes from Col.
        vTabla.Rows.Add(vEmpresa, "P88", "M1", 2.0)
        vTabla.Rows.Add(vEmpresa, "P88", "M2", 3.0)
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)

        Dim vComposicion As New TProduccion_Detalle_Composicion(Conexion())
        vComposicion.Col.Ajuste_Id = 88
        vComposicion.Data = vDatos
        Assert.True(vComposicion.Insert(), vComposicion.MSG_Error)
        ' Both lines must be stored under adjustment 88, the Col value rather than anything in the
        ' rows.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Ajuste_Produccion_Detalle_Composicion Where Emp_Id = @p0 And Ajuste_Id = 88", vEmpresa)))
    End Sub

    <Fact>
    Public Sub ProduccionComposicion_ListKey_CargaLaLineaGuardada()
        Dim vEmpresa = Empresa_Nueva()
        Dim vTabla As New DataTable("Composicion")
        For Each vColumna In {"Emp_Id", "Suc_Id", "Bodega_Id", "Detalle_Id"}
            vTabla.Columns.Add(vColumna, GetType(Integer))
        Next
        vTabla.Columns.Add("Articulo_Id", GetType(String))
        vTabla.Columns.Add("Articulo_Id_Primario", GetType(String))
        For Each vColumna In {"Ajuste_Composicion_Cantidad", "Ajuste_Cantidad", "Ajuste_Existencia", "Ajuste_Costo"}
            vTabla.Columns.Add(vColumna, GetType(Double))
        Next
        vTabla.Rows.Add(vEmpresa, 1, 4, 1, "P88", "M1", 1.0, 2.0, 10.0, 5.0)
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vTabla)
        Dim vGuardar As New TProduccion_Detalle_Composicion(Conexion())
        vGuardar.Col.Emp_Id = vEmpresa
        vGuardar.Col.Ajuste_Id = 88
        ' Insert_DS takes the DataSet as an argument, with company and adjustment from Col.
        Assert.True(vGuardar.Insert_DS(vDatos), vGuardar.MSG_Error)

        Dim vLeer As New TProduccion_Detalle_Composicion(Conexion())
        vLeer.Col.Emp_Id = vEmpresa
        vLeer.Col.Suc_Id = 1
        vLeer.Col.Ajuste_Id = 88
        ' ListKey finds the stored line by company, branch and adjustment and copies it into Col,
        ' so warehouse 4 and M1 come back.
        Assert.True(vLeer.ListKey(), vLeer.MSG_Error)
        Assert.Equal(4, vLeer.Col.Bodega_Id)
        Assert.Equal("M1", vLeer.Col.Articulo_Id_Primario)
    End Sub

    <Fact>
    Public Sub Reclamo_Dividir_LineaNegativa_ReduceLaLineaYDaLaParteConSuSigno()
        Dim vEmpresa = Empresa_Nueva()
        Dim vReclamo As New TReclamo(Conexion())
        With vReclamo.Col
            .Emp_Id = vEmpresa
            .Detalle_Id = 1
            .Estado = "GU"
            .Articulo_Id = "A88"
            ' A negative claim quantity is the case under test.
            .Cantidad_Reclamo = -5
            .Usuario_Crea = 7
        End With
        Assert.True(vReclamo.Insert(), vReclamo.MSG_Error)

        Dim vDividir As New TReclamo(Conexion())
        With vDividir.Col
            .Emp_Id = vEmpresa
            ' Insert fills Reclamo_Id on the first object's Col, which lets the split address the
            ' same claim.
            .Reclamo_Id = vReclamo.Col.Reclamo_Id
            .Detalle_Id = 1
            ' The split amount is given as a positive 2 even though the line is negative.
            .Cantidad_Reclamo = 2
            .Usuario_Crea = 7
        End With
        Assert.True(vDividir.Dividir(), vDividir.MSG_Error)

        ' With -5 split by 2, the original line keeps -3 and the new line, Detalle_Id 2, holds -2,
        ' taking the sign of the line it came from.
        Assert.Equal(-3.0, CDbl(Escalar("Select Cantidad_Reclamo From Inv_Reclamo Where Emp_Id = @p0 And Detalle_Id = 1", vEmpresa)))
        Assert.Equal(-2.0, CDbl(Escalar("Select Cantidad_Reclamo From Inv_Reclamo Where Emp_Id = @p0 And Detalle_Id = 2", vEmpresa)))
    End Sub
    <Fact>
    Public Sub Pedido_Modify_ConservaLaFechaDeCreacion()
        Dim vEmpresa = Empresa_Nueva()
        ' A random order id keeps reruns in the same company from colliding on the header key.
        Dim vPedidoId = New Random().Next(100000, 999999)
        Dim vCreado As New Date(2030, 5, 4, 9, 30, 0)
        ' The creation date is stored here only; the header sent to Modify has no
        ' Pedido_Fecha_Crea column.
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Estado, Pedido_Usuario_Crea, Pedido_Fecha_Crea) " &
                "Values (@p0, 1, @p1, 2, 3, 'GU', 7, @p2)", vEmpresa, vPedidoId, vCreado)

        ' The order as the screen sends it back for a change: header and one line.
        Dim vFecha As New Date(2030, 5, 6)
        ' The keys and values of a Dictionary enumerate in the same order, so the columns added
        ' from the keys line up with the row built from the values.
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", vEmpresa}, {"Suc_Id", 1}, {"Pedido_Id", vPedidoId}, {"CEDI_Id", 2}, {"Cliente_Id", 0}, {"Bodega_Cedi", 3}, {"Pedido_Costo_Bruto", 12.0},
            {"Pedido_Descuento", 0.0}, {"Pedido_Impuesto", 0.0}, {"Pedido_Costo_Neto", 12.0}, {"Pedido_Estado", "GU"}, {"Pedido_Usuario_Crea", 7},
            {"Pedido_Usuario_Aplica", 0}, {"Pedido_Fecha_Anula", vFecha}, {"Pedido_Usuario_Anula", 0}, {"Pedido_Fecha_Prepara", vFecha},
            {"Pedido_Usuario_Prepara", 0}, {"Pedido_Lineas", 1}, {"Pedido_Cantidad", 3}, {"Pedido_Tipo_Transito", "N"}, {"Pedido_Observacion", "Cambio"},
            {"Pedido_Sugerido", False}, {"Tipo_PVD", 0}, {"Pedido_Saldo_CEDI", False}}
        Dim vEncabezado As New DataTable("Encabezado")
        For Each vValor In vValores
            ' Each column takes the runtime type of its value: 12.0 makes a Double column, 7 an
            ' Integer column and False a Boolean column.
            vEncabezado.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        vEncabezado.Rows.Add(vValores.Values.ToArray())
        vValores = New Dictionary(Of String, Object) From {
            {"Articulo_Id", "A88"}, {"SubPedido_Id", 0}, {"Detalle_Transito", False}, {"Detalle_Estado", "GU"}, {"Detalle_Fecha", vFecha},
            {"Sugerido_Original", 0.0}, {"Detalle_Cantidad", 3.0}, {"Detalle_Despachado", 0.0}, {"Detalle_Despachado_Consig", 0.0}, {"Detalle_Despachado_Firme", 0.0},
            {"Detalle_Precio_Unitario", 4.0}, {"Detalle_Costo_Bruto", 12.0}, {"Detalle_Descuento", 0.0}, {"Detalle_Impuesto", 0.0}, {"Detalle_Costo_Neto", 12.0},
            {"Sugerido_Diferencia", 0.0}, {"Detalle_Existencia", 0.0}, {"Detalle_Existencia_Cedi", 5.0}, {"Detalle_PromedioVentaDiaria", 0.0},
            {"Detalle_Cant_Transito", 0.0}, {"Detalle_Cantidad_Minima", 0.0}, {"Detalle_Comprometido", 0.0}, {"Detalle_Factor_Unitario", 1},
            {"Detalle_Maximo_Existencia", 0.0}, {"Detalle_Minimo_Existencia", 0.0}, {"Detalle_Rotacion_EnDias", 0.0}}
        Dim vDetalle As New DataTable("Detalle")
        For Each vValor In vValores
            vDetalle.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        vDetalle.Rows.Add(vValores.Values.ToArray())
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vDatos.Tables.Add(vDetalle)

        Dim vPedido As New TPedido(Conexion())
        vPedido.Data = vDatos
        Assert.True(vPedido.Modify(), vPedido.MSG_Error)
        Assert.Equal("Cambio", Escalar("Select Pedido_Observacion From Pedido_Encabezado Where Emp_Id = @p0 And Pedido_Id = @p1", vEmpresa, vPedidoId))
        ' The changed observation proves the update ran, and the unchanged creation date proves
        ' Modify left that column alone.
        Assert.Equal(vCreado, CDate(Escalar("Select Pedido_Fecha_Crea From Pedido_Encabezado Where Emp_Id = @p0 And Pedido_Id = @p1", vEmpresa, vPedidoId)))
    End Sub
End Class
