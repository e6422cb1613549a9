' Tests TMovimiento, TOrdenLocal and one TOrdenDetalle scan against SQL Server, each on a random
' company from 28100 to 28199. Ajuste_Guardado saves a stock adjustment through TMovimiento.Insert
' and returns the DataSet it used, which later calls reuse. Aplicar reads that DataSet with a lot
' table added, and RemoveSinTrans takes the Mov_Id that Insert wrote back into its header row.
' Other tests seed tables with Escalar from the Base module and read the stored values after the
' call.
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas
Imports Xunit

''' <summary>Inventory movements and purchase orders: companies 28100-28199.</summary>
Public Class MovimientoYOrdenTests
    ''' <summary>
    ''' A Random shared by the class is used under SyncLock, since Random is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly _Azar As New Random()

    Private Function Empresa_Nueva() As Integer
        SyncLock _Azar
            Return 28100 + _Azar.Next(0, 100)
        End SyncLock
    End Function

    ''' <summary>A saved stock adjustment (type 1) of 4 units of one article, as the service inserts it.</summary>
    Private Function Ajuste_Guardado(pEmpresa As Integer, pArticulo As String) As DataSet
        Dim vMov As New TMovimiento(Conexion(), True)
        Dim vEncabezado = vMov.Encabezado.Clone()
        ' Rows.Add fills columns by position, so these values must follow the column order of the
        ' cloned Encabezado. Mov_Id goes in as 0, and Insert puts the new id back into this row.
        vEncabezado.Rows.Add(pEmpresa, 1, 1, 0, 1, 1, 0, 0, 1, Today, Today, Today, Today, Today, Today, Today,
                             40.0, 40.0, 60.0, "Ajuste", "GU", False, False, False, 1, 0, 0, "")
        Dim vDetalle = vMov.Detalle.Clone()
        ' The same positional rule holds for the detail: the values follow the Detalle column
        ' order, with the article code sixth and state GU last.
        vDetalle.Rows.Add(pEmpresa, 1, 1, 0, 1, pArticulo, "Articulo 88", Today, 0.0, 4.0, 0.0, 0.0, 4.0,
                          10.0, 10.0, 15.0, 40.0, 10.0, 10.0, "GU")
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vDatos.Tables.Add(vDetalle)
        vMov.Data = vDatos
        Assert.True(vMov.Insert(), vMov.MSG_Error)
        Return vDatos
    End Function

    <Fact>
    Public Sub Aplicar_LoteSinFechaDeExpiracion_SeGuardaCon1900()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDatos = Ajuste_Guardado(vEmpresa, "A88")
        ' The handheld's lot shape with an empty expiration and no Fecha_Vencimiento column.
        Dim vLotes As New DataTable("DataMatrix")
        vLotes.Columns.Add("Articulo_Id", GetType(String))
        vLotes.Columns.Add("Lote", GetType(String))
        vLotes.Columns.Add("Cantidad", GetType(Double))
        vLotes.Columns.Add("Fecha_Expiracion", GetType(String))
        vLotes.Rows.Add("A88", "L88", 4.0, "")
        vDatos.Tables.Add(vLotes)

        ' A new TMovimiento applies the saved adjustment from the same DataSet, which now holds
        ' the lot table as well.
        Dim vMov As New TMovimiento(Conexion(), True)
        vMov.Data = vDatos
        Assert.True(vMov.Aplicar(), vMov.MSG_Error)
        ' The empty expiration is expected back as the 1900 date, found by lot number L88.
        Assert.Equal(New Date(1900, 1, 1), CDate(Escalar("Select Lote_Fecha_Vencimiento From Mov_Inventario_Detalle_lote Where Emp_Id = @p0 And Lote_Numero = 'L88'", vEmpresa)))
    End Sub

    <Fact>
    Public Sub RemoveSinTrans_BorraTambienLosLotesDelMovimiento()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDatos = Ajuste_Guardado(vEmpresa, "B88")
        Dim vMovId = CInt(vDatos.Tables("Encabezado").Rows(0)("Mov_Id"))
        ' The lot row is written directly, so RemoveSinTrans has a lot to delete along with the
        ' header.
        Escalar("Insert Into Mov_Inventario_Detalle_lote (Emp_Id, Suc_Id, Bodega_Id, Mov_Id, Articulo_Id, Lote_Numero, Lote_Cantidad) Values (@p0, 1, 1, @p1, 'B88', 'L1', 4)", vEmpresa, vMovId)

        Dim vMov As New TMovimiento(Conexion(), True)
        With vMov.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Bodega_Id = 1
            .Mov_Id = vMovId
            ' Col carries only the key and Tipo_Ajuste 1, the same adjustment type Ajuste_Guardado
            ' saved.
            .Tipo_Ajuste = 1
        End With
        Assert.True(vMov.RemoveSinTrans(), vMov.MSG_Error)

        Assert.Equal(0, CInt(Escalar("Select Count(*) From Mov_Inventario_Encabezado Where Emp_Id = @p0 And Mov_Id = @p1", vEmpresa, vMovId)))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Mov_Inventario_Detalle_lote Where Emp_Id = @p0 And Mov_Id = @p1", vEmpresa, vMovId)))
    End Sub

    <Fact>
    Public Sub OrdenLocal_Insert_EstadoInterfazNulo_TomaElDeLaTabla()
        Dim vEmpresa = Empresa_Nueva()
        Dim vEncabezado As New DataTable("Encabezado")
        ' Column names and row values come from one dictionary. Enumerating its pairs and its
        ' Values gives the same order, so each value lands in its own column.
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", vEmpresa}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Orden_Id", 0L}, {"Prov_Id", 3}, {"Agencia_Id", 1}, {"Orden_Descuento_Global", 0.0},
            {"Orden_Observacion", ""}, {"Orden_Costo_Bruto", 60.0}, {"Orden_Descuento", 0.0}, {"Orden_Impuesto", 0.0}, {"Orden_Gasto", 0.0},
            {"Orden_Bonificacion_Monto", 0.0}, {"Orden_Costo_Neto", 60.0}, {"Orden_Estado", "GU"}, {"Orden_Consignacion", False}, {"Orden_Fecha_Crea", Today},
            {"Orden_Usuario_Crea", 1}, {"Orden_Fecha_Aplica", Today}, {"Orden_Usuario_Aplica", 1}, {"Orden_Fecha_Anula", Today}, {"Orden_Usuario_Anula", 0},
            {"Orden_Tipo_Transito", "N"}, {"Prov_distribuye", False}, {"Orden_Fecha_Entrada_Estimada", Today}, {"Orden_Descuento_Financiero", 0.0},
            {"Orden_Dias_Descuento_Financiero", 0}, {"Orden_Estado_Interfaz", DBNull.Value}}
        For Each vValor In vValores
            ' A DBNull value has no useful type of its own, so its column is typed String. Every
            ' other column takes the type of its value.
            vEncabezado.Columns.Add(vValor.Key, If(IsDBNull(vValor.Value), GetType(String), vValor.Value.GetType()))
        Next
        vEncabezado.Rows.Add(vValores.Values.ToArray())
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vDatos.Tables.Add(New DataTable("Detalle"))

        Dim vOrden As New TOrdenLocal(Conexion())
        vOrden.Data = vDatos
        ' Insert leaves the new order id in Col.Orden_Id, which is used below to find the row. The
        ' null Orden_Estado_Interfaz is expected to come out stored as NA.
        Assert.True(vOrden.Insert(), vOrden.MSG_Error)
        Assert.Equal("NA", Escalar("Select Orden_Estado_Interfaz From Orden_Local_Encabezado Where Emp_Id = @p0 And Orden_Id = @p1", vEmpresa, vOrden.Col.Orden_Id))
    End Sub

    <Fact>
    Public Sub OrdenDetalle_Scanea_DosVeces_DejaElImpuestoDelArticulo()
        Dim vEmpresa = Empresa_Nueva()
        ' A fresh code per run keeps this article apart from rows left by earlier runs that drew
        ' the same company.
        Dim vCodigo = "S88-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vArticulo As New WELVAVEX.Catalogos.TArticulo(Conexion())
        vArticulo.Col.Initialize()
        vArticulo.Col.Emp_Id = vEmpresa
        vArticulo.Col.Articulo_Id = vCodigo
        vArticulo.Col.Nombre = "Escaneado 88"
        vArticulo.Col.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Col.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.True(vArticulo.Insert(), vArticulo.MSG_Error)
        ' Supplier 5, agency 1, warehouse 1 of branch 1, and one purchase tax of 13%.
        Escalar("Insert Into Articulo_x_Proveedor_Agencia (Emp_Id, Articulo_Id, Prov_Id, Agencia_Id, AxPA_Parte, AxPA_Costo, AxPA_Desc_Financiero, AxPA_Desc_Comercial, AxPA_Disponible, " &
                "AxPA_Factor_Empaque, AxPA_Impuesto_Especifico, AxPA_Monto_Estiba, AxPA_Bonificacion_Monto, AxPA_Precio_Maximo) Values (@p0, @p1, 5, 1, '', 200, 0, 0, 1, 1, 0, 0, 0, 0)", vEmpresa, vCodigo)
        Escalar("Insert Into Articulo_x_Proveedor (Emp_Id, Articulo_Id, Prov_Id, Prov_Parte, Prov_Principal, Prov_costo, Prov_Desc_Financiero, Prov_Desc_Comercial, Prov_Disponible, " &
                "Prov_Factor_Empaque, Prov_Impuesto_Especifico, Prov_Monto_Estiba, Prov_Bonificacion_Monto, Prov_Precio_Maximo) Values (@p0, @p1, 5, '', 1, 200, 0, 0, 1, 1, 0, 0, 0, 0)", vEmpresa, vCodigo)
        Escalar("Insert Into Articulo_x_Compra (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxC_Existencia_Total, AxC_Transito, AxC_Promedio_Diario, AxC_Promedio_Diario_60, AxC_Promedio_Diario_90, " &
                "AxC_Promedio_Estacion, AxC_Promedio_Utilidad_Diario, AxC_ABC, AxC_ABC_Auto, AxC_Activo, AxC_Rotacion_Dias, AxC_Rotacion_Maximo, AxC_Rotacion_Minimo, AxC_Fec_Actualizacion, " &
                "AxC_Cantidad_Minima) Values (@p0, 1, 1, @p1, 0, 0, 0, 0, 0, 0, 0, '0', '0', 1, 0, 0, 0, GetDate(), 0)", vEmpresa, vCodigo)
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Fec_Ult_Compra, AxB_Cant_Ult_Compra) Values (@p0, 1, 1, @p1, 0, GetDate(), 0)", vEmpresa, vCodigo)
        Escalar("Insert Into Impuesto_Articulo (Emp_id, Articulo_Id, Impuesto_id) Values (@p0, @p1, 1)", vEmpresa, vCodigo)
        ' The tax rate row belongs to the company and branch rather than to the article, so it is
        ' added only when absent. Its 13 is the percentage Scanea must return.
        If CInt(Escalar("Select Count(*) From Impuesto_Sucursal Where Emp_id = @p0 And Impuesto_id = 1 And Suc_Id = 1", vEmpresa)) = 0 Then
            Escalar("Insert Into Impuesto_Sucursal (Emp_id, Impuesto_id, Suc_Id, Impuesto_Porcentaje, Impuesto_Aplica_Compra) Values (@p0, 1, 1, 13, 1)", vEmpresa)
        End If

        Dim vLinea As New TOrdenDetalle(Conexion())
        vLinea.Col = New TRegOrdenDetalle With {.Emp_id = vEmpresa, .Suc_id = 1, .Bod_id = 1, .Prov_id = 5, .Art_id = vCodigo, .Agencia = 1}
        Assert.True(vLinea.Scanea(False), vLinea.Col.MsgError)
        ' A rescan of the same line, as the screen sends it back, keeps 13%.
        Assert.True(vLinea.Scanea(False), vLinea.Col.MsgError)
        ' Porc_Impuesto is read after the second scan, so the check covers a line sent back with
        ' its tax already set.
        Assert.Equal(13.0, CDbl(vLinea.Col.Porc_Impuesto))
    End Sub
    <Fact>
    Public Sub OrdenLocal_CantidadPendiente_RestaLoRecibidoYLoCancelado()
        Dim vEmpresa = Empresa_Nueva()
        ' Next(100000, 999999) gives an order id from 100000 to 999998, which keeps this detail
        ' row apart from other runs.
        Dim vOrdenId = New Random().Next(100000, 999999)
        ' 10 ordered plus 2 bonus; 4 and 1 of them received and 1 cancelled: 5 + 1 still pending.
        Escalar("Insert Into Orden_Local_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Bonifica, Detalle_Recibido, " &
                "Detalle_Recibido_Bonifica, Detalle_Cancelado, Detalle_Estado) Values (@p0, 1, @p1, 1, 'P88', 10, 2, 4, 1, 1, 'AP')", vEmpresa, vOrdenId)

        Dim vOrden As New TOrdenLocal(Conexion())
        vOrden.Col.Emp_Id = vEmpresa
        vOrden.Col.Suc_Id = 1
        vOrden.Col.Orden_Id = vOrdenId
        Assert.True(vOrden.Devuelve_Cantidad_Pendiente(), vOrden.MSG_Error)
        ' Pending is 10 + 2 ordered and bonus, minus 4 + 1 received, minus 1 cancelled, which
        ' gives 6, read from the Pendiente column of the Transito table.
        Assert.Equal(6.0, CDbl(vOrden.Data.Tables("Transito").Rows(0)("Pendiente")))
    End Sub
End Class
