' Checks two billing-service paths for services paid at the till. The first feeds the local top-up
' log two rows built by Bitacora and counts what is stored for the invoice. The second uses the
' catalogue services to build a chain, a branch, a salesperson, an external service and its lookup
' key. It then sells a payment of that service with a sale dataset from FacturaInsertTests.Venta
' and reads the receipt back. Token and Escalar work as in the other test classes, and Id turns
' each catalogue reply into the number that the next record needs.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The top-up services log of WCFFacturacion, through the service as the site creates it.
''' Companies 23710 and 23711 are these tests' own.
''' </summary>
Public Class FacturacionRecargasTests
    Implements IClassFixture(Of RegistroFacturacion), IClassFixture(Of RegistroCatalogo)

    ''' <summary>
    ''' Logs in again on every call and returns only the key of the login result.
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

    ''' <summary>
    ''' Unwraps the "ID:n" success reply of the catalogue inserts. It fails the test unless the
    ''' reply starts with "ID:", then converts the rest, so "ID:42" gives 42. A non-numeric
    ''' remainder makes CInt throw.
    ''' </summary>
    Private Shared Function Id(pRespuesta As String) As Integer
        Assert.StartsWith("ID:", pRespuesta)
        Return CInt(pRespuesta.Substring(3))
    End Function

    ''' <summary>
    ''' Builds one log row for company 23710 with a fixed reference, authorizer 3, service 4, amount
    ''' 2500 and local log id 7; only the invoice number and the state change between calls. The
    ''' columns are added without a type, so each is a string column and every value is stored as
    ''' text.
    ''' </summary>
    Private Shared Function Bitacora(pFactura As Long, pEstado As String) As DataTable
        Dim vTabla As New DataTable()
        For Each vColumna In {"Emp_Id", "TipoDoc_Id", "Suc_Id", "Caja_Id", "Factura_Id", "Referencia", "Autorizador_Id", "Servicio_Id", "Monto",
                              "BitacoraLocal_Id", "Estado", "Bitacora_Fecha", "Proceso", "Factura_Servicio_Externo", "Servicio_Referencia"}
            vTabla.Columns.Add(vColumna)
        Next
        vTabla.Rows.Add(23710, 1, 1, 1, pFactura, "8888-0000", 3, 4, 2500, 7, pEstado, Now, "PAG", "", "")
        Return vTabla
    End Function

    ' Top-up log: a line logged before the invoice exists (invoice 0) is tied to the invoice when
    ' the invoiced (FA) line of the same local log id comes in.
    <Fact>
    Public Sub BitacoraLocalRecarga_LaLineaFacturadaAtaLasPrevias()
        ' Removing the company's earlier log rows makes the count below depend only on the two
        ' rows sent in this run.
        Escalar("Delete From Autorizador_Servicio_Bitacora_Local Where Emp_Id = 23710")
        Dim vServicio As New WCFFacturacion()
        ' The row logged before invoicing carries invoice 0 and state EN. Both rows share local
        ' log id 7, which links them.
        Assert.Equal("", vServicio.Insertar_Bitacora_Local_Recarga(Token(), Bitacora(0, "EN")))
        Assert.Equal("", vServicio.Insertar_Bitacora_Local_Recarga(Token(), Bitacora(55, "FA")))
        ' Expects two rows for invoice 55: the FA row itself and the row that was sent earlier
        ' with invoice 0.
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Autorizador_Servicio_Bitacora_Local Where Emp_Id = 23710 And Factura_Id = 55")))
    End Sub

    ' Receipt of a third-party service payment: a sale carrying the payment of a service and lookup key the site
    ' made, by a salesperson of the branch's chain, is read back by its service document.
    <Fact>
    Public Sub FacturaServExternoImpresion_LeeElPagoVendido()
        Const Emp As Integer = 23711
        ' The whole login result is kept here, not only its key, because Sucursal_Insert takes the
        ' user object while the other inserts take just the key.
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim vCatalogo As New WCFCatalogo()
        Dim vCadena As New TRegCadena
        vCadena.Initialize()
        vCadena.Emp_Id = Emp
        vCadena.Nombre = "Cadena 23711"
        ' The new chain id goes into the branch and the salesperson, so the receipt can later
        ' report the chain name.
        Dim vCadenaId = Id(vCatalogo.Cadena_Insert(usuario.Llave, vCadena))
        Dim vSucursal As New TRegSucursal
        vSucursal.Initialize()
        vSucursal.Emp_Id = Emp
        vSucursal.Cadena_Id = vCadenaId
        vSucursal.Nombre = "Sucursal 23711"
        Dim vSucursalId = Id(vCatalogo.Sucursal_Insert(usuario, vSucursal))
        Dim vVendedorId = Id(vCatalogo.Vendedor_Insert(usuario.Llave, New TRegVendedor With {.Emp_Id = Emp, .Cadena_Id = vCadenaId, .Nombre = "Vendedor",
            .Apellido1 = "23711", .Apellido2 = "", .Nombre_Completo = "Vendedor 23711", .Activo = True, .Codigo_Interfaz = ""}))
        Dim vServicio As New TRegServicioExterno
        vServicio.Initialize()
        vServicio.Emp_Id = Emp
        vServicio.Autorizador_Id = 3
        vServicio.Servicio_Nombre = "Luz"
        vServicio.Servicio_Empresa_Servicio_Nombre = "Electrica 23711"
        Dim vServicioId = Id(vCatalogo.ServicioExterno_Insert(usuario.Llave, vServicio))
        ' Registers lookup key 1 for the new service; the ServExterno row below refers to it with
        ' Servicio_Llave_Consulta 1.
        Assert.StartsWith("ID:", vCatalogo.ServicioExternoLlaveConsulta_Insert(usuario.Llave, New TRegServicioExternoLlaveConsulta With {.Emp_Id = Emp,
            .Autorizador_Id = 3, .Servicio_Id = vServicioId, .Servicio_Llave_Id = 1, .Servicio_Llave_Nombre = "NIS"}))

        ' A random document number keeps this sale apart from sales made by earlier runs.
        Dim vDocumento = New Random().Next(100000, 999999)
        Dim vDatos = FacturaInsertTests.Venta(Emp, vDocumento, 4)
        ' The ServExterno row links the sale to the new service id, authorizer 3 and key 1, and
        ' stores the document number as Factura_Servicio_Externo.
        vDatos.Tables.Add(FacturaInsertTests.Tabla("ServExterno", "Servicio_Recibo_Numero Factura_Moneda_Tipo_Cambio Comision Servicio_Recibo_Consecutivo pTipoMensaje Proveedor",
            "Articulo_Id Articulo_Nombre pApMaterno pSKU pTipoServicio rCodigoRespuesta NumAutorizacion Mensaje pReferencia Servicio_Agencia Servicio_Empresa " &
            "Servicio_Recibo_Cliente Servicio_Recibo_Periodo Servicio_Recibo_Conceptos_Informativos Servicio_Recibo_Conceptos_Pagos Servicio_Recibo_Moneda Servicio_Recibo_Estado",
            "Emp_id", Emp, "TipoDoc_id", 1, "Suc_Id", 1, "Caja_Id", 2, "Factura_Id", vDocumento, "Servicio_Id", vServicioId, "Servicio_Nombre", "Luz",
            "Autorizador_Id", 3, "FechaTransaccion", Now, "Servicio_Recibo_Vencimiento", Now, "pMonto", 113.0, "Servicio_Llave_Consulta", 1, "Factura_Servicio_Externo", vDocumento))
        ' The header gets the same Factura_Servicio_Externo and the new salesperson, whose full
        ' name the receipt reports.
        vDatos.Tables("Encabezado").Columns.Add("Factura_Servicio_Externo", GetType(Integer))
        vDatos.Tables("Encabezado").Rows(0)("Factura_Servicio_Externo") = vDocumento
        vDatos.Tables("Encabezado").Rows(0)("Vendedor_Id") = vVendedorId
        ' Moves the first row of every table to the branch just created, so the receipt lookup
        ' below finds the sale under that branch.
        For Each vTabla As DataTable In vDatos.Tables
            vTabla.Rows(0)("Suc_Id") = vSucursalId
        Next
        ' An empty reply means the sale was stored; on failure the reply text becomes the
        ' assertion message.
        Dim vRespuesta = New WCFFacturacion().Factura_Insert(usuario.Llave, vDatos)
        Assert.True(vRespuesta = "", vRespuesta)

        ' Reads the receipt by company, new branch, cash register 2 and document number. The
        ' salesperson, utility and chain names it returns are the ones created above.
        Dim vRecibo = New WCFFacturacion().Factura_ServExterno_Impresion(usuario.Llave, Emp, vSucursalId, 2, vDocumento)
        Assert.NotNull(vRecibo)
        Dim vFila = vRecibo.Tables(0).Rows(0)
        Assert.Equal("Vendedor 23711", vFila("Vendedor"))
        Assert.Equal("Electrica 23711", vFila("Empresa"))
        Assert.Equal("Cadena 23711", vFila("Cadena_Nombre"))
    End Sub
End Class
