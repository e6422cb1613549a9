' Round-trips Express delivery-setup records through WCFExpress, each test under its own company
' so they share no rows. Id turns a service reply of the form ID:n into the new key and fails the
' test on any other reply. Where a test relies on a key it does not get from the service, it
' clears leftovers first. The time uses the service's own delete, and subzones use a direct
' TDelete.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The Express service's delivery-setup jobs (delivery times, claim types, colours, sub-zones)
''' through WCFExpress as the site creates it. Companies 19050-19069 are these tests' own.
''' </summary>
Public Class ExpressCatalogosTests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Replies starting with ID: carry the new key after the three-character prefix; for example
    ''' ID:12 gives 12.
    ''' </summary>
    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ' One time per company and status: inserted, updated, read and deleted.
    <Fact>
    Public Sub Tiempo_IdaYVuelta()
        Dim llave = Token()
        ' Deleted first with its reply ignored, so a row left by an earlier run does not clash
        ' with this insert's fixed key.
        Call New WCFExpress().Exp_Tiempo_Delete(llave, 19050, "D")
        Assert.Equal("", New WCFExpress().Exp_Tiempo_Insert(llave, New TRegTiempo With {.Emp_id = 19050, .Estatus_Id = "D", .Nombre = "Despacho", .Maximo = Today, .Cambio = Today, .Fec_Actializacion = Now}))
        Assert.Equal("", New WCFExpress().Exp_Tiempo_Update(llave, New TRegTiempo With {.Emp_id = 19050, .Estatus_Id = "D", .Nombre = "Despacho 19050", .Maximo = Today.AddMinutes(30), .Cambio = Today.AddMinutes(20), .Fec_Actializacion = Now}))
        Dim tiempo = New WCFExpress().Exp_Tiempo_ListKey(llave, 19050, "D")
        Assert.Equal("Despacho 19050", tiempo.Nombre)
        ' Reading back the update's values, Maximo at Today plus 30 minutes, shows Update replaced
        ' the inserted ones.
        Assert.Equal(Today.AddMinutes(30), tiempo.Maximo)
        Assert.Equal("", New WCFExpress().Exp_Tiempo_Delete(llave, 19050, "D"))
        ' After the delete, the key lookup returns Nothing rather than an empty record.
        Assert.Null(New WCFExpress().Exp_Tiempo_ListKey(llave, 19050, "D"))
    End Sub

    <Fact>
    Public Sub TipoReclamo_IdaYVuelta()
        Dim llave = Token()
        Dim tipoId = Id(New WCFExpress().Exp_Tipo_Reclamo_Insert(llave, New TRegTipoReclamo With {.Emp_id = 19051, .Nombre = "Pedido frio 19051"}))
        Assert.Equal("Pedido frio 19051", New WCFExpress().Exp_Tipo_Reclamo_ListKey(llave, 19051, tipoId).Nombre)
    End Sub

    <Fact>
    Public Sub Color_IdaYVuelta()
        Dim llave = Token()
        Dim colorId = Id(New WCFExpress().Color_Insert(llave, New TRegColor With {.Emp_Id = 19052, .Nombre = "Rojo 19052"}))
        Assert.Equal("Rojo 19052", New WCFExpress().Color_ListKey(llave, 19052, colorId).Nombre)
    End Sub

    ' Numbering starts at 1 in each company and zone; rows of an earlier run are cleared first.
    <Fact>
    Public Sub Subzona_IdaYVuelta()
        ' Cleared directly through the data layer because the read below expects the new subzone
        ' to be number 1, which holds only if the company has none left.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = "Exp_Subzona_Entrega"
        del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(19053))
        del.Execute()
        t.Conexion.Close()

        Dim llave = Token()
        Assert.Equal("", New WCFExpress().Subzona_Entrega_Insert(llave, New TRegSubzona_Entrega With {.Emp_id = 19053, .Zona_id = 3, .Nombre = "Subzona 19053"}))
        ' Read with zone 3 and subzone 1, the first number given in that company and zone.
        Assert.Equal("Subzona 19053", New WCFExpress().Subzona_Entrega_ListKey(llave, 19053, 3, 1).Nombre)
    End Sub
End Class
