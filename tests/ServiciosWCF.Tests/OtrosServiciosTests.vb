' RegistroSistemas extends RegistroMaestro's setup. For every name of the GalvoVel enum it writes
' a registry folder with a values.xml whose Conexion is RegistroMaestro.Cadena and whose Tipo is
' MSSQL, so each system the services open reaches the same SQL Server database.
' OtrosServiciosTests takes that fixture. Each test clears and seeds its own rows with Escalar,
' then calls a service with a fresh key from Token. It checks either the answer or the table
' contents read back directly. Each test uses its own company id between 72501 and 72509, so one
' test's deletes never touch another's rows.
Imports System.IO
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The façade's other systems (SAP, Contabilidad, Compras, ...) read their connections from the
''' registry as the site's start.sh writes them: this fixture adds a key per GalvoVel name beside Maestro's.
''' </summary>
Public Class RegistroSistemas
    Inherits RegistroMaestro

    ''' <summary>
    ''' MONO_REGISTRY_PATH must already name a folder when this runs, because Path.Combine throws
    ''' when its first part is Nothing.
    ''' </summary>
    Public Sub New()
        Dim carpeta = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        For Each vSistema In [Enum].GetNames(GetType(WELVAVEX.AccesoDatos.GalvoVel))
            ' The folder is the enum name in lower case. CreateDirectory does nothing if the
            ' folder already exists, and WriteAllText below replaces any earlier values.xml, so
            ' the latest writer wins.
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", vSistema.ToLower())
            Directory.CreateDirectory(llave)
            ' SecurityElement.Escape turns characters such as &, < and quotes in the connection
            ' string into entities, so the XML stays well formed.
            File.WriteAllText(Path.Combine(llave, "values.xml"),
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Next
    End Sub
End Class

''' <summary>
''' The SAP, Contabilidad and Compras services as the site creates them, with a token from the
''' seeded login, over the SQL Server stand-in. Companies 72500-72599 are these tests' own.
''' </summary>
Public Class OtrosServiciosTests
    Implements IClassFixture(Of RegistroSistemas)

    ''' <summary>
    ''' Logs in the seeded user again on every call and returns the key, so each service call in
    ''' these tests carries a key that has just been issued.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub SAP_ListaLasFacturasPendientes_YElNumeroAsignadoLasSaca()
        ' Deleting first makes reruns repeatable: leftover rows would break the inserts below or
        ' give a second pending invoice that makes Single fail.
        Escalar("Delete From SAP_Factura_Encabezado Where Emp_Id = 72501")
        For Each vTabla In {"Empresa", "Cadena", "Sucursal", "Cliente", "Moneda", "Vendedor"}
            Escalar("Delete From " & vTabla & " Where Emp_Id = 72501")
        Next
        Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (72501, 'Empresa SAP')")
        Escalar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre) Values (72501, 7, 'Cadena SAP')")
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Cadena_Id) Values (72501, 1, 'Sucursal SAP', 7)")
        Escalar("Insert Into Cliente (Emp_Id, Cadena_Id, Cliente_Id, Cliente_Nombre, Codigo_Interfaz) Values (72501, 7, 1, 'Cliente', 'C001')")
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Codigo_Interfaz) Values (72501, 1, 'Colon', 'CRC')")
        Escalar("Insert Into Vendedor (Emp_Id, Vendedor_Id, Codigo_Interfaz) Values (72501, 1, 'V01')")
        ' The invoice is seeded with Numero_Factura_SAP = 0 under chain 7. For company 72501 and
        ' chain 7, the listing is expected to return exactly this one row.
        Escalar("Insert Into SAP_Factura_Encabezado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Documento, Cliente_id, Factura_Fecha, Factura_Vencimiento, Moneda_id, Vendedor_Id, Numero_Factura_SAP) " &
                "Values (72501, 4, 1, 1, 500, 'D-500', 1, '20260105', '20260205', 1, 1, 0)")
        Dim vFacturas = New WCFSAP().ListarFacturasCredito(Token(), 72501, 7)
        Assert.Equal("500", vFacturas.Single().Factura_Id)

        ' A nonzero number sent back through AsignarNumeroFactura is expected to drop the invoice
        ' from the pending list. An unknown key is answered with a message, not an exception.
        vFacturas(0).Numero_Factura_SAP = 9500
        Assert.Equal("", New WCFSAP().AsignarNumeroFactura(Token(), vFacturas.ToArray()))
        Assert.Empty(New WCFSAP().ListarFacturasCredito(Token(), 72501, 7))
        Assert.Equal("Conexión inválida", New WCFSAP().AsignarNumeroFactura("no-es-una-llave", vFacturas.ToArray()))
    End Sub

    <Fact>
    Public Sub SAP_LaMonedaRecibidaSeAgregaAlCatalogo()
        Escalar("Delete From Moneda Where Emp_Id = 72502")
        Dim vDatos As New DataSet
        Dim vTabla = vDatos.Tables.Add("Moneda")
        ' Columns added by name only are String columns, so the row stores the text forms "72502",
        ' "False", "1" and so on.
        For Each vColumna In {"Emp_id", "Cadena", "ID", "Nombre", "Local", "Activo"}
            vTabla.Columns.Add(vColumna)
        Next
        vTabla.Rows.Add(72502, 7, "USD", "Dolar", False, 1)
        Assert.Equal("", New WCFSAP().SAPActualizaMoneda(Token(), vDatos))
        ' The row's ID value is expected to be stored as Codigo_Interfaz, which is how the new
        ' currency is found here.
        Assert.Equal("Dolar", CStr(Escalar("Select Moneda_Nombre From Moneda Where Emp_Id = 72502 And Codigo_Interfaz = 'USD'")))
    End Sub

    <Fact>
    Public Sub SAP_LosProcesosProgramadosSeListan()
        Escalar("Delete From Proceso_Definicion Where Proceso_ID = 72503")
        Escalar("Insert Into Proceso_Definicion (Proceso_ID, Proceso_Nombre, Proceso_Activo) Values (72503, 'Envio SAP', 1)")
        ' The listing is filtered by id, and its table is expected to expose the process's name
        ' under a column called Nombre.
        Dim vProcesos = New WCFSAP().Proceso_Lista(Token(), New ParamFilter With {.TipoFiltro = TParam.Id, .Id = 72503})
        Assert.Equal("Envio SAP", vProcesos.Tables(0).Select("ID = 72503").Single()("Nombre"))
    End Sub

    <Fact>
    Public Sub Contabilidad_LaCuentaSeLeePorSuId()
        Escalar("Delete From Catalogo Where id = 72504")
        ' Empresa and id are both 72504; the read takes only the id. With an unknown key it
        ' answers Nothing rather than an empty record.
        Escalar("Insert Into Catalogo (Empresa, id, Cuenta, Nombre, Padres, Tipo, Nivel, Estado, Fecha_Actualizacion, CuentaSAP) Values (72504, 72504, '1101', 'Caja', '11', 1, 2, 1, '20260105', '1101')")
        Assert.Equal("Caja", New WCFContabilidad().CatalogoConta_ListKey(Token(), 72504).Nombre)
        Assert.Null(New WCFContabilidad().CatalogoConta_ListKey("no-es-una-llave", 72504))
    End Sub

    <Fact>
    Public Sub Contabilidad_LasCategoriasDeBancosListanCadaBancoUnaVez()
        ' The same Banco_Id and name are seeded under two companies; the category listing must
        ' still show bank 72505 in a single row.
        Escalar("Delete From Banco Where Emp_Id In (72505, 72506)")
        Escalar("Insert Into Banco (Emp_Id, Banco_Id, Banco_Nombre) Values (72505, 72505, 'Banco Uno 72505')")
        Escalar("Insert Into Banco (Emp_Id, Banco_Id, Banco_Nombre) Values (72506, 72505, 'Banco Uno 72505')")
        Dim vDatos = New WCFContabilidad().Bancos_Lista_Categorias(Token(), 1)
        Assert.Single(vDatos.Tables(0).Select("Banco_Id = 72505"))
    End Sub

    <Fact>
    Public Sub Compras_ElSugeridoPendienteSeBorra_YElAplicadoNo()
        ' Sugerido 1 is pending (PE) and 2 is applied (AP). Deleting 1 answers "", while deleting
        ' 2 answers a message and leaves its row, so exactly one row remains.
        Escalar("Delete From Sugerido_Encabezado Where Emp_ID = 72507")
        Escalar("Insert Into Sugerido_Encabezado (Emp_ID, Sugerido_ID, Centro_Compras, Sugerido_Estado, Sugerido_Parametros) Values (72507, 1, 1, 'PE', '')")
        Escalar("Insert Into Sugerido_Encabezado (Emp_ID, Sugerido_ID, Centro_Compras, Sugerido_Estado, Sugerido_Parametros) Values (72507, 2, 1, 'AP', '')")
        Assert.Equal("", New WCFCompras().Sugerido_Delete(Token(), 72507, 1))
        Assert.NotEqual("", New WCFCompras().Sugerido_Delete(Token(), 72507, 2))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Sugerido_Encabezado Where Emp_ID = 72507")))
    End Sub

    <Fact>
    Public Sub Compras_LaLineaDelSugeridoSeGuardaYSeLee()
        Escalar("Delete From Sugerido_Detalle Where Emp_ID = 72508")
        ' The line is keyed by company, sugerido and line, the same three values ListKey reads it
        ' back with.
        Dim vLinea As New TRegSugeridoDetalle With {.Emp_ID = 72508, .Sugerido_ID = 1, .Linea_ID = 1, .Suc_ID = 1, .Articulo_ID = "A1", .Proveedor_ID = 3, .Cantidad = 12}
        Assert.Equal("", New WCFCompras().SugeridoDetalle_Insert(Token(), vLinea))
        Assert.Equal(12.0, New WCFCompras().SugeridoDetalle_ListKey(Token(), 72508, 1, 1).Cantidad)
    End Sub

    <Fact>
    Public Sub Compras_LaCargaMasivaDeMinimosYMaximosSeValidaFilaPorFila()
        ' Row 0 is a valid range of 5 to 9; row 1 is inverted (9 to 5); row 2 names an article
        ' with no Articulo_x_Compra row. Any one bad row makes the whole validation answer
        ' Nothing.
        Escalar("Delete From Articulo_x_Compra Where Emp_Id = 72509")
        Escalar("Insert Into Articulo_x_Compra (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxC_Rotacion_Minimo, AxC_Rotacion_Maximo) Values (72509, 1, 1, 'A1', 1, 2)")
        Dim vDatos As New DataSet
        Dim vTabla = vDatos.Tables.Add("Articulos")
        For Each vColumna In {"Emp_Id", "Suc_Id", "Bodega_Id", "Articulo_Id", "AxC_Rotacion_Minimo", "AxC_Rotacion_Maximo"}
            vTabla.Columns.Add(vColumna)
        Next
        vTabla.Rows.Add(72509, 1, 1, "A1", 5, 9)
        vTabla.Rows.Add(72509, 1, 1, "A1", 9, 5)
        vTabla.Rows.Add(72509, 1, 1, "NO-EXISTE", 5, 9)
        ' An inverted range or an unknown article fails the validation: nothing comes back.
        Assert.Null(New WCFCompras().AXC_ValidacionCargaMasivaMinMax(Token(), vDatos))
        ' Index 2 is removed before index 1 so that both indexes still exist. The other order
        ' would leave two rows, and RemoveAt(2) would then throw; only the valid row is left, and
        ' its Error column must come back empty.
        vTabla.Rows.RemoveAt(2)
        vTabla.Rows.RemoveAt(1)
        Assert.Equal("", New WCFCompras().AXC_ValidacionCargaMasivaMinMax(Token(), vDatos).Tables(0).Rows(0)("Error"))
    End Sub
End Class
