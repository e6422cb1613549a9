Imports WELVAVEX.Inventario
Imports Xunit

''' <summary>Inventory movements (issue 88): companies 28100-28199.</summary>
Public Class Mends88H1Tests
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
        vEncabezado.Rows.Add(pEmpresa, 1, 1, 0, 1, 1, 0, 0, 1, Today, Today, Today, Today, Today, Today, Today,
                             40.0, 40.0, 60.0, "Ajuste", "GU", False, False, False, 1, 0, 0, "")
        Dim vDetalle = vMov.Detalle.Clone()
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

        Dim vMov As New TMovimiento(Conexion(), True)
        vMov.Data = vDatos
        Assert.True(vMov.Aplicar(), vMov.MSG_Error)
        Assert.Equal(New Date(1900, 1, 1), CDate(Escalar("Select Lote_Fecha_Vencimiento From Mov_Inventario_Detalle_lote Where Emp_Id = @p0 And Lote_Numero = 'L88'", vEmpresa)))
    End Sub

    <Fact>
    Public Sub RemoveSinTrans_BorraTambienLosLotesDelMovimiento()
        Dim vEmpresa = Empresa_Nueva()
        Dim vDatos = Ajuste_Guardado(vEmpresa, "B88")
        Dim vMovId = CInt(vDatos.Tables("Encabezado").Rows(0)("Mov_Id"))
        Escalar("Insert Into Mov_Inventario_Detalle_lote (Emp_Id, Suc_Id, Bodega_Id, Mov_Id, Articulo_Id, Lote_Numero, Lote_Cantidad) Values (@p0, 1, 1, @p1, 'B88', 'L1', 4)", vEmpresa, vMovId)

        Dim vMov As New TMovimiento(Conexion(), True)
        With vMov.Col
            .Emp_Id = vEmpresa
            .Suc_Id = 1
            .Bodega_Id = 1
            .Mov_Id = vMovId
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
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", vEmpresa}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Orden_Id", 0L}, {"Prov_Id", 3}, {"Agencia_Id", 1}, {"Orden_Descuento_Global", 0.0},
            {"Orden_Observacion", ""}, {"Orden_Costo_Bruto", 60.0}, {"Orden_Descuento", 0.0}, {"Orden_Impuesto", 0.0}, {"Orden_Gasto", 0.0},
            {"Orden_Bonificacion_Monto", 0.0}, {"Orden_Costo_Neto", 60.0}, {"Orden_Estado", "GU"}, {"Orden_Consignacion", False}, {"Orden_Fecha_Crea", Today},
            {"Orden_Usuario_Crea", 1}, {"Orden_Fecha_Aplica", Today}, {"Orden_Usuario_Aplica", 1}, {"Orden_Fecha_Anula", Today}, {"Orden_Usuario_Anula", 0},
            {"Orden_Tipo_Transito", "N"}, {"Prov_distribuye", False}, {"Orden_Fecha_Entrada_Estimada", Today}, {"Orden_Descuento_Financiero", 0.0},
            {"Orden_Dias_Descuento_Financiero", 0}, {"Orden_Estado_Interfaz", DBNull.Value}}
        For Each vValor In vValores
            vEncabezado.Columns.Add(vValor.Key, If(IsDBNull(vValor.Value), GetType(String), vValor.Value.GetType()))
        Next
        vEncabezado.Rows.Add(vValores.Values.ToArray())
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vDatos.Tables.Add(New DataTable("Detalle"))

        Dim vOrden As New TOrdenLocal(Conexion())
        vOrden.Data = vDatos
        Assert.True(vOrden.Insert(), vOrden.MSG_Error)
        Assert.Equal("NA", Escalar("Select Orden_Estado_Interfaz From Orden_Local_Encabezado Where Emp_Id = @p0 And Orden_Id = @p1", vEmpresa, vOrden.Col.Orden_Id))
    End Sub
End Class
