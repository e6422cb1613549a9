Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The WCFInventarioAux and WCFHandheld jobs the other Inventario tests leave out, through the
''' services as the site creates them, with a token from the seeded login. Companies 2230-2249.
''' </summary>
Public Class InventarioAuxJobsTests
    Implements IClassFixture(Of RegistroInventario)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' A CEDI sub-order: a header with every column the loader reads filled in (Record_Load takes no
    ' NULLs) and one line of a known article (the loader refuses a sub-order without lines).
    Private Shared Sub Despacho(pEmp As Integer, pEstadoDespacho As String)
        Escalar("Delete From Inv_Despacho_Tiempo Where Emp_Id = @p0", pEmp)
        Escalar("Delete From Inv_Despacho_Detalle Where Emp_Id = @p0", pEmp)
        Escalar("Delete From Inv_Despacho_Encabezado Where Emp_Id = @p0", pEmp)
        Escalar("Delete From Articulo_Info Where Emp_Id = @p0", pEmp)
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, 'A-1', 'Arroz')", pEmp)
        Escalar("Insert Into Inv_Despacho_Detalle (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad_Pedida, Detalle_Estado) " &
                "Values (@p0, 1, 2, 7, 1, 1, 'A-1', 5, 'PE')", pEmp)
        Escalar("Insert Into Inv_Despacho_Encabezado (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Bodega_CEDI, Guia_id, Cliente_Id, Desp_Tipo, " &
                "Desp_Subtotal, Desp_Descuento, Desp_Impuesto, Desp_Total, Desp_Precio_Total, Desp_Comentario, Desp_Estado, Desp_Original_Lineas, " &
                "Desp_Original_Cantidad, Desp_Despachado_Lineas, Desp_Despachado_Cantidad, Desp_Fecha_Prepara, Desp_Usuario_Prepara, Desp_Fecha_Auditoria, " &
                "Desp_Usuario_Auditoria, Desp_Fecha_Aplicado, Desp_Usuario_Aplica, Desp_Fecha_Transporte, Desp_Fecha_Recibido, Desp_Fecha_Anulado, " &
                "Desp_Usuario_Anula, Desp_Fecha_Activado, Desp_Usuario_Activa, Desp_Impreso, Desp_Impreso_Fecha, Desp_Usuario_Despacha, " &
                "Desp_Estado_Despacho, Desp_Usuario_Conteo, Desp_Fecha_Fin_Preparado) Values (@p0, 1, 2, 7, 1, 1, 0, 0, 1, 100, 0, 13, 113, 113, " &
                "'Pedido ' + Cast(@p0 As varchar(10)), 'PE', 1, 5, 0, 0, @p1, 1, @p1, 0, @p1, 0, @p1, @p1, @p1, 0, @p1, 0, 0, @p1, 0, @p2, 0, @p1)",
                pEmp, New Date(2031, 5, 1), pEstadoDespacho)
    End Sub

    ' CEDI dispatch: a sub-order is read back by its five-part key with its header.
    <Fact>
    Public Sub Despacho_SeLeePorSuLlave()
        Despacho(2230, "NO")
        Dim vDatos = New WCFInventarioAux().Despacho_ListKey(Token(), 2230, 1, 2, 7, 1)
        Assert.Equal("Pedido 2230", vDatos.Tables("Encabezado").Rows(0)("Desp_Comentario"))
        Assert.Equal("Arroz", vDatos.Tables("Detalle").Rows(0)("Articulo_Nombre"))
    End Sub

    ' Dispatch times: starting the preparation writes the history line, read by its key, and marks
    ' the header started; a second start is refused.
    <Fact>
    Public Sub DespachoTiempo_IniciaUnaVez()
        Despacho(2231, "NO")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        Dim vTiempo As New TRegDespachoTiempo With {.Emp_Id = 2231, .CEDI_Id = 1, .Suc_Id = 2, .Pedido_Id = 7, .SubPedido_Id = 1,
            .Estado = "IN", .Usuario = "admin", .Password = "Welvavex1"}
        Assert.Equal("", vServicio.Inv_Despacho_Tiempo_Insert(vLlave, vTiempo))
        Assert.Equal("IN", Escalar("Select Desp_Estado_Despacho From Inv_Despacho_Encabezado Where Emp_Id = 2231"))
        Assert.Equal("IN", vServicio.Inv_Despacho_Tiempo_ListKey(vLlave, 2231, 1, 2, 7, 1, 1).Estado)
        Assert.Equal("El SubPedido, ya INICIO su preparacion!", vServicio.Inv_Despacho_Tiempo_Insert(vLlave, vTiempo))
    End Sub

    ' Handheld lookups: the trucks of a company come back as "id|name~".
    <Fact>
    Public Sub HandHeld_Camiones()
        Escalar("Delete From Camion Where Emp_Id = 2232")
        Escalar("Insert Into Camion (Emp_Id, Camion_Id, Suc_Id, Camion_Nombre, Camion_Peso_Maximo, Camion_Volumen, Camion_Fec_Actualizacion) Values (2232, 3, 1, 'Volvo', 1, 1, @p0)", New Date(2031, 5, 1))
        Assert.Equal("3|Volvo~", New WCFHandheld().Camion_List_HandHeld(Token() & "|2232|1"))
    End Sub

    ' Handheld transport guides: a guide the handheld creates is read back with its truck and seal.
    <Fact>
    Public Sub HandHeld_Guia_IdaYVuelta()
        Escalar("Delete From Inv_Guia_Detalle Where Emp_Id = 2233")
        Escalar("Delete From Inv_Guia_Encabezado Where Emp_Id = 2233")
        Dim vLlave = Token()
        Dim vServicio As New WCFHandheld()
        Assert.Equal("ID:1", vServicio.Guia_Insert_HandHeld(vLlave & "|2233|0|4|2|3|1|1|M-2233|Nota|1", "1|7|1|2|1|0|2"))
        Assert.StartsWith("4|3|2|M-2233|Nota|", vServicio.Guia_ListKey_HandHeld(vLlave & "|2233|1"))
    End Sub
    ' Special orders: an order takes the next number of its branch and is read back by it.
    <Fact>
    Public Sub PedidoEspecial_IdaYVuelta()
        Escalar("Delete From INV_Pedidos_Esp_Detalle Where Emp_Id = 2235")
        Escalar("Delete From INV_Pedidos_Esp_Encabezado Where Emp_Id = 2235")
        Dim vPedido As New Data.DataSet
        Dim vEncabezado = vPedido.Tables.Add("Encabezado")
        For Each vColumna In {"Emp_Id", "Suc_Id", "Cliente_Id", "Pedido_Estado", "Pedido_Usuario_Crea", "Pedido_Usuario_Aplica", "Pedido_Fecha_Vencimiento"}
            vEncabezado.Columns.Add(vColumna, If(vColumna = "Pedido_Estado", GetType(String), If(vColumna = "Pedido_Fecha_Vencimiento", GetType(Date), GetType(Integer))))
        Next
        vEncabezado.Rows.Add(2235, 1, 9, "PE", 1, 0, New Date(2031, 6, 1))
        Dim vDetalle = vPedido.Tables.Add("Detalle")
        vDetalle.Columns.Add("Articulo_Id") : vDetalle.Columns.Add("Articulo_Nombre") : vDetalle.Columns.Add("Detalle_TipoLinea") : vDetalle.Columns.Add("Detalle_Cantidad", GetType(Double))
        vDetalle.Rows.Add("A-1", "Arroz", "N", 2.0)
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        Assert.Equal("ID:1", vServicio.Pedidos_Esp_Insert(vLlave, vPedido))
        Assert.Equal("ID:2", vServicio.Pedidos_Esp_Insert(vLlave, vPedido))
        Assert.Equal(9L, CLng(vServicio.Pedidos_Esp_ListKey(vLlave, 2235, 1, 2).Tables("Encabezado").Rows(0)("Cliente_Id")))
    End Sub
End Class
