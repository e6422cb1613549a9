' Checks two accounts-receivable effects against the database. Two receipts by one collector in
' the same month add up on a single quota row. A credit note credits the customer of its own
' company even when another company has a customer with the same number. Each test first deletes
' its companies' rows, then seeds customers, agents, accounts and invoices with literal SQL
' through Ejecutar. The receipt test switches the shared Interfaz_Financiera setting and restores
' the previous value in a Finally block, which is why this assembly's tests run one at a time.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports Xunit

' ReciboTests and these tests share the Interfaz_Financiera setting, so the assembly's tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Company 16400 belongs to these tests (16408 is the other company); each test clears its own rows first.
Public Class CobradorYNotaCreditoTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ''' <summary>
    ''' Each call builds a new TTransaction. Aplicar_Sage calls it twice, once for the connection
    ''' and once for the transaction argument, so those are two distinct instances.
    ''' </summary>
    Private Shared Function Transaccion() As TTransaction
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
    End Function

    ''' <summary>
    ''' Runs literal SQL on a fresh SqlConnection and returns the first cell, or Nothing when there
    ''' is no row. There are no parameters, so every value is written into the text.
    ''' </summary>
    Private Shared Function Ejecutar(pSql As String) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Every column is typed Object, so the rows accept integers, strings, Booleans and dates
    ''' without conversion.
    ''' </summary>
    Private Shared Function Tabla(ParamArray pColumnas() As String) As DataTable
        Dim vTabla As New DataTable()
        For Each vColumna In pColumnas
            vTabla.Columns.Add(vColumna, GetType(Object))
        Next
        Return vTabla
    End Function

    ' A cash receipt of pMonto by collector 1, applied under the Sage interface.
    Private Shared Sub Aplicar_Sage(pMonto As Double)
        Dim vPagos As DataTable = Tabla("Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                                        "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id", "Pago_Retirado", "Cierre_Id")
        ' A single payment line of type 1 for the whole pMonto, with Cierre_Id 9, the same closing
        ' as the header.
        vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, pMonto, pMonto, 1, 0, 0, 0, 0, False, 9)
        ' The document-detail table has columns but no rows, so the receipt is not applied to any
        ' document.
        Dim vDetalle As DataTable = Tabla("Tipo", "TipoDoc", "Numero", "ID", "Fecha", "Moneda", "Saldo", "Saldo_nuevo", "Mora", "Mora_nuevo", "Abono", "Tramite")
        Dim vRecibo As New TCXCRecibo(Transaccion().Conexion, Transaccion())
        vRecibo.Col = New TRegRecibo()
        vRecibo.Col.Initialize()
        With vRecibo.Col
            .Empresa = 16400 : .Emp_Id = 16400 : .Tipo = 6 : .Numero = "" : .Cliente = 16401 : .Cobrador = 1 : .Sucursal = 1 : .Caja_ID = 2
            .Fecha = New Date(2026, 1, 5) : .Monto = pMonto : .Saldo = pMonto : .Concepto = "Abono" : .Cierre_Id = 9 : .Moneda = 1
            .Pago = New DataSet() : .Pago.Tables.Add(vPagos)
            .Detalle = New DataSet() : .Detalle.Tables.Add(vDetalle)
        End With
        vRecibo.Col_Nota = Nothing : vRecibo.Col_NotaMora = Nothing
        Assert.True(vRecibo.Aplicar("77", "Abono", "", "", ""), vRecibo.MSG_Error)
    End Sub

    ' The Sage interface (a shared setting) is set for this test only and restored after it.
    <Fact>
    Public Sub Dos_recibos_del_mismo_cobrador_en_el_mes_suman_su_cuota()
        ' Company 16400's rows are cleared from each table the test depends on, so the quota total
        ' starts from nothing.
        For Each vTabla In {"cxc_Clientes", "cxc_Agentes", "cxc_Contadores", "cxc_Recibos", "cxc_DetalleReciboCuentas", "cxc_ReciboFormaPago", "cxc_Cuotas"}
            Ejecutar("Delete From " & vTabla & " Where Empresa = 16400")
        Next
        Ejecutar("Delete From CXC_Recibo Where Emp_Id = 16400")
        Ejecutar("Delete From CXC_Recibo_Pago Where Emp_Id = 16400")
        ' Customer 16401 and agent 1, whom the receipts name as customer and collector.
        Ejecutar("Insert Into cxc_Clientes (Empresa, ID, Numero, Plazo, Saldo_Acreedor, Moneda, Vencidas) Values (16400, 16401, 16401, 30, 0, 1, 0)")
        Ejecutar("Insert Into cxc_Agentes (Nombre, Empresa, ID, Tipo, Codigo, Nombre1, Apellido1, Apellido2, Comision_Venta, Comision_Cobro, Moneda, Comentario, PasaFacturas, Fecha_Actualizacion) " &
                 "Values ('Ana Mora', 16400, 1, '3', 'A1', 'Ana', 'Mora', '', 0, 1, 1, '', 1, '2026-01-01')")

        ' The previous value is kept so the Finally block can restore it. Nothing means the
        ' setting row did not exist, so one is inserted now and deleted at the end.
        Dim vAnterior As Object = Ejecutar("Select Parametro_Valor From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        If vAnterior Is Nothing Then Ejecutar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', 'Sage')")
        Try
            Ejecutar("Update Parametro_Generales Set Parametro_Valor = 'Sage' Where Parametro_Nombre = 'Interfaz_Financiera'")
            Aplicar_Sage(20)
            Aplicar_Sage(30)
            ' The second receipt of January adds to the collector's quota row instead of replacing it.
            Assert.Equal(50.0, CDbl(Ejecutar("Select Monto From cxc_Cuotas Where Empresa = 16400 And Agente = 1 And Tipo = 2 And Mes = 1 And Ano = 2026")))
        Finally
            If vAnterior Is Nothing Then
                Ejecutar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
            Else
                ' Single quotes in the old value are doubled before it is placed inside the SQL
                ' literal.
                Ejecutar("Update Parametro_Generales Set Parametro_Valor = '" & CStr(vAnterior).Replace("'", "''") & "' Where Parametro_Nombre = 'Interfaz_Financiera'")
            End If
        End Try
    End Sub

    <Fact>
    Public Sub Nota_de_credito_abona_al_cliente_de_su_empresa_aunque_otra_tenga_el_mismo_numero()
        For Each vTabla In {"cxc_Clientes", "Catalogo", "CxC_Facturas", "cxc_Notas", "cxc_DetalleNotasCuentas"}
            Ejecutar("Delete From " & vTabla & " Where Empresa In (16400, 16408)")
        Next
        Ejecutar("Delete From cxc_DetalleDocumentos Where id_empresa = 16400")
        ' Company 16408 has a customer with the same number, written first.
        Ejecutar("Insert Into cxc_Clientes (Empresa, ID, Numero, Plazo, Saldo_Acreedor) Values (16408, 16481, '16401', 30, 0)")
        ' Both customers carry Numero '16401'; only Empresa and ID tell them apart.
        Ejecutar("Insert Into cxc_Clientes (Empresa, ID, Numero, Plazo, Saldo_Acreedor) Values (16400, 16401, '16401', 30, 0)")
        Ejecutar("Insert Into Catalogo (Empresa, ID, Cuenta, Nombre) Values (16400, 77, '2101', 'Devoluciones')")
        ' Invoice F16-9 has a balance of 300, more than the note's 100, so the whole note can go
        ' against it.
        Ejecutar("Insert Into CxC_Facturas (Empresa, Tipo, Numero, Saldo, Estado) Values (16400, 4, 'F16-9', 300, 1)")

        Dim vFas As TTransaction = Transaccion()
        Dim vNota As New TCXCNotas(vFas.Conexion, vFas)
        vNota.Col.Initialize()
        With vNota.Col
            .Empresa = 16400 : .Tipo = TipoDocumento.Devoluciones : .Numero = "N16-9" : .Cliente = 16401
            .Fecha = New Date(2026, 1, 5) : .Vencimiento = New Date(2026, 1, 5) : .Monto = 100 : .Saldo = 100 : .Concepto = "Devolucion" : .Moneda = 1
        End With
        Dim vCuentas As DataTable = Tabla("Cuenta", "CuentaConta", "Monto", "Credito", "Descripcion", "Actualizacion")
        vCuentas.TableName = "Detalle_Conta"
        ' One credit line of 100 on account '2101', which exists in Catalogo for company 16400.
        vCuentas.Rows.Add("2101", 0, 100, True, "Devolucion", New Date(2026, 1, 5))
        vNota.Data = New DataSet()
        vNota.Data.Tables.Add(vCuentas)
        Assert.True(vNota.Insertar_Notas_CxC("F16-9"), vNota.MSG_Error)

        Assert.Equal(100.0, CDbl(Ejecutar("Select Saldo_Acreedor From cxc_Clientes Where Empresa = 16400 And ID = 16401")))
        ' Company 16408's customer stays at 0: the note's 100 reaches only the customer of its own
        ' company.
        Assert.Equal(0.0, CDbl(Ejecutar("Select Saldo_Acreedor From cxc_Clientes Where Empresa = 16408 And ID = 16481")))
    End Sub
End Class
