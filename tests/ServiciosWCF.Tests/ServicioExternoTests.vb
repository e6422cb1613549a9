Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' External service payments of part 020 through WCFFacturacion, as the site calls it. The range
''' 86100-86199 of these tests does not fit the smallint Emp_Id of the service-payment tables,
''' so the sales are of the seeded company 1 with numbers of their own, 861xxxx, at random so re-runs
''' find them free.
''' </summary>
Public Class ServicioExternoTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroInventario)

    Private Shared ReadOnly Numero As Integer = 8610000 + New Random().Next(0, 9999)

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

    ' The cash sale pFactura of FacturaInsertTests (company 1) carrying the payment of a service of authorizer 3, one row per state in pEstados.
    Private Shared Function VentaConServicio(pFactura As Integer, ParamArray pEstados() As String) As DataSet
        Dim vDatos = FacturaInsertTests.Venta(1, pFactura, 4)
        Dim vServicio = FacturaInsertTests.Tabla("ServExterno", "Servicio_Recibo_Numero Factura_Moneda_Tipo_Cambio Comision Servicio_Recibo_Consecutivo pTipoMensaje Proveedor",
            "Articulo_Id Articulo_Nombre pApMaterno pSKU pTipoServicio NumAutorizacion Mensaje pReferencia Servicio_Agencia Servicio_Empresa " &
            "Servicio_Recibo_Cliente Servicio_Recibo_Periodo Servicio_Recibo_Conceptos_Informativos Servicio_Recibo_Conceptos_Pagos Servicio_Recibo_Moneda",
            "Emp_id", 1, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Factura_Id", CLng(pFactura), "Servicio_Id", 4, "Servicio_Nombre", "Luz",
            "Autorizador_Id", 3, "FechaTransaccion", Now, "Servicio_Recibo_Vencimiento", Now, "pMonto", 113.0, "Servicio_Llave_Consulta", 1,
            "Factura_Servicio_Externo", pFactura, "rCodigoRespuesta", "00", "Servicio_Recibo_Estado", pEstados(0))
        For i As Integer = 1 To pEstados.Length - 1
            Dim vFila = vServicio.Rows.Add(vServicio.Rows(0).ItemArray)
            vFila("Servicio_Recibo_Estado") = pEstados(i)
            vFila("pMonto") = 113.0 + i
        Next
        vDatos.Tables.Add(vServicio)
        vDatos.Tables("Encabezado").Columns.Add("Factura_Servicio_Externo", GetType(Integer))
        vDatos.Tables("Encabezado").Rows(0)("Factura_Servicio_Externo") = pFactura
        Return vDatos
    End Function

    ' Top-up log: a sale carrying the payment of a service and never returned is listed among the service's transactions, as applied.
    <Fact>
    Public Sub TransaccionesServicioExterno_ListaLaVentaSinDevolucion()
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(vLlave, VentaConServicio(Numero, "AP"))
        Assert.True(vRespuesta = "", vRespuesta)

        Dim vLista = vServicio.Obtiene_Transacciones_ServicioExterno(vLlave, 1, 1, 1, New Date(2031, 7, 1), New Date(2031, 7, 1), CStr(Numero), "Documento", 3)
        Assert.NotNull(vLista)
        Dim vFila = Assert.Single(vLista.Rows.Cast(Of DataRow))
        Assert.Equal({CStr(Numero), "AP", "Exitosa"}, {CStr(vFila("Documento")), CStr(vFila("Transaccion")), CStr(vFila("Estado"))})
    End Sub

    ' Registering a sale's service payments marks its approved payment registered and leaves its annulled one annulled.
    <Fact>
    Public Sub ActualizaServExterno_SoloRegistraElAprobado()
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        Dim vRespuesta = vServicio.Factura_Insert(vLlave, VentaConServicio(Numero + 1, "AP", "AN"))
        Assert.True(vRespuesta = "", vRespuesta)

        Assert.True(vServicio.Actualiza_Factura_ServExterno_OnLine(vLlave, 1, 1, 2, Numero + 1))
        Assert.Equal("RE", Escalar("Select Servicio_Recibo_Estado From Ticket_Detalle_ServExterno Where Emp_Id = 1 And Factura_Id = @p0 And pMonto = 113", Numero + 1))
        Assert.Equal("AN", Escalar("Select Servicio_Recibo_Estado From Ticket_Detalle_ServExterno Where Emp_Id = 1 And Factura_Id = @p0 And pMonto = 114", Numero + 1))
    End Sub
End Class
