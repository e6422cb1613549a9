Imports System.Data
Imports Xunit
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports ServiciosWCF

''' <summary>
''' Jobs of the catalogue façade (TCatalogo) and the services over it, with a token from the seeded
''' login. Companies 82500-82599 keep these rows apart.
''' </summary>
Public Class CatalogoFachadaGuardadosTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' External-service commissions: the id answered by the insert is the new commission's, so it reads the row back.
    <Fact>
    Public Sub ComisionServicioExterno_ElIdEsElDeLaComision()
        Dim llave = Token()
        Dim respuesta = New WCFCatalogo().ServicioExternoComision_Insert(llave, New TRegServicioExternoComision With {.Emp_Id = 82501, .Servicio_Id = 825, .Autorizador_Id = 1, .Comision_Tipo = 1, .Comision_Monto_Fijo = 150, .Comision_Nombre = "Comision 82501"})
        Assert.StartsWith("ID:", respuesta)
        Dim leida = New WCFCatalogo().ServicioExternoComision_ListKey(llave, 82501, 1, 825, CInt(respuesta.Substring(3)))
        Assert.NotNull(leida)
        Assert.Equal("Comision 82501", leida.Comision_Nombre)
    End Sub

    ' Branch goals: one branch's goal is stored under the company and period passed, not those left empty in the record.
    <Fact>
    Public Sub MetaDeUnaSucursal_SeGuardaEnLaEmpresaYPeriodoDados()
        Dim llave = Token()
        Dim meta As New TRegSucursalMeta With {.Suc_Id = 3, .Monto = 2500, .Porc_Merma = 1.5, .Monto_Ticket_Promedio = 40, .Dias_Habiles = 22}
        Assert.Equal("ID:3", New TCatalogo().Sucursal_Meta_Guardar(llave, 82502, "208201", meta))
        Dim leida = New WCFCatalogoAux3().Sucursal_Meta_ListKey(llave, 82502, 3, "208201")
        Assert.NotNull(leida)
        Assert.Equal(2500.0, leida.Monto)
    End Sub

    ' Tax identifications: one sent without parameters is stored on its own.
    <Fact>
    Public Sub IdentificacionTributaria_SinParametrosSeGuarda()
        Dim llave = Token()
        Dim identificacion As New TRegFE_Identificacion_Tributaria With {.Identificacion_Id = "825030001", .Formato = 1, .Nombre = "Identificacion 82503", .EMail = "i82503@x.com"}
        Assert.Equal("", New TCatalogo().FE_Insertar_Identificacion_Tributaria(llave, identificacion, Nothing))
        Assert.Equal("Identificacion 82503", New WCFCatalogo().FEIdentificacionTributaria_ListKey(llave, "825030001").Nombre)
    End Sub

    ' Without a valid session key the saves write nothing and say so, instead of answering the empty text of success.
    <Fact>
    Public Sub Guardados_ConLlaveDesconocida_NoRespondenExito()
        Const llave As String = "no-es-una-llave"
        Dim tarjetas As New DataSet
        tarjetas.Tables.Add("Tarjetas")
        Assert.Equal("Conexion invalid!", New WCFCatalogoAux3().Cliente_Tarjeta_Asociar(llave, tarjetas))
        Assert.Equal("Conexion invalid!", New WCFCatalogoAux3().Temporada_GuardarListaXArticulo(llave, tarjetas))
        Assert.Equal("Conexion invalid!", New WCFCatalogo().ServicioExternoBitacoraActualizacion_Insert(llave, New TRegServicioExternoBitacoraActualizacion With {.Emp_Id = 82504, .Proceso_Nombre = "Proceso 82504"}))
        Assert.Equal("Conexion invalid!", New WCFCatalogoAux3().Credomatic_Bitacora_Insertar_DLL(llave, New TRegCredomaticBitacora))
        Assert.Equal("Conexion invalid!", New TCatalogo().Credomatic_Bitacora_Insert(llave, New TRegCredomaticBitacora))
        Assert.Equal("La conexión de usuario es incorrecta.", New TCatalogo().Carga_Masiva_BulkCopy(llave, New DataTable, 1, 1, 1, {"Columna"}))
        Assert.Equal("Conexion invalid!", New TCatalogo().Crear_Asociaciones_Variables(llave, New ParamFilter With {.Empresa = 82504, .Articulo = "ART-82504"}, False, False))
        Assert.Equal("Conexion invalid!", New TCatalogo().FE_Insertar_Identificacion_Tributaria(llave, New TRegFE_Identificacion_Tributaria With {.Identificacion_Id = "825040001"}, Nothing))
    End Sub

    ' Without a valid session key the article label answers no data.
    <Fact>
    Public Sub EtiquetaDeArticulo_ConLlaveDesconocida_SinDatos()
        Assert.Null(New WCFCatalogo().Articulo_Info_Etiqueta("no-es-una-llave", 82505, "ART-82505"))
    End Sub

    ' Supplier file layouts and FTP sites: a delete removes the one of the company and id given, and not the other.
    <Fact>
    Public Sub FormatoArchivoYFtpDeProveedor_SeBorraElIndicado()
        Dim llave = Token()
        Dim detalle As New DataSet
        detalle.Tables.Add(New DataTable)
        Dim formatos = {"Pedidos", "Precios"}.Select(Function(n) CInt(New TCatalogo().Proveedor_Formato_Archivo_Encabezado_Insert(llave, New TRegProveedor_Formato_Archivo_Encabezado With {.Emp_Id = 82591, .Formato_Archivo_Nombre = n, .Formato_Archivo_Formato = "TXT", .Detalle = detalle}).Substring(3))).ToArray()
        Assert.Equal("", New TCatalogo().Proveedor_Formato_Archivo_Encabezado_Delete(llave, 82591, formatos(0)))
        Assert.Null(New TCatalogo().Proveedor_Formato_Archivo_Encabezado_ListKey(llave, 82591, formatos(0)))
        Assert.NotNull(New TCatalogo().Proveedor_Formato_Archivo_Encabezado_ListKey(llave, 82591, formatos(1)))
        Dim ftps = {"Ftp 1", "Ftp 2"}.Select(Function(n) CInt(New TCatalogo().Proveedor_Ftp_Insert(llave, New TRegProveedor_Ftp With {.Emp_Id = 82591, .FTP_Nombre = n}).Substring(3))).ToArray()
        Assert.Equal("", New TCatalogo().Proveedor_Ftp_Delete(llave, 82591, ftps(0)))
        Assert.Null(New TCatalogo().Proveedor_Ftp_ListKey(llave, 82591, ftps(0)))
        Assert.NotNull(New TCatalogo().Proveedor_Ftp_ListKey(llave, 82591, ftps(1)))
    End Sub

    ' Deposit accounts: two accounts at one bank answer their own numbers, and each is read back by its number.
    <Fact>
    Public Sub CuentasDeDepositoDeUnBanco_SeLeenPorSuNumero()
        Dim llave = Token()
        Dim cuentas = {"Cuenta 1", "Cuenta 2"}.Select(Function(n) CInt(New TCatalogo().Banco_Cuenta_Deposito_Insert(llave, New TRegBancoCuentaDeposito With {.Emp_Id = 82592, .Banco_Id = 1, .Cuenta_Nombre = n}).Substring(3))).ToArray()
        Assert.Equal(cuentas(0) + 1, cuentas(1))
        Assert.Equal("Cuenta 1", New TCatalogo().Banco_Cuenta_Deposito_ListKey(llave, 82592, 1, cuentas(0)).Cuenta_Nombre)
        Assert.Equal("Cuenta 2", New TCatalogo().Banco_Cuenta_Deposito_ListKey(llave, 82592, 1, cuentas(1)).Cuenta_Nombre)
    End Sub

    ' Route customers: a new order saved one by one answers the empty text of success.
    <Fact>
    Public Sub RutaClientesUnitario_AlGuardarElOrden_RespondeVacio()
        Dim clientes As New DataTable
        clientes.Columns.Add("Ruta_id", GetType(Integer))
        clientes.Columns.Add("Cliente_id", GetType(Integer))
        clientes.Columns.Add("Orden", GetType(Integer))
        clientes.Rows.Add(1, 10, 2)
        Dim datos As New DataSet
        datos.Tables.Add(clientes)
        Assert.Equal("", New TCatalogo().Ruta_Actualizar_Clientes_Unitario(Token(), 82593, datos))
    End Sub
End Class
