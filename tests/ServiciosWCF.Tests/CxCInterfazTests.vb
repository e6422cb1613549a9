' Checks that WCFCuentasXCobrar reads agents, customers and currencies from the source named by
' the shared Interfaz_Financiera setting. Each test deletes and re-seeds its own company's rows
' with raw SQL through Escalar and calls the service. It wraps the reads in ConInterfaz, which
' writes the wanted interface and restores the previous value in a Finally block.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Agents, customers and currencies of WCFCuentasXCobrar, through the service as the site creates
''' it. Their source follows the financial interface of Parametro_Generales (Interfaz_Financiera):
''' each test sets the one it needs and puts the previous value back. Companies 23700-23709 are
''' these tests' own.
''' </summary>
Public Class CxCInterfazTests
    Implements IClassFixture(Of RegistroFacturacion)

    ''' <summary>
    ''' Logs in as admin and returns the session key, fetched anew for each call.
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
    ''' A setting absent before stays absent after, because the Finally block reinserts only a
    ''' previous value that is not Nothing.
    ''' </summary>
    Private Shared Sub ConInterfaz(pInterfaz As TTipoInterfaz, pPrueba As Action)
        Dim vPrevio = Escalar("Select Parametro_Valor From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        Escalar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', @p0)", pInterfaz.ToString)
        Try
            pPrueba()
        Finally
            Escalar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
            If vPrevio IsNot Nothing Then Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', @p0)", vPrevio)
        End Try
    End Sub

    ' Agent lookup: the stored interface name picks the source, the ERP Vendedor table (with the
    ' company's local currency) for SAP_BUSINESS_ONE, cxc_Agentes for ASIENTOS_ALEGRA.
    <Fact>
    Public Sub AgenteListKey_LeeLaFuenteDeLaInterfaz()
        ' Agent 5 is seeded in both sources with different names and currencies, so the values
        ' returned show which source was read.
        Escalar("Delete From Vendedor Where Emp_Id = 23700")
        Escalar("Delete From Moneda Where Emp_Id = 23700")
        Escalar("Delete From cxc_Agentes Where Empresa = 23700")
        Escalar("Insert Into Vendedor (Emp_Id, Vendedor_Id, Cadena_Id, Codigo_Interfaz, Vendedor_Nombre, Vendedor_Apellido1, Vendedor_Apellido2, Vendedor_Nombre_Completo, Vendedor_Fec_Actualizacion) " &
                "Values (23700, 5, 23700, 'V5', 'Ana', 'Mora', 'Solis', 'Ana Mora Solis', '2024-01-01')")
        ' Colon is the local currency (Moneda_Local 1), Dolar is currency 2.
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Moneda_Local, Moneda_Activa) Values (23700, 1, 'Colon', 1, 1), (23700, 2, 'Dolar', 0, 1)")
        Escalar("Insert Into cxc_Agentes (Empresa, ID, Tipo, Codigo, Nombre1, Apellido1, Apellido2, Nombre, Comision_Venta, Comision_Cobro, Moneda, Comentario, PasaFacturas, Fecha_Actualizacion) " &
                "Values (23700, 5, '1', 'A5', 'Luis', 'Vega', 'Rojas', 'Luis Vega Rojas', 1, 0, 2, '', 1, '2024-01-01')")

        ConInterfaz(TTipoInterfaz.SAP_BUSINESS_ONE,
            Sub()
                Dim vAgente = New WCFCuentasXCobrar().cxc_Agentes_ListKey(Token(), 23700, 5)
                Assert.Equal("Ana Mora Solis", vAgente.Nombre)
                ' No currency is written on the Vendedor row; the expected 1 is the company's
                ' local currency, Colon.
                Assert.Equal(1L, vAgente.Moneda)
            End Sub)
        ConInterfaz(TTipoInterfaz.ASIENTOS_ALEGRA,
            Sub()
                Dim vAgente = New WCFCuentasXCobrar().cxc_Agentes_ListKey(Token(), 23700, 5)
                Assert.Equal("Luis Vega Rojas", vAgente.Nombre)
                ' Here the currency is the cxc_Agentes row's own Moneda, 2.
                Assert.Equal(2L, vAgente.Moneda)
            End Sub)
    End Sub

    ' Customers: each insert numbers the customer as company id plus a 7-digit counter, and the
    ' list (ASIENTOS_ALEGRA: cxc_Clientes) shows them under those numbers.
    <Fact>
    Public Sub ClientesInsert_NumeraYLaListaLosMuestra()
        Escalar("Delete From cxc_Clientes Where Empresa = 23701")
        ' Clearing the counter restarts numbering, so the first customer is 23701 followed by
        ' 0000001.
        Escalar("Delete From cxc_Contadores Where Empresa = 23701")
        Dim vServicio As New WCFCuentasXCobrar()
        ' 237010000001 is larger than Int32.MaxValue, 2147483647, unlike company 159's customer
        ' numbers, and comes back as text.
        Assert.Equal("237010000001", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 23701, .Nombre = "Ferreteria Sur"}))
        Assert.Equal("237010000002", vServicio.cxc_Clientes_Insert(Token(), New TRegCliente With {.Cadena_Id = 23701, .Nombre = "Taller Norte"}))

        ConInterfaz(TTipoInterfaz.ASIENTOS_ALEGRA,
            Sub()
                Dim vFilas = New WCFCuentasXCobrar().cxc_Clientes_List(Token(), New ParamFilter With {.Empresa = 23701}).Tables(0).Rows
                ' Sorted before comparing, so the list's own row order does not matter.
                Assert.Equal({"237010000001 Ferreteria Sur", "237010000002 Taller Norte"},
                             vFilas.Cast(Of DataRow).Select(Function(f) f("Id").ToString & " " & CStr(f("Nombre"))).OrderBy(Function(s) s).ToArray())
            End Sub)
    End Sub

    ' Currencies and rates (SAP_BUSINESS_ONE): the list holds the company's active currencies, and
    ' the rate on a date is the last one dated on or before it.
    <Fact>
    Public Sub MonedasYTipoCambio_ActivasYUltimaTasaHastaLaFecha()
        Escalar("Delete From Moneda Where Emp_Id = 23702")
        Escalar("Delete From Moneda_Cambio Where Emp_Id = 23702")
        ' Euro is inactive (Moneda_Activa 0), so the list must hold only Colon and Dolar.
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Moneda_Simbolo, Moneda_Local, Moneda_Activa, Codigo_Interfaz, Moneda_Fec_Actualizacion) " &
                "Values (23702, 1, 'Colon', 'CRC', 1, 1, '1', '2024-01-01'), (23702, 2, 'Dolar', 'USD', 0, 1, '2', '2024-01-01'), (23702, 3, 'Euro', 'EUR', 0, 0, '3', '2024-01-01')")
        ' Three Dolar rates on successive dates: 500, 510, 520.
        Escalar("Insert Into Moneda_Cambio (Emp_Id, Moneda_Id, Fecha_Id, Cambio_Monto) Values (23702, 2, '2024-01-01', 500), (23702, 2, '2024-02-01', 510), (23702, 2, '2024-03-01', 520)")

        ConInterfaz(TTipoInterfaz.SAP_BUSINESS_ONE,
            Sub()
                Dim vServicio As New WCFCuentasXCobrar()
                Dim vMonedas = vServicio.Monedas_List(Token(), New ParamFilter With {.Empresa = 23702}).Tables(0).Rows
                ' Names are sorted before comparing, so the service's row order does not matter.
                Assert.Equal({"Colon", "Dolar"}, vMonedas.Cast(Of DataRow).Select(Function(f) CStr(f("Nombre"))).OrderBy(Function(s) s).ToArray())
                ' The date asked falls after the 510 rate and before the 520 one, so neither 500
                ' nor 520 is expected.
                Assert.Equal(510.0, vServicio.obtieneTipoCambio(Token(), 2, #2/15/2024#, 23702))
            End Sub)
    End Sub
End Class
