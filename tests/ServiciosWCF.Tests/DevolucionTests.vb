Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Return of an invoice (WCFFacturacion.Devolucion_Insert → 020 TDevolucion.Insert) of a sale made
''' through WCFFacturacion.Factura_Insert. Company 23510 is this test's own.
''' </summary>
Public Class DevolucionTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroInventario)

    Private Const Emp As Integer = 23510

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    ' Return of a sale: the whole sale 80 comes back as return 81; the return is saved with its amounts
    ' negated, its 2 units go back to the warehouse's stock, and the sale's return check lists it.
    <Fact>
    Public Sub DevolucionInsert_GuardaLaDevolucionDevuelveExistenciaYLaFacturaLaMuestra()
        For Each vTabla In {"Ticket_Encabezado", "Ticket_Detalle", "Ticket_Forma_Pago", "Ticket_Cola_Acumulados", "INV_Cola_Existencias",
                            "Articulo_X_Bodega", "Factura_Devolucion", "SubDocumento"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = " & Emp)
        Next
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(Token(), New TRegArticuloXBodega With {.Emp_Id = Emp, .Suc_Id = 1, .Bodega_Id = 3, .Articulo_Id = "A-" & Emp, .Existencia = 10, .Activo = True}))
        Assert.Equal("ID:1", New WCFCatalogoAux2().SubDocumento_Insert(Token(), New TRegSubDocumento With {.Emp_Id = Emp, .Doc_Id = 3, .SubDoc_Id = 1, .Nombre = "Devolucion", .TipoConsecutivo = "NA"}))
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(Token(), FacturaInsertTests.Venta(Emp, 80L, 4))
        Assert.True(vRespuesta = "", vRespuesta)

        ' The point of sale sends the sale's header and lines back under the return's number, with the
        ' invoice it returns and the return's series and resolution as text.
        Dim vDatos = FacturaInsertTests.Venta(Emp, 81L, 4)
        With vDatos.Tables("Encabezado")
            .Columns.Add("AcumMonedero", GetType(Double))
            .Rows(0)("TipoDoc_id") = TTipoDoc.Devolucion
            .Rows(0)("SubDoc_id") = 1
            .Rows(0)("AcumMonedero") = 0
        End With
        For Each vColumna In {"AcumMonedero", "PorcMonedero", "Manejo_Costo", "Comision_Adm_Seguro", "Venta_Extraordinaria"}
            vDatos.Tables("Detalle").Columns.Add(vColumna, GetType(Double))
            vDatos.Tables("Detalle").Rows(0)(vColumna) = 0
        Next
        vDatos.Tables.Add(New DataTable("Impuestos"))
        vDatos.Tables.Add(New DataTable("Descuento"))
        vDatos.Tables.Add(FacturaInsertTests.Tabla("Devolucion", "Devolucion_Numero SubDoc_id_Factura Factura_Numero Serie_id_Factura " &
            "Resolucion_id_Factura Saldo Gastado Operacion_Id Devolucion_Efectivo Factura_Identificador_FE", "Factura_Folio_Electronico Factura_SubDoc_Tipo_Consecutivo",
            "Emp_Id", Emp, "Suc_Id", 1, "Caja_Id", 2, "SubDoc_id", 1, "TipoDoc_Factura", 1, "Suc_Factura", 1, "Caja_Factura", 2, "Factura_Id", 80L,
            "Cliente_Id", 9L, "Total", 113.0, "Cierre_Id", 4, "Serie_id", "A", "Resolucion_id", "A"))
        vRespuesta = vServicio.Devolucion_Insert(Token(), vDatos)
        Assert.True(vRespuesta = "", vRespuesta)

        Assert.Equal(-113.0, CDbl(Escalar("Select Factura_Total From Ticket_Encabezado Where Emp_Id = " & Emp & " And TipoDoc_id = 3 And Factura_Id = 81")))
        Assert.Equal(-2.0, CDbl(Escalar("Select Detalle_Cantidad From Ticket_Detalle Where Emp_Id = " & Emp & " And TipoDoc_id = 3 And Factura_Id = 81")))
        Assert.Equal(10.0, CDbl(Escalar("Select AxB_Existencia From Articulo_X_Bodega Where Emp_Id = " & Emp & " And Bodega_Id = 3")))
        Dim vDevoluciones = vServicio.Verificar_FacturaTieneDevolucion(Token(), Emp, 1, 1, 2, 80L)
        Assert.Equal({81L}, vDevoluciones.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Factura_Id"))).ToArray())
    End Sub
End Class
