Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The Express service's jobs (call centres and their zones, delivery drivers) through WCFExpress as
''' the site creates it. Company 19025 is these tests' own.
''' </summary>
Public Class ExpressTests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    Private Const Emp As Integer = 19025

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    Private Function Repartidor(llave As String, nombre As String) As Integer
        Return Id(New WCFExpress().Exp_Repartidor_Insert(llave, New TRegRepartidor With {.Emp_id = Emp, .CC_Id = 1, .Nombre = nombre, .Estatus = "A", .Suc_Id = 1, .Usuario_Id = 1}))
    End Function

    <Fact>
    Public Sub CallCenterYSusZonas_IdaYVuelta()
        Dim llave = Token()
        Dim ccId = Id(New WCFExpress().CallCenter_Insert(llave, New TRegCallCenter With {.Emp_id = Emp, .Nombre = "Call Center 19025", .Cadena_id = 1}))
        Assert.Equal("Call Center 19025", New WCFExpress().CallCenter_ListKey(llave, Emp, ccId).Nombre)

        Dim zona As New TRegExp_Zona With {.Emp_Id = Emp, .CC_id = ccId, .Descripcion = "Zona Norte 19025", .HoraInicio = Today, .HoraFinal = Today.AddHours(20), .Fec_Actualizacion = Now}
        Dim zonaId = Id(New WCFExpress().Exp_Zona_Insert(llave, zona))
        Dim lista = New WCFExpress().Exp_Zona_List(llave, New ParamFilter With {.Empresa = Emp, .CallCenter_Id = ccId, .TipoFiltro = TParam.Nombre, .Nombre = "Zona Norte"})
        Assert.Contains(lista.Tables(0).Rows.Cast(Of DataRow), Function(r) CStr(r("Nombre")) = "Zona Norte 19025")

        Assert.Equal("", New WCFExpress().Exp_Zona_Delete(llave, Emp, ccId, zonaId))
        Assert.Null(New WCFExpress().Exp_Zona_ListKey(llave, Emp, ccId, zonaId))
    End Sub

    <Fact>
    Public Sub Repartidor_SeRegistraYSeElimina()
        Dim llave = Token()
        Dim repartidorId = Repartidor(llave, "Repartidor 19025")
        Assert.Equal("Repartidor 19025", New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId).Nombre)
        Assert.Equal("", New WCFExpress().Exp_Repartidor_Delete(llave, Emp, 1, repartidorId))
        Assert.Null(New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId))
    End Sub

    <Fact>
    Public Sub Repartidor_ConOrdenes_NoSePuedeEliminar()
        Dim llave = Token()
        Dim repartidorId = Repartidor(llave, "Repartidor con orden 19025")
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim ins As New TInsert(t.Conexion)
        ins.Table = "Exp_Orden_Encabezado_Par"
        ins.Into("Emp_Id", New TValue(Emp))
        ins.Into("CC_Id", New TValue(1))
        ins.Into("Orden_Id", New TValue(repartidorId))
        ins.Into("Repartidor_Id", New TValue(repartidorId))
        ins.Into("Estatus_id", New TValue("R"))
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()

        Assert.Equal("El repartidor " & repartidorId & ", está asociado a órdenes; por lo tanto, no puede eliminarse.",
                     New WCFExpress().Exp_Repartidor_Delete(llave, Emp, 1, repartidorId))
        Assert.NotNull(New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId))
    End Sub
End Class
