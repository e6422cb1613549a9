Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More of the Express service's jobs (branches of a zone, order assignment
''' to drivers) through WCFExpress as the site creates it. Companies 19030-19049 are these tests' own.
''' </summary>
Public Class ExpressZonaYRepartidorTests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    <Fact>
    Public Sub SucursalPorZona_IdaYVuelta()
        Dim llave = Token()
        Assert.Equal("", New WCFExpress().Exp_Sucursal_x_Zona_Insert(llave, New TRegSucursalZona With {.Emp_id = 19031, .Suc_id = 2, .CC_Id = 1, .Zona_id = 4, .Zona_Orden = 7}))
        Assert.Equal(7L, New WCFExpress().Exp_Sucursal_x_Zona_ListKey(llave, 19031, 2, 1, 4).Zona_Orden)

        Assert.Equal("", New WCFExpress().Exp_Sucursal_x_Zona_Delete(llave, 19031, 2, 1, 4))
        Assert.Null(New WCFExpress().Exp_Sucursal_x_Zona_ListKey(llave, 19031, 2, 1, 4))
    End Sub

    ' A driver counts as assigned only while one of its orders is open (R, P or F); a delivered one doesn't.
    <Fact>
    Public Sub RepartidorAsignadoOrden_SoloConOrdenAbierta()
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        For Each orden In {({1, 11, "E"}), ({2, 12, "P"})}
            Dim ins As New TInsert(t.Conexion)
            ins.Table = "Exp_Orden_Encabezado_Par"
            ins.Into("Emp_Id", New TValue(19032))
            ins.Into("CC_Id", New TValue(1))
            ins.Into("Orden_Id", New TValue(orden(0)))
            ins.Into("Repartidor_Id", New TValue(orden(1)))
            ins.Into("Estatus_id", New TValue(orden(2)))
            ins.Execute()
        Next
        t.Conexion.Close()

        Dim llave = Token()
        Assert.False(New WCFExpress().Exp_Repartidor_Asignado_Orden(llave, New ParamFilter With {.Empresa = 19032, .CallCenter_Id = 1, .Id = 11}))
        Assert.True(New WCFExpress().Exp_Repartidor_Asignado_Orden(llave, New ParamFilter With {.Empresa = 19032, .CallCenter_Id = 1, .Id = 12}))
    End Sub
End Class
