' Applies a credit receipt paid in two ways through WCFCuentasXCobrar, then asks WCFFacturacion
' for the register closing's documents and checks that both payments appear. Ejecutar runs plain
' SQL on a connection of its own to clear the company's earlier receipts and their payments. That
' is why the receipt numbering restarts and the test can expect ID:1.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The register closing through WCFFacturacion and WCFCuentasXCobrar as the site
''' creates them, with a token from the seeded login. Company 86399 is these tests' own.
''' </summary>
Public Class DocumentosCierreTests
    Implements IClassFixture(Of RegistroFacturacion)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Sub Ejecutar(pSql As String)
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Call New SqlCommand(pSql, vConexion).ExecuteNonQuery()
        End Using
    End Sub

    ' A credit receipt paid part in cash and part by card lists both payments among the closing's documents.
    <Fact>
    Public Sub DocumentosDeCierre_ReciboConDosPagos_ListaAmbos()
        ' Clearing both receipt tables first is what lets the insert below answer ID:1 again when
        ' the test is rerun.
        Ejecutar("Delete From CXC_Recibo Where Emp_Id = 86399")
        Ejecutar("Delete From CXC_Recibo_Pago Where Emp_Id = 86399")
        Dim vPagos As New DataTable()
        ' These are the payment columns set on the receipt; all are typed Object, so the row
        ' values below go in as given.
        For Each vColumna In {"Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                              "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id", "Pago_Retirado", "Cierre_Id"}
            vPagos.Columns.Add(vColumna, GetType(Object))
        Next
        ' Cash 30 plus card 20 gives the receipt's Monto of 50, and both rows carry Cierre_Id 9
        ' like the receipt.
        vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, 30, 30, 1, 0, 0, 0, 0, False, 9)
        vPagos.Rows.Add(2, "", "Tarjeta", "", 1, 0, "", 0, 20, 20, 1, 0, 0, 0, 0, False, 9)
        Dim vLlave = Token()
        Dim vRecibo As New TRegRecibo()
        vRecibo.Initialize()
        vRecibo.Empresa = 86399 : vRecibo.Emp_Id = 86399 : vRecibo.Tipo = 2 : vRecibo.Numero = ""
        vRecibo.Cliente = 86398 : vRecibo.Cobrador = 1 : vRecibo.Sucursal = 1 : vRecibo.Caja_ID = 2
        vRecibo.Fecha = New Date(2031, 1, 5) : vRecibo.Monto = 50 : vRecibo.Saldo = 50 : vRecibo.Concepto = "Abono"
        vRecibo.Cierre_Id = 9 : vRecibo.Moneda = 1
        vRecibo.Pago = New DataSet() : vRecibo.Pago.Tables.Add(vPagos)
        vRecibo.Detalle = New DataSet() : vRecibo.Detalle.Tables.Add(New DataTable())
        Assert.Equal("ID:1", New WCFCuentasXCobrar().AplicarRecibo(vLlave, vRecibo, Nothing, "", "", 0, Nothing, 0))

        ' Company 86399, branch 1, register 2 and closing 9 are the values set on the receipt
        ' above.
        Dim vDocumentos = New WCFFacturacion().obtenerDocumentosDeCierre(vLlave, 86399, 86399, 1, 2, 9)
        Dim vFormas = vDocumentos.Tables("Forma_Pago_Recibo")
        Assert.Equal(2, vFormas.Rows.Count)
        ' Summing the two Monto values, 30 + 20 = 50, checks the amounts without depending on row
        ' order.
        Assert.Equal(50.0, CDbl(vFormas.Rows(0)("Monto")) + CDbl(vFormas.Rows(1)("Monto")))
    End Sub
End Class
