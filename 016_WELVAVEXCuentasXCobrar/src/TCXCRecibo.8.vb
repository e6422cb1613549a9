' Manages accounts-receivable receipts for a table-manager class. It marks external-service
' receipts, reads a receipt's status before annulment, inserts credit receipts with a matching
' queue row, loads a row into `_Cols` and picks the next receipt number. Private helpers do their
' work on `_Transaccion_FAS.Conexion`: account and client ID lookups, the client balance, quota
' checks and counter updates. `_Cols` supplies every filter and value, `_Data` receives query
' results, and `_MsgError` holds the last failure text. Most methods report failure as False, but
' `GetNext_Identity` throws instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Partial Public Class TCXCRecibo : Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "ATRIBUTOS"
#End Region

    ''' <summary>
    ''' Marks the approved ("AP") external-service receipt row for this company, branch, register and number as
    ''' "RE". A successful update that matches no row skips the Return True and ends with the
    ''' function's default False, the same as an error.
    ''' </summary>
    Public Function Actualiza_Recibo_ServExterno() As Boolean
        Try
            Dim Actualiza As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Actualiza
                .Clear()
                .Table = "CxC_Recibo_ServExterno"
                .SetValue("Servicio_Recibo_Estado", New WELVAVEX.AccesoDatos.TValue("RE"))
                .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Empresa))
                .Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Sucursal))
                .Where(New WELVAVEX.AccesoDatos.TField("Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_ID))
                ' Type 3 is fixed here, the same value `CxCRecibo_ListKey_Anulacion` filters on.
                .Where(New WELVAVEX.AccesoDatos.TField("Tipo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(3))
                .Where(New WELVAVEX.AccesoDatos.TField("Recibo_Servicio_Externo"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Numero))
                .Where(New WELVAVEX.AccesoDatos.TField("Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("AP"))
                If .Execute Then
                    ' When no "AP" row matched, the method returns False but leaves `_MsgError` as
                    ' it was, so callers cannot tell this case from an earlier message.
                    If .RowAfected > 0 Then
                        Return True
                    End If
                Else
                    ' Throwing sends the library's error text through the Catch, which logs it
                    ' with `ex.Source` and stores it in `_MsgError`.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads `Recibo_Estado` for a type 3, class 1 receipt matching company, branch and number. The
    ''' register is not fixed, so every matching row with a positive `Caja_Id` is returned.
    ''' </summary>
    Public Function CxCRecibo_ListKey_Anulacion() As Boolean
        Dim Consulta As WELVAVEX.AccesoDatos.TQuery
        Try
            Consulta = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Consulta
                .Selected(New TField("A", "Recibo_Estado"))

                .From(New TFrom("CxC_Recibo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                ' Because the register is only required to be above 0, the same receipt number
                ' under two registers yields two rows, and both land in `_Data`.
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))
                .Where(New TField("A", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("A", "Recibo_Clase"), OperadoresFiltros.Igual, New TValue(1))

                If .Open Then
                    If .RowCount > 0 Then
                        ' The result table is added to `_Data` only after `Me.Clear()`, so only a
                        ' successful query reaches `_Data`.
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        _MsgError = "No hay datos"
                        ' Reinitializing `_Cols` also wipes the key values used for this search,
                        ' so a caller retrying must set Empresa, Sucursal and Numero again.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "CxCRecibo_ListKey_Anulacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates a credit receipt and then queues it in `Ticket_Cola_Acumulados` as an unapplied
    ''' `ReciboCC` document. The queue row is written only if `Insertar_ReciboLDCOM` succeeds.
    ''' </summary>
    Public Function Insertar_ReciboCreditoLDCOM() As Boolean
        Dim Agrega As WELVAVEX.AccesoDatos.TInsert
        Try
            ' The number is set before either insert so the receipt and its queue row share the
            ' same `Numero`, which becomes `Factura_Id` below.
            _Cols.Numero = GetNext_Identity_TipoCredito()

            If Not Insertar_ReciboLDCOM() Then
                ' `Insertar_ReciboLDCOM` leaves its reason in `_MsgError`; rethrowing it sends
                ' that text through this method's Catch and logging.
                Throw New Exception(_MsgError)
            End If
            Agrega = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            Agrega.Table = "Ticket_Cola_Acumulados"
            Agrega.Into("Emp_Id", New TValue(_Cols.Empresa))
            Agrega.Into("Suc_Id", New TValue(_Cols.Sucursal))
            Agrega.Into("Caja_Id", New TValue(_Cols.Caja_ID))
            Agrega.Into("Factura_Id", New TValue(_Cols.Numero))
            Agrega.Into("Factura_Tipo", New TValue(WELVAVEX.AccesoTablas.TTipoDoc.ReciboCC))
            Agrega.Into("Cierre_Id", New TValue(_Cols.Cierre_Id))
            Agrega.Into("Factura_Aplicada", New TValue(False))
            Agrega.Into("Factura_Fecha", New TValue(_Cols.Fecha))

            If (Not Agrega.Execute) Then Throw New Exception(Agrega.MSG_Error)


            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insertar_ReciboCreditoLDCOM")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the first row of `_Data`'s first table into `_Cols` after resetting it. At least one
    ''' row must exist, and every listed column must be present, or `.Item` throws.
    ''' </summary>
    Protected Overloads Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)

            _Cols.Empresa = .Item("Empresa")
            _Cols.Tipo = .Item("Tipo")
            _Cols.Numero = .Item("Numero")
            _Cols.Cliente = .Item("Cliente")
            _Cols.Cobrador = .Item("Cobrador")
            _Cols.Sucursal = .Item("Sucursal")
            _Cols.Tramite = .Item("Tramite")
            _Cols.TipoPago = .Item("TipoPago")
            _Cols.Fecha = .Item("Fecha")
            _Cols.Monto = .Item("Monto")
            _Cols.Saldo = .Item("Saldo")
            ' Several columns map to differently named properties, such as `Dif_Cambiario` to
            ' `Cambiario` and `Tramite_Cad` to `Cad`, so renaming either side means changing this
            ' mapping.
            _Cols.Cambiario = .Item("Dif_Cambiario")
            _Cols.Concepto = .Item("Concepto")
            _Cols.Estado = .Item("Estado")
            _Cols.Moneda = .Item("Moneda")
            _Cols.CuentaContable = .Item("CuentaContable")
            _Cols.dif = .Item("Debito_dif")
            _Cols.CreacionLocal = .Item("CreacionLocal")
            _Cols.State = .Item("State")
            _Cols.FechaCierre = .Item("FechaCierre")
            _Cols.Descuento = .Item("Descuento")
            _Cols.impresiones = .Item("impresiones")
            _Cols.Capital = .Item("Capital")
            _Cols.aplicacion = .Item("fecha_aplicacion")
            _Cols.adicional = .Item("rec_adicional")
            _Cols.tipodoc = .Item("id_tipodoc")
            _Cols.Cad = .Item("Tramite_Cad")
            _Cols.FechaTransaccion = .Item("FechaTransaccion")
            _Cols.CierrePV = .Item("CierrePV")
            _Cols.Caja_ID = .Item("Caja_ID")
            _Cols.Actualizacion = .Item("Fecha_Actualizacion")
            _Cols.BAAN = .Item("Enviado_BAAN")

        End With

    End Sub
    ''' <summary>
    ''' Returns the next receipt number for a company, branch and register: the numeric maximum of
    ''' `Recibo_id` plus 1, or 1 when none exists. For example, ids "7", "12" and "A3" give a
    ''' maximum of 12 and a result of 13. The company filter reads `_Cols.Emp_Id`, while the other
    ''' methods in this class use `_Cols.Empresa`.
    ''' </summary>
    Protected Overloads Overrides Function GetNext_Identity() As Long
        Dim Funcion As WELVAVEX.AccesoDatos.TQuery
        Dim Numero As Object
        Funcion = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With Funcion
            ' Casting to Float makes the maximum numeric; compared as text, "7" would rank above
            ' "12".
            .Selected(New TMax(New TCast(New TField("A", "Recibo_id"), TypeField.Float), "Maximo"))
            .From(New TFrom("CxC_Recibo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
            ' The `ISNUMERIC` expression is passed as the field, so only ids SQL Server accepts as
            ' numeric take part in the maximum.
            .Where(New TField("ISNUMERIC(Recibo_id)"), OperadoresFiltros.Igual, New TValue(1))
            If .Open Then
                Numero = .Data.Rows(0).Item("Maximo")
                ' MAX over no rows yields NULL, which is how a register without receipts starts
                ' numbering at 1.
                If IsDBNull(Numero) Then
                    Return 1
                Else
                    ' `Numero` is an Object, so the addition is late-bound and the result is
                    ' converted to Long on return.
                    Return (Numero + 1)
                End If
            Else
                ' A failed query throws with its error.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Fills `CuentaConta` for each row of `_Data.Tables(0)` with the Catalogo ID of that row's
    ''' `Cuenta` for the company. It stops at the first unknown account with a message naming it;
    ''' rows already processed keep their new value. An empty table returns True.
    ''' </summary>
    Private Function Obtener_ID_Cuentas() As Boolean
        Dim Existe As Boolean
        Dim consulta As New TQuery(_Transaccion_FAS.Conexion)
        For Each fila As DataRow In _Data.Tables(0).Rows
            consulta.Selected(New TField("ID"))
            consulta.From(New TFrom("Catalogo", True))
            consulta.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            consulta.Where(New TField("Cuenta"), OperadoresFiltros.Igual, New TValue(fila.Item("Cuenta")))

            If consulta.Open Then
                Existe = consulta.RowCount > 0

                If Existe Then
                    fila.Item("CuentaConta") = consulta.Data.Rows(0).Item("ID")
                    ' The same query object serves every row, and each pass adds its Selected,
                    ' From and Where again, so it is cleared before the next row.
                    consulta.Clear()
                Else
                    _MsgError = "Cuenta no definida en el Catálogo. " & fila.Item("Cuenta")
                    Return False
                End If

            Else
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Replaces `_Cols.Cliente`, a client number, with that client's ID. After a success, a second
    ''' call would search using the ID as a number. When no client is found it returns False without
    ''' setting `_MsgError`.
    ''' </summary>
    Private Function Obtener_Cliente_CXC() As Boolean
        Try
            Dim consulta As New TQuery(_Transaccion_FAS.Conexion)
            consulta.Selected(New TField("ID"))
            consulta.From(New TFrom("cxc_clientes", True))
            consulta.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))

            If consulta.Open Then
                If consulta.RowCount > 0 Then
                    _Cols.Cliente = consulta.Data.Rows(0).Item("ID")
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Credits a receipt's amount to the client's `Saldo_Acreedor`. The receipt amount and any
    ''' late-fee note amount are both converted to the client's currency using dollar-based rates on
    ''' the receipt date, and the note amount is subtracted first.
    ''' </summary>
    Private Function actualizaSaldoCliente() As Boolean
        Try
            Dim actualiza As TUpdate
            Dim monedaClienteCX As TCXCMoneda = New TCXCMoneda(_Transaccion_FAS.Conexion)
            Dim clientes As TCXCCliente = New TCXCCliente(_Transaccion_FAS.Conexion)
            With clientes.Col
                .ID = _Cols.Cliente
                .Empresa = _Cols.Empresa
            End With
            If clientes.ListKey_ClientexID Then

            End If
            Dim tipoCambio As Double
            tipoCambio = monedaClienteCX.obtenerTipoCambio(_Cols.Moneda, _Cols.Fecha) 'obtenemos el tipo de cambio de la moneda del recibo en base al dolar
            Dim tipoCambioCliente As Double
            tipoCambioCliente = monedaClienteCX.obtenerTipoCambio(clientes.Col.Moneda, _Cols.Fecha) 'obtiene el tipo de cambio de la moneda base al cliente en base al dolar
            Dim monto As Double


            ' `cambiar` receives the base currency ID, source and target currencies, both rates
            ' and the amount, and returns the amount in the client's currency.
            monto = cambiar(monedaClienteCX.obtenerMonedaBaseID(), _Cols.Moneda, clientes.Col.Moneda, tipoCambio, tipoCambioCliente, _Cols.Monto) 'convertimos la moneda del recibo a la moneda del cliente

            Dim montoMora As Double
            montoMora = 0
            ' `_ColsNotaMora` is optional; without it nothing is deducted from the receipt amount.
            If Not IsNothing(_ColsNotaMora) Then
                montoMora = cambiar(monedaClienteCX.obtenerMonedaBaseID(), _ColsNotaMora.Moneda, clientes.Col.Moneda, tipoCambio, tipoCambioCliente, _ColsNotaMora.Monto) 'convertimos la moneda de la nota de mora a la moneda del cliente
            End If

            ' For example, a converted amount of 100 with a note of 30 applies 70. A note of 100
            ' or more returns True without touching the client row, including the payment dates.
            If montoMora < monto Then
                monto = monto - montoMora
            Else
                Return True
            End If

            Dim op As WELVAVEX.AccesoDatos.TExpOperation
            ' The same expression, `Saldo_Acreedor` plus the net amount, is both the CASE's base
            ' value and the operand of its When test.
            op = New WELVAVEX.AccesoDatos.TExpOperation(New TField("Saldo_Acreedor"), OperacionExp.Suma, New TValue(monto))
            Dim _Case As TCase
            _Case = New TCase(Nothing, op)
            ' The When branch compares that sum with 0.5 and gives 0 when it is 0.5 or more.
            _Case.AddWhen(op, OperadoresFiltros.MayorOIgual, New TValue(0.5), New TValue(0))

            actualiza = New TUpdate(_Transaccion_FAS.Conexion)
            With actualiza
                .Table = "cxc_Clientes"
                .SetValue("Saldo_Acreedor", _Case)
                ' Both dates use the machine's current time, not the receipt's `Fecha`.
                .SetValue("Fecha_UltPago", New TValue(Now))
                .SetValue("Fecha_UltMovi", New TValue(Now))
                ' The update keys on `_Cols.Cliente` as an ID, so it expects `Obtener_Cliente_CXC`
                ' to have already converted the number.
                .Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))
                .Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Metodos.Save_Msg(Me, .MSG_Error, "actualizaSaldoCliente")
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizaSaldoCliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the collector's quota record for the receipt's month when one exists, and inserts
    ''' one otherwise. `existeCuota` also returns False when its query fails, so a failed check
    ''' leads to an insert attempt.
    ''' </summary>
    Private Function aplicarCuota() As Boolean
        Try
            If existeCuota() Then
                If Not modificarCuota() Then
                    Return False
                End If
            Else
                If Not insertarCuota() Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "aplicarCuota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks for a quota row for the receipt's collector, with Tipo 2, in the month and year of
    ''' `_Cols.Fecha`. Only the presence of a row is used; the selected Pronostico, Monto and
    ''' Comision values are not read.
    ''' </summary>
    Private Function existeCuota() As Boolean
        Dim consulta As TQuery
        Try
            consulta = New TQuery(_Transaccion_FAS.Conexion)
            consulta.Selected(New TField("A", "Pronostico"))
            consulta.Selected(New TField("A", "Monto"))
            consulta.Selected(New TField("A", "Comision"))
            consulta.From(New TFrom("cxc_Cuotas", "A", True))
            consulta.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            consulta.Where(New TField("A", "Agente"), OperadoresFiltros.Igual, New TValue(_Cols.Cobrador))
            consulta.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(2)) 'asignando cobrador
            consulta.Where(New TField("A", "Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha.Month))
            consulta.Where(New TField("A", "Ano"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha.Year))

            If consulta.Open Then
                If consulta.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, consulta.MSG_Error, "existeCuota")
                _MsgError = consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "existeCuota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites, rather than increments, the company's `TIPODOCU0002` counter with `valor`, so
    ''' the caller must pass the final value. An update matching no row still returns True.
    ''' </summary>
    Private Function actualizarContador(ByVal valor As Integer) As Boolean
        Try
            Dim actualiza As New TUpdate(_Transaccion_FAS.Conexion)
            With actualiza
                .Table = "cxc_Contadores"
                .SetValue("value", New TValue(valor))
                .Where(New TField("nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0002")) 'documento recibo de dinero
                .Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Metodos.Save_Msg(Me, .MSG_Error, "actualizarContador")
                    Return False
                End If
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizarContador")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same as `actualizarContador`, except that it writes the `TIPODOCU0003` counter.
    ''' </summary>
    Private Function actualizarContadorNota(ByVal valor As Integer) As Boolean
        Try
            Dim actualiza As New TUpdate(_Transaccion_FAS.Conexion)
            With actualiza
                .Table = "cxc_Contadores"
                .SetValue("value", New TValue(valor))
                .Where(New TField("nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0003")) '-asignando el nombre con el cual se guarda en el contador
                .Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Metodos.Save_Msg(Me, .MSG_Error, "actualizarContadorNota")
                    Return False
                End If
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizarContadorNota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
