Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The A/R receipts of a till applied through WCFCuentasXCobrar as the site creates it, with a token
''' from the seeded login. Companies 64100-64199 are these tests' own.
''' </summary>
Public Class ReciboNumeroTests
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

    ' Two receipts of one till take the numbers 1 and 2 (the next number is the till's highest plus one).
    <Fact>
    Public Sub AplicarRecibo_NumeraLosRecibosDeLaCaja()
        Ejecutar("Delete From CXC_Recibo Where Emp_Id = 64100")
        Ejecutar("Delete From CXC_Recibo_Pago Where Emp_Id = 64100")
        Dim vPagos As New DataTable()
        For Each vColumna In {"Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                              "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id", "Pago_Retirado", "Cierre_Id"}
            vPagos.Columns.Add(vColumna, GetType(Object))
        Next
        vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, 30, 30, 1, 0, 0, 0, 0, False, 9)
        Dim vLlave = Token()
        Dim vServicio As New WCFCuentasXCobrar()
        For Each vNumero In {"1", "2"}
            Dim vRecibo As New TRegRecibo()
            vRecibo.Initialize()
            vRecibo.Empresa = 64100 : vRecibo.Emp_Id = 64100 : vRecibo.Tipo = 6 : vRecibo.Numero = ""
            vRecibo.Cliente = 64101 : vRecibo.Cobrador = 1 : vRecibo.Sucursal = 1 : vRecibo.Caja_ID = 2
            vRecibo.Fecha = New Date(2031, 1, 5) : vRecibo.Monto = 30 : vRecibo.Saldo = 30 : vRecibo.Concepto = "Abono"
            vRecibo.Cierre_Id = 9 : vRecibo.Moneda = 1
            vRecibo.Pago = New DataSet() : vRecibo.Pago.Tables.Add(vPagos.Copy())
            vRecibo.Detalle = New DataSet() : vRecibo.Detalle.Tables.Add(New DataTable())
            Assert.Equal("ID:" & vNumero, vServicio.AplicarRecibo(vLlave, vRecibo, Nothing, "", "", 0, Nothing, 0))
        Next
    End Sub
End Class
