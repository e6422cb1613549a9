' Runs one physical count from start to finish against the database and checks the stock it leaves
' behind. Both articles start with 10 in warehouse 3 of branch 1. A handheld transfer takes 4 of
' A1, leaving 6, and a sale takes 2 of the second article, leaving 8. The count is then taken, the
' counted quantities are saved and the count is applied. A1 counted at 12 needs an inbound
' adjustment of 6, and the sold article counted at 7 needs an outbound adjustment of 1.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' A physical count made, counted and applied through WCFInventario as the site creates it, with a
''' token from the seeded login. Companies 6400-6499 are these tests' own (one at random a run; the
''' count's work table keeps them as smallint).
''' </summary>
Public Class ConteoAplicarTests
    Implements IClassFixture(Of RegistroInventario), IClassFixture(Of RegistroFacturacion)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Sub Ejecutar(pSql As String, ParamArray pValores() As Object)
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            vComando.ExecuteNonQuery()
        End Using
    End Sub

    ' A count of two articles after a transfer out of the first (4) and a sale of the second (2), one counted
    ' over its stock and one under it: the apply makes an outbound and an inbound movement, and the stock becomes the count.
    <Fact>
    Public Sub Aplicar_AjustaLaExistenciaConEntradaYSalida()
        ' The company is picked at random from 6400 to 6499. Its rows are deleted next, so a run
        ' that repeats a number still starts clean.
        Dim vEmpresa = 6400 + New Random().Next(0, 100)
        Dim vVendido = "A-" & vEmpresa
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Articulo", "Articulo_Info", "Articulo_x_Sucursal", "Articulo_x_Bodega", "INV_Conteo_Encabezado", "INV_Conteo_Detalle", "Mov_Inventario_Encabezado", "Mov_Inventario_Detalle"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmpresa)
        Next
        For Each vArticulo In {"A1", vVendido}
            Ejecutar("Insert Into Articulo (Emp_Id, Articulo_Id, Consecutivo, Articulo_Codigo_Principal, Articulo_Nombre, Articulo_Compuesto, Articulo_Ultimo_costo, " &
                     "Articulo_Decimales, Articulo_DevuelveProveedor, Articulo_Aplica_Lote, Articulo_Vence, Articulo_Dias_Vence, Articulo_Activo) " &
                     "Values (@p0, @p1, 1, @p1, 'Tornillo', 0, 3, 0, 1, 0, 0, 0, 1)", vEmpresa, vArticulo)
            Ejecutar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Servicio_Externo) Values (@p0, @p1, 'Tornillo', 0)", vEmpresa, vArticulo)
            Ejecutar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AXS_Costo_Actual, AXS_Precio1, AxS_Activo, AxS_Activo_Venta) Values (@p0, 1, @p1, 4, 9, 1, 1)", vEmpresa, vArticulo)
            ' Both articles start with 10 in stock, 10 firm and nothing committed in warehouse 3
            ' of branch 1, the warehouse the count covers.
            Ejecutar("Insert Into Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AXB_Existencia, AxB_Existencia_Firme, AxB_Comprometido, AxB_Activo) Values (@p0, 1, 3, @p1, 10, 10, 0, 1)", vEmpresa, vArticulo)
        Next
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        ' {0} is filled with 0 for the insert and with the new movement's number for the apply, so
        ' both handheld calls describe the same movement.
        Dim vTraslado = vLlave & "|" & vEmpresa & "|1|3|{0}|3|1|1|2|3|16|16|24|Traslado|GU|0|0|0|1"
        Dim vLinea = "A1|0|4|0|4|4|4|6|16|4|4|GU|0|0|1"
        Dim vMovimiento = New WCFHandheld().Movimiento_Insert_HandHeld(String.Format(vTraslado, 0), vLinea)
        Assert.StartsWith("ID:", vMovimiento)
        Assert.Equal("", New WCFHandheld().Movimiento_Aplicar_HandHeld(String.Format(vTraslado, vMovimiento.Substring(3)), vLinea))
        ' The sale runs before the count is taken, so the count starts from the stock left after
        ' it.
        Assert.Equal("", New WCFFacturacion().Factura_Insert(vLlave, FacturaInsertTests.Venta(vEmpresa, 1L, 4)))
        ' The count request names warehouse 3, branch 1 and both articles. Its answer, 1, is the
        ' count number used below.
        Assert.Equal("1", vServicio.ConteoProductos_Toma_Fisica(vLlave, "<?xml version=""1.0""?><Toma><Empresa v=""" & vEmpresa & """/><Bodega v=""3""/>" &
                                                                 "<Sucursales v=""1""/><Artículo v=""A1""/><Artículo v=""" & vVendido & """/></Toma>"))

        Dim vContados As New DataTable()
        For Each vColumna In {"Emp_Id", "Suc_Id", "Bodega_Id", "Tipo", "Conteo_Id", "Articulo_Id", "Conteo", "Estado"}
            vContados.Columns.Add(vColumna, GetType(Object))
        Next
        ' A1, now at 6, is counted at 12, and the sold article, now at 8, is counted at 7: one
        ' over its stock and one under.
        vContados.Rows.Add(vEmpresa, 1, 3, 0, 1, "A1", 12, "GU")
        vContados.Rows.Add(vEmpresa, 1, 3, 0, 1, vVendido, 7, "GU")
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vContados)
        Assert.Equal("", vServicio.ConteoProductos_Guardar_Cambios_Detalle(vLlave, vDatos, 1))

        Dim vRegistro As New TRegConteoProducto()
        vRegistro.Emp_id = vEmpresa : vRegistro.Suc_id = 1 : vRegistro.Bodega_id = 3 : vRegistro.Tipo = 0 : vRegistro.Conteo_id = 1 : vRegistro.Usuario_Aplica = 1
        ' The apply's answer lists the outbound adjustment and then the inbound one, separated by
        ' vbCr.
        Assert.Equal("OK=Se aplicó correctamente el Conteo por Toma Física y se generó ajuste por: " & vbCr & "Salida de Inventario número 3" & vbCr &
                     ", Entrada de Inventario número 2", vServicio.ConteoProductos_Aplicar(vLlave, vRegistro))
        ' Once the count is applied, no unapplied count is left for this warehouse, type and count
        ' number.
        Assert.False(vServicio.ConteoProductos_Existe_Sin_Aplicar(vLlave, vEmpresa, 1, 3, 0, 1))
        ' The stock now equals each counted quantity.
        Assert.Equal(12.0, vServicio.Articulo_ListKey(vLlave, vEmpresa, 1, 3, "A1").Existencia)
        Assert.Equal(7.0, vServicio.Articulo_ListKey(vLlave, vEmpresa, 1, 3, vVendido).Existencia)
    End Sub
End Class
