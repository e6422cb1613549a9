Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Jobs of the catalog façade (015 TCatalogo) that answer with a result of their own, through the
''' services as the site creates them where a service serves the job, else through the façade. Company
''' 8240 is these tests' own.
''' </summary>
Public Class CatalogoFachadaTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Const Emp As Integer = 8240

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' A printer placed on a warehouse slot is in use in its branch; another printer is not.
    <Fact>
    Public Sub PosicionZ_ExisteImpresor()
        Dim llave = Token()
        Dim slot As New TRegInvPosicionZ With {.Emp_Id = Emp, .Suc_Id = 1, .Bodega_Id = 1, .Posicion_X_Id = 1, .Posicion_Y_Id = 1,
            .Posicion_Z_Nombre = "Nivel 8240", .Impresor_Id = 824}
        Assert.Equal("", New WCFCatalogoAux2().Posicion_Z_Insert(llave, slot))
        Assert.True(New TCatalogo().Posicion_Z_ExisteImpresor(llave, Emp, 1, 824))
        Assert.False(New TCatalogo().Posicion_Z_ExisteImpresor(llave, Emp, 1, 825))
    End Sub

    ' A save or delete sent with a session key that is no longer valid stores nothing and says so:
    ' none answers with the empty text that means success.
    <Fact>
    Public Sub GuardarConLlaveVencida_DevuelveMensaje()
        Const llave As String = "vencida-8240"
        Dim datos As New DataSet
        datos.Tables.Add("Impuestos")
        Assert.NotEqual("", New WCFCatalogoAux().Impuesto_GuardarListaXArticulo(llave, datos))
        Assert.NotEqual("", New TCatalogo().ImpuestoArticulo_Guardar(llave, New TRegImpuestoArticulo With {.Emp_Id = Emp, .Articulo_Id = "A8240", .Impuesto_Id = 1}))
        Assert.NotEqual("", New TCatalogo().ImpuestoArticulo_Eliminar(llave, Emp, 1, "A8240"))
        Assert.NotEqual("", New TCatalogo().ImpuestoServicio_Guardar(llave, New TRegServicioImpuesto With {.Emp_Id = Emp, .Servicio_Id = "S8240", .Impuesto_Id = 1}))
        Assert.NotEqual("", New TCatalogo().ImpuestoServicio_Eliminar(llave, Emp, 1, "S8240"))
        Assert.NotEqual("", New TCatalogo().Cliente_Actualiza_Socio_Lealtad(llave, Emp, 1, 1))
    End Sub
End Class
