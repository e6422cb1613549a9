Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Catalog jobs that 011's procedures complete, through the services with a token from the seeded login.
''' Companies 7901-7909 keep these rows apart.
''' </summary>
Public Class CatalogoProcedimientosTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' Empties the company's rows of each table, then inserts the given rows (column, value pairs).
    Private Shared Sub Filas(empresa As Integer, tabla As String, ParamArray filas()() As Object)
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = tabla
        del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empresa))
        del.Execute()
        For Each valores In filas
            Dim ins As New TInsert(t.Conexion)
            ins.Table = tabla
            ins.Into("Emp_Id", New TValue(empresa))
            For i = 0 To valores.Length - 1 Step 2
                ins.Into(valores(i), New TValue(valores(i + 1)))
            Next
            Assert.True(ins.Execute(), ins.MSG_Error)
        Next
        t.Conexion.Close()
    End Sub

    Private Shared Function Leer(tabla As String, empresa As Integer) As DataTable
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim q As New TQuery(t.Conexion)
        q.Selected(New TField("A", "*"))
        q.From(New TFrom(tabla, "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresa))
        Assert.True(q.Open(), q.MSG_Error)
        t.Conexion.Close()
        Return q.Data
    End Function

    <Fact>
    Public Sub CopiarSucursal_LlevaArticulosYBodegaSinExistencia()
        Filas(7901, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "A7901", "AxS_Precio1", 150.0, "AxS_Costo_Actual", 100.0, "AxS_Activo_Venta", True})
        Filas(7901, "Articulo_x_Bodega", {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "A7901", "AxB_Existencia", 5.0})
        Assert.Equal("", New WCFCatalogo().Sucursal_Copiar_Informacion(Token(), 0, 7901, 1, 1, 2, 3, New TRegBodega))
        Dim sucursal = Leer("Articulo_x_Sucursal", 7901).Select("Suc_Id = 2").Single()
        Assert.Equal("A7901", CStr(sucursal("Articulo_Id")))
        Assert.Equal(150.0, CDbl(sucursal("AxS_Precio1")))
        Dim bodega = Leer("Articulo_x_Bodega", 7901).Select("Suc_Id = 2 AND Bodega_Id = 3").Single()
        Assert.Equal(0.0, CDbl(bodega("AxB_Existencia")))
    End Sub

    <Fact>
    Public Sub ArticulosDeBodega_ConExistenciaEnOrigenYDestino()
        Filas(7902, "Articulo", {"Articulo_Id", "A7902", "Articulo_Nombre", "Articulo A"}, {"Articulo_Id", "B7902", "Articulo_Nombre", "Articulo B"})
        Filas(7902, "Articulo_x_Bodega", {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "A7902", "AxB_Existencia", 5.0},
              {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "B7902", "AxB_Existencia", 7.0},
              {"Suc_Id", 2, "Bodega_Id", 1, "Articulo_Id", "A7902", "AxB_Existencia", 2.0})
        Dim resultado = New WCFCatalogoAux().AxB_Datos_Articulos(Token(), 7902, 1, 1, "A7902,B7902", 2, 1).Tables(0)
        Assert.Equal({"A7902:5:2:1", "B7902:7:0:0"}, resultado.Rows.Cast(Of DataRow).Select(Function(r) $"{r("Articulo_Id")}:{CDbl(r("Existencia_Origen"))}:{CDbl(r("Existencia_Destino"))}:{CInt(r("Existe_Destino"))}").ToArray())
    End Sub

    <Fact>
    Public Sub AjusteDeCosto_MarcaLosArticulosQueLaSucursalNoTiene()
        Filas(7903, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "A7903", "AxS_Costo_Actual", 80.0})
        Dim resultado = New WCFCatalogoAux().AXS_Verifica_Articulos_Ajuste_Costos(Token(), 7903, 1, "A7903,X7903").Tables(0)
        Assert.Equal(80.0, CDbl(resultado.Select("Articulo_Id = 'A7903'").Single()("AxS_Costo_Actual")))
        Assert.Equal(1, CInt(resultado.Select("Articulo_Id = 'A7903'").Single()("Existe")))
        Assert.Equal(0, CInt(resultado.Select("Articulo_Id = 'X7903'").Single()("Existe")))
    End Sub

    <Fact>
    Public Sub CambioDePrecios_LeeUnCodigoEquivalenteComoSuArticulo()
        Filas(7906, "Articulo_Equivalente", {"Articulo_Id", "A7906", "Equivalente_Id", "EQ7906", "Equivalente_Principal", True})
        Filas(7906, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "A7906", "AxS_Precio1", 120.0})
        Dim resultado = New WCFCatalogoAux().AxS_Datos_Articulos(Token(), 7906, 1, "EQ7906").Tables(0)
        Dim fila = resultado.Rows.Cast(Of DataRow).Single()
        Assert.Equal("A7906", CStr(fila("Articulo_Id")))
        Assert.Equal(120.0, CDbl(fila("AxS_Precio1")))
    End Sub

    <Fact>
    Public Sub AgenciaDestino_TomaElCatalogoDeLaAgenciaOrigen()
        Filas(7904, "Articulo_x_Proveedor_Agencia", {"Articulo_Id", "A7904", "Prov_Id", 1, "Agencia_Id", 1, "AxPA_Costo", 33.0})
        Assert.Equal("", New WCFCatalogoAux3().Sucursal_Proveedor_Actualizar_Catalogo_Agencia_Proveedor(Token(), 7904, 1, 1, 2))
        Dim destino = Leer("Articulo_x_Proveedor_Agencia", 7904).Select("Agencia_Id = 2").Single()
        Assert.Equal("A7904", CStr(destino("Articulo_Id")))
        Assert.Equal(33.0, CDbl(destino("AxPA_Costo")))
    End Sub

    <Fact>
    Public Sub BusquedaPorNombre_DaPrecioYExistencia()
        Filas(7905, "Articulo", {"Articulo_Id", "T7905", "Articulo_Nombre", "Tornillo 7905"}, {"Articulo_Id", "C7905", "Articulo_Nombre", "Clavo 7905"})
        Filas(7905, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "T7905", "AxS_Precio1", 150.0}, {"Suc_Id", 1, "Articulo_Id", "C7905", "AxS_Precio1", 90.0})
        Filas(7905, "Articulo_x_Bodega", {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "T7905", "AxB_Existencia", 4.0})
        Dim resultado = New WCFCatalogo().Articulo_BuscarXNombre(Token(), New ParamFilter With {.Empresa = 7905, .Sucursal = 1, .Bodega = 1, .Nombre = "tornillo"}).Tables("Articulos")
        Dim fila = resultado.Rows.Cast(Of DataRow).Single()
        Assert.Equal("T7905", CStr(fila("Articulo_Id")))
        Assert.Equal(150.0, CDbl(fila("Precio")))
        Assert.Equal(4.0, CDbl(fila("Existencia")))
    End Sub

    <Fact>
    Public Sub ArticulosSinMovimiento_ConElPrecioRebajado()
        Filas(7907, "Articulo", {"Articulo_Id", "X7907", "Articulo_Nombre", "Quieto"}, {"Articulo_Id", "Y7907", "Articulo_Nombre", "Vendido"})
        Filas(7907, "Articulo_x_Bodega", {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "X7907", "AxB_Existencia", 3.0, "AxB_Fec_Ult_Venta", Today.AddDays(-100)},
              {"Suc_Id", 1, "Bodega_Id", 1, "Articulo_Id", "Y7907", "AxB_Existencia", 2.0, "AxB_Fec_Ult_Venta", Today.AddDays(-1)})
        Filas(7907, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "X7907", "AxS_Precio1", 200.0}, {"Suc_Id", 1, "Articulo_Id", "Y7907", "AxS_Precio1", 50.0})
        Dim datos As New TRegDescuento With {.Emp_Id = 7907, .Dias_Antig = 30, .Porc_Venta = 10, .Sucursales = "1"}
        Dim fila = New WCFCatalogoAux().Descuento_Generar_Datos(Token(), datos).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("X7907", CStr(fila("Articulo_Id")))
        Assert.Equal(180.0, CDbl(fila("Precio_Descuento")))
    End Sub

    <Fact>
    Public Sub ArchivoDeTexto_DeLosArticulosDelTipoCambiados()
        Filas(7908, "Articulo", {"Articulo_Id", "T7908", "Articulo_Nombre", "Tipo cinco", "Tipo_Articulo_Id", 5}, {"Articulo_Id", "U7908", "Articulo_Nombre", "Otro tipo", "Tipo_Articulo_Id", 6})
        Filas(7908, "Articulo_x_Sucursal", {"Suc_Id", 1, "Articulo_Id", "T7908", "AxS_Precio1", 150.0, "AxS_Fec_Actualizacion", Now},
              {"Suc_Id", 1, "Articulo_Id", "U7908", "AxS_Precio1", 60.0, "AxS_Fec_Actualizacion", Now})
        Dim lineas = New WCFCatalogo().Genera_Archivo_Texto(Token(), 7908, 1, Today.AddDays(-1), 5).Tables(0)
        Assert.Equal({"T7908;Tipo cinco;150"}, lineas.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Linea"))).ToArray())
    End Sub

    <Fact>
    Public Sub VariacionesDelArticulo_TomanSusCaracteristicasYPreguntas()
        Filas(7909, "Articulo", {"Articulo_Id", "B7909", "Articulo_Nombre", "Camisa", "Articulo_Variable_Conjunto", "B7909"},
              {"Articulo_Id", "V7909", "Articulo_Nombre", "Camisa roja", "Articulo_Variable_Conjunto", "B7909"})
        Filas(7909, "Caracteristica_x_Articulo", {"Articulo_Id", "B7909", "CaracterSubGrupoDet_Id", 4, "Usuario_Id", 1})
        Filas(7909, "Articulo_PregFrecuentes", {"Articulo_Id", "B7909", "PregFrec_id", 1, "PregFrec_Descripcion", "¿Talla?", "PregFrec_Orden", 1})
        Dim filtro As New ParamFilter With {.Empresa = 7909, .Articulo = "B7909", .TipoFiltro = TParam.CodigoPrincipal}
        Assert.Equal("", New WELVAVEX.ControlBussness.TCatalogo().Crear_Asociaciones_Variables(Token(), filtro, True, True))
        Assert.Equal(4, CInt(Leer("Caracteristica_x_Articulo", 7909).Select("Articulo_Id = 'V7909'").Single()("CaracterSubGrupoDet_Id")))
        Assert.Equal("¿Talla?", CStr(Leer("Articulo_PregFrecuentes", 7909).Select("Articulo_Id = 'V7909'").Single()("PregFrec_Descripcion")))
    End Sub

    <Fact>
    Public Sub ClienteFrecuente_Reiniciar_DejaLasTarjetasDelPlanSinPuntos()
        Filas(7910, "Cliente_Frecuente_Tarjeta", {"CF_Id", 1, "CF_Tarjeta_Id", "T1", "CF_Tarjeta_Punto_Gl_Ganado", 500, "CF_Tarjeta_Punto_Gl_Canjeado", 100},
              {"CF_Id", 2, "CF_Tarjeta_Id", "T2", "CF_Tarjeta_Punto_Gl_Ganado", 300, "CF_Tarjeta_Punto_Gl_Canjeado", 0})
        Assert.Equal("", New WCFCatalogo().Cliente_Frecuente_Reiniciar(Token(), 7910, 1))
        Dim tarjetas = Leer("Cliente_Frecuente_Tarjeta", 7910)
        Assert.Equal(0L, CLng(tarjetas.Select("CF_Id = 1").Single()("CF_Tarjeta_Punto_Gl_Ganado")))
        Assert.Equal(0L, CLng(tarjetas.Select("CF_Id = 1").Single()("CF_Tarjeta_Punto_Gl_Canjeado")))
        Assert.Equal(300L, CLng(tarjetas.Select("CF_Id = 2").Single()("CF_Tarjeta_Punto_Gl_Ganado")))
    End Sub

    <Fact>
    Public Sub PedidosWeb_PendientesDePrefactura_ConSusLineas()
        Filas(7911, "Inv_Pedido_Web_Encabezado", {"Suc_Id", 1, "PedidoWeb_Id", 1, "Bodega_Id", 1, "Cliente_Id", 5, "Usuario_Id", 1, "PedidoWeb_Fec_Transaccion", Now, "PedidoWeb_Procesado", False},
              {"Suc_Id", 1, "PedidoWeb_Id", 2, "Bodega_Id", 1, "Cliente_Id", 6, "Usuario_Id", 1, "PedidoWeb_Fec_Transaccion", Now, "PedidoWeb_Procesado", True})
        Filas(7911, "Inv_Pedido_Web_Detalle", {"Suc_Id", 1, "PedidoWeb_Id", 1, "Detalle_Id", 1, "Articulo_Id", "A7911", "Detalle_Cantidad", 2.0},
              {"Suc_Id", 1, "PedidoWeb_Id", 2, "Detalle_Id", 1, "Articulo_Id", "B7911", "Detalle_Cantidad", 3.0})
        Dim ds = New WCFCatalogoAux3().Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura(Token(), 7911)
        Assert.Equal(5, CInt(ds.Tables("Encabezado").Rows.Cast(Of DataRow).Single()("Cliente_Id")))
        Assert.Equal("A7911", CStr(ds.Tables("Detalle").Rows.Cast(Of DataRow).Single()("Articulo_Id")))
    End Sub
End Class
