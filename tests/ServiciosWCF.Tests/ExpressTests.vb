' Exercises WCFExpress jobs for company 19025 and, for orders, the seeded company 1, with a fresh
' login key in each test. Id unwraps ID:n replies, and Repartidor registers a driver in call
' centre 1 and returns its key. The blocked-delete test writes an order row straight through
' TInsert, so the driver has an order to point at. The order test builds a branch, warehouse,
' billing parameter, article, stock and call centre in that order before placing an order through
' TExpress. Its Finally undoes the new branch's user and role links and any time statuses it
' added.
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

    ''' <summary>
    ''' Drivers, call centres and zones here go under this company; only the order test uses company
    ''' 1.
    ''' </summary>
    Private Const Emp As Integer = 19025

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ''' <summary>
    ''' Each driver is registered active (A) in call centre 1, branch 1 and user 1, so callers pass
    ''' only the name.
    ''' </summary>
    Private Function Repartidor(llave As String, nombre As String) As Integer
        Return Id(New WCFExpress().Exp_Repartidor_Insert(llave, New TRegRepartidor With {.Emp_id = Emp, .CC_Id = 1, .Nombre = nombre, .Estatus = "A", .Suc_Id = 1, .Usuario_Id = 1}))
    End Function

    <Fact>
    Public Sub CallCenterYSusZonas_IdaYVuelta()
        Dim llave = Token()
        ' The new call centre's id scopes the zone below, so zone calls take company, call centre
        ' and zone together.
        Dim ccId = Id(New WCFExpress().CallCenter_Insert(llave, New TRegCallCenter With {.Emp_id = Emp, .Nombre = "Call Center 19025", .Cadena_id = 1}))
        Assert.Equal("Call Center 19025", New WCFExpress().CallCenter_ListKey(llave, Emp, ccId).Nombre)

        Dim zona As New TRegExp_Zona With {.Emp_Id = Emp, .CC_id = ccId, .Descripcion = "Zona Norte 19025", .HoraInicio = Today, .HoraFinal = Today.AddHours(20), .Fec_Actualizacion = Now}
        Dim zonaId = Id(New WCFExpress().Exp_Zona_Insert(llave, zona))
        ' Filters by the partial name Zona Norte, then looks for the full name among the rows
        ' returned, since other rows may match too.
        Dim lista = New WCFExpress().Exp_Zona_List(llave, New ParamFilter With {.Empresa = Emp, .CallCenter_Id = ccId, .TipoFiltro = TParam.Nombre, .Nombre = "Zona Norte"})
        Assert.Contains(lista.Tables(0).Rows.Cast(Of DataRow), Function(r) CStr(r("Nombre")) = "Zona Norte 19025")

        Assert.Equal("", New WCFExpress().Exp_Zona_Delete(llave, Emp, ccId, zonaId))
        Assert.Null(New WCFExpress().Exp_Zona_ListKey(llave, Emp, ccId, zonaId))
    End Sub

    <Fact>
    Public Sub Repartidor_SeRegistraYSeElimina()
        Dim llave = Token()
        Dim repartidorId = Repartidor(llave, "Repartidor 19025")
        ' Drivers are looked up by company, call centre 1 and driver id, the same values
        ' Repartidor registered them with.
        Assert.Equal("Repartidor 19025", New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId).Nombre)
        Assert.Equal("", New WCFExpress().Exp_Repartidor_Delete(llave, Emp, 1, repartidorId))
        Assert.Null(New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId))
    End Sub

    <Fact>
    Public Sub Repartidor_ConOrdenes_NoSePuedeEliminar()
        Dim llave = Token()
        Dim repartidorId = Repartidor(llave, "Repartidor con orden 19025")
        ' A header row in Exp_Orden_Encabezado_Par that names the driver is what the delete is
        ' expected to refuse on; using the driver's id as Orden_Id gives each such row its own
        ' order number.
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

        ' The refusal message includes the driver id, and the driver must still be readable
        ' afterwards.
        Assert.Equal("El repartidor " & repartidorId & ", está asociado a órdenes; por lo tanto, no puede eliminarse.",
                     New WCFExpress().Exp_Repartidor_Delete(llave, Emp, 1, repartidorId))
        Assert.NotNull(New WCFExpress().Exp_Repartidor_ListKey(llave, Emp, 1, repartidorId))
    End Sub

    ' Express orders (in the seeded company, whose branches load): an order to an address the program numbers
    ' "EC" + 13 digits is stored with that location, analysed and printed.
    <Fact>
    Public Sub Orden_SeGuardaConSuUbicacion()
        ' Company 1 is the seeded company, whose branches the seeded admin user loads.
        Const EmpOrden As Integer = 1
        ' Keeps the whole login reply, because Sucursal_Insert takes the user record while the
        ' later calls take only its Llave.
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim sucursal As New TRegSucursal
        sucursal.Initialize()
        sucursal.Emp_Id = EmpOrden
        sucursal.Nombre = "Sucursal 19025"
        ' The Finally below removes this branch's links to the seeded user and role.
        Dim sucursalId = Id(New WCFCatalogo().Sucursal_Insert(usuario, sucursal))
        ' Records only the time statuses this test inserts, so cleanup deletes those and keeps any
        ' the company already had.
        Dim tiemposNuevos As New List(Of String)
        ' The branch leaves the seeded user's branches at the end (other tests read them), the company the times it was given.
        Try
            ' The warehouse is created in the new branch, then named as that branch's
            ' Bodega_Facturacion parameter through a direct insert.
            Dim bodegaId = Id(New WCFCatalogo().Bodega_Insert(usuario.Llave, New TRegBodega With {.Emp_Id = EmpOrden, .Suc_Id = sucursalId, .Nombre = "Bodega 19025"}))
            Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
            Dim ins As New TInsert(t.Conexion)
            ins.Table = "Parametro_Sucursal"
            ins.Into("Emp_Id", New TValue(EmpOrden))
            ins.Into("Suc_Id", New TValue(sucursalId))
            ins.Into("Parametro_Nombre", New TValue("Bodega_Facturacion"))
            ins.Into("Parametro_Valor", New TValue(CStr(bodegaId)))
            Assert.True(ins.Execute(), ins.MSG_Error)
            Dim articulo As New TRegArticulo
            articulo.Initialize()
            articulo.Emp_Id = EmpOrden
            ' An eight-character random suffix gives a fresh article id each run, and
            ' Articulo_Insert echoes it back as ID: followed by the id.
            articulo.Articulo_Id = "E19025-" & Guid.NewGuid().ToString("N").Substring(0, 8)
            articulo.Nombre = "Pizza"
            articulo.Articulo_Nuevo_Eco_FecInicial = Today
            articulo.Articulo_Nuevo_Eco_FecFinal = Today
            Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(usuario.Llave, articulo))
            ' The article is enabled in the branch and given stock 5 in its warehouse, more than
            ' the order's 2 units.
            Assert.Equal("", New WCFCatalogoAux().AXS_Insert(usuario.Llave, New TRegArticuloXSucursal With {.Emp_Id = EmpOrden, .Suc_Id = sucursalId, .Articulo_Id = articulo.Articulo_Id, .Activo = True}))
            Assert.Equal("", New WCFCatalogoAux().AXB_Insert(usuario.Llave, New TRegArticuloXBodega With {.Emp_Id = EmpOrden, .Suc_Id = sucursalId, .Bodega_Id = bodegaId, .Articulo_Id = articulo.Articulo_Id, .Activo = True, .Existencia = 5}))
            Dim ccId = Id(New WCFExpress().CallCenter_Insert(usuario.Llave, New TRegCallCenter With {.Emp_id = EmpOrden, .Nombre = "Call Center pedidos 19025", .Cadena_id = 1}))

            Dim orden As New TRegExpOrden
            orden.Initialize()
            orden.Emp_Id = EmpOrden
            orden.CallCenter_Id = ccId
            orden.Suc_Id = sucursalId
            orden.Cliente_Nombre = "Cliente 19025"
            ' Total 20 equals the order's single line of 2 units at 10 each.
            orden.Total = 20
            orden.Pago_Tipo_Id = 1
            orden.Pago_Tarjeta_Id = 1
            orden.Pago_NumTarjeta = "4111"
            orden.Orden_Tipo_Entrega = "EX"
            ' Location ID 733 is stored padded to EC plus 13 digits, so the assertion below reads
            ' EC0000000000733.
            orden.Ubicacion = New TRegExpOrdenUbicacion With {.ID = "733", .Nombre = "Casa", .Nivel1_Id = 1, .Nivel1_Nombre = "N1", .Nivel2_Id = 1, .Nivel2_Nombre = "N2",
                .Nivel3_Id = 1, .Nivel3_Nombre = "N3", .Nivel4_Id = 1, .Nivel4_Nombre = "N4", .Referencia = "Frente al parque", .Ubicacion_Senas = "Porton verde",
                .Color_Id = 1, .Color_Nombre = "Verde", .Ubicacion_Observaciones = "", .Localidad = "", .NumLocalidad = "", .Lado = ""}
            orden.DetalleOrden = New List(Of TRegExpOrdenDetalle) From {New TRegExpOrdenDetalle With {.Articulo_Id = articulo.Articulo_Id, .Precio_Unitario = 10, .Cantidad = 2}}
            Dim respuesta = New WELVAVEX.ControlBussness.TExpress().ExpOrden_Insert(usuario.Llave, orden)
            ' Code and message are joined, so success reads as 0 with an empty message, and a
            ' failure shows its message in the assert.
            Assert.Equal("0", respuesta.Respuesta_Codigo & respuesta.Respuesta_Mensaje)

            ' Reuses the connection opened for the parameter insert to read the stored location,
            ' then closes it.
            Dim q As New TQuery(t.Conexion)
            q.Selected(New TField("A", "Ubicacion_Id"))
            q.From(New TFrom("Exp_Orden_Encabezado_Par", "A"))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(EmpOrden))
            q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(ccId))
            q.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(respuesta.Orden_Id))
            Assert.True(q.Open(), q.MSG_Error)
            t.Conexion.Close()
            Assert.Equal("EC0000000000733", CStr(q.Data.Rows(0)("Ubicacion_Id")))

            ' Its time analysis starts at the order stage; the print (which reads the company's O/D/F/R times) moves it from O to I.
            For Each estatus In {"O", "D", "F", "R"}
                If New WCFExpress().Exp_Tiempo_ListKey(usuario.Llave, EmpOrden, estatus) Is Nothing Then
                    Assert.Equal("", New WCFExpress().Exp_Tiempo_Insert(usuario.Llave, New TRegTiempo With {.Emp_id = EmpOrden, .Estatus_Id = estatus, .Nombre = estatus,
                        .Maximo = New Date(1900, 1, 1, 0, 30, 0), .Cambio = New Date(1900, 1, 1, 0, 20, 0), .Fec_Actializacion = Now}))
                    tiemposNuevos.Add(estatus)
                End If
            Next
            Dim analisis = New WELVAVEX.ControlBussness.TExpress().Listar_AnalisisTiempoOrden(usuario.Llave, EmpOrden, ccId, respuesta.Orden_Id)
            ' The first analysis entry must be the order stage, O, before anything is printed.
            Assert.Equal("O", analisis(0).Estatus)
            ' Printing takes the new branch's id as well as the order's key, and an empty reply
            ' means it succeeded.
            Assert.Equal("", New WELVAVEX.ControlBussness.TExpress().Exp_Orden_Encabezado_Par_Imprime(usuario.Llave, EmpOrden, ccId, respuesta.Orden_Id, sucursalId))
            Assert.Equal("I", New WELVAVEX.ControlBussness.TExpress().Exp_Orden_Encabezado_Par_Detalle(usuario.Llave, EmpOrden, ccId, respuesta.Orden_Id).Estatus_id)
        Finally
            ' Runs even when an assertion failed, on a new transaction of its own because the try
            ' block's connection may never have been opened.
            Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
            ' Both link tables are filtered by company 1 and the new branch's id only, so other
            ' branches' links stay.
            For Each tabla In {"Seg_Sucursal_x_Usuario", "Seg_Sucursal_x_Rol"}
                Dim del As New TDelete(t.Conexion) With {.Table = tabla}
                del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(EmpOrden))
                del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
                Assert.True(del.Execute(), del.MSG_Error)
            Next
            t.Conexion.Close()
            ' Deletes only the statuses this run added, and the replies are ignored during
            ' cleanup.
            For Each estatus In tiemposNuevos
                Call New WCFExpress().Exp_Tiempo_Delete(usuario.Llave, EmpOrden, estatus)
            Next
        End Try
    End Sub
End Class
