' Tests the receipt and credit-note classes of accounts receivable under company 16000. The cases
' cover numbering from the document counter, the Aplicar_LDCOM path that writes receipt, payment
' and queue rows as one unit, credit notes that settle an invoice and credit the customer, and the
' full Aplicar path with the Interfaz_Financiera setting switched. Recibo and Nota build
' ready-to-use objects with fixed amounts (receipt 80, note 100). Each test clears its own rows
' first and asserts directly on table contents read through Ejecutar.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports Xunit

' Company 16000 belongs to these tests; each test clears its own rows first.
Public Class ReciboTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ' A transaction as the program makes it: a TTransaction over Acceso_MSSQLServer.
    Private Shared Function Transaccion() As TTransaction
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
    End Function

    ''' <summary>
    ''' No parameters: every value is inlined in the SQL text. Returns the first cell, or Nothing
    ''' when there is no row.
    ''' </summary>
    Private Shared Function Ejecutar(pSql As String) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Fills a receipt header for customer 16001, collector 1, branch 1, register 2 and closing 9,
    ''' with amount and balance of 80. An empty pNumero leaves the number for Insert to take from
    ''' the counter.
    ''' </summary>
    Private Shared Function Recibo(pNumero As String) As TRegRecibo
        Dim vRecibo As New TRegRecibo()
        vRecibo.Initialize()
        vRecibo.Empresa = 16000 : vRecibo.Tipo = 6 : vRecibo.Numero = pNumero
        vRecibo.Cliente = 16001 : vRecibo.Cobrador = 1 : vRecibo.Sucursal = 1 : vRecibo.Caja_ID = 2
        vRecibo.Fecha = New Date(2026, 1, 5) : vRecibo.Monto = 80 : vRecibo.Saldo = 80 : vRecibo.Concepto = "Abono"
        vRecibo.Cierre_Id = 9 : vRecibo.Moneda = 1
        Return vRecibo
    End Function

    <Fact>
    Public Sub Insert_toma_el_numero_del_contador_y_lo_avanza()
        ' With the counter row and the receipts gone, numbering starts again at 1.
        Ejecutar("Delete From cxc_Contadores Where Empresa = 16000")
        Ejecutar("Delete From cxc_Recibos Where Empresa = 16000")
        ' The connection and the transaction argument come from two separate TTransaction
        ' instances.
        Dim vRecibo As New TCXCRecibo(Transaccion().Conexion, Transaccion())
        vRecibo.Col = Recibo("")
        Assert.True(vRecibo.Insert(), vRecibo.MSG_Error)
        ' Insert writes the number it took back into Col.Numero, so the same object yields the
        ' next number on its second call.
        Assert.Equal("1", vRecibo.Col.Numero)
        Assert.True(vRecibo.Insert(), vRecibo.MSG_Error)
        Assert.Equal("2", vRecibo.Col.Numero)

        ' After two receipts the counter holds 3, the next number to hand out.
        Assert.Equal(3, CInt(Ejecutar("Select Value From cxc_Contadores Where Empresa = 16000 And Nombre = 'TIPODOCU0002'")))
        ' Numero is text, so Min and Max compare as strings; with only '1' and '2' stored, the
        ' result is '1,2'.
        Assert.Equal("1,2", CStr(Ejecutar("Select Min(Numero) + ',' + Max(Numero) From cxc_Recibos Where Empresa = 16000 And Monto = 80")))
    End Sub

    <Fact>
    Public Sub Aplicar_LDCOM_guarda_recibo_pagos_y_cola_y_deshace_todo_si_un_pago_falla()
        Ejecutar("Delete From CXC_Recibo Where Emp_Id = 16000")
        Ejecutar("Delete From CXC_Recibo_Pago Where Emp_Id = 16000")
        Ejecutar("Delete From Ticket_Cola_Acumulados Where Emp_Id = 16000")
        Dim vPagos As New DataTable()
        For Each vColumna In {"Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                              "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id", "Pago_Retirado", "Cierre_Id"}
            vPagos.Columns.Add(vColumna, GetType(Object))
        Next
        ' Two payment lines, cash 50 and card 30, add up to the receipt's 80 and are expected to
        ' get Pago_Id 1 and 2.
        vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, 50, 50, 1, 0, 0, 0, 0, False, 9)
        vPagos.Rows.Add(2, "4111", "Tarjeta", "A1", 1, 0, "", 3, 30, 30, 1, 0, 0, 0, 4, False, 9)
        ' This constructor takes only the connection, with no TTransaction.
        Dim vRecibo As New TCXCRecibo(Transaccion().Conexion)
        vRecibo.Col = Recibo("1601")
        vRecibo.Col.Pago = New DataSet()
        vRecibo.Col.Pago.Tables.Add(vPagos)
        Assert.True(vRecibo.Aplicar_LDCOM(), vRecibo.MSG_Error)

        Assert.Equal("AP", CStr(Ejecutar("Select Recibo_Estado From CXC_Recibo Where Emp_Id = 16000 And Recibo_Id = '1601'")))
        Assert.Equal("1,2", CStr(Ejecutar("Select Cast(Min(Pago_Id) As varchar(5)) + ',' + Cast(Max(Pago_Id) As varchar(5)) From CXC_Recibo_Pago Where Emp_Id = 16000 And Recibo_Id = '1601'")))
        ' The queue row is found by the numeric Factura_Id 1601. It must carry the receipt's type
        ' 6, closing 9 and Factura_Aplicada false.
        Assert.Equal("6|9|0", CStr(Ejecutar("Select Cast(Factura_Tipo As varchar(5)) + '|' + Cast(Cierre_Id As varchar(5)) + '|' + Cast(Cast(Factura_Aplicada As int) As varchar(1)) From Ticket_Cola_Acumulados Where Emp_Id = 16000 And Factura_Id = 1601")))

        ' A payment line without Tipo_Id fails after the header is written: the whole receipt is rolled back.
        vPagos.Rows(1)("Tipo_Id") = DBNull.Value
        vRecibo = New TCXCRecibo(Transaccion().Conexion)
        vRecibo.Col = Recibo("1602")
        vRecibo.Col.Pago = New DataSet()
        ' Copy gives the second receipt its own table: a DataTable can belong to only one DataSet,
        ' and the first receipt's DataSet still holds vPagos.
        vRecibo.Col.Pago.Tables.Add(vPagos.Copy())
        Assert.False(vRecibo.Aplicar_LDCOM())
        Assert.NotEqual("", vRecibo.MSG_Error)
        Assert.Equal(0, CInt(Ejecutar("Select Count(*) From CXC_Recibo Where Emp_Id = 16000 And Recibo_Id = '1602'")))
        ' No payment row of 1602 remains, not even the first line, which was valid.
        Assert.Equal(0, CInt(Ejecutar("Select Count(*) From CXC_Recibo_Pago Where Emp_Id = 16000 And Recibo_Id = '1602'")))
    End Sub

    ''' <summary>
    ''' Builds a credit note of 100 for customer 16001 with one credit line of 100 on pCuenta. The
    ''' second half of the test shows that this account decides whether the note is accepted.
    ''' </summary>
    Private Shared Function Nota(pNumero As String, pCuenta As String) As TCXCNotas
        Dim vFas As TTransaction = Transaccion()
        Dim vNota As New TCXCNotas(vFas.Conexion, vFas)
        vNota.Col.Initialize()
        vNota.Col.Empresa = 16000 : vNota.Col.Tipo = TipoDocumento.Devoluciones : vNota.Col.Numero = pNumero
        vNota.Col.Cliente = 16001 : vNota.Col.Fecha = New Date(2026, 1, 5) : vNota.Col.Vencimiento = New Date(2026, 1, 5)
        vNota.Col.Monto = 100 : vNota.Col.Saldo = 100 : vNota.Col.Concepto = "Devolucion" : vNota.Col.Moneda = 1
        Dim vCuentas As New DataTable("Detalle_Conta")
        For Each vColumna In {"Cuenta", "CuentaConta", "Monto", "Credito", "Descripcion", "Actualizacion"}
            vCuentas.Columns.Add(vColumna, GetType(Object))
        Next
        vCuentas.Rows.Add(pCuenta, 0, 100, True, "Devolucion", New Date(2026, 1, 5))
        vNota.Data = New DataSet()
        vNota.Data.Tables.Add(vCuentas)
        Return vNota
    End Function

    <Fact>
    Public Sub Nota_de_credito_liquida_la_factura_y_abona_al_cliente_y_una_cuenta_desconocida_la_rechaza()
        For Each vTabla In {"cxc_Clientes", "Catalogo", "CxC_Facturas", "cxc_Notas", "cxc_DetalleNotasCuentas"}
            Ejecutar("Delete From " & vTabla & " Where Empresa = 16000")
        Next
        Ejecutar("Delete From cxc_DetalleDocumentos Where id_empresa = 16000")
        Ejecutar("Insert Into cxc_Clientes (Empresa, ID, Numero, Plazo, Saldo_Acreedor) Values (16000, 16001, '16001', 30, 0)")
        Ejecutar("Insert Into Catalogo (Empresa, ID, Cuenta, Nombre) Values (16000, 77, '2101', 'Devoluciones')")
        ' The customer's credit starts at 0, account '2101' has ID 77, and invoice F16-1 owes
        ' 100.6.
        Ejecutar("Insert Into CxC_Facturas (Empresa, Tipo, Numero, Saldo, Estado) Values (16000, 4, 'F16-1', 100.6, 1)")

        Dim vNota As TCXCNotas = Nota("N16-1", "2101")
        Assert.True(vNota.Insertar_Notas_CxC("F16-1"), vNota.MSG_Error)
        ' 100.60 - 100 leaves 0.60, which is written off: invoice and note both end settled (4).
        Assert.Equal("0|4", CStr(Ejecutar("Select Cast(Saldo As varchar(10)) + '|' + Cast(Estado As varchar(5)) From CxC_Facturas Where Empresa = 16000 And Numero = 'F16-1'")))
        Assert.Equal("0|4", CStr(Ejecutar("Select Cast(Saldo As varchar(10)) + '|' + Cast(Estado As varchar(5)) From cxc_Notas Where Empresa = 16000 And Numero = 'N16-1'")))
        Assert.Equal(100.0, CDbl(Ejecutar("Select Saldo_Acreedor From cxc_Clientes Where Empresa = 16000 And ID = 16001")))
        ' CuentaConta holds Catalogo's ID 77 for the text account '2101'.
        Assert.Equal(77, CInt(Ejecutar("Select CuentaConta From cxc_DetalleNotasCuentas Where Empresa = 16000 And NumDocumento = 'N16-1'")))
        ' The link row records the 100 applied from the note to the invoice, not the 0.60 that was
        ' written off.
        Assert.Equal(100.0, CDbl(Ejecutar("Select Abono From cxc_DetalleDocumentos Where id_empresa = 16000 And NumDocPadre = 'N16-1' And NumDocDetalle = 'F16-1'")))

        vNota = Nota("N16-2", "9999")
        ' Account '9999' has no Catalogo row, so the note is refused with the account in the
        ' message and no cxc_Notas row is left.
        Assert.False(vNota.Insertar_Notas_CxC("F16-1"))
        Assert.Equal("Cuenta no definida en el Catálogo. 9999", vNota.MSG_Error)
        Assert.Equal(0, CInt(Ejecutar("Select Count(*) From cxc_Notas Where Empresa = 16000 And Numero = 'N16-2'")))
    End Sub
    ' The Sage interface (a shared setting) is set for this test only and restored after it.
    <Fact>
    Public Sub Aplicar_con_Sage_paga_la_mora_del_documento_y_recalcula_vencidas_del_cliente()
        For Each vTabla In {"cxc_Clientes", "CxC_Facturas", "cxc_Contadores", "cxc_Recibos", "cxc_DetalleReciboCuentas", "cxc_ReciboFormaPago", "cxc_Cuotas"}
            Ejecutar("Delete From " & vTabla & " Where Empresa = 16000")
        Next
        Ejecutar("Delete From cxc_DetalleDocumentos Where id_empresa = 16000")
        Ejecutar("Delete From CXC_Recibo Where Emp_Id = 16000")
        Ejecutar("Delete From CXC_Recibo_Pago Where Emp_Id = 16000")
        Ejecutar("Insert Into cxc_Clientes (Empresa, ID, Numero, Plazo, Saldo_Acreedor, Moneda, Vencidas) Values (16000, 16001, 16001, 30, 0, 1, 0)")
        ' Invoice F16-M falls due before the receipt date, has a balance of 100 and 5 of late fee
        ' already paid.
        Ejecutar("Insert Into CxC_Facturas (Empresa, Tipo, Numero, Cliente, Saldo, Estado, Vencimiento, Mora_Pagada) Values (16000, 4, 'F16-M', 16001, 100, 1, '2025-12-01', 5)")

        Dim vPagos As New DataTable()
        For Each vColumna In {"Tipo_Id", "Numero", "Descripcion", "Aprovacion", "Moneda_Id", "Banco_Id", "MonederoTarj_Id", "Tarjeta_id", "Total", "Total_Moneda",
                              "Total_Tipo_Cambio", "Suc_Ref", "Caj_Ref", "Fac_Ref", "Autorizador_Id", "Pago_Retirado", "Cierre_Id"}
            vPagos.Columns.Add(vColumna, GetType(Object))
        Next
        vPagos.Rows.Add(1, "", "Efectivo", "", 1, 0, "", 0, 20, 20, 1, 0, 0, 0, 0, False, 9)
        Dim vDetalle As New DataTable()
        For Each vColumna In {"Tipo", "TipoDoc", "Numero", "ID", "Fecha", "Moneda", "Saldo", "Saldo_nuevo", "Mora", "Mora_nuevo", "Abono", "Tramite"}
            vDetalle.Columns.Add(vColumna, GetType(Object))
        Next
        ' A payment of 20 against a late fee of 40 that drops to 30: 10 of late fee is paid, no capital.
        vDetalle.Rows.Add(1, 4, "F16-M", 0, New Date(2026, 1, 5), 1, 100, 100, 40, 30, 20, 0)

        Dim vAnterior As Object = Ejecutar("Select Parametro_Valor From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
        If vAnterior Is Nothing Then Ejecutar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('Interfaz_Financiera', 'Sage')")
        Try
            Ejecutar("Update Parametro_Generales Set Parametro_Valor = 'Sage' Where Parametro_Nombre = 'Interfaz_Financiera'")
            Dim vFas As TTransaction = Transaccion()
            ' Again the connection and vFas come from two different TTransaction instances.
            Dim vRecibo As New TCXCRecibo(Transaccion().Conexion, vFas)
            vRecibo.Col = Recibo("")
            vRecibo.Col.Emp_Id = 16000 : vRecibo.Col.Monto = 20 : vRecibo.Col.Saldo = 20
            vRecibo.Col.Pago = New DataSet() : vRecibo.Col.Pago.Tables.Add(vPagos)
            vRecibo.Col.Detalle = New DataSet() : vRecibo.Col.Detalle.Tables.Add(vDetalle)
            vRecibo.Col_Nota = Nothing : vRecibo.Col_NotaMora = Nothing
            ' vNumero is passed as an empty string, and the test never reads it back; the receipt
            ' number is taken from Col.Numero instead.
            Dim vNumero As String = ""
            Assert.True(vRecibo.Aplicar("77", "Abono", "", "", vNumero), vRecibo.MSG_Error)

            ' Mora_Pagada goes from 5 to 5 + 10 = 15, where 10 is the drop in late fee from 40 to
            ' 30.
            Assert.Equal(15.0, CDbl(Ejecutar("Select Mora_Pagada From CxC_Facturas Where Empresa = 16000 And Numero = 'F16-M'")))
            ' The detail row under the receipt's number, with TipoDocPadre 2, records the 10
            ' applied, not the whole payment of 20.
            Assert.Equal(10.0, CDbl(Ejecutar("Select Abono From cxc_DetalleDocumentos Where id_empresa = 16000 And TipoDocPadre = 2 And NumDocPadre = '" & vRecibo.Col.Numero & "' And NumDocDetalle = 'F16-M'")))
            ' The invoice is past due with a balance: the customer is marked with overdue documents.
            Assert.True(CBool(Ejecutar("Select Vencidas From cxc_Clientes Where Empresa = 16000 And ID = 16001")))
        Finally
            If vAnterior Is Nothing Then
                Ejecutar("Delete From Parametro_Generales Where Parametro_Nombre = 'Interfaz_Financiera'")
            Else
                ' Single quotes are doubled before the old value goes back into the SQL literal.
                Ejecutar("Update Parametro_Generales Set Parametro_Valor = '" & CStr(vAnterior).Replace("'", "''") & "' Where Parametro_Nombre = 'Interfaz_Financiera'")
            End If
        End Try
    End Sub
End Class
