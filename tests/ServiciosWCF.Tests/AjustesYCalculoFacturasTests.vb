Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The inventory adjustments and the import-costing invoices, through
''' WCFInventario as the site creates it, with a token from the seeded login. Companies 86500-86599
''' from a random start.
''' </summary>
Public Class AjustesYCalculoFacturasTests
    Implements IClassFixture(Of RegistroInventario)

    Private Shared _Ultima As Integer = 86500 + New Random().Next(0, 90)

    Private Shared Function Empresa_Nueva() As Integer
        Return Threading.Interlocked.Increment(_Ultima)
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

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' A table of one row with the columns and values given in pairs.
    Private Shared Function Tabla(pNombre As String, ParamArray pValores() As Object) As Data.DataTable
        Dim vTabla As New Data.DataTable(pNombre)
        For i = 0 To pValores.Length - 1 Step 2
            vTabla.Columns.Add(CStr(pValores(i)), pValores(i + 1).GetType())
        Next
        Dim vFila = vTabla.NewRow()
        For i = 0 To pValores.Length - 1 Step 2
            vFila(CStr(pValores(i))) = pValores(i + 1)
        Next
        vTabla.Rows.Add(vFila)
        Return vTabla
    End Function

    ' A production adjustment of warehouse pBodega: finished good P1 made of 2 of component C1.
    Private Shared Function Ajuste_Produccion(pEmp As Integer, pBodega As Integer) As Data.DataSet
        Dim vDatos As New Data.DataSet
        vDatos.Tables.Add(Tabla("Composicion", "Emp_Id", pEmp, "Suc_Id", 1, "Bodega_Id", pBodega, "Detalle_Id", 1, "Articulo_Id", "P1",
                                "Articulo_Id_Primario", "C1", "Ajuste_Composicion_Cantidad", 2.0, "Ajuste_Cantidad", 3.0, "Ajuste_Existencia", 0.0, "Ajuste_Costo", 10.0))
        vDatos.Tables.Add(Tabla("Encabezado", "Emp_Id", pEmp, "Suc_Id", 1, "Bodega_Id", pBodega, "Usuario_Id", 1, "Ajuste_Fecha", Today,
                                "Ajuste_Fecha_Aplicado", Today, "Ajuste_Fecha_Anulado", Today, "Ajuste_Fecha_Ingreso", Today, "Ajuste_Comentario", "Produccion",
                                "Ajuste_Estado", "GU", "Ajuste_Usuario_Anula", 0, "Ajuste_Usuario_Aplica", 0))
        vDatos.Tables.Add(Tabla("Detalle", "Articulo_Id", "P1", "Ajuste_Cantidad", 3.0, "Existencia", 0.0, "Ajuste_Costo", 10.0))
        Dim vLotes = Tabla("Lotes", "Codigo_Padre", "P1", "Articulo_Id", "C1", "Lote", "L1", "Cantidad", 1.0, "Vence", "False", "Fecha_Vencimiento", Today)
        vLotes.Rows.Clear()
        vDatos.Tables.Add(vLotes)
        Return vDatos
    End Function

    ' Production adjustments are numbered per warehouse, so warehouses 1 and 2 both hold adjustment 1:
    ' deleting the one of warehouse 1 leaves the composition of warehouse 2's adjustment in place.
    <Fact>
    Public Sub AjusteProduccion_BorrarEnUnaBodega_DejaLaComposicionDeLaOtra()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        For Each vTabla In {"Ajuste_Produccion_Encabezado", "Ajuste_Produccion_Detalle", "Ajuste_Produccion_Detalle_Composicion"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmp)
        Next
        Dim vServicio As New WCFInventario()
        Assert.Equal("ID:1", vServicio.Ajuste_Insert(vLlave, Ajuste_Produccion(vEmp, 1)))
        Assert.Equal("ID:1", vServicio.Ajuste_Insert(vLlave, Ajuste_Produccion(vEmp, 2)))

        Assert.Equal("", vServicio.Ajuste_Delete(vLlave, vEmp, 1, 1, 1))

        Assert.Equal(1, CInt(Escalar("Select Count(*) From Ajuste_Produccion_Detalle_Composicion Where Emp_Id = @p0 And Bodega_Id = 2 And Ajuste_Id = 1", vEmp)))
    End Sub

    ' A cost adjustment saved again with lines that cannot be written (the client left out the
    ' price-change flag) is refused and keeps the line it had, instead of being left without lines.
    <Fact>
    Public Sub AjusteCosto_ModificarConLineaQueNoSeGuarda_ConservaElDetalle()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        Dim vLinea = Tabla("Detalle", "Suc_Id_Detalle", 1, "Articulo_id", "A1", "Articulo_Existencia", 5.0, "Detalle_Costo_Actual", 10.0, "Detalle_Costo_Nuevo", 12.0,
                           "Detalle_Diferencia_Costo", 2.0, "Detalle_Codigo_Hijo", "", "Detalle_Codigo_Padre", "", "Detalle_Hijo_Hereda_Precio", False,
                           "Detalle_Considera_Existencia", True, "Detalle_Factor_Unitario", 1, "Detalle_Modifica_Precio", False)
        Dim vAjuste As New TRegAjusteCosto With {.Emp_Id = vEmp, .Suc_Id = 1, .Tipo = 1, .Comentario = "Costo", .Estado = "GU", .Usuario_Crea = 1, .Fecha_Crea = Now,
            .Detalle = New Data.DataSet}
        vAjuste.Detalle.Tables.Add(vLinea)
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Ajuste_Costo_Insert(vLlave, vAjuste)
        Assert.StartsWith("ID:", vRespuesta)
        vAjuste.Ajuste_Id = CLng(vRespuesta.Substring(3))

        vLinea.Columns.Remove("Detalle_Modifica_Precio")
        Assert.NotEqual("", vServicio.Ajuste_Costo_Update(vLlave, vAjuste))

        Assert.Equal(1, CInt(Escalar("Select Count(*) From Inv_Ajuste_Costo_Detalle Where Emp_Id = @p0 And Suc_Id = 1 And Ajuste_Id = @p1", vEmp, vAjuste.Ajuste_Id)))
    End Sub

    ' The invoices of a local slip's costing saved with a row that cannot be written (no expense
    ' column) answer the insert's error, not the empty text of a save that worked.
    <Fact>
    Public Sub CalculoFacturasLocales_FilaQueNoSeGuarda_DevuelveError()
        Dim vEmp = Empresa_Nueva()
        Dim vDatos As New Data.DataSet
        vDatos.Tables.Add(Tabla("Facturas", "Emp_Id", vEmp, "Suc_Id", 1, "Bodega_Id", 1, "Boleta_Id", 1, "Factura_Id", 1L, "Moneda_id", 1, "prov_id", 1,
                                "Factura_tipo_id", 1, "Factura_cxp", False, "Factura_subtotal_gravado", 100.0, "Factura_subtotal_exento", 0.0,
                                "Factura_desc_gravado", 0.0, "Factura_desc_exento", 0.0, "Factura_impuesto", 13.0, "Factura_total", 113.0, "Factura_fecha", Today))
        Assert.NotEqual("", New WCFInventario().Calculo_GuardarFacturas_Locales(Token(), vEmp, 1, 1, vDatos))
    End Sub
End Class
