' Checks the SAP interface classes TFacturas, TCatalogo and TCompras against a live SQL Server.
' Fixture rows are written and read back with plain SqlClient commands through Ejecutar, while the
' classes under test get a TTransaction connection from Conexion. Catalogos runs first in every
' test that needs company 6000, because it deletes that company's catalogue and invoice rows and
' inserts them again. Written-back values are then checked with direct queries.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.SAP
Imports Xunit

' Company 6000 belongs to these tests; each test clears its own rows first.
Public Class SAPTests
    ''' <summary>
    ''' The connection string comes from the SQLSTANDIN_CONNECTION environment variable, and If
    ''' falls back to the local address when the variable is not set.
    ''' </summary>
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ' The connection as the program makes it: a TTransaction over Acceso_MSSQLServer, whose Conexion goes to the class.
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Each statement opens its own SqlConnection. ExecuteScalar returns the first column of the
    ''' first row, or Nothing when there is none, and the value is taken before Using closes the
    ''' connection.
    ''' </summary>
    Private Shared Function Ejecutar(pSql As String) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    ' Company 6000, chain 6, branch 1, customer C001 (with ledger class CL1), currency 1, salesperson V01, cost centre CC10.
    Private Shared Sub Catalogos()
        ' Invoice, return and catalogue rows are all cleared for company 6000. The SAP_Entrada
        ' tables are not in this list and are cleared in the purchase-return test.
        For Each vTabla In {"SAP_Factura_Encabezado", "SAP_Factura_Detalle", "SAP_Factura_Devolucion", "SAP_ClaseContable", "Cliente", "Moneda", "Vendedor",
                            "Sucursal", "Cadena", "Empresa", "Parametro_Cadena", "SAP_Catalogo_Centro_Costo", "CON_Asiento_Definicion"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = 6000")
        Next
        Ejecutar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (6000, 'Empresa SAP')")
        Ejecutar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre) Values (6000, 6, 'Cadena SAP')")
        Ejecutar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Cadena_Id) Values (6000, 1, 'Sucursal SAP', 6)")
        ' The customer's interface code C001 is the value the invoice exposes as
        ' Cliente_Codigo_Interfaz.
        Ejecutar("Insert Into Cliente (Emp_Id, Cadena_Id, Cliente_Id, Cliente_Nombre, Codigo_Interfaz) Values (6000, 6, 1, 'Cliente', 'C001')")
        Ejecutar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Codigo_Interfaz) Values (6000, 1, 'Colon', 'CRC')")
        Ejecutar("Insert Into Vendedor (Emp_Id, Vendedor_Id, Codigo_Interfaz) Values (6000, 1, 'V01')")
        Ejecutar("Insert Into SAP_ClaseContable (Emp_id, Cadena_id, Tipo_SocioNegocio, Codigo_Socio, ClaseContable) Values (6000, 6, 'C', 1, 'CL1')")
        Ejecutar("Insert Into Parametro_Cadena (Emp_Id, Cadena_Id, Parametro_Nombre, Parametro_Valor) Values (6000, 6, 'SAPImpuestoExento', 'yes')")
        Ejecutar("Insert Into SAP_Catalogo_Centro_Costo (Emp_Id, Cadena_Id, ID, Dimension_ID, Estado) Values (6000, 6, 'CC10', 1, 1)")
        ' This definition row is inserted together with the CC10 centre, and CC10 is the
        ' Centro_Costo each invoice line is expected to carry.
        Ejecutar("Insert Into CON_Asiento_Definicion (Emp_Id, Suc_Id, Asiento_Tipo, Asiento_Cuenta_Id, Asiento_Cuenta_Conta) Values (6000, 1, 'GENERAL', 'CC_1', 'CC10')")
    End Sub

    ''' <summary>
    ''' Writes one header and one detail line per element of pOrdenes, each with amount 10. NumLinea
    ''' counts 1, 2, 3 in order, while Orden keeps the given value. A pNumeroSAP of 0 leaves the
    ''' document without an SAP number.
    ''' </summary>
    Private Shared Sub Documento(pTipo As Integer, pFactura As Integer, pNumeroSAP As Integer, ParamArray pOrdenes As Integer())
        Ejecutar("Insert Into SAP_Factura_Encabezado (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id, Documento, Cliente_id, Factura_Fecha, Factura_Vencimiento, Moneda_id, Vendedor_Id, Numero_Factura_SAP) " &
                 "Values (6000, " & pTipo & ", 1, 1, " & pFactura & ", 'D-" & pFactura & "', 1, '20260105', '20260205', 1, 1, " & pNumeroSAP & ")")
        For i = 0 To pOrdenes.Length - 1
            Ejecutar("Insert Into SAP_Factura_Detalle (Emp_Id, TipoDoc_id, Suc_id, Caja_id, Factura_id, Documento, NumLinea, Cuenta_Conta, Monto, Credito, Descripcion, Requiere_Impuesto, Orden, Tipo_Cuenta) " &
                     "Values (6000, " & pTipo & ", 1, 1, " & pFactura & ", 'D-" & pFactura & "', " & (i + 1) & ", '4101', 10, 1, 'Venta', 0, " & pOrdenes(i) & ", 1)")
        Next
    End Sub

    <Fact>
    Public Sub Facturas_pendientes_incluyen_repuestos_y_el_numero_SAP_escrito_las_saca_de_la_lista()
        Catalogos()
        ' Invoice 100 has lines with Orden 10, 20 and 30. Spare-part document 101 is also unsent,
        ' while invoice 102 already holds SAP number 4999.
        Documento(TTipoDoc.Factura, 100, 0, 10, 20, 30)
        Documento(TTipoDoc.Repuesto, 101, 0, 10)
        Documento(TTipoDoc.Factura, 102, 4999, 10)
        Dim vParam As New ParamFilter With {.Empresa = 6000, .Cadena = 6, .TipoDoc = TTipoDoc.Factura}
        Dim vFacturas As New TFacturas(Conexion())
        Assert.True(vFacturas.List(vParam), vFacturas.MSG_Error)

        ' Filtering on TipoDoc Factura also returns spare-part 101, and invoice 102 is left out
        ' because it already has a number.
        Assert.Equal({"100", "101"}, vFacturas.Col.Select(Function(f) f.Factura_Id).OrderBy(Function(f) f).ToArray())
        Dim vFactura = vFacturas.Col.Single(Function(f) f.Factura_Id = "100")
        ' Documento is rebuilt as branch-till-invoice, "1-1-100", rather than the stored "D-100".
        Assert.Equal("1-1-100", vFactura.Documento)
        Assert.Equal("C001|CRC|V01|CL1", vFactura.Cliente_Codigo_Interfaz & "|" & vFactura.Moneda_Codigo_Interfaz & "|" & vFactura.Vendedor_Codigo_Interfaz & "|" & vFactura.Codigo_Clase)
        Assert.Equal(3, vFactura.Detalle.Count)
        Assert.All(vFactura.Detalle, Sub(l) Assert.Equal("CC10|yes", l.Centro_Costo & "|" & l.Impuesto_Exento))

        For Each vRegistro In vFacturas.Col
            ' Each pending document gets 5000 plus its id, so invoice 100 gets 5100 and document
            ' 101 gets 5101.
            vRegistro.Numero_Factura_SAP = 5000 + CInt(vRegistro.Factura_Id)
        Next
        Assert.True(vFacturas.Actualizar_Referencia_SAP(), vFacturas.MSG_Error)
        Assert.Equal(5100, CInt(Ejecutar("Select Numero_Factura_SAP From SAP_Factura_Encabezado Where Emp_Id = 6000 And Factura_Id = 100")))
        Dim vOtraVez As New TFacturas(Conexion())
        Assert.True(vOtraVez.List(vParam), vOtraVez.MSG_Error)
        ' A new instance lists nothing, because both documents now carry an SAP number.
        Assert.Empty(vOtraVez.Col)
    End Sub

    <Fact>
    Public Sub Devolucion_lleva_el_numero_SAP_de_la_factura_y_la_posicion_de_su_linea()
        Catalogos()
        ' Invoice 200 carries SAP number 5200 and lines with Orden 10, 20 and 30, and return 300
        ' has a single line with Orden 20.
        Documento(TTipoDoc.Factura, 200, 5200, 10, 20, 30)
        Documento(TTipoDoc.Devolucion, 300, 0, 20)
        ' This row links return 300 to invoice 200 at the same branch and till.
        Ejecutar("Insert Into SAP_Factura_Devolucion (Emp_Id, TipoDoc_id, Suc_id, Caja_id, Factura_id, FactTipoDoc_id, FactSuc_Id, FactCaja_Id, FactFactura_Id) Values (6000, 3, 1, 1, 300, 1, 1, 1, 200)")
        Dim vFacturas As New TFacturas(Conexion())
        Assert.True(vFacturas.List(New ParamFilter With {.Empresa = 6000, .Cadena = 6, .TipoDoc = TTipoDoc.Devolucion}), vFacturas.MSG_Error)

        Dim vDevolucion = vFacturas.Col.Single()
        ' Factura_Devuelta holds the invoice's SAP number, not its Factura_Id.
        Assert.Equal(5200, vDevolucion.Factura_Devuelta)
        ' The returned line (Orden 20) is the second line of the original invoice.
        Assert.Equal(2, vDevolucion.Detalle.Single().Orden)
    End Sub

    <Fact>
    Public Sub Moneda_de_SAP_se_agrega_con_el_siguiente_id_y_luego_se_actualiza_por_codigo()
        Catalogos()
        Dim vCatalogo As New TCatalogo(Conexion())
        ' EUR is not yet in Moneda, so it is added with the next id. Catalogos left only id 1, so
        ' the new currency becomes 2.
        Assert.True(vCatalogo.Moneda_Actualiza(6000, "EUR", "Euro", False, 1), vCatalogo.MSG_Error)
        Assert.True(vCatalogo.Moneda_Actualiza(6000, "EUR", "Euro europeo", False, 0), vCatalogo.MSG_Error)
        ' One concatenated value checks the id, the new name, the symbol "E" and the active flag 0
        ' from the second call.
        Assert.Equal("2|Euro europeo|E|0", CStr(Ejecutar(
            "Select Cast(Moneda_Id As varchar(5)) + '|' + Moneda_Nombre + '|' + Moneda_Simbolo + '|' + Cast(Cast(Moneda_Activa As int) As varchar(1)) From Moneda Where Emp_Id = 6000 And Codigo_Interfaz = 'EUR'")))
        ' A count of 2 shows the second call updated the EUR row by its code instead of adding
        ' another.
        Assert.Equal(2, CInt(Ejecutar("Select Count(*) From Moneda Where Emp_Id = 6000")))
    End Sub

    <Fact>
    Public Sub Devolucion_de_compra_da_una_posicion_por_linea_y_menos_uno_a_la_que_no_esta_en_la_entrada()
        Catalogos()
        ' The entry tables are not cleared by Catalogos, so they are cleared here before the lines
        ' are inserted.
        Ejecutar("Delete From SAP_Entrada_Detalle Where Emp_Id = 6000")
        Ejecutar("Delete From SAP_Entrada_Devolucion Where Emp_Id = 6000")
        ' Entry E-1 has two lines described Arroz; return R-1 gives back one Arroz and a Flete that is not on the entry.
        For Each vLinea In {"1, 'E-1', 1, 'Arroz', 10", "1, 'E-1', 2, 'Arroz', 20", "1, 'E-1', 3, 'Frijol', 30", "2, 'R-1', 1, 'Arroz', 10", "2, 'R-1', 2, 'Flete', 20"}
            Ejecutar("Insert Into SAP_Entrada_Detalle (Emp_Id, Cadena_id, Suc_id, Asiento_Tipo, Asiento_Id, Documento, NumLinea, Descripcion, Orden, Cuenta_Conta, Monto, Credito, Requiere_Impuesto, Tipo_Cuenta) " &
                     "Values (6000, 6, 1, 'COMPRA', " & vLinea & ", '5101', 10, 0, 0, 1)")
        Next
        Ejecutar("Insert Into SAP_Entrada_Devolucion (Emp_Id, Cadena_id, Suc_id, Asiento_Tipo, Asiento_Id, Documento, FactDocumento) Values (6000, 6, 1, 'COMPRA', 2, 'R-1', 'E-1')")
        Dim vCompras As New TCompras(Conexion())
        ' The header identifies return R-1 (Asiento_Id 2), whose link row points to entry E-1.
        Dim vDetalle = vCompras.List_Detalle(New TRegSAPCompraEncabezado With {.Emp_Id = 6000, .Cadena_id = 6, .Suc_Id = 1, .Asiento_Tipo = "COMPRA", .Asiento_Id = 2, .Documento = "R-1", .TipoDoc_id = 2})

        Assert.NotNull(vDetalle)
        ' The Arroz returned is matched to position 1, the first of the two Arroz lines on E-1.
        ' Flete, which is not on the entry, gets -1, so Orden here holds a position rather than
        ' the stored 10 or 20.
        Assert.Equal({"Arroz|1", "Flete|-1"}, vDetalle.Select(Function(l) l.Descripcion & "|" & l.Orden).ToArray())
    End Sub
End Class
