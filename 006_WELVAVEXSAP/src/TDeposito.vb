' Reads bank deposit headers that have no SAP interface reference yet, turns each into a
' TRegSAPDeposito with its ledger accounts and payment lines, and later writes the SAP document
' numbers back. List runs one header query. For every row it stores the four amounts in the shared
' _Monto fields and then calls List_FormaPago, which reads those fields to decide which lines to
' build. Both methods call DameCuenta, which resolves an account either directly from
' SAP_Cuenta_Bancaria or through DameCuentaQuery's two-step lookup. Headers accumulate in _Cols,
' and Actualizar_Referencia_SAP walks that same collection, so it must run after List on the same
' instance.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Public Class TDeposito
    Inherits TManagerTable

    ''' <summary>
    ''' Headers gathered by List and updated by Actualizar_Referencia_SAP. List appends without
    ''' clearing, so a second List call on the same instance adds its rows after those already held.
    ''' </summary>
    Private _Cols As List(Of TRegSAPDeposito) = New List(Of TRegSAPDeposito)
    ''' <summary>
    ''' Amounts of the header currently being processed. List overwrites all four for each row just
    ''' before calling List_FormaPago, which reads them. Called on its own, List_FormaPago uses the
    ''' amounts of the last header List processed; on a fresh instance they are zero and no lines
    ''' are built.
    ''' </summary>
    Private _MontoEfectivo As Double
    Private _MontoCheques As Double
    Private _MontoMonedaExtranjera As Double
    Private _MontoTarjetas As Double

    ''' <summary>
    ''' Replacing the list also changes what Actualizar_Referencia_SAP updates, since that method
    ''' iterates _Cols.
    ''' </summary>
    Public Property Col() As List(Of TRegSAPDeposito)
        Get
            Return _Cols
        End Get

        Set(ByVal Value As List(Of TRegSAPDeposito))
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' All queries below are built on _Transaccion.Conexion rather than on pConexion directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Returns False without touching the database. Modify, Remove and ListKey do the same, so this
    ''' class writes only through Actualizar_Referencia_SAP.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Loads every pending deposit header for Param.Empresa and Param.Cadena, with its bank account
    ''' and its payment lines. It returns True whenever the header query opens, even if a header's
    ''' detail lookup failed; that header then has DetalleFormaPago set to Nothing and the error is
    ''' logged.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Suc_Id"))
            Cmd.Selected(New TField("A", "Deposito_id"))
            Cmd.Selected(New TField("A", "Deposito_NumeroControl", "Documento"))
            Cmd.Selected(New TField("A", "Deposito_Fecha"))
            Cmd.Selected(New TField("A", "Banco_Id"))
            Cmd.Selected(New TField("A", "Moneda_id"))
            Cmd.Selected(New TField("C", "Codigo_Interfaz", "Moneda_Codigo_Interfaz"))
            Cmd.Selected(New TField("B", "Encargado_Nombre"))
            ' The cash amount adds Deposito_Deposito to Deposito_Efectivo under the
            ' Deposito_Efectivo alias, e.g. 300 + 200 gives 500, so the cash line in
            ' List_FormaPago carries both.
            Cmd.Selected(New TExpOperation(New TField("A", "Deposito_Efectivo"), OperacionExp.Suma, New TField("A", "Deposito_Deposito"), "Deposito_Efectivo"))
            Cmd.Selected(New TField("A", "Deposito_MonedaExt"))
            Cmd.Selected(New TField("A", "Deposito_Cheque"))
            Cmd.Selected(New TField("A", "Deposito_Tarjeta"))

            Cmd.From(New TFrom("Deposito_Encabezado", "A", True))
            Cmd.From(New TFrom("Deposito_Encargado", "B", True))
            Cmd.From(New TFrom("Moneda", "C", True))
            ' Sucursal is joined only so the chain filter can apply through the header's branch.
            Cmd.From(New TFrom("Sucursal", "E", True))

            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Cmd.Where(New TField("E", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            ' Zero means the header has no SAP reference yet. Actualizar_Referencia_SAP writes
            ' Num_PagoAplicado_SAP into this column, so once that value is nonzero the header no
            ' longer appears here.
            Cmd.Where(New TField("A", "Interfaz_ID_Deposito"), OperadoresFiltros.Igual, New TValue(0))

            ' Each joined table is matched on company and on its own key, so a header without a
            ' matching encargado, currency or branch row drops out of the result.
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            Cmd.Where(New TField("A", "Encargado_Id"), OperadoresFiltros.Igual, New TField("B", "Encargado_Id"))

            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            Cmd.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TField("C", "Moneda_id"))

            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            Cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            If Cmd.Open() Then
                ' _Eof reflects the header count. It is set again after the loop because
                ' List_FormaPago overwrites it while building details.
                _Eof = (Cmd.RowCount <= 0)
                _MsgError = ""

                For Each Row As DataRow In Cmd.Data.Rows
                    Dim oEnc As New TRegSAPDeposito
                    oEnc.Emp_id = Row("Emp_id")
                    ' Cadena_id comes from the filter, not from the row; the Sucursal condition
                    ' makes it match the header's branch.
                    oEnc.Cadena_id = Param.Cadena
                    oEnc.Suc_id = Row("Suc_Id")
                    oEnc.Deposito_id = Row("Deposito_id")
                    oEnc.Banco_id = Row("Banco_Id")
                    oEnc.Documento_Numero = Row("Documento")
                    oEnc.Deposito_Fecha = Row("Deposito_Fecha")
                    oEnc.Moneda_id = Row("Moneda_id")
                    oEnc.Moneda_Codigo_Interfaz = Row("Moneda_Codigo_Interfaz")

                    ' SAP numbers start at zero. Actualizar_Referencia_SAP writes whatever these
                    ' hold at that time, and a Num_PagoAplicado_SAP still at zero keeps the header
                    ' selectable by List.
                    oEnc.Num_PagoAplicado_SAP = 0
                    oEnc.Num_Deposito_Cash_SAP = 0
                    oEnc.Num_Deposito_Cheques_SAP = 0
                    oEnc.Num_Deposito_Tarjetas_SAP = 0

                    ' The bank account is resolved from SAP_Cuenta_Bancaria using Banco_id.
                    ' DameCuenta returns an empty string when no mapping exists or the lookup
                    ' fails.
                    oEnc.CuentaBancariaDeposito = DameCuenta(oEnc, EReciboCuentasContables.CUENTABANCARIA, 0, 0)
                    oEnc.EncargadoDeposito = Row("Encargado_Nombre")

                    ' These four must be set before List_FormaPago runs, because it reads them
                    ' instead of taking parameters. A DBNull in any of these columns makes the
                    ' Double conversion throw, which ends List through the Catch with False.
                    _MontoEfectivo = Row("Deposito_Efectivo")
                    _MontoMonedaExtranjera = Row("Deposito_MonedaExt")
                    _MontoCheques = Row("Deposito_Cheque")
                    _MontoTarjetas = Row("Deposito_Tarjeta")

                    ' May be Nothing when a detail query fails; the header is still added.
                    oEnc.DetalleFormaPago = List_FormaPago(oEnc)

                    _Cols.Add(oEnc)
                Next

                _Eof = (Cmd.RowCount <= 0)

                Return True
            Else
                Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the payment lines of one header in a fixed order: at most one cash line, at most one
    ''' foreign-currency line, one line per grouped cheque key, then the card lines. Any failed
    ''' query or exception returns Nothing, which discards the lines already built.
    ''' </summary>
    Public Function List_FormaPago(ByVal pEncabezado As TRegSAPDeposito) As List(Of TRegSAPDepositoDetalleFormaPago)

        Try
            Dim lstDet As List(Of TRegSAPDepositoDetalleFormaPago) = New List(Of TRegSAPDepositoDetalleFormaPago)
            ' General parameters are reloaded for every header. DepositosNeteadosSAP decides
            ' whether cheques and cards are collapsed into grouped lines.
            Dim Gen As TParametrosGeneral = New TParametrosGeneral(_Transaccion.Conexion)
            Gen.Load()

            ' The cost centre is looked up once per header and copied onto every line.
            Dim pCccto As TCentroCosto = TCentroCosto.RetornaCentroCostos(_Transaccion, pEncabezado.Emp_id, pEncabezado.Suc_id, pEncabezado.Cadena_id)
            ' One query object is reused by the foreign-currency, cheque and card sections, and
            ' each section calls Clear before building its query.
            Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

            ' The cash line uses the combined cash amount from List; a zero or negative amount
            ' yields no line.
            If _MontoEfectivo > 0 Then
                Dim oDet2 As New TRegSAPDepositoDetalleFormaPago
                oDet2.TipoPago = EReciboFormaPago.Efectivo
                oDet2.Cuenta = DameCuenta(pEncabezado, oDet2.TipoPago, 0, 0)
                oDet2.CentroCosto = pCccto.CentroCosto
                oDet2.CentroCosto2 = pCccto.CentroCosto2
                oDet2.CentroCosto3 = pCccto.CentroCosto3
                oDet2.CentroCosto4 = pCccto.CentroCosto4
                oDet2.CentroCosto5 = pCccto.CentroCosto5
                oDet2.MontoLinea = _MontoEfectivo
                oDet2.Moneda = pEncabezado.Moneda_Codigo_Interfaz
                oDet2.FechaFormaPago = pEncabezado.Deposito_Fecha

                lstDet.Add(oDet2)
            End If

            ' Sums the Deposito_Moneda rows of this deposit, restricted to the header's own
            ' Moneda_id.
            If _MontoMonedaExtranjera > 0 Then
                Cmd.Clear()

                Cmd.Selected(New TSum(New TField("A", "Deposito_MonedaExt"), "Pago_Total"))
                Cmd.Selected(New TSum(New TField("A", "Deposito_Monto"), "Monto"))

                Cmd.From(New TFrom("Deposito_Moneda", "A", True))

                Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
                Cmd.Where(New TField("A", "Deposito_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Deposito_id))
                Cmd.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Moneda_id))

                If Cmd.Open() Then
                    ' Both sums must be present and Pago_Total nonzero, since Pago_Total is the
                    ' divisor of the rate below. An open query with no usable sums simply adds no
                    ' line.
                    If Cmd.Rowcount > 0 AndAlso Not IsDBNull(Cmd.Data.Rows(0)("Pago_Total")) AndAlso Not IsDBNull(Cmd.Data.Rows(0)("Monto")) AndAlso CDbl(Cmd.Data.Rows(0)("Pago_Total")) <> 0 Then
                        Dim oDet2 As New TRegSAPDepositoDetalleFormaPago
                        oDet2.TipoPago = EReciboFormaPago.Efectivo
                        oDet2.Cuenta = DameCuenta(pEncabezado, oDet2.TipoPago, 0, 0)
                        oDet2.CentroCosto = pCccto.CentroCosto
                        oDet2.CentroCosto2 = pCccto.CentroCosto2
                        oDet2.CentroCosto3 = pCccto.CentroCosto3
                        oDet2.CentroCosto4 = pCccto.CentroCosto4
                        oDet2.CentroCosto5 = pCccto.CentroCosto5
                        ' The extra currency argument only changes DameCuenta's
                        ' CTACONTABLE/EFECTIVO branch, where it selects the GENERAL MONEDAS_
                        ' entry. Cuenta above is resolved without it.
                        oDet2.CuentaME = DameCuenta(pEncabezado, oDet2.TipoPago, 0, 0, pEncabezado.Moneda_id)
                        oDet2.MontoLinea = Cmd.Data.Rows(0)("Pago_Total")
                        ' The rate is the local total over the foreign total, e.g. Monto 750 and
                        ' Pago_Total 100 give 7.5.
                        oDet2.Tipo_Cambio = Cmd.Data.Rows(0)("Monto") / Cmd.Data.Rows(0)("Pago_Total")
                        oDet2.Moneda = pEncabezado.Moneda_Codigo_Interfaz
                        oDet2.FechaFormaPago = pEncabezado.Deposito_Fecha

                        lstDet.Add(oDet2)
                    End If
                Else
                    Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                    _MsgError = Cmd.MSG_Error
                    Return Nothing
                End If
            End If

            ' Cheque lines come from the deposit's cheque details plus its manual adjustments of
            ' type CH. The two sources are unioned and then summed per bank, number and account.
            If _MontoCheques > 0 Then
                ' One join object serves both union branches. In each branch alias A is the table
                ' whose Banco_Id it matches: the header for cheques, the adjustment row for
                ' corrections.
                Dim jBanco As TJoin = New TJoin(TTipoJoin.Inner, "Banco", "B", True)

                jBanco.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                jBanco.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))

                Dim CmdUnion As TUnion = New TUnion(_Transaccion.Conexion)
                Dim CmdCheques As TQuery = New TQuery(_Transaccion.Conexion)
                Dim CmdCorrecionCheque As TQuery = New TQuery(_Transaccion.Conexion)

                Cmd.Clear()

                Cmd.Selected(New TIsNull(New TField("B", "Codigo_Interfaz"), New TValue(""), "Codigo_Banco"))
                Cmd.Selected(New TIsNull(New TField("B", "Banco_Nombre"), New TValue(""), "Banco_Nombre"))
                ' In netted mode every cheque of a bank collapses to one row with number and
                ' account 1, so the outer grouping yields one line per bank. Cheques of 100 and
                ' 250 at one bank become a single 350 line; otherwise each cheque keeps its own
                ' number and account.
                If Gen.Param.DepositosNeteadosSAP Then
                    Cmd.Selected(New TValue(1, "Pago_Numero"))
                    Cmd.Selected(New TValue(1, "Pago_Cuenta"))
                    Cmd.Selected(New TSum(New TField("C", "Pago_Total_Moneda"), "Pago_Total"))
                    Cmd.GroupBy("B", "Codigo_Interfaz")
                    Cmd.GroupBy("B", "Banco_Nombre")
                Else
                    Cmd.Selected(New TField("C", "Pago_Numero", "Pago_Numero"))
                    Cmd.Selected(New TField("C", "Pago_Cuenta", "Pago_Cuenta"))
                    Cmd.Selected(New TField("C", "Pago_Total_Moneda", "Pago_Total"))
                End If


                Cmd.From(New TFrom("Deposito_Detalle_Cheque", "C", True))
                Cmd.From(New TFrom("Deposito_Encabezado", "A", True))
                Cmd.From(jBanco)

                Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
                Cmd.Where(New TField("A", "Deposito_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Deposito_id))

                Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
                Cmd.Where(New TField("A", "Deposito_id"), OperadoresFiltros.Igual, New TField("C", "Deposito_id"))

                'agrego la correccion de cheques 
                CmdCorrecionCheque.Selected(New TIsNull(New TField("B", "Codigo_Interfaz"), New TValue(""), "Codigo_Banco"))
                CmdCorrecionCheque.Selected(New TIsNull(New TField("B", "Banco_Nombre"), New TValue(""), "Banco_Nombre"))
                If Gen.Param.DepositosNeteadosSAP Then
                    CmdCorrecionCheque.Selected(New TValue("1", "Pago_Numero"))
                    CmdCorrecionCheque.Selected(New TValue("1", "Pago_Cuenta"))
                    CmdCorrecionCheque.Selected(New TSum(New TField("A", "Ajuste_Total"), "Pago_Total"))
                    CmdCorrecionCheque.GroupBy("B", "Codigo_Interfaz")
                    CmdCorrecionCheque.GroupBy("B", "Banco_Nombre")
                Else
                    CmdCorrecionCheque.Selected(New TField("A", "Ajuste_Numero", "Pago_Numero"))
                    CmdCorrecionCheque.Selected(New TField("A", "Ajuste_Cuenta", "Pago_Cuenta"))
                    CmdCorrecionCheque.Selected(New TField("A", "Ajuste_Total", "Pago_Total"))
                End If

                CmdCorrecionCheque.From(New TFrom("Deposito_AjusteManual", "A", True))
                CmdCorrecionCheque.From(jBanco)

                CmdCorrecionCheque.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                CmdCorrecionCheque.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
                CmdCorrecionCheque.Where(New TField("A", "Deposito_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Deposito_id))
                ' Only adjustments of type CH feed the cheque lines.
                CmdCorrecionCheque.Where(New TField("A", "Ajuste_Tipo"), OperadoresFiltros.Igual, New TValue("CH"))

                CmdUnion.AddSql(Cmd)
                CmdUnion.AddSql(CmdCorrecionCheque)

                ' The outer query sums the union per bank, number and account, so a cheque and an
                ' adjustment with the same key merge into one line. A cheque of 100 and an
                ' adjustment of -20 on that key give 80.
                CmdCheques.Selected(New TField("A", "Codigo_Banco"))
                CmdCheques.Selected(New TField("A", "Banco_Nombre"))
                CmdCheques.Selected(New TField("A", "Pago_Numero"))
                CmdCheques.Selected(New TField("A", "Pago_Cuenta"))
                CmdCheques.Selected(New TSum(New TField("A", "Pago_Total"), "Pago_Total"))
                CmdCheques.GroupBy("A", "Codigo_Banco")
                CmdCheques.GroupBy("A", "Banco_Nombre")
                CmdCheques.GroupBy("A", "Pago_Numero")
                CmdCheques.GroupBy("A", "Pago_Cuenta")

                CmdCheques.From(New TFrom(CmdUnion, "A"))

                If CmdCheques.Open() Then
                    ' _Eof is overwritten by each detail query. List sets it again from the
                    ' header count once all headers are loaded.
                    _Eof = (CmdCheques.RowCount <= 0)
                    _MsgError = ""

                    For Each R1 As DataRow In CmdCheques.Data.Rows
                        Dim oDet As New TRegSAPDepositoDetalleFormaPago
                        oDet.TipoPago = EReciboFormaPago.Cheque
                        oDet.Banco = R1("Codigo_Banco")
                        ' CuentaBancaria receives the bank name, which is empty when the bank has
                        ' no name because of the IsNull default above.
                        oDet.CuentaBancaria = R1("Banco_Nombre")
                        oDet.NumeroCheque = R1("Pago_Numero")
                        oDet.Cuenta = DameCuenta(pEncabezado, oDet.TipoPago, 0, 0)
                        oDet.CentroCosto = pCccto.CentroCosto
                        oDet.CentroCosto2 = pCccto.CentroCosto2
                        oDet.CentroCosto3 = pCccto.CentroCosto3
                        oDet.CentroCosto4 = pCccto.CentroCosto4
                        oDet.CentroCosto5 = pCccto.CentroCosto5
                        oDet.MontoLinea = R1("Pago_Total")
                        oDet.Moneda = pEncabezado.Moneda_Codigo_Interfaz
                        oDet.FechaFormaPago = pEncabezado.Deposito_Fecha

                        lstDet.Add(oDet)
                    Next

                Else
                    Metodos.Save_Msg(Me, CmdCheques.MSG_Error, "List")
                    _MsgError = CmdCheques.MSG_Error
                    Return Nothing
                End If
            End If

            ' Card lines are read from Deposito_Detalle joined to the card and its authorizer
            ' settings, which supply the commission and retention percentages.
            If _MontoTarjetas > 0 Then
                Dim jTarjeta As TJoin = New TJoin(TTipoJoin.Inner, "Tarjeta", "C", True)

                jTarjeta.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                jTarjeta.Where(New TField("C", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_id"))

                Dim jAutorizador As TJoin = New TJoin(TTipoJoin.Inner, "Autorizador_X_Tarjeta", "D", True)

                jAutorizador.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                jAutorizador.Where(New TField("D", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_id"))
                jAutorizador.Where(New TField("D", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("A", "Autorizador_Id"))

                Cmd.Clear()

                Cmd.Selected(New TIsNull(New TField("C", "Codigo_Interfaz"), New TValue(""), "Codigo_Tarjeta"))
                ' The IsNull defaults keep the Row reads below from meeting DBNull. Tarjeta_Id and
                ' Autorizador_Id fall back to the string 0.
                Cmd.Selected(New TIsNull(New TField("C", "Tarjeta_Id"), New TValue("0"), "Tarjeta_Id"))
                Cmd.Selected(New TIsNull(New TField("C", "Tarjeta_Nombre"), New TValue(""), "Tarjeta_Nombre"))

                If Gen.Param.DepositosNeteadosSAP Then
                    ' Netted mode groups detail rows per card and authorizer and numbers the
                    ' groups by ROW_NUMBER in Tarjeta_Id order. Detalle_Id then runs 1, 2, 3
                    ' instead of carrying the stored id.
                    Cmd.Selected(New TField("", "ROW_NUMBER() over(order by C.Tarjeta_Id) ", "Detalle_Id"))
                    Cmd.Selected(New TSum(New TField("A", "Deposito_Tarjeta"), "Pago_Total"))
                    ' Commission and retention are rounded per detail row before summing, so the
                    ' netted figure can differ by cents from rounding the summed total.
                    Cmd.Selected(New TSum(New TField("", "Round((A.Deposito_Tarjeta  * ISNULL(D.AxT_Comision,0) / 100),2)"), "Comision"))
                    Cmd.Selected(New TSum(New TField("", "Round((A.Deposito_Tarjeta  * ISNULL(D.AxT_Retension,0) / 100),2)"), "Retension"))
                    Cmd.GroupBy("C", "Codigo_Interfaz")
                    Cmd.GroupBy("C", "Tarjeta_Id")
                    Cmd.GroupBy("C", "Tarjeta_Nombre")
                    Cmd.GroupBy("D", "Autorizador_Id")
                Else
                    Cmd.Selected(New TField("A", "Detalle_Id"))
                    Cmd.Selected(New TField("A", "Deposito_Tarjeta", "Pago_Total"))
                    Cmd.Selected(New TField("", "Round((A.Deposito_Tarjeta  * ISNULL(D.AxT_Comision,0) / 100),2)", "Comision"))
                    Cmd.Selected(New TField("", "Round((A.Deposito_Tarjeta  * ISNULL(D.AxT_Retension,0) / 100),2)", "Retension"))
                End If

                Cmd.Selected(New TIsNull(New TField("D", "Autorizador_Id"), New TValue("0"), "Autorizador_Id"))
                Cmd.From(New TFrom("Deposito_Detalle", "A", True))
                Cmd.From(jTarjeta)
                Cmd.From(jAutorizador)

                Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
                Cmd.Where(New TField("A", "Deposito_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Deposito_id))
                ' Rows with Tarjeta_id 0 are excluded, leaving only rows tied to a card.
                Cmd.Where(New TField("A", "Tarjeta_id"), OperadoresFiltros.Diferente, New TValue(0))

                Cmd.OrdenBy(New TField("C", "Tarjeta_Id"), TipoOrden.Ascendente)

                If Cmd.Open() Then
                    _Eof = (Cmd.RowCount <= 0)
                    _MsgError = ""

                    For Each Row As DataRow In Cmd.Data.Rows
                        Dim oDet As New TRegSAPDepositoDetalleFormaPago

                        oDet.TipoPago = EReciboFormaPago.Tarjeta
                        oDet.TarjetaCodigo = Row("Codigo_Tarjeta")
                        oDet.TarjetaNumero = pEncabezado.Suc_id.ToString() & "-" & pEncabezado.Documento_Numero
                        ' The voucher joins branch, document and detail number with dashes, e.g.
                        ' Suc_id 5, document 1234 and Detalle_Id 2 give 5-1234-2. TarjetaNumero is
                        ' the same value without the detail part.
                        oDet.TarjetaVoucher = pEncabezado.Suc_id.ToString() & "-" & pEncabezado.Documento_Numero & "-" & Row("Detalle_Id").ToString
                        oDet.TarjetaNombre = "INTERFAZ"
                        oDet.TarjetaID = Row("Tarjeta_Id")
                        oDet.TarjetaNombreTarjeta = Row("Tarjeta_Nombre")
                        oDet.TarjetaComision = Row("Comision")
                        oDet.TarjetaRetension = Row("Retension")
                        ' The card account is chosen per authorizer and card through DameCuenta's
                        ' TARJ_ entry.
                        oDet.Cuenta = DameCuenta(pEncabezado, oDet.TipoPago, Row("Tarjeta_Id"), Row("Autorizador_Id"))
                        oDet.CentroCosto = pCccto.CentroCosto
                        oDet.CentroCosto2 = pCccto.CentroCosto2
                        oDet.CentroCosto3 = pCccto.CentroCosto3
                        oDet.CentroCosto4 = pCccto.CentroCosto4
                        oDet.CentroCosto5 = pCccto.CentroCosto5
                        ' The line amount is net of fees. For 1000 with a 3% commission and a 1%
                        ' retention, Comision is 30, Retension is 10, and the line carries 1000 -
                        ' 30 - 10 = 960.
                        oDet.MontoLinea = Row("Pago_Total") - oDet.TarjetaComision - oDet.TarjetaRetension
                        oDet.Moneda = pEncabezado.Moneda_Codigo_Interfaz
                        oDet.FechaFormaPago = pEncabezado.Deposito_Fecha

                        lstDet.Add(oDet)
                    Next
                Else
                    Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                    _MsgError = Cmd.MSG_Error
                    Return Nothing
                End If
            End If

            Return lstDet

        Catch lexc As Exception
            Metodos.Save_Msg(Me, lexc.Message, lexc.Source)
            _MsgError = lexc.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps an account type to an SAP account code. Cash types go through DameCuentaQuery, and a
    ''' pMonedaExtranjera above zero switches them to the GENERAL MONEDAS_ entry (currency 2 gives
    ''' MONEDAS_2). Card types use TARJ_ followed by authorizer and card, e.g. authorizer 3 and card
    ''' 7 give TARJ_3_7. The bank type reads SAP_Cuenta_Bancaria directly. Any other type, a missing
    ''' row or a failed query returns an empty string.
    ''' </summary>
    Public Function DameCuenta(ByVal pEncabezado As TRegSAPDeposito, ByVal pTipo As EReciboCuentasContables, ByVal pTarjeta_id As Integer, ByVal pAutorizador_id As Integer, Optional ByVal pMonedaExtranjera As Integer = 0) As String
        Try
            Dim Resultado As String = ""
            Select Case pTipo
                Case EReciboCuentasContables.CTACONTABLE, EReciboCuentasContables.EFECTIVO
                    If pMonedaExtranjera > 0 Then
                        Resultado = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "MONEDAS_" & pMonedaExtranjera.ToString)
                    Else
                        Resultado = DameCuentaQuery(pEncabezado, pTipo, "FACT_CON", "VEN_EFECTIVO")
                    End If
                Case EReciboCuentasContables.TARJETA
                    Resultado = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "TARJ_" & pAutorizador_id.ToString() & "_" & pTarjeta_id.ToString)
                Case EReciboCuentasContables.CUENTABANCARIA
                    Dim Cmd2 As TQuery = New TQuery(_Transaccion.Conexion)

                    Cmd2.Selected(New TField("A", "CuentaContable"))
                    Cmd2.From(New TFrom("SAP_Cuenta_Bancaria", "A", True))
                    Cmd2.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                    Cmd2.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Cadena_id))
                    ' The header's Banco_id is matched against CuentaBancaria_id, scoped by
                    ' company and chain.
                    Cmd2.Where(New TField("A", "CuentaBancaria_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Banco_id))

                    If Cmd2.Open() Then
                        If Cmd2.RowCount > 0 Then
                            Resultado = Cmd2.Data.Rows(0)("CuentaContable")
                        Else
                            Resultado = ""
                        End If
                    Else
                        Metodos.Save_Msg(Me, Cmd2.MSG_Error, "List")
                        _MsgError = Cmd2.MSG_Error
                        Resultado = ""
                    End If
            End Select

            Return Resultado
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs a two-step lookup. CON_Asiento_Definicion gives the ledger account for the branch,
    ''' entry type and entry id, and SAP_Catalogo then maps that account to its SAP ID. It returns
    ''' an empty string when either step finds nothing or its query fails, and Nothing when an
    ''' exception is caught.
    ''' </summary>
    Private Function DameCuentaQuery(ByVal pEncabezado As TRegSAPDeposito, ByVal pTipo As EReciboCuentasContables, ByVal pAsientoTipo As String, ByVal pAsientoCuentaId As String) As String
        Try

            Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

            Cmd.Selected(New TField("A", "Asiento_Cuenta_Conta"))
            Cmd.From(New TFrom("CON_Asiento_Definicion", "A", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
            Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
            Cmd.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pAsientoTipo))
            Cmd.Where(New TField("A", "Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(pAsientoCuentaId))

            If Cmd.Open() Then
                If Cmd.RowCount > 0 Then
                    Dim Cmd2 As TQuery = New TQuery(_Transaccion.Conexion)

                    Cmd2.Selected(New TField("A", "ID"))
                    Cmd2.From(New TFrom("SAP_Catalogo", "A", True))
                    Cmd2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                    ' The second query filters on the account read from the first result's first
                    ' row; any further matching rows are ignored.
                    Cmd2.Where(New TField("A", "Cuenta"), OperadoresFiltros.Igual, New TValue(Cmd.Data.Rows(0)("Asiento_Cuenta_Conta")))

                    If Cmd2.Open() Then
                        If Cmd2.RowCount > 0 Then
                            Return Cmd2.Data.Rows(0)("ID")
                        Else
                            Return ""
                        End If
                    Else
                        Metodos.Save_Msg(Me, Cmd2.MSG_Error, "List")
                        _MsgError = Cmd2.MSG_Error
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Else
                Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                _MsgError = Cmd.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the returned document numbers back to each collected header. A failed update is
    ''' logged, the loop goes on, and the function returns False. _MsgError then holds only
    ''' the last failure.
    ''' </summary>
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim Cmd As TUpdate = New TUpdate(_Transaccion.Conexion)
            Dim Ok As Boolean = True

            ' Each header is updated on its own, and a failed update does not stop the rest of the
            ' loop.
            For Each Enc As TRegSAPDeposito In _Cols
                Cmd.Clear()
                Cmd.Table = "Deposito_Encabezado"

                ' Writing Num_PagoAplicado_SAP into Interfaz_ID_Deposito is what removes the
                ' header from List's pending filter, provided the value is nonzero.
                Cmd.SetValue("Interfaz_ID_Deposito", New TValue(Enc.Num_PagoAplicado_SAP))
                Cmd.SetValue("Numero_Deposito_Cash_SAP", New TValue(Enc.Num_Deposito_Cash_SAP))
                Cmd.SetValue("Numero_Deposito_Cheques_SAP", New TValue(Enc.Num_Deposito_Cheques_SAP))
                Cmd.SetValue("Numero_Deposito_Tarjetas_SAP", New TValue(Enc.Num_Deposito_Tarjetas_SAP))

                ' Rows are matched on company, branch and deposit id, the key under which List
                ' read them.
                Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Enc.Emp_id))
                Cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Enc.Suc_id))
                Cmd.Where(New TField("Deposito_id"), OperadoresFiltros.Igual, New TValue(Enc.Deposito_id))

                If Not Cmd.Execute() Then
                    Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                    _MsgError = Cmd.MSG_Error
                    Ok = False
                End If
            Next

            Return Ok

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No per-record loading is done, because List fills _Cols directly from its query rows.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Returns a fixed value, since this class never inserts rows.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
