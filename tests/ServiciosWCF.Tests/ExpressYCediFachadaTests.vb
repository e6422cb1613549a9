Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Answers of the façade (015) that callers read as "done" when they are empty, through the
''' services as the site creates them and the façade classes they call.
''' </summary>
Public Class ExpressYCediFachadaTests
    Implements IClassFixture(Of RegistroInventario)

    ' A key no login gave (or one whose session ended): the till is not opened, so the answer
    ' must not be the empty text that means "opened" / "no temporary closes".
    <Fact>
    Public Sub Caja_ConLlaveInvalida_NoSeDaPorAbiertaNiSinCierres()
        Dim vCaja As New TRegCajaCierre With {.Emp_id = 1, .Suc_id = 1, .Caja_id = 1, .Usuario_id = 1}

        Assert.NotEqual("", New WCFInventario().OperacionCaja_Apertura("LlaveVencida", vCaja))
        Assert.NotEqual("", New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Apertura("LlaveVencida", vCaja))
        Assert.NotEqual("", New WCFFacturacion().OperacionCaja_Validar_Cierres("LlaveVencida", New DataSet()))
    End Sub
End Class
