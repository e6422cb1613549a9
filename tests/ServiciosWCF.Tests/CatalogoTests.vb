Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' TCatalogo works over the ERP and INVENTARIOS systems and TBancos over Bancos: the fixture adds
''' their registry entries beside the Maestro one (in RegistroMaestro's folder), each pointing at
''' the same stand-in. A key is moved in whole, so a fixture writing at the same time never
''' meets a half-written or open file.
''' </summary>
Public Class RegistroCatalogo
    Public Sub New()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "serviciowcf-tests-" & Process.GetCurrentProcess().Id)
        ' Sincronizador: the synchronizer's connection, through which the catalogs' deletes are logged.
        For Each sistema In {"config/maestro", "config/erp", "config/inventarios", "config/bancos", "sincronizador"}
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", sistema)
            Directory.CreateDirectory(llave)
            If File.Exists(Path.Combine(llave, "values.xml")) Then Continue For
            Dim temporal = Path.Combine(llave, Guid.NewGuid.ToString("N"))
            File.WriteAllText(temporal,
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(RegistroMaestro.Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
            Try
                File.Move(temporal, Path.Combine(llave, "values.xml"))
            Catch ex As IOException
                File.Delete(temporal)
            End Try
        Next
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", carpeta)
    End Sub
End Class

''' <summary>
''' One round trip per job of WCFCatalogo and WCFCatalogoAux, through the services as the site
''' creates them, with a token from the seeded login. Company 15 keeps these rows apart.
''' </summary>
Public Class CatalogoTests
    Implements IClassFixture(Of RegistroCatalogo)

    Private Const Emp As Integer = 15

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ' Branches: one the site made is deleted (its links, parameters and row, the deletes logged for the synchronizer).
    <Fact>
    Public Sub Sucursal_SeBorra()
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim empId = Id(New WCFCatalogo().Empresa_Insert(usuario.Llave, New TRegEmpresa With {.Nombre = "Empresa 15"}, usuario))
        Dim sucursalId = Id(New WCFCatalogo().Sucursal_Insert(usuario, New TRegSucursal With {.Emp_Id = empId, .Nombre = "Tienda 15", .Email = "t15@example.com", .Fec_Apertura = Today}))
        Assert.NotNull(New WCFCatalogo().Sucursal_ListKey(usuario.Llave, empId, sucursalId))
        Assert.Equal("", New WCFCatalogo().Sucursal_Delete(usuario.Llave, empId, sucursalId))
        Assert.Null(New WCFCatalogo().Sucursal_ListKey(usuario.Llave, empId, sucursalId))
    End Sub

    ' Reference catalogs: a bank of a currency; the bank list (Bancos_ListaFAS, TBancos) shows it.
    <Fact>
    Public Sub Bancos_IdaYVuelta()
        Dim llave = Token()
        Dim monedaId = Id(New WCFCatalogoAux().Moneda_Insert(llave, New TRegMoneda With {.Emp_Id = Emp, .Nombre = "Moneda 15", .Simbolo = "$", .Activa = True, .Codigo_Interfaz = ""}))
        Assert.Equal("Moneda 15", New WCFCatalogoAux().Moneda_ListKey(llave, Emp, monedaId).Nombre)
        Dim bancoId = Id(New WCFCatalogo().Banco_Insert(llave, New TRegBanco With {.Emp_Id = Emp, .Nombre = "Banco 15", .Activo = True, .Codigo_Interfaz = "", .Moneda_Id = monedaId}))
        Assert.Equal("Banco 15", New WCFCatalogo().Banco_ListKey(llave, Emp, bancoId).Nombre)
        Assert.Contains(New WCFCatalogo().Bancos_ListaFAS(llave, 1, Emp), Function(b) b.Banco_Id = bancoId AndAlso b.Moneda_Id = monedaId)
        ' A wrong key gets no list.
        Assert.Null(New WCFCatalogo().Bancos_ListaFAS("no-es-una-llave", 1, Emp))
    End Sub

    ' Exchange rates: the rate of a currency on a date is the last one dated on or before it.
    <Fact>
    Public Sub MonedaCambio_LaTasaDeUnaFecha()
        Dim llave = Token()
        Dim monedaId = Id(New WCFCatalogoAux().Moneda_Insert(llave, New TRegMoneda With {.Emp_Id = Emp, .Nombre = "Moneda cambio 15", .Simbolo = "$", .Activa = True, .Codigo_Interfaz = ""}))
        Assert.Equal("", New WCFCatalogoAux().Moneda_Cambio_Insert(llave, New TRegMonedaCambio With {.Emp_Id = Emp, .Moneda_Id = monedaId, .Fecha_Id = New Date(2024, 1, 1), .Monto = 500}))
        Assert.Equal("", New WCFCatalogoAux().Moneda_Cambio_Insert(llave, New TRegMonedaCambio With {.Emp_Id = Emp, .Moneda_Id = monedaId, .Fecha_Id = New Date(2024, 3, 1), .Monto = 520}))
        Assert.Equal(500.0, New WCFCatalogoAux().Moneda_Cambio_ListKey(llave, Emp, monedaId, New Date(2024, 2, 15)).Monto)
        Assert.Equal(520.0, New WCFCatalogoAux().Moneda_Cambio_ListKey(llave, Emp, monedaId, New Date(2024, 3, 1)).Monto)
    End Sub

    ' Org structure: a zone.
    <Fact>
    Public Sub Zonas_IdaYVuelta()
        Dim llave = Token()
        Dim zonaId = Id(New WCFCatalogo().Zona_Insert(llave, New TRegZona With {.Emp_Id = Emp, .Nombre = "Zona 15", .Descripcion = ""}))
        Assert.Equal("Zona 15", New WCFCatalogo().Zona_ListKey(llave, Emp, zonaId).Nombre)
    End Sub

    ' Article classification: a department.
    <Fact>
    Public Sub Departamentos_IdaYVuelta()
        Dim llave = Token()
        Dim deptoId = Id(New WCFCatalogo().Departamento_Insert(llave, New TRegDepartamento With {.Emp_Id = Emp, .Nombre = "Depto 15"}))
        Assert.Equal("Depto 15", New WCFCatalogo().Departamento_ListKey(llave, Emp, deptoId).Nombre)
    End Sub

    ' Promotions: a point-of-sale alert (the PV_Alerta operations of the contract).
    <Fact>
    Public Sub AlertasPV_IdaYVuelta()
        Dim llave = Token()
        Dim alerta As New TRegPVAlerta With {.Emp_Id = Emp, .Nombre = "Alerta 15", .Descripcion = "", .Fecha_Inicio = Today, .Fecha_Final = Today.AddDays(7), .Activa = True, .Color = "", .Mensaje = "Revisar", .Tipo_Alerta_Id = 1}
        Dim alertaId = Id(New WCFCatalogoAux().PV_Alerta_Insert(llave, alerta))
        alerta.Alerta_Id = alertaId
        alerta.Mensaje = "Revisado"
        Assert.Equal("", New WCFCatalogoAux().PVAlerta_Incentivo_Update(llave, alerta))
        Assert.Equal("Revisado", New WCFCatalogoAux().PV_Alerta_ListKey(llave, Emp, alertaId).Mensaje)
    End Sub

    ' Taxes.
    <Fact>
    Public Sub Impuestos_IdaYVuelta()
        Dim llave = Token()
        Dim impuestoId = Id(New WCFCatalogoAux().Impuesto_Insert(llave, New TRegImpuesto With {.Emp_Id = Emp, .Nombre = "IVA 15", .Porcentaje = 13, .Aplica_Venta = True, .Codigo_Interfaz = ""}))
        Assert.Equal(13.0, New WCFCatalogoAux().Impuesto_ListKey(llave, Emp, impuestoId).Porcentaje)
    End Sub

    ' Brands.
    <Fact>
    Public Sub Marcas_IdaYVuelta()
        Dim llave = Token()
        Dim marcaId = Id(New WCFCatalogoAux().Marca_Insert(llave, New TRegMarca With {.Emp_Id = Emp, .Nombre = "Marca 15"}))
        Assert.Equal("Marca 15", New WCFCatalogoAux().Marca_ListKey(llave, Emp, marcaId).Nombre)
    End Sub

    ' Infrastructure: a delivery truck.
    <Fact>
    Public Sub Camiones_IdaYVuelta()
        Dim llave = Token()
        Dim camionId = Id(New WCFCatalogoAux().Camion_Insert(llave, New TRegCamion With {.Emp_Id = Emp, .Suc_Id = 1, .Nombre = "Camion 15", .Peso_Maximo = 3500}))
        Assert.Equal(3500.0, New WCFCatalogoAux().Camion_ListKey(llave, Emp, camionId).Peso_Maximo)
    End Sub

    ' Customers: a customer made by the site is read back by its key.
    <Fact>
    Public Sub Clientes_IdaYVuelta()
        Dim llave = Token()
        Dim cliente As New TRegCliente
        cliente.Initialize()
        cliente.Emp_Id = 1
        cliente.Cadena_Id = 1
        cliente.Nombre = "Cliente 15"
        Dim clienteId = Id(New WCFCatalogoAux().Cliente_Insert(llave, cliente))
        Dim leido = New WCFCatalogoAux().Cliente_ListKey(llave, 1, 1, clienteId)
        Assert.Equal("Cliente 15", leido.Nombre)
        Assert.True(leido.Activo)
    End Sub

    ' Customers: a customer type.
    <Fact>
    Public Sub TiposCliente_IdaYVuelta()
        Dim llave = Token()
        Dim tipoId = Id(New WCFCatalogoAux().TipoCliente_Insert(llave, New TRegTipoCliente With {.Emp_Id = Emp, .Nombre = "Mayorista 15", .Descuento = 5}))
        Assert.Equal("Mayorista 15", New WCFCatalogoAux().TipoCliente_ListKey(llave, Emp, tipoId).Nombre)
    End Sub

    ' Invoice observations: an observation field printed on invoices.
    <Fact>
    Public Sub ObservacionesFactura_IdaYVuelta()
        Dim llave = Token()
        Dim observacion As New TRegFacturaObservacion
        observacion.Initialize()
        observacion.Nombre = "Orden de compra 15"
        observacion.Observ_Imprime = True
        Dim observId = Id(New WCFCatalogo().FacturaObservacion_Insert(llave, observacion))
        Assert.Equal("Orden de compra 15", New WCFCatalogo().FacturaObservacion_ListKey(llave, observId).Nombre)
    End Sub

    ' E-commerce export: the departments of the company go out without a session key.
    <Fact>
    Public Sub DepartamentosEcommerce_Lista()
        Dim llave = Token()
        Dim deptoId = Id(New WCFCatalogo().Departamento_Insert(llave, New TRegDepartamento With {.Emp_Id = Emp, .Nombre = "Depto web 15"}))
        Assert.Contains(New WCFCatalogo().Departamento_ListaEcommerce(Emp), Function(d) d.Depto_Id = deptoId AndAlso d.Nombre = "Depto web 15")
    End Sub
End Class
