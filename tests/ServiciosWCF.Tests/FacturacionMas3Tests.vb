Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The top-up services log of WCFFacturacion, through the service as the site creates it.
''' Company 23710 is these tests' own.
''' </summary>
Public Class FacturacionMas3Tests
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

    Private Shared Function Bitacora(pFactura As Long, pEstado As String) As DataTable
        Dim vTabla As New DataTable()
        For Each vColumna In {"Emp_Id", "TipoDoc_Id", "Suc_Id", "Caja_Id", "Factura_Id", "Referencia", "Autorizador_Id", "Servicio_Id", "Monto",
                              "BitacoraLocal_Id", "Estado", "Bitacora_Fecha", "Proceso", "Factura_Servicio_Externo", "Servicio_Referencia"}
            vTabla.Columns.Add(vColumna)
        Next
        vTabla.Rows.Add(23710, 1, 1, 1, pFactura, "8888-0000", 3, 4, 2500, 7, pEstado, Now, "PAG", "", "")
        Return vTabla
    End Function

    ' Top-up log: a line logged before the invoice exists (invoice 0) is tied to the invoice when
    ' the invoiced (FA) line of the same local log id comes in.
    <Fact>
    Public Sub BitacoraLocalRecarga_LaLineaFacturadaAtaLasPrevias()
        Escalar("Delete From Autorizador_Servicio_Bitacora_Local Where Emp_Id = 23710")
        Dim vServicio As New WCFFacturacion()
        Assert.Equal("", vServicio.Insertar_Bitacora_Local_Recarga(Token(), Bitacora(0, "EN")))
        Assert.Equal("", vServicio.Insertar_Bitacora_Local_Recarga(Token(), Bitacora(55, "FA")))
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Autorizador_Servicio_Bitacora_Local Where Emp_Id = 23710 And Factura_Id = 55")))
    End Sub
End Class
