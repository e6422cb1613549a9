Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Façade calls (015) that answer an error, not an empty, successful-looking result, when the
''' caller's key no longer validates.
''' </summary>
Public Class LlaveInvalidaFachadaTests
    Implements IClassFixture(Of RegistroPlanLealtad), IClassFixture(Of RegistroSistemas), IClassFixture(Of RegistroCatalogoAux23)

    Private Const LlaveVencida As String = "llave-que-no-existe-84"

    <Fact>
    Public Sub Bonifica_ConLlaveInvalida_DevuelveElError()
        Dim vMov = New WCFPlanLealtad().Monedero_Tarjeta_Bonifica(LlaveVencida, 1, 1, 1, 15001, "1500000001", 84, New List(Of ClsProducto))
        Assert.False(String.IsNullOrEmpty(vMov.Mensaje))
    End Sub

    <Fact>
    Public Sub SalvarSucursalesXZona_ConLlaveInvalida_DevuelveElError()
        Dim vDatos As New DataSet
        vDatos.Tables.Add("Sucursales")
        Assert.NotEqual("", New WCFExpress().Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona(LlaveVencida, vDatos, 19025, 1, 1))
    End Sub
End Class
