Imports Xunit
Imports WELVAVEX.AccesoTablas
Imports ServiciosWCF

''' <summary>
''' More jobs of WCFCatalogo, WCFCatalogoAux and WCFCatalogoAux2, one round trip each through the services as the site creates them, with a
''' token from the seeded login. Company 7015 keeps these rows apart.
''' </summary>
Public Class CatalogoMasTests
    Implements IClassFixture(Of RegistroCatalogo)

    Private Const Emp As Integer = 7015

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Id(respuesta As String) As Integer
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    ' Suppliers: a contact of a supplier takes the next number of that supplier.
    <Fact>
    Public Sub ProveedorContactos_IdaYVuelta()
        Dim llave = Token()
        Dim contacto As New TRegProveedorContacto With {.Emp_Id = Emp, .Prov_Id = 1, .Nombre = "Contacto 7015", .Puesto = "Ventas", .Email = "c@x.com", .Celular = "", .Fax = "", .Telefono = "2222", .Ext = ""}
        Dim primero = Id(New WCFCatalogo().Proveedor_Contacto_Insert(llave, contacto))
        contacto.Nombre = "Contacto 7015 b"
        Dim segundo = Id(New WCFCatalogo().Proveedor_Contacto_Insert(llave, contacto))
        Assert.Equal(primero + 1, segundo)
        Assert.Equal("Contacto 7015 b", New WCFCatalogo().Proveedor_Contacto_ListKey(llave, Emp, 1, segundo).Nombre)
    End Sub

    ' Payment authorizers: an authorizer enabled for a branch.
    <Fact>
    Public Sub AutorizadorPorSucursal_IdaYVuelta()
        Dim llave = Token()
        Call New WCFCatalogo().Autorizador_Servicio_x_Sucursal_Delete(llave, Emp, 3, 1)
        Assert.Equal("", New WCFCatalogo().Autorizador_Servicio_x_Sucursal_Insert(llave, New TRegAutorizadorServicioXSucursal With {.Emp_Id = Emp, .Autorizador_Id = 3, .Suc_Id = 1}))
        Assert.Equal(3, New WCFCatalogo().Autorizador_Servicio_x_Sucursal_ListKey(llave, Emp, 3, 1).Autorizador_Id)
    End Sub

    ' E-invoicing setup: a till resolution is found as the active one of its till and document type.
    <Fact>
    Public Sub ResolucionDeCaja_LaActivaSeEncuentra()
        Dim llave = Token()
        ' A till of its own each run: a till has one active resolution per document type.
        Dim cajaId = New Random().Next(1000, 1000000)
        Dim resolucion As New TRegCajaResolucion With {.Emp_Id = Emp, .Suc_Id = 1, .Caja_Id = cajaId, .SubDoc_Tipo_Consecutivo = "FA", .Serie_Id = "A", .Resolucion_Id = "R7015",
            .Resolucion_Fecha = Today, .Resolucion_Doc_Inicio = 1, .Resolucion_Doc_Final = 1000, .Resolucion_Estado = "AC", .Resolucion_Fec_Vencimiento = Today.AddYears(1),
            .Resolucion_Tipo_Comprobante_FE = "01", .Usuario_Id = 1, .Resolucion_Establecimiento = "001", .Resolucion_Punto_Emision = "001"}
        Dim detalleId = Id(New WCFCatalogo().CajaResolucion_Insert(llave, resolucion))
        Assert.Equal(CLng(detalleId), CLng(New WCFCatalogo().CajaResolucionActiva_ListKey(llave, Emp, 1, cajaId, "FA").Detalle_Id))
    End Sub

    ' Employees: an employee gets the next number; a second one with the same identifier is refused.
    <Fact>
    Public Sub Empleados_IdentificadorUnico()
        Dim llave = Token()
        Dim empleado As New TRegEmpleado With {.Empleado_Identificador = "7015-" & Guid.NewGuid.ToString("N").Substring(0, 10), .Nombre = "Empleado 7015", .Registro_Huella_Obligatorio = True}
        Dim empleadoId = Id(New WCFCatalogoAux().Empleado_Insert(llave, empleado))
        Assert.Equal("Empleado 7015", New WCFCatalogoAux().Empleado_ListKey(llave, empleadoId).Nombre)
        Assert.StartsWith("Ya existe un empleado", New WCFCatalogoAux().Empleado_Insert(llave, empleado))
    End Sub

    ' Services sold at the till (CatalogoAux2).
    <Fact>
    Public Sub Servicios_IdaYVuelta()
        Dim llave = Token()
        Dim servicioId = Id(New WCFCatalogoAux2().Servicio_Insert(llave, New TRegServicio With {.Emp_Id = Emp, .Nombre = "Servicio 7015", .Donacion = True, .Express = False, .Punto_Venta = True}))
        Dim servicio = New WCFCatalogoAux2().Servicio_ListKey(llave, Emp, CStr(servicioId))
        Assert.Equal("Servicio 7015", servicio.Nombre)
        Assert.True(servicio.Tipo_Punto_Venta)
    End Sub

    ' Company parameters: saved and read back; the currency named local becomes the company's local one.
    <Fact>
    Public Sub ParametrosDeEmpresa_IdaYVuelta()
        Dim llave = Token()
        Dim monedaId = Id(New WCFCatalogoAux().Moneda_Insert(llave, New TRegMoneda With {.Emp_Id = Emp, .Nombre = "Moneda 7015", .Simbolo = "$", .Activa = True, .Codigo_Interfaz = ""}))
        ' The screen reads the parameters, changes some and saves them all.
        Dim parametros = New WCFCatalogo().Parametro_Empresa_List(llave, Emp)
        ' A screen's empty text boxes give "", not Nothing.
        For Each texto In GetType(TRegParamEmpresa).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(parametros) Is Nothing)
            texto.SetValue(parametros, "")
        Next
        parametros.Dias_PVD = 45
        parametros.WV_Server_WA = "wv-7015"
        parametros.Moneda_Local = monedaId
        Assert.Equal("", New WCFCatalogo().Parametro_Empresa_Save(llave, parametros))
        Dim leidos = New WCFCatalogo().Parametro_Empresa_List(llave, Emp)
        Assert.Equal(45, leidos.Dias_PVD)
        Assert.Equal("wv-7015", leidos.WV_Server_WA)
        Assert.Equal(2, leidos.Formato_Pais)
        Assert.True(New WCFCatalogoAux().Moneda_ListKey(llave, Emp, monedaId).Local)
    End Sub

    ' Tills: a till takes the next number of its branch and is read back with its limits.
    <Fact>
    Public Sub Cajas_IdaYVuelta()
        Dim llave = Token()
        Dim caja As New TRegCaja With {.Emp_Id = Emp, .Suc_Id = 1, .Nombre = "Caja 7015", .Host = "pc-7015", .Tipo_Id = 1, .Monto_Maximo_Linea = 500}
        Dim primera = Id(New WCFCatalogoAux().Caja_Insert(llave, caja))
        Dim segunda = Id(New WCFCatalogoAux().Caja_Insert(llave, caja))
        Assert.Equal(primera + 1, segunda)
        Dim leida = New WCFCatalogoAux().Caja_ListKey(llave, Emp, 1, segunda)
        Assert.Equal("Caja 7015", leida.Nombre)
        Assert.Equal(500.0, CDbl(leida.Monto_Maximo_Linea))
    End Sub

    ' Article relations (CatalogoAux): an article suggested with another is stored once; the same pair again is refused.
    <Fact>
    Public Sub ArticulosSugeridos_UnaVezPorPar()
        Dim llave = Token()
        Call New WCFCatalogoAux().Articulo_Sugerido_Delete(llave, Emp, "A7015", "S7015")
        Dim sugerido As New TRegArticuloSugerido With {.Emp_Id = Emp, .Articulo_Id = "A7015", .Sustituto_Id = "S7015"}
        Dim param As New ParamFilter With {.Empresa = Emp, .Articulo = "A7015", .Mensaje = "Lleve tambien S7015"}
        Assert.Equal("", New WCFCatalogoAux().Articulo_Sugerido_Insert(llave, sugerido, param))
        Assert.Equal("S7015", New WCFCatalogoAux().Articulo_Sugerido_ListKey(llave, Emp, "A7015", "S7015").Sustituto_Id)
        Assert.Contains("Ya existe", New WCFCatalogoAux().Articulo_Sugerido_Insert(llave, sugerido, param))
    End Sub

    ' Article master: an article is created and read back by its code.
    <Fact>
    Public Sub Articulos_IdaYVuelta()
        Dim llave = Token()
        Dim articuloId = "M7015-" & New Random().Next(100000, 999999)
        Dim articulo As New TRegArticulo
        articulo.Initialize()
        articulo.Emp_Id = Emp
        articulo.Articulo_Id = articuloId
        articulo.Nombre = "Articulo 7015"
        articulo.Articulo_Nuevo_Eco_FecInicial = Today
        articulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & articuloId, New WCFCatalogo().Articulo_Insert(llave, articulo))
        Assert.Equal("Articulo 7015", New WCFCatalogo().Articulo_ListKey(llave, Emp, articuloId).Nombre)
    End Sub

    ' Barcodes: a GTIN-13 comes back with its check digit computed; a code of no GTIN length is refused.
    <Fact>
    Public Sub CodigoDeBarras_DigitoVerificador()
        Dim llave = Token()
        Assert.Equal("CB:4006381333931", New WCFCatalogo().Articulo_Validar_Codigo_Barra(llave, "4006381333930", "GTIN", True))
        Assert.StartsWith("El c", New WCFCatalogo().Articulo_Validar_Codigo_Barra(llave, "123456", "GTIN", True))
    End Sub

    ' Article x warehouse (CatalogoAux): an article placed in a warehouse of a branch, read back with its name.
    <Fact>
    Public Sub ArticuloPorBodega_IdaYVuelta()
        Dim llave = Token()
        Dim articulo As New TRegArticulo
        articulo.Initialize()
        articulo.Emp_Id = Emp
        articulo.Articulo_Id = "B7015-" & New Random().Next(100000, 999999)
        articulo.Nombre = "Articulo en bodega 7015"
        articulo.Articulo_Nuevo_Eco_FecInicial = Today
        articulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(llave, articulo))
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(llave, New TRegArticuloXBodega With {.Emp_Id = Emp, .Suc_Id = 1, .Bodega_Id = 1, .Articulo_Id = articulo.Articulo_Id, .Posicion_A1 = "P1", .Activo = True}))
        Dim leido = New WCFCatalogoAux().AXB_ListKey(llave, Emp, 1, 1, articulo.Articulo_Id)
        Assert.Equal("Articulo en bodega 7015", leido.Articulo_Nombre)
        Assert.Equal("P1", leido.Posicion_A1)
    End Sub

    ' Incidents: an employee's first mark is an entry and the next one closes it as an exit; an
    ' employee bound to fingerprints cannot mark without them.
    <Fact>
    Public Sub Incidencias_EntradaYSalida()
        Dim llave = Token()
        Dim libre = Id(New WCFCatalogoAux().Empleado_Insert(llave, New TRegEmpleado With {.Empleado_Identificador = "I7015-" & Guid.NewGuid.ToString("N").Substring(0, 10), .Nombre = "Marca 7015", .Registro_Huella_Obligatorio = False}))
        Dim marca As New TRegIncidencia With {.Emp_id = Emp, .Suc_id = 1, .Empleado_Id = libre, .Usuario_Identificador = "", .Estado = EstadoIncidencia.Activo, .Usuario_id = 1}
        Assert.Contains("fecha de ingreso", New WCFCatalogoAux().Incidencia_Aplicar(llave, marca))
        Assert.Contains("fecha de salida", New WCFCatalogoAux().Incidencia_Aplicar(llave, marca))
        Dim conHuella = Id(New WCFCatalogoAux().Empleado_Insert(llave, New TRegEmpleado With {.Empleado_Identificador = "H7015-" & Guid.NewGuid.ToString("N").Substring(0, 10), .Nombre = "Huella 7015", .Registro_Huella_Obligatorio = True}))
        marca.Empleado_Id = conHuella
        Assert.StartsWith("El empleado debe hacer el ingreso", New WCFCatalogoAux().Incidencia_Aplicar(llave, marca))
    End Sub

    ' Journal entries (CatalogoAux2): the accounts of an entry type per branch; defining the same line
    ' again changes its account instead of adding a line.
    <Fact>
    Public Sub DefinicionDeAsientos_UnaLineaPorCuenta()
        Dim llave = Token()
        Dim definicion As New DataTable("Definicion")
        For Each columna In {"Emp_Id", "Suc_id", "Tipo", "Cuenta_id", "Tipo_Cuenta", "Cuenta_Conta", "Cuenta_Conta_Nombre", "DEBCRE", "Usuario_Id", "Fecha"}
            definicion.Columns.Add(columna, If(columna = "Fecha", GetType(Date), GetType(Object)))
        Next
        definicion.Rows.Add(Emp, 1, "VE", "CAJA", 1, "1-01-001", "Caja general", "D", 1, Now)
        Dim datos As New DataSet
        datos.Tables.Add(definicion)
        Assert.Equal("", New WCFCatalogoAux2().Asiento_Definicion_Insert(llave, datos))
        definicion.Rows(0)("Cuenta_Conta") = "1-01-002"
        Assert.Equal("", New WCFCatalogoAux2().Asiento_Definicion_Insert(llave, datos))
        Dim lineas = New WCFCatalogoAux2().Asiento_Definicion_Lista_x_Sucursal(llave, New ParamFilter With {.Empresa = Emp, .Sucursal = 1}).Tables(0).Select("Asiento_Cuenta_id = 'CAJA'")
        Assert.Single(lineas)
        Assert.Equal("1-01-002", lineas(0)("Asiento_Cuenta_Conta"))
    End Sub

    ' E-invoicing setup: a taxpayer identification is stored and read back by its number.
    <Fact>
    Public Sub IdentificacionTributaria_IdaYVuelta()
        Dim llave = Token()
        Dim cedula = "7015" & New Random().Next(10000000, 99999999)
        Dim identificacion As New TRegFE_Identificacion_Tributaria With {.Identificacion_Id = cedula, .Formato = 1, .Nombre = "Contribuyente 7015", .Telefono = "2222", .EMail = "fe@x.com", .EMail_CC = "", .Direccion = "", .Actividad_Economica = "5231"}
        Assert.Equal("", New WCFCatalogo().FEIdentificacionTributaria_Insert(llave, identificacion))
        Dim leida = New WCFCatalogo().FEIdentificacionTributaria_ListKey(llave, cedula)
        Assert.Equal("Contribuyente 7015", leida.Nombre)
        Assert.Equal("5231", leida.Actividad_Economica)
    End Sub

    ' Branch parameters: saved and read back; saving them gives the branch's tills the invoice
    ' sub-document of a branch that does not issue e-invoices.
    <Fact>
    Public Sub ParametrosDeSucursal_IdaYVuelta()
        Dim llave = Token()
        Dim cajaId = Id(New WCFCatalogoAux().Caja_Insert(llave, New TRegCaja With {.Emp_Id = Emp, .Suc_Id = 1, .Nombre = "Caja sucursal 7015", .Host = ""}))
        Dim parametros = New WCFCatalogo().ParametroSucursal_List(llave, Emp, 1)
        For Each texto In GetType(TRegParamSucursal).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(parametros) Is Nothing)
            texto.SetValue(parametros, "")
        Next
        parametros.Empresa = Emp
        parametros.Sucursal = 1
        parametros.Dias_Vencimiento_Apartado = 21
        parametros.Sucursal_Genera_FE = False
        Assert.Equal("", New WCFCatalogo().ParametroSucursal_Save(llave, parametros))
        Assert.Equal(21, New WCFCatalogo().ParametroSucursal_List(llave, Emp, 1).Dias_Vencimiento_Apartado)
        Assert.Equal(701501, New WCFCatalogoAux().Caja_ListKey(llave, Emp, 1, cajaId).SubDoc_Id)
    End Sub
    ' Branch parameters saved after the dashboard stored its hours keep those hours.
    <Fact>
    Public Sub ParametrosDeSucursal_GuardarConservaLasHorasDelTablero()
        Dim llave = Token()
        Dim parametros = New WCFCatalogo().ParametroSucursal_List(llave, Emp, 1)
        For Each texto In GetType(TRegParamSucursal).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(parametros) Is Nothing)
            texto.SetValue(parametros, "")
        Next
        parametros.Empresa = Emp
        parametros.Sucursal = 1
        parametros.Sucursal_Genera_FE = False
        parametros.Hora_Apertura_Sucursal = #1/1/2024 7:30:00 AM#
        Assert.Equal("", New WELVAVEX.ControlBussness.TCatalogo().ParametroSucursal_GuardarDashboardEstado(llave, parametros))
        Assert.Equal("", New WCFCatalogo().ParametroSucursal_Save(llave, parametros))
        Assert.Equal(#1/1/2024 7:30:00 AM#, New WCFCatalogo().ParametroSucursal_List(llave, Emp, 1).Hora_Apertura_Sucursal)
    End Sub
    ' Chain parameters saved after the dashboard stored the mail settings keep those settings.
    <Fact>
    Public Sub ParametrosDeCadena_GuardarConservaElCorreoDelTablero()
        Dim llave = Token()
        Dim parametros As New TRegParamCadena With {.Empresa = Emp, .Cadena = 1, .Fecha_Aprobacion_Comprobante_FE = #1/1/2024#}
        For Each texto In GetType(TRegParamCadena).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(parametros) Is Nothing)
            texto.SetValue(parametros, "")
        Next
        parametros.MailServerAddress = "smtp7015"
        Assert.Equal("", New WELVAVEX.ControlBussness.TCatalogo().Parametro_Cadena_GuardarDashboardEstado(llave, parametros))
        Assert.Equal("", New WELVAVEX.ControlBussness.TCatalogo().Parametro_Cadena_Save(llave, parametros))
        Assert.Equal("smtp7015", Filas("Parametro_Cadena", "Emp_Id", Emp, "Cadena_Id", 1, "Parametro_Nombre", "MailServerAddress").Rows(0)("Parametro_Valor"))
    End Sub
    ' Authorizer log: the delete takes every entry of the company's authorizer.
    <Fact>
    Public Sub BitacoraDeAutorizador_SeBorraPorAutorizador()
        Dim llave = Token()
        Dim autorizadorId = New Random().Next(1000, 1000000)
        Dim entrada As New TRegAutorizadorServicioBitacora With {.Emp_Id = Emp, .Suc_id = 1, .Caja_id = 1, .Autorizador_Id = autorizadorId, .Referencia = "R7015", .Usuario = "admin",
            .CodigoInterno = "", .CodigoRespuesta = "", .Autorizacion = "", .ImpresionTicket = "", .Mensaje1 = "", .Mensaje2 = "", .Estado = "PE", .Fecha = Now, .Fecha_Respuesta = Now,
            .Servicio_Codigo_Externo = "", .Origen_Transaccion = "", .Fecha_Respuesta_Autorizador = Now}
        Assert.StartsWith("ID:", New WCFCatalogo().Autorizador_Servicio_Bitacora_Insert(llave, entrada))
        Assert.Equal(1, Filas("Autorizador_Servicio_Bitacora", "Emp_Id", Emp, "Autorizador_Id", autorizadorId).Rows.Count)
        Assert.Equal("", New WCFCatalogo().Autorizador_Servicio_Bitacora_Delete(llave, Emp, autorizadorId))
        Assert.Equal(0, Filas("Autorizador_Servicio_Bitacora", "Emp_Id", Emp, "Autorizador_Id", autorizadorId).Rows.Count)
    End Sub

    ' The rows of a table that match the column/value pairs.
    Private Shared Function Filas(pTabla As String, ParamArray pFiltro() As Object) As System.Data.DataTable
        Dim t As New WELVAVEX.AccesoDatos.TTransaction(New WELVAVEX.AccesoDatos.Acceso_MSSQLServer(RegistroMaestro.Cadena, WELVAVEX.AccesoDatos.TipoBaseDatos.MSSQL))
        Dim q As New WELVAVEX.AccesoDatos.TQuery(t.Conexion)
        q.Selected(New WELVAVEX.AccesoDatos.TField("A", "*"))
        q.From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A", True))
        For i = 0 To pFiltro.Length - 1 Step 2
            q.Where(New WELVAVEX.AccesoDatos.TField("A", pFiltro(i)), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pFiltro(i + 1)))
        Next
        Assert.True(q.Open, q.MSG_Error)
        t.Conexion.Close()
        Return q.Data
    End Function

    ' External-service update log: the company's entries are listed.
    <Fact>
    Public Sub BitacoraDeActualizacion_SeLista()
        Dim llave = Token()
        Dim proceso = "Proceso 7015 " & New Random().Next(1000, 1000000)
        Assert.Equal("", New WCFCatalogo().ServicioExternoBitacoraActualizacion_Insert(llave, New TRegServicioExternoBitacoraActualizacion With {.Emp_Id = Emp, .Autorizador_Id = 1, .Servicio_Id = 1, .Proceso_Id = 1, .Proceso_Nombre = proceso, .Proceso_Estado = "OK", .Proceso_Mensaje = ""}))
        Dim lista = New WCFCatalogo().ServicioExternoBitacoraActualizacion_List(llave, New ParamFilter With {.Empresa = Emp})
        Assert.Single(lista.Tables(0).Select("Proceso_Nombre = '" & proceso & "'"))
    End Sub

    ' Customers: an observation rule of a customer and document type changes its action and group.
    <Fact>
    Public Sub TipoObservacionDeCliente_SeModifica()
        Dim llave = Token()
        Dim regla As New TRegClienteTipoObservacion With {.Emp_Id = Emp, .Cliente_Id = New Random().Next(1000, 1000000), .Tipo_Id = 1, .Cliente_Tipo_Obser_Tipo = "A", .GrupoObs_Id = 1}
        Assert.Equal("", New WCFCatalogoAux().Cliente_TipoObservacion_Insert(llave, regla))
        regla.Cliente_Tipo_Obser_Tipo = "B"
        regla.GrupoObs_Id = 2
        Assert.Equal("", New WCFCatalogoAux().Cliente_TipoObservacion_Update(llave, regla))
        Dim leida = New WCFCatalogoAux().Cliente_TipoObservacion_ListKey(llave, Emp, regla.Cliente_Id, 1)
        Assert.Equal("B", leida.Cliente_Tipo_Obser_Tipo)
        Assert.Equal(2, leida.GrupoObs_Id)
    End Sub

    ' Loyalty: the programs a customer is given are saved (restamped for the stores).
    <Fact>
    Public Sub ProgramasDeCliente_SeGuardan()
        Dim llave = Token()
        Dim planId = Id(New WCFCatalogoAux().Cliente_Frecuente_Insert(llave, New TRegClienteFrecuente With {.Emp_Id = Emp, .Nombre = "Plan 7015", .Fecha_Inicial = Today, .Fecha_Final = Today.AddYears(1)}))
        Threading.Thread.Sleep(1100)
        Dim ahora = Now
        Dim desde = ahora.AddTicks(-(ahora.Ticks Mod TimeSpan.TicksPerSecond))
        Dim programas As New System.Data.DataSet
        programas.Tables.Add().Columns.Add("EmpId", GetType(Integer))
        programas.Tables(0).Columns.Add("CFId", GetType(Integer))
        programas.Tables(0).Rows.Add(Emp, planId)
        Assert.Equal("", New WCFCatalogoAux().Cliente_AsociarCFCliente(llave, programas))
        Assert.True(CDate(Filas("Cliente_Frecuente", "Emp_Id", Emp, "CF_Id", planId).Rows(0)("CF_Fec_Actualizacion")) >= desde)
    End Sub
End Class
