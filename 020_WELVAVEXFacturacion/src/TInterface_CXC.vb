' Sends a point-of-sale invoice or return to accounts receivable by running a stored procedure on
' a background thread, and also holds helpers that turn a document's totals into accounting
' journal lines. A caller fills Data, and for a return also Numero_Devolucion and
' TipoDoc_Devolucion, then calls Paso_Facturas_A_CXC or Paso_Devoluciones_A_CXC. The worker thread
' opens an LDCOM transaction, runs Insertar_Factura_CXC or Insertar_Devolucion_CXC, closes the
' connection and ends itself. Errors surface only through MSG_Error. The Generar_Detalle_Contable
' pair builds a Detalle_Conta table from header totals, the Impuestos table and, for invoices, an
' optional Servicios table, with returns posting each line on the opposite side.
Imports WELVAVEX.AccesoDatos

Public Class TInterface_CXC
    ''' <summary>
    ''' Input set read by every step: the first row of table Encabezado is the document header, and
    ''' Impuestos holds the tax lines. Servicios is read only when present.
    ''' </summary>
    Private _Data As System.Data.DataSet
    ''' <summary>
    ''' Created by the worker thread before the insert. Its Conexion is also shared by the
    ''' journal-line helpers for their queries and catalog lookups.
    ''' </summary>
    Private _Transaccion_LDCOM As WELVAVEX.AccesoDatos.TTransaction
    ''' <summary>
    ''' Second connection handed to the account catalog together with the LDCOM connection.
    ''' </summary>
    Private _Transaccion_LDFAS As WELVAVEX.AccesoDatos.TTransaction
    ''' <summary>
    ''' Last error message from any step. No success path clears it, so it keeps an older message
    ''' until a later failure overwrites it.
    ''' </summary>
    Private _MsgError As String
    Private _Dev_Id As Long
    Private _TipoDoc_Id As Integer
    ''' <summary>
    ''' Each Paso call replaces this with a new worker, and the worker's entry method ends by
    ''' aborting the thread stored here.
    ''' </summary>
    Private _Hilo As System.Threading.Thread


    Public Property Data() As System.Data.DataSet
        Get
            Return _Data
        End Get
        Set(ByVal value As System.Data.DataSet)
            _Data = value
        End Set
    End Property

    ''' <summary>
    ''' The Paso methods return before the work is done, so this is empty or holds an earlier
    ''' message while the thread still runs.
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' Sent to the notes procedure in place of a header column, and placed at the end of the
    ''' document key of return journal lines.
    ''' </summary>
    Public Property Numero_Devolucion() As Long
        Get
            Return _Dev_Id
        End Get
        Set(ByVal value As Long)
            _Dev_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Document type sent to the notes procedure. For returns, the header's own TipoDoc_Id is not
    ''' read.
    ''' </summary>
    Public Property TipoDoc_Devolucion() As Int32
        Get
            Return _TipoDoc_Id
        End Get
        Set(ByVal value As Int32)
            _TipoDoc_Id = value
        End Set

    End Property

    ''' <summary>
    ''' Data starts as Nothing. Starting a job without setting it makes the insert fail into its
    ''' Catch, and the failure shows up in MSG_Error.
    ''' </summary>
    Public Sub New()
        _Data = Nothing
    End Sub

    ''' <summary>
    ''' Starts the invoice export at highest priority and returns at once without waiting, so the
    ''' outcome is known only by reading MSG_Error later.
    ''' </summary>
    Public Sub Paso_Facturas_A_CXC()
        _Hilo = New Threading.Thread(AddressOf Facturas_A_CXC)
        _Hilo.Priority = Threading.ThreadPriority.Highest
        _Hilo.Start()
    End Sub

    Public Sub Paso_Devoluciones_A_CXC()
        _Hilo = New Threading.Thread(AddressOf Devoluciones_A_CXC)
        _Hilo.Priority = Threading.ThreadPriority.Highest
        _Hilo.Start()
    End Sub

    ''' <summary>
    ''' The transaction must exist before Insertar_Factura_CXC runs, because that method builds its
    ''' procedure on this connection. The Boolean it returns is discarded here.
    ''' </summary>
    Private Sub Facturas_A_CXC()
        _Transaccion_LDCOM = New WELVAVEX.AccesoDatos.TTransaction(GalvoVel.LDCOM.ToString)
        Call Insertar_Factura_CXC()
        _Transaccion_LDCOM.Conexion.Close()
        ' Aborting its own thread ends the worker at this line, so nothing placed after it would
        ' run.
        _Hilo.Abort()
    End Sub

    Private Sub Devoluciones_A_CXC()
        _Transaccion_LDCOM = New WELVAVEX.AccesoDatos.TTransaction(GalvoVel.LDCOM.ToString)
        Call Insertar_Devolucion_CXC()
        _Transaccion_LDCOM.Conexion.Close()
        _Hilo.Abort()
    End Sub


    ''' <summary>
    ''' Posts the invoice header to accounts receivable with PV_Interface_Facturas_CxC. It returns
    ''' True on success, or False after logging the error.
    ''' </summary>
    Protected Function Insertar_Factura_CXC() As Boolean
        Try
            Dim Fila As System.Data.DataRow
            ' Only the first header row is read. A missing table or an empty row set throws and
            ' lands in the Catch.
            Fila = _Data.Tables("Encabezado").Rows(0)
            Dim Operacion_Exitosa As Boolean = False
            Dim oStoreProcedure As TStoreProcedure

            oStoreProcedure = New TStoreProcedure(_Transaccion_LDCOM.Conexion)
            oStoreProcedure.SpName = "PV_Interface_Facturas_CxC"
            ' Parameters go in as Emp_ID, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id with no names,
            ' so reordering these calls changes what the procedure receives.
            oStoreProcedure.Param(New TValue(Fila("Emp_ID")))
            oStoreProcedure.Param(New TValue(Fila("TipoDoc_Id")))
            oStoreProcedure.Param(New TValue(Fila("Suc_Id")))
            oStoreProcedure.Param(New TValue(Fila("Caja_Id")))
            oStoreProcedure.Param(New TValue(Fila("Factura_Id")))

            ' A failed Execute is turned into an exception so that logging and MSG_Error are
            ' handled in one place.
            If Not oStoreProcedure.Execute() Then Throw New Exception(oStoreProcedure.MSG_Error)

            Insertar_Factura_CXC = True


        Catch ex As Exception
            ' The message is both logged through Save_Msg and kept for MSG_Error.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insertar_Factura_CXC = False
        End Try


    End Function

    ''' <summary>
    ''' Builds the invoice's journal lines in memory and returns them, or returns Nothing with
    ''' MSG_Error set if any lookup or helper throws. It covers sales, discounts, cost, one line per
    ''' tax with a positive total, and services with their taxes.
    ''' </summary>
    Private Function Generar_Detalle_Contable(ByVal cxcCliente As WELVAVEX.CuentasXCobrar.TCXCCliente, ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Factura As System.Data.DataRow) As DataTable

        Try
            Dim Dt_CxC As System.Data.DataTable
            Dim Asiento_Cuentas As WELVAVEX.ASIENTOSLDCOM.TAsiento_Definicion
            Dim CatalogoContable As WELVAVEX.InterfazConta.TCatalogoConta
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Dim fila As System.Data.DataRow
            Dim filaImpuestos As System.Data.DataRow
            Dim TotalIVA As Double
            Dim ListaFiltro() As System.Data.DataRow
            Dim rServ As System.Data.DataRow

            ' The return generator builds the same nine columns, and both helper families write
            ' rows by these names.
            Dt_CxC = New DataTable("Detalle_Conta")

            Dt_CxC.Columns.Add(New DataColumn("Empresa", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("TipoDocumento", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("NumDocumento", Type.GetType("System.String")))
            Dt_CxC.Columns.Add(New DataColumn("NumLinea", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("CuentaConta", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
            Dt_CxC.Columns.Add(New DataColumn("Credito", Type.GetType("System.Boolean")))
            Dt_CxC.Columns.Add(New DataColumn("Descripcion", Type.GetType("System.String")))
            Dt_CxC.Columns.Add(New DataColumn("Actualizacion", Type.GetType("System.DateTime")))


            Asiento_Cuentas = New WELVAVEX.ASIENTOSLDCOM.TAsiento_Definicion(_Transaccion_LDCOM.Conexion)
            ' Loads the FACT_CRE account definitions for the header's company and branch. The
            ' sales, discount, cost and service lines find their account codes and sides in this
            ' result, so a failed load stops the whole table.
            If Not Asiento_Cuentas.ListKey_Tipos(Factura("Emp_ID"), Factura("Suc_ID"), "FACT_CRE") Then
                Throw New Exception(Asiento_Cuentas.MSG_Error)
            End If

            ' One catalog object is reused by every helper call, and each call overwrites its
            ' Empresa and Cuenta before looking up an account.
            CatalogoContable = New WELVAVEX.InterfazConta.TCatalogoConta(_Transaccion_LDFAS.Conexion, _Transaccion_LDCOM.Conexion)

            ' The document key joins branch, register and invoice number with dashes, so Suc_id 2,
            ' Caja_Id 5 and Factura_Id 100 give "2-5-100".
            Generar_Detalle_Contable_Detalle(Sucursal, "VEN_EXE", Factura("Exento_Bruto"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Ventas (Exentas)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Detalle(Sucursal, "VEN_GRA", Factura("Gravado_Bruto"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Ventas (GRAVADAS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Detalle(Sucursal, "VEN_DESC_GRA", Factura("Descuento_Gravado"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Descuentos (GRAVADOS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Detalle(Sucursal, "VEN_DESC_EXE", Factura("Descuento_Exento"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Descuentos (EXENTOS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)

            'El costo
            Generar_Detalle_Contable_Detalle(Sucursal, "INV_COSTO", Factura("Costo"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Costo Mercaderia", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            ' The same Costo amount feeds both INV_COSTO and INV_SUC. Each line takes its debit or
            ' credit side from its own definition row.
            Generar_Detalle_Contable_Detalle(Sucursal, "INV_SUC", Factura("Costo"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Inventario (Costo)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)

            '-----Lectura de Impuestos
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion_LDCOM.Conexion)

            ' Selects each tax's id, name and account code for the branch's company and chain by
            ' joining impuesto with Cadena_Impuesto_Cuenta_Conta.
            Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Conta"))
            Query.From(New TFrom("impuesto", "I", True))
            Query.From(New TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Emp_Id))
            Query.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Cadena_Id))
            Query.Where(New TField("I", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("I", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
            Query.Open()

            For Each fila In Query.Data.Rows
                ' Collects the document's tax lines for this tax id. A tax with no matching lines
                ' totals 0 and is skipped.
                ListaFiltro = _Data.Tables("Impuestos").Select("Impuesto_id = " & fila("Impuesto_id"))

                TotalIVA = 0
                For Each filaImpuestos In ListaFiltro
                    ' Each line adds quantity times price times rate. For example, Cant 3, Precio
                    ' 10 and Porc 13 add 3 × (10 × 0.13) = 3.9.
                    TotalIVA = TotalIVA + filaImpuestos("Cant") * (filaImpuestos("Precio") * (filaImpuestos("Porc") / 100))
                Next

                If TotalIVA > 0 Then
                    Generar_Detalle_Contable_Detalle_IVA(Sucursal, "IMP_", TotalIVA, Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), fila("Impuesto_nombre"), fila("Impuesto_Cuenta_Conta"), CatalogoContable, Dt_CxC)
                End If
            Next

            ' Services are optional. Without this table no service or service-tax lines are
            ' produced.
            If _Data.Tables.Contains("Servicios") Then
                For Each rServ In _Data.Tables("Servicios").Rows
                    ' The account is looked up as "SERV_" plus the service id, so every service id
                    ' needs a matching definition row or the lookup throws.
                    Generar_Detalle_Contable_Detalle(Sucursal, "SERV_" + rServ("Servicio_id").ToString, rServ("Monto"), Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), "Servicios " + rServ("Servicio_id").ToString, Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)

                    If rServ("Impuesto") > 0 Then
                        ' Clear resets the tax query before it is rebuilt with the extra
                        ' PV_Servicio_Impuesto join for this service.
                        Query.Clear()

                        Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_id"))
                        Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_nombre"))
                        Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_Porcentaje"))
                        Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Conta"))
                        Query.From(New TFrom("impuesto", "I", True))
                        Query.From(New TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
                        Query.From(New TFrom("PV_Servicio_Impuesto", "S", True))
                        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Emp_Id))
                        Query.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Cadena_Id))
                        Query.Where(New TField("I", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                        Query.Where(New TField("I", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
                        Query.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("I", "Emp_id"))
                        Query.Where(New TField("S", "Servicio_id"), OperadoresFiltros.Igual, New TValue(rServ("Servicio_id")))
                        Query.Where(New TField("S", "Impuesto_id"), OperadoresFiltros.Igual, New TField("I", "Impuesto_id"))

                        ' If Open fails, the service simply gets no tax lines. Each linked tax
                        ' adds Monto times its percentage, so Monto 50 at 13 gives 6.5.
                        If Query.Open Then
                            For Each fila In Query.Data.Rows
                                TotalIVA = rServ("Monto") * (fila("Impuesto_Porcentaje") / 100)
                                Generar_Detalle_Contable_Detalle_IVA(Sucursal, "IMP_", TotalIVA, Factura("Suc_id") & "-" & Factura("Caja_Id") & "-" & Factura("Factura_Id"), fila("Impuesto_nombre") & " Serv: " & rServ("Servicio_id").ToString, fila("Impuesto_Cuenta_Conta"), CatalogoContable, Dt_CxC)
                            Next
                        End If

                    End If
                Next

            End If


            Return Dt_CxC

        Catch ex As Exception
            ' Unlike the insert methods, nothing is logged here. The caller gets Nothing and must
            ' read MSG_Error.
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends one invoice journal line whose account and side come from the definition row
    ''' matching Asiento_Cuenta_id. Zero or negative amounts add nothing, so an empty discount
    ''' yields no line.
    ''' </summary>
    Private Sub Generar_Detalle_Contable_Detalle(ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Asiento_Cuenta_id As String, ByVal Monto As Double, ByVal Documento As String, ByVal Descripcion As String, ByVal CuentasContable As System.Data.DataSet, ByVal Catalogo_Conta As WELVAVEX.InterfazConta.TCatalogoConta, ByVal CXCFact_Cuentas As System.Data.DataTable)
        Dim Fila As System.Data.DataRow
        Dim ListaFiltro() As System.Data.DataRow

        If Monto <= 0 Then Exit Sub

        ' The first matching definition is used. If none matches, indexing element 0 throws and
        ' the whole table build fails.
        ListaFiltro = CuentasContable.Tables(0).Select("Asiento_Cuenta_id='" & Asiento_Cuenta_id & "'")
        ' The catalog is keyed by the branch's chain id, not its company id, and ListKey_Cuenta
        ' fills Col.ID, which becomes CuentaConta.
        Catalogo_Conta.Col.Empresa = Sucursal.Col.Cadena_Id
        Catalogo_Conta.Col.Cuenta = ListaFiltro(0)("Asiento_Cuenta_Conta")

        If Not Catalogo_Conta.ListKey_Cuenta Then Throw New Exception(Catalogo_Conta.MSG_Error)

        Fila = CXCFact_Cuentas.NewRow

        Fila("Empresa") = Sucursal.Col.Cadena_Id
        Fila("TipoDocumento") = 1
        Fila("NumDocumento") = Documento
        Fila("NumLinea") = 1
        Fila("CuentaConta") = Catalogo_Conta.Col.ID
        Fila("Monto") = Monto
        ' A CRE definition stores True (credit). Anything else stores False (debit).
        Fila("Credito") = IIf(ListaFiltro(0)("Asiento_DEBCRE") = "CRE", 1, 0)
        Fila("Descripcion") = Descripcion
        Fila("Actualizacion") = Now

        CXCFact_Cuentas.Rows.Add(Fila)
    End Sub

    ''' <summary>
    ''' Tax variant: the account code comes straight from the tax query rather than from the
    ''' definitions, and the line is always posted as a credit.
    ''' </summary>
    Private Sub Generar_Detalle_Contable_Detalle_IVA(ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Asiento_Cuenta_id As String, ByVal Monto As Double, ByVal Documento As String, ByVal Descripcion As String, ByVal CuentasContable As String, ByVal Catalogo_Conta As WELVAVEX.InterfazConta.TCatalogoConta, ByVal CXCFact_Cuentas As System.Data.DataTable)
        Dim Fila As System.Data.DataRow


        If Monto <= 0 Then Exit Sub

        Catalogo_Conta.Col.Empresa = Sucursal.Col.Cadena_Id
        Catalogo_Conta.Col.Cuenta = CuentasContable
        If Not Catalogo_Conta.ListKey_Cuenta Then Throw New Exception(Catalogo_Conta.MSG_Error)

        Fila = CXCFact_Cuentas.NewRow

        Fila("Empresa") = Sucursal.Col.Cadena_Id
        Fila("TipoDocumento") = 1
        Fila("NumDocumento") = Documento
        Fila("NumLinea") = 1
        Fila("CuentaConta") = Catalogo_Conta.Col.ID
        Fila("Monto") = Monto
        Fila("Credito") = 1
        Fila("Descripcion") = Descripcion
        Fila("Actualizacion") = Now
        CXCFact_Cuentas.Rows.Add(Fila)
    End Sub

    ''' <summary>
    ''' Posts a return to accounts receivable with PV_Interface_Notas_CxC. It has the same logging
    ''' and return rules as the invoice insert.
    ''' </summary>
    Protected Function Insertar_Devolucion_CXC() As Boolean
        Try
            Dim Fila As System.Data.DataRow
            Fila = _Data.Tables("Encabezado").Rows(0)
            Dim Operacion_Exitosa As Boolean = False
            Dim oStoreProcedure As TStoreProcedure

            oStoreProcedure = New TStoreProcedure(_Transaccion_LDCOM.Conexion)
            oStoreProcedure.SpName = "PV_Interface_Notas_CxC"
            oStoreProcedure.Param(New TValue(Fila("Emp_ID")))
            ' Document type and return number come from the properties, so both must be set before
            ' Paso_Devoluciones_A_CXC starts.
            oStoreProcedure.Param(New TValue(_TipoDoc_Id))
            oStoreProcedure.Param(New TValue(Fila("Suc_Id")))
            oStoreProcedure.Param(New TValue(Fila("Caja_Id")))
            oStoreProcedure.Param(New TValue(_Dev_Id))
            ' Sixth parameter, which the invoice procedure does not take.
            oStoreProcedure.Param(New TValue(Fila("Usuario_Id")))
            If Not oStoreProcedure.Execute() Then Throw New Exception(oStoreProcedure.MSG_Error)

            Insertar_Devolucion_CXC = True


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insertar_Devolucion_CXC = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the return's journal lines like the invoice version, using the FACT_CRE definitions
    ''' with every side reversed by its helpers. It has no services section, and it returns Nothing
    ''' with MSG_Error set on failure.
    ''' </summary>
    Private Function Generar_Detalle_Contable_Dev(ByVal cxcCliente As WELVAVEX.CuentasXCobrar.TCXCCliente, ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Factura As System.Data.DataRow, ByVal Row_Dev As System.Data.DataRow) As DataTable

        Try
            Dim Dt_CxC As System.Data.DataTable
            Dim Asiento_Cuentas As WELVAVEX.ASIENTOSLDCOM.TAsiento_Definicion
            Dim CatalogoContable As WELVAVEX.InterfazConta.TCatalogoConta
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Dim fila As System.Data.DataRow
            Dim filaImpuestos As System.Data.DataRow
            Dim TotalIVA As Double
            Dim ListaFiltro() As System.Data.DataRow

            Dt_CxC = New DataTable("Detalle_Conta")

            Dt_CxC.Columns.Add(New DataColumn("Empresa", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("TipoDocumento", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("NumDocumento", Type.GetType("System.String")))
            Dt_CxC.Columns.Add(New DataColumn("NumLinea", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("CuentaConta", Type.GetType("System.Int32")))
            Dt_CxC.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
            Dt_CxC.Columns.Add(New DataColumn("Credito", Type.GetType("System.Boolean")))
            Dt_CxC.Columns.Add(New DataColumn("Descripcion", Type.GetType("System.String")))
            Dt_CxC.Columns.Add(New DataColumn("Actualizacion", Type.GetType("System.DateTime")))


            Asiento_Cuentas = New WELVAVEX.ASIENTOSLDCOM.TAsiento_Definicion(_Transaccion_LDCOM.Conexion)
            If Not Asiento_Cuentas.ListKey_Tipos(Factura("Emp_ID"), Factura("Suc_ID"), "FACT_CRE") Then
                Throw New Exception(Asiento_Cuentas.MSG_Error)
            End If

            CatalogoContable = New WELVAVEX.InterfazConta.TCatalogoConta(_Transaccion_LDFAS.Conexion, _Transaccion_LDCOM.Conexion)


            ' The key uses the original invoice's branch and register plus the return number, so
            ' Suc_Factura 2, Caja_Factura 5 and return 17 give "2-5-17".
            Generar_Detalle_Contable_Devolucion(Sucursal, "VEN_EXE", Factura("Exento_Bruto"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Ventas (Exentas)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Devolucion(Sucursal, "VEN_GRA", Factura("Gravado_Bruto"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Ventas (GRAVADAS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Devolucion(Sucursal, "VEN_DESC_GRA", Factura("Descuento_Gravado"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Descuentos (GRAVADOS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Devolucion(Sucursal, "VEN_DESC_EXE", Factura("Descuento_Exento"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Descuentos (EXENTOS)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)

            'El costo
            Generar_Detalle_Contable_Devolucion(Sucursal, "INV_COSTO", Factura("Costo"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Costo Mercaderia", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)
            Generar_Detalle_Contable_Devolucion(Sucursal, "INV_SUC", Factura("Costo"), Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, "Inventario (Costo)", Asiento_Cuentas.Data, CatalogoContable, Dt_CxC)

            '-----Lectura de Impuestos
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion_LDCOM.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("I", "Impuesto_nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Conta"))
            Query.From(New TFrom("impuesto", "I", True))
            Query.From(New TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Emp_Id))
            Query.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Sucursal.Col.Cadena_Id))
            Query.Where(New TField("I", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("I", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))

            ' Here a failed tax query stops the build, unlike the invoice version.
            If Not Query.Open Then Throw New Exception(Query.MSG_Error)

            For Each fila In Query.Data.Rows
                ListaFiltro = _Data.Tables("Impuestos").Select("Impuesto_id = " & fila("Impuesto_id"))
                TotalIVA = 0
                For Each filaImpuestos In ListaFiltro
                    TotalIVA = TotalIVA + filaImpuestos("Cant") * (filaImpuestos("Precio") * (filaImpuestos("Porc") / 100))
                Next

                If TotalIVA > 0 Then
                    Generar_Detalle_Contable_Devolucion_IVA(Sucursal, "IMP_", TotalIVA, Row_Dev("Suc_Factura") & "-" & Row_Dev("Caja_Factura") & "-" & _Dev_Id, fila("Impuesto_nombre"), fila("Impuesto_Cuenta_Conta"), CatalogoContable, Dt_CxC)
                End If
            Next

            Return Dt_CxC

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Return counterpart of Generar_Detalle_Contable_Detalle. It keeps the same lookup and
    ''' zero-amount rule but flips the side to undo the invoice entry.
    ''' </summary>
    Private Sub Generar_Detalle_Contable_Devolucion(ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Asiento_Cuenta_id As String, ByVal Monto As Double, ByVal Documento As String, ByVal Descripcion As String, ByVal CuentasContable As System.Data.DataSet, ByVal Catalogo_Conta As WELVAVEX.InterfazConta.TCatalogoConta, ByVal CXCNotas_Cuentas As System.Data.DataTable)
        Dim Fila As System.Data.DataRow
        Dim ListaFiltro() As System.Data.DataRow

        If Monto <= 0 Then Exit Sub

        ListaFiltro = CuentasContable.Tables(0).Select("Asiento_Cuenta_id='" & Asiento_Cuenta_id & "'")
        Catalogo_Conta.Col.Empresa = Sucursal.Col.Cadena_Id
        Catalogo_Conta.Col.Cuenta = ListaFiltro(0)("Asiento_Cuenta_Conta")
        If Not Catalogo_Conta.ListKey_Cuenta Then Throw New Exception(Catalogo_Conta.MSG_Error)

        Fila = CXCNotas_Cuentas.NewRow

        Fila("Empresa") = Sucursal.Col.Cadena_Id
        Fila("TipoDocumento") = 1
        Fila("NumDocumento") = Documento
        Fila("NumLinea") = 1
        Fila("CuentaConta") = Catalogo_Conta.Col.ID
        Fila("Monto") = Monto
        ' Reversed mapping: a definition marked CRE becomes a debit (0), and any other becomes a
        ' credit (1).
        Fila("Credito") = IIf(ListaFiltro(0)("Asiento_DEBCRE") = "CRE", 0, 1)
        Fila("Descripcion") = Descripcion
        Fila("Actualizacion") = Now

        CXCNotas_Cuentas.Rows.Add(Fila)

    End Sub

    ''' <summary>
    ''' Return tax line: the account code comes straight from the tax query, and the line is always
    ''' posted as a debit, the opposite of the invoice tax credit.
    ''' </summary>
    Private Sub Generar_Detalle_Contable_Devolucion_IVA(ByVal Sucursal As WELVAVEX.Catalogos.TSucursal, ByVal Asiento_Cuenta_id As String, ByVal Monto As Double, ByVal Documento As String, ByVal Descripcion As String, ByVal CuentasContable As String, ByVal Catalogo_Conta As WELVAVEX.InterfazConta.TCatalogoConta, ByVal CXCNotas_Cuentas As System.Data.DataTable)
        Dim Fila As System.Data.DataRow

        If Monto <= 0 Then Exit Sub

        Catalogo_Conta.Col.Empresa = Sucursal.Col.Cadena_Id
        Catalogo_Conta.Col.Cuenta = CuentasContable
        If Not Catalogo_Conta.ListKey_Cuenta Then Throw New Exception(Catalogo_Conta.MSG_Error)

        Fila = CXCNotas_Cuentas.NewRow

        Fila("Empresa") = Sucursal.Col.Cadena_Id
        Fila("TipoDocumento") = 1
        Fila("NumDocumento") = Documento
        Fila("NumLinea") = 1
        Fila("CuentaConta") = Catalogo_Conta.Col.ID
        Fila("Monto") = Monto
        Fila("Credito") = 0
        Fila("Descripcion") = Descripcion
        Fila("Actualizacion") = Now

        CXCNotas_Cuentas.Rows.Add(Fila)
    End Sub
End Class
