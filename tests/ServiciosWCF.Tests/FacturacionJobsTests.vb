Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Further jobs of WCFFacturacion, WCFPreventa and WCFCuentasXCobrar, through the services as the
''' site creates them, with a token from the seeded login. Companies 15110-15129 are these tests' own.
''' </summary>
Public Class FacturacionJobsTests
    Implements IClassFixture(Of RegistroFacturacion)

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

    ' Card payments: an approved card sale recorded for an invoice is listed among its card payments.
    <Fact>
    Public Sub PagoTarjeta_LaVentaAprobadaSeListaEnLaFactura()
        Escalar("Delete From sckTarjeta_Autorizada Where Emp_Id = 15110")
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        Dim vPago As New TRegsckTarjeta_Autorizada With {.Entidad = "LOGIN", .Emp_Id = 15110, .TipoDoc_id = CType(1, TTipoDoc), .Suc_Id = 1,
            .Caja_Id = 2, .Factura_Id = 501, .Trans_id = "AV", .Tarjeta = "4111", .Nombre = "Visa 15110", .Total = 4500, .Referencia = "R15110", .Autorizacion = "A77"}
        Assert.Equal("ID:1", vServicio.sckTarjeta_Insert(vLlave, vPago))

        Dim vFila = vServicio.Obtiene_FormasPago_Tarjeta(vLlave, 15110, 1, 1, 2, 501).Tables("FormasPagoTarjetas").Rows(0)
        Assert.Equal("A77", CStr(vFila("Aprovacion")))
        Assert.Equal(4500.0, CDbl(vFila("Total")))
    End Sub

    ' Layaways: a stored layaway is read back with its customer and balance.
    <Fact>
    Public Sub Apartado_SeLeeConClienteYSaldo()
        Escalar("Delete From Apartado_Encabezado Where Emp_Id = 15111")
        Escalar("Delete From Apartado Where Emp_Id = 15111")
        Escalar("Insert Into Apartado_Encabezado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Tipo_Id, Factura_Cliente) Values (15111, 2, 1, 2, 601, 2, 'Cliente 15111')")
        Escalar("Insert Into Apartado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Cliente_Id, Apdo_Fecha, Apdo_Vencimiento, Apdo_Estado, Apdo_Total, Apdo_Saldo, Apdo_Cancelado) " &
                "Values (15111, 2, 1, 2, 601, 9, '2031-04-01', '2031-05-01', 'PE', 900, 600, 300)")
        Dim vApartado = New WCFFacturacion().Apartado_ListKey(Token(), 15111, 1, 2, 601)
        Assert.Equal("Cliente 15111", vApartado.Cliente_Nombre)
        Assert.Equal(600.0, vApartado.Saldo)
    End Sub

    ' Invoice queries: an invoice with lines pending delivery has a delivery voucher; another has none.
    <Fact>
    Public Sub Factura_TieneValeSoloConLineasPendientes()
        Escalar("Delete From Factura_Detalle_Pendiente_Entrega Where Emp_id = 15113")
        Escalar("Insert Into Factura_Detalle_Pendiente_Entrega (Emp_id, TipoDoc_id, Suc_id, Caja_id, Factura_id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Entregado, Detalle_Domicilio) " &
                "Values (15113, 1, 1, 2, 801, 1, 'A1', 3, 0, 0)")
        Dim vServicio As New WCFFacturacion()
        Assert.True(vServicio.Factura_Consultar_Factura_Si_TieneVale(Token(), 15113, 1, 2, 801))
        Assert.False(vServicio.Factura_Consultar_Factura_Si_TieneVale(Token(), 15113, 1, 2, 802))
    End Sub

    ' Presale monitor: the branch's pending presales are listed, an invoiced one is not.
    <Fact>
    Public Sub PreventaMonitor_SoloLasPendientes()
        Escalar("Delete From PV_Preventa_Encabezado Where Emp_Id = 15114")
        Escalar("Insert Into PV_Preventa_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id, Estado, Preventa_Cliente, Preventa_Fecha, Preventa_Total) Values (15114, 1, 1, 41, 0, 'Pendiente', '2031-06-01', 100)")
        Escalar("Insert Into PV_Preventa_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id, Estado, Preventa_Cliente, Preventa_Fecha, Preventa_Total) Values (15114, 1, 1, 42, 2, 'Facturada', '2031-06-01', 200)")
        Dim vFilas = New WCFPreventa().Preventa_List_Monitor(Token(), 15114, 1).Tables("Encabezado").Rows
        Assert.Equal(1, vFilas.Count)
        Assert.Equal("Pendiente", CStr(vFilas(0)("Preventa_Cliente")))
    End Sub

    ' A/R screen colours: the company's screen parameters are listed.
    <Fact>
    Public Sub CxCColores_SeListanLosDeLaEmpresa()
        Escalar("Delete From cxc_Parametros_Pantalla Where Empresa = 15115")
        Escalar("Insert Into cxc_Parametros_Pantalla (Empresa, Parametro_Nombre, Parametro_Valor) Values (15115, 'Color_Vencido', 'Red')")
        Dim vFila = New WCFCuentasXCobrar().CxC_Parametros_Pantalla_ListColores(Token(), 15115).Tables(0).Rows(0)
        Assert.Equal("Red", CStr(vFila("Parametro_Valor")))
    End Sub
End Class
