' Gathers receipts from CXC_Recibo that have not yet been sent to SAP, builds one TRegSAPRecibo
' per receipt with its payment lines, paid documents and SAP account IDs, and later writes SAP
' reference numbers back to the same rows. List drives the flow: for each receipt it calls
' DameCuenta, List_FormaPago and List_Documentos, and DameCuenta resolves accounts through
' DameCuentaQuery. The _Cols list is the shared state: List appends to it, and
' Actualizar_Referencia_SAP writes whatever Num_*_SAP values its entries hold at that moment.
' Failures never escape as exceptions; they are reported through Save_Msg and _MsgError plus a
' False or Nothing result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Collections.Generic
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

''' <summary>
''' Depends on the inherited _Transaccion connection for every query and update, and on the
''' inherited _Eof and _MsgError fields as its status outputs.
''' </summary>
Public Class TRecibos : Inherits TManagerTable
    ''' <summary>
    ''' List adds to this list without clearing it, so a second List call on the same instance
    ''' appends the same pending receipts again. Assigning Col replaces the list, which is the way
    ''' to start empty or to hand Actualizar_Referencia_SAP a list built elsewhere.
    ''' </summary>
    Private _Cols As New List(Of TRegSAPRecibo)
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Property Col() As List(Of TRegSAPRecibo)
        Get
            Return _Cols
        End Get
        Set(value As List(Of TRegSAPRecibo))
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Insert, Modify, Remove and ListKey have empty bodies, so each returns False, the Boolean
    ''' default.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    Public Overrides Function ListKey() As Boolean
    End Function

    ''' <summary>
    ''' Returns True whenever the query opens, including when it finds no receipts; callers tell the
    ''' empty case apart through _Eof.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Q1 As New TQuery(_Transaccion.Conexion)
            _Q1.Selected(New TField("A", "Emp_Id"))
            _Q1.Selected(New TField("A", "Suc_Id"))
            _Q1.Selected(New TField("A", "Caja_Id"))
            _Q1.Selected(New TField("A", "Recibo_id"))
            _Q1.Selected(New TField("A", "Tipo_id"))
            ' Documento is a computed column that TNumDocumento builds from the Suc_id, Caja_id
            ' and Recibo_id columns of A.
            _Q1.Selected(New TNumDocumento("A", "Suc_id", "A", "Caja_id", "A", "Recibo_id", "Documento"))
            _Q1.Selected(New TField("A", "Cliente_Id"))
            _Q1.Selected(New TField("B", "Codigo_Interfaz", "Cliente_Codigo_Interfaz"))
            _Q1.Selected(New TField("A", "Recibo_Fecha"))
            _Q1.Selected(New TField("A", "Moneda_id"))
            _Q1.Selected(New TField("C", "Codigo_Interfaz", "Moneda_Codigo_Interfaz"))
            _Q1.Selected(New TField("A", "Cobrador_id"))
            _Q1.Selected(New TField("D", "Codigo_Interfaz", "Vendedor_Codigo_Interfaz"))
            _Q1.Selected(New TField("A", "Numero_Recibo_SAP"))

            ' The five tables are listed without joins and linked only by the equality conditions
            ' further down, so they behave as inner joins. A receipt is left out when it has no
            ' matching client, currency, collector or branch row.
            _Q1.From(New TFrom("CXC_Recibo", "A", True))
            _Q1.From(New TFrom("Cliente", "B", True))
            _Q1.From(New TFrom("Moneda", "C", True))
            _Q1.From(New TFrom("Vendedor", "D", True))
            _Q1.From(New TFrom("Sucursal", "E", True))

            ' Only receipts whose Numero_Recibo_SAP and Recibo_Clase are both 0 are selected. Once
            ' Actualizar_Referencia_SAP stores a nonzero Numero_Recibo_SAP, that receipt no longer
            ' appears in later List calls.
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Q1.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            _Q1.Where(New TField("A", "Numero_Recibo_SAP"), OperadoresFiltros.Igual, New TValue(0))
            _Q1.Where(New TField("A", "Recibo_Clase"), OperadoresFiltros.Igual, New TValue(0))

            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Q1.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TField("B", "Cliente_id"))
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            _Q1.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TField("C", "Moneda_id"))
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            ' The collector is looked up in Vendedor by matching Cobrador_id against Vendedor_Id,
            ' so a collector id with no Vendedor row removes the receipt from the result.
            _Q1.Where(New TField("A", "Cobrador_id"), OperadoresFiltros.Igual, New TField("D", "Vendedor_Id"))
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            _Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            If _Q1.Open Then
                ' List_FormaPago and List_Documentos run once per receipt and reset _Eof and
                ' _MsgError themselves. After the loop _Eof is set again from the receipt count,
                ' while _MsgError holds whatever the last nested call left.
                _Eof = _Q1.RowCount <= 0
                _MsgError = ""

                For Each row As DataRow In _Q1.Data.Rows
                    Dim regt = New TRegSAPRecibo()
                    ' Each value relies on implicit conversion from the DataRow item. A DBNull
                    ' reaching a typed property throws, and the Catch then ends the whole List
                    ' call.
                    regt.Emp_id = row("Emp_id")
                    regt.Suc_id = row("Suc_Id")
                    regt.Caja_id = row("Caja_Id")
                    regt.Tipo_id = row("Tipo_id")
                    regt.Recibo_id = row("Recibo_id")
                    ' Cadena_id is not a selected column. It comes from the filter value, which
                    ' the Where on A.Cadena_id guarantees equals the row's own value.
                    regt.Cadena_id = Param.Cadena
                    regt.Documento_Numero = row("Documento")
                    regt.Cliente_id = row("Cliente_Id")
                    regt.Cliente_Codigo_Interfaz = row("Cliente_Codigo_Interfaz")
                    regt.Recibo_Fecha = row("Recibo_Fecha")
                    regt.Moneda_id = row("Moneda_id")
                    regt.Moneda_Codigo_Interfaz = row("Moneda_Codigo_Interfaz")
                    regt.Cobrador_Id = row("Cobrador_id")
                    regt.Cobrador_Codigo_Interfaz = row("Vendedor_Codigo_Interfaz")
                    regt.Num_Recibo_SAP = row("Numero_Recibo_SAP")
                    ' All four numbers start at 0. They stay 0 unless something sets them before
                    ' Actualizar_Referencia_SAP, which copies them into CXC_Recibo.
                    regt.Num_Recibo_Asiento_SAP = 0
                    regt.Num_Recibo_Deposito_Cash_SAP = 0
                    regt.Num_Recibo_Deposito_Cheques_SAP = 0
                    regt.Num_Recibo_Deposito_Tarjetas_SAP = 0
                    ' Uses the GENERAL / CTABANCARIASAP definition for the receipt's company and
                    ' branch. The result is an empty string when that definition or its
                    ' SAP_Catalogo entry is missing.
                    regt.CuentaBancariaDeposito = DameCuenta(regt, EReciboCuentasContables.Banco_Deposito)
                    regt.EncargadoDeposito = "SISTEMA"
                    ' Either detail call can return Nothing, after a query failure, an exception
                    ' or an unrecognised payment type. The receipt is still added with that
                    ' Nothing detail, and List still returns True.
                    regt.DetalleFormaPago = List_FormaPago(regt)
                    regt.DetalleDocumentos = List_Documentos(regt)
                    _Cols.Add(regt)
                Next
                _Eof = _Q1.RowCount <= 0
                Return True
            Else
                ' When the header query fails, _Cols is left as it was before the call.
                Save_Msg(Me, _Q1.MSG_Error, "List")
                _MsgError = _Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' An exception partway through the loop leaves every receipt added before the failure
            ' in _Cols.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one receipt's payment lines in Pago_Id order. Each line becomes a detail record with
    ''' type-specific fields, a ledger account and the branch's five cost centres. Any single bad
    ''' line makes the whole result Nothing.
    ''' </summary>
    Public Function List_FormaPago(pEncabezado As TRegSAPRecibo) As List(Of TRegSAPReciboDetalleFormaPago)
        Try
            Dim Param = New TParametrosGeneral(_Transaccion.Conexion)
            Param.Load()
            ' The cost centres are resolved once per receipt and copied into every payment line.
            Dim Ccostos As TCentroCosto = TCentroCosto.RetornaCentroCostos(_Transaccion, pEncabezado.Emp_id, pEncabezado.Suc_id, pEncabezado.Cadena_id)
            Dim _ColDetalleFormaPago As New List(Of TRegSAPReciboDetalleFormaPago)

            ' Bank, card and authorizer are left joins, so cash lines with no bank or card still
            ' come back. The ISNULL projections below turn their missing codes and names into
            ' empty strings.
            Dim cJoinBanco As New TJoin(TTipoJoin.Left, "Banco", "B", True)
            cJoinBanco.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cJoinBanco.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))

            Dim cJoinTarjeta As New TJoin(TTipoJoin.Left, "Tarjeta", "C", True)
            cJoinTarjeta.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cJoinTarjeta.Where(New TField("C", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_id"))

            ' The authorizer-per-card row is matched on company, card and authorizer. It supplies
            ' the commission and withholding percentages used in the computed columns.
            Dim ctjoin As New TJoin(TTipoJoin.Left, "Autorizador_X_Tarjeta", "D", True)
            ctjoin.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ctjoin.Where(New TField("D", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_id"))
            ctjoin.Where(New TField("D", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("A", "Autorizador_Id"))

            Dim _Q1 As New TQuery(_Transaccion.Conexion)
            _Q1.Selected(New TField("A", "Emp_Id"))
            _Q1.Selected(New TField("A", "Suc_Id"))
            _Q1.Selected(New TField("A", "Caja_Id"))
            _Q1.Selected(New TField("A", "Recibo_Id"))
            _Q1.Selected(New TField("A", "Tipo_id"))
            _Q1.Selected(New TField("A", "Pago_Id"))
            _Q1.Selected(New TField("A", "Pago_Fecha"))
            _Q1.Selected(New TField("A", "Pago_Numero"))
            _Q1.Selected(New TField("A", "Pago_Descripcion"))
            _Q1.Selected(New TField("A", "Pago_Aprovacion"))
            _Q1.Selected(New TField("A", "Moneda_Id"))
            _Q1.Selected(New TField("A", "Banco_Id"))
            _Q1.Selected(New TField("A", "Tarjeta_Id"))
            _Q1.Selected(New TField("A", "Autorizador_Id"))
            _Q1.Selected(New TIsNull(New TField("B", "Codigo_Interfaz"), New TValue(""), "Codigo_Banco"))
            _Q1.Selected(New TIsNull(New TField("B", "Banco_Nombre"), New TValue(""), "Banco_Nombre"))
            _Q1.Selected(New TIsNull(New TField("C", "Codigo_Interfaz"), New TValue(""), "Codigo_Tarjeta"))
            _Q1.Selected(New TIsNull(New TField("C", "Tarjeta_Nombre"), New TValue(""), "Tarjeta_Nombre"))
            _Q1.Selected(New TField("A", "Pago_Total"))
            ' Both amounts are percentages of the line total, rounded to two decimals. With
            ' Pago_Total 250 and AxT_Comision 3.5 the result is Round(250*3.5/100,2) = 8.75. With
            ' no authorizer row, ISNULL yields 0 and the commission is 0.
            _Q1.Selected(New TField("", "Round((A.Pago_Total  * ISNULL(D.AxT_Comision,0) / 100),2)", "Comision"))
            _Q1.Selected(New TField("", "Round((A.Pago_Total  * ISNULL(D.AxT_Retension,0) / 100),2)", "Retension"))
            _Q1.From(New TFrom("CXC_Recibo_Pago", "A", True))
            _Q1.From(cJoinBanco)
            _Q1.From(cJoinTarjeta)
            _Q1.From(ctjoin)
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
            _Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
            _Q1.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Caja_id))
            ' The receipt header's Tipo_id is matched against the line's Recibo_Tipo_Id column.
            ' The line's own Tipo_id column is the payment type that the Select Case below
            ' branches on.
            _Q1.Where(New TField("A", "Recibo_Tipo_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Tipo_id))
            _Q1.Where(New TField("A", "Recibo_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Recibo_id))
            _Q1.OrdenBy(New TField("A", "Pago_id"), TipoOrden.Ascendente)

            If _Q1.Open Then
                _Eof = _Q1.RowCount <= 0
                _MsgError = ""

                For Each Row As DataRow In _Q1.Data.Rows
                    Dim regD As New TRegSAPReciboDetalleFormaPago()
                    ' The payment type is compared against FormasPago values and stored as the
                    ' matching EReciboFormaPago.
                    Select Case Row("Tipo_id")
                        Case FormasPago.Efectivo
                            regD.TipoPago = EReciboFormaPago.Efectivo
                        Case FormasPago.Cheque
                            regD.TipoPago = EReciboFormaPago.Cheque
                            regD.Banco = Row("Codigo_Banco")
                            regD.CuentaBancaria = Row("Banco_Nombre")
                            regD.NumeroCheque = Row("Pago_Numero")
                        Case FormasPago.Tarjeta
                            regD.TipoPago = EReciboFormaPago.Tarjeta
                            regD.TarjetaCodigo = Row("Codigo_Tarjeta")
                            regD.TarjetaNumero = Row("Pago_Numero")
                            regD.TarjetaVoucher = Row("Pago_Aprovacion")
                            regD.TarjetaNombre = Row("Pago_Descripcion")
                            ' Only card lines reach this branch, and here Tarjeta_Id and
                            ' Autorizador_Id are converted with a plain CInt. A DBNull in either
                            ' raises InvalidCastException, and the Catch turns that into a Nothing
                            ' result for the whole receipt.
                            regD.TarjetaID = Row("Tarjeta_Id")
                            regD.TarjetaNombreTarjeta = Row("Tarjeta_Nombre")
                            regD.TarjetaComision = Row("Comision")
                            regD.TarjetaRetension = Row("Retension")

                            ' For authorizer 4 and card 7, the commission account is looked up
                            ' under GENERAL / GAST_TARJ_4_7 and the withholding account under
                            ' GENERAL / RET_TARJ_4_7.
                            regD.TarjetaComisionCuenta = DameCuenta(pEncabezado, EReciboCuentasContables.Tarjeta_Comision, CInt(Row("Tarjeta_Id")), CInt(Row("Autorizador_Id")))
                            regD.TarjetaRetensionCuenta = DameCuenta(pEncabezado, EReciboCuentasContables.Tarjeta_Retencion, CInt(Row("Tarjeta_Id")), CInt(Row("Autorizador_Id")))
                        ' An unknown payment type discards the lines already built for this
                        ' receipt and returns Nothing. _MsgError is set but nothing is passed to
                        ' Save_Msg.
                        Case Else
                            _MsgError = "Forma de Pago no reconocida"
                            Return Nothing
                    End Select
                    'Llenar datos que son iguales para todas las formas
                    regD.Cuenta = DameCuenta(pEncabezado, regD.TipoPago, If(IsDBNull(Row("Tarjeta_Id")), 0, CInt(Row("Tarjeta_Id"))), If(IsDBNull(Row("Autorizador_Id")), 0, CInt(Row("Autorizador_Id"))))
                    ' Every line of the receipt gets the same cost centres, taken from the
                    ' branch-level lookup made before the loop.
                    regD.CentroCosto = Ccostos.centroCosto
                    regD.CentroCosto2 = Ccostos.centroCosto2
                    regD.CentroCosto3 = Ccostos.centroCosto3
                    regD.CentroCosto4 = Ccostos.centroCosto4
                    regD.CentroCosto5 = Ccostos.centroCosto5
                    regD.MontoLinea = Row("Pago_Total")
                    regD.Moneda = Row("Moneda_Id")
                    regD.FechaFormaPago = Row("Pago_Fecha")

                    _ColDetalleFormaPago.Add(regD)
                Next
                ' A receipt with no payment rows yields an empty list, not Nothing, and leaves
                ' _Eof True.
                Return _ColDetalleFormaPago
            Else
                Save_Msg(Me, _Q1.MSG_Error, "List")
                _MsgError = _Q1.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the account kind to an Asiento_Tipo and Asiento_Cuenta_id pair, then resolves it
    ''' through DameCuentaQuery. Efectivo and Cheque share FACT_CON / VEN_EFECTIVO, and card kinds
    ''' build keys from authorizer and card, for example TARJ_4_7. Any other kind returns an empty
    ''' string. List_FormaPago passes an EReciboFormaPago here, so the match is made on its numeric
    ''' value.
    ''' </summary>
    Public Function DameCuenta(pEncabezado As TRegSAPRecibo, pTipo As EReciboCuentasContables, Optional pTarjeta_id As Integer = 0, Optional pAutorizador_id As Integer = 0) As String
        Try
            Dim _cuenta As String = ""
            Select Case pTipo
                Case EReciboCuentasContables.Efectivo, EReciboCuentasContables.Cheque
                    _cuenta = DameCuentaQuery(pEncabezado, pTipo, "FACT_CON", "VEN_EFECTIVO")
                Case EReciboCuentasContables.Tarjeta
                    _cuenta = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "TARJ_" + pAutorizador_id.ToString() + "_" + pTarjeta_id.ToString())
                Case EReciboCuentasContables.Banco_Deposito
                    _cuenta = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "CTABANCARIASAP")
                Case EReciboCuentasContables.Tarjeta_Comision
                    _cuenta = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "GAST_TARJ_" + pAutorizador_id.ToString() + "_" + pTarjeta_id.ToString())
                Case EReciboCuentasContables.Tarjeta_Retencion
                    _cuenta = DameCuentaQuery(pEncabezado, pTipo, "GENERAL", "RET_TARJ_" + pAutorizador_id.ToString() + "_" + pTarjeta_id.ToString())
            End Select
            Return _cuenta
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Resolves an account in two steps. The first finds the ledger account code in
    ''' CON_Asiento_Definicion for the company, branch, type and id. The second finds that code's ID
    ''' in SAP_Catalogo for the company. Only the first row of each result is used.
    ''' </summary>
    Private Function DameCuentaQuery(pEncabezado As TRegSAPRecibo, pTipo As EReciboCuentasContables, pAsientoTipo As String, pAsientoCuentaId As String) As String
        Try
            Dim _Q1 As New TQuery(_Transaccion.Conexion)
            _Q1.Selected(New TField("A", "Asiento_Cuenta_Conta"))
            _Q1.From(New TFrom("CON_Asiento_Definicion", "A", True))
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
            _Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
            _Q1.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pAsientoTipo))
            _Q1.Where(New TField("A", "Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(pAsientoCuentaId))
            If _Q1.Open Then
                If _Q1.RowCount > 0 Then
                    Dim _Q2 As New TQuery(_Transaccion.Conexion)
                    _Q2.Selected(New TField("A", "ID"))
                    _Q2.From(New TFrom("SAP_Catalogo", "A", True))
                    _Q2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
                    ' The account code found in the first step becomes the filter value for the
                    ' catalogue lookup.
                    _Q2.Where(New TField("A", "Cuenta"), OperadoresFiltros.Igual, New TValue(_Q1.Data.Rows(0).Item("Asiento_Cuenta_Conta")))
                    If _Q2.Open Then
                        If _Q2.RowCount > 0 Then
                            ' The catalogue ID comes back as an Object and is implicitly converted
                            ' to the String return type.
                            Return _Q2.Data.Rows(0).Item("ID")
                        Else
                            Return ""
                        End If
                    Else
                        Save_Msg(Me, _Q2.MSG_Error, "List")
                        _MsgError = _Q2.MSG_Error
                        Return ""
                    End If
                Else
                    ' A missing definition gives an empty string without touching _MsgError, so an
                    ' account that is not configured cannot be told apart from one that is
                    ' configured but absent from the catalogue.
                    Return ""
                End If
            Else
                Save_Msg(Me, _Q1.MSG_Error, "List")
                _MsgError = _Q1.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' After an exception the result is Nothing, whereas failed or empty queries return an
            ' empty string.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the documents settled by one receipt. They are filtered by company, branch, cash
    ''' register and receipt id only; unlike the payment query, the receipt type is not part of the
    ''' filter.
    ''' </summary>
    Public Function List_Documentos(pEncabezado As TRegSAPRecibo) As List(Of TRegSAPReciboDetalleDocumentos)
        Try
            Dim _ColDetalleDocumentos As New List(Of TRegSAPReciboDetalleDocumentos)
            Dim _Q1 As New TQuery(_Transaccion.Conexion)

            _Q1.Selected(New TField("A", "Emp_Id"))
            _Q1.Selected(New TField("A", "Suc_Id"))
            _Q1.Selected(New TField("A", "Caja_Id"))
            _Q1.Selected(New TField("A", "Recibo_id"))
            _Q1.Selected(New TField("A", "TipoDocDetalle", "Tipo_Detalle"))
            _Q1.Selected(New TField("A", "Documento_SAP", "Documento_Detalle"))
            _Q1.Selected(New TField("A", "Abono", "Documento_Abono"))
            _Q1.Selected(New TField("A", "Saldo_DocDetalle", "Documento_Saldo"))

            _Q1.From(New TFrom("CXC_Recibo_Documentos", "A", True))
            _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
            _Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
            _Q1.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Caja_id))
            _Q1.Where(New TField("A", "Recibo_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Recibo_id))

            If _Q1.Open Then
                ' _Eof and _MsgError are overwritten here for every receipt, which is why List
                ' sets _Eof again after its loop.
                _Eof = _Q1.RowCount <= 0
                _MsgError = ""

                ' Each document contributes its type, SAP document number and the amount applied
                ' by this receipt.
                For Each Row As DataRow In _Q1.Data.Rows
                    Dim regD As New TRegSAPReciboDetalleDocumentos()
                    regD.Tipo = Row("Tipo_Detalle")
                    regD.Documento = Row("Documento_Detalle")
                    regD.Abono = Row("Documento_Abono")

                    _ColDetalleDocumentos.Add(regD)
                Next
                Return _ColDetalleDocumentos
            Else
                Save_Msg(Me, _Q1.MSG_Error, "List")
                _MsgError = _Q1.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Issues one UPDATE on CXC_Recibo for every entry in _Cols, keyed by company, branch, cash
    ''' register, type and receipt id. A failed row does not stop the loop. The result is False if
    ''' any row failed, and _MsgError then holds the last failure.
    ''' </summary>
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim _u As New TUpdate(_Transaccion.Conexion)
            Dim _ok As Boolean = True
            For Each Reg In _Cols
                ' The single TUpdate is reused, so it is cleared at the start of each pass to hold
                ' only the current receipt's values and conditions.
                _u.Clear()
                _u.Table = "CXC_Recibo"
                ' All five SAP reference columns are written together, including zeros for any
                ' number that was never set.
                _u.SetValue("Numero_Recibo_SAP", New TValue(Reg.Num_Recibo_SAP))
                _u.SetValue("Numero_Deposito_Cash_SAP", New TValue(Reg.Num_Recibo_Deposito_Cash_SAP))
                _u.SetValue("Numero_Deposito_Cheques_SAP", New TValue(Reg.Num_Recibo_Deposito_Cheques_SAP))
                _u.SetValue("Numero_Deposito_Tarjetas_SAP", New TValue(Reg.Num_Recibo_Deposito_Tarjetas_SAP))
                _u.SetValue("Numero_Asiento_SAP", New TValue(Reg.Num_Recibo_Asiento_SAP))

                _u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Reg.Emp_id))
                _u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Reg.Suc_id))
                _u.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Reg.Caja_id))
                _u.Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(Reg.Tipo_id))
                _u.Where(New TField("Recibo_id"), OperadoresFiltros.Igual, New TValue(Reg.Recibo_id))

                If Not _u.Execute Then
                    Save_Msg(Me, _u.MSG_Error, "List")
                    _MsgError = _u.MSG_Error
                    _ok = False
                End If
            Next
            Return _ok
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Always returns 1. No method of this class calls it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        Return 1
    End Function
End Class
