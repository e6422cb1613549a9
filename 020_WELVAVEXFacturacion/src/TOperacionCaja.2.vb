' Reads cash-register closing records from the Caja_Cierre table through TQuery and loads the
' results into the inherited _Data set. ObtenerCierres_Caja fetches full detail for closed
' sessions of one register, either by date range or by a single closing id. List summarizes the
' open sessions of a branch and flags those whose cash exceeds the register's configured maximum.
' Exists checks whether the key held in _Cols is already stored. Each method reports failure by
' returning False and setting _MsgError, and all queries run on the connection of _Transaccion, so
' it must be set before any call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Partial Public Class TOperacionCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Loads every stored column of the matching closings into a table named "Cierres" and returns
    ''' True only when at least one row comes back. An empty result returns False with _MsgError set
    ''' to "No hay datos" and _Eof set, which differs from List, where an empty result still returns
    ''' True.
    ''' </summary>
    Public Function ObtenerCierres_Caja(ByVal pEmp_id As Object, ByVal pSuc_id As Object, ByVal pCaja_Id As Object, ByVal pCierre_Id As Object, ByVal pFecg_Desde As Object, ByVal pFech_Hasta As Object, ByVal pTipo_Busqueda As Object) As Boolean
        Try
            ' Each method builds its own TQuery, so no query state is shared between calls. Only
            ' the result table is kept, in _Data.
            Dim Catalogo As New TQuery(_Transaccion.Conexion)

            ' The selected columns cover identity, status, opening amounts, totals per payment
            ' method, withdrawals per method, returns and deposits. They are followed by one block
            ' of counters and amounts per document suffix (TC, FC, CF, NC, ND).
            Catalogo.Selected(New TField("A", "Emp_id"))
            Catalogo.Selected(New TField("A", "Suc_id"))
            Catalogo.Selected(New TField("A", "Caja_id"))
            Catalogo.Selected(New TField("A", "Cierre_id"))
            Catalogo.Selected(New TField("A", "Operacion_id"))
            Catalogo.Selected(New TField("A", "Usuario_id"))
            Catalogo.Selected(New TField("A", "Cierre_Fecha_Apertura"))
            Catalogo.Selected(New TField("A", "Cierre_Fecha_Cierre"))
            Catalogo.Selected(New TField("A", "Cierre_Estado"))


            Catalogo.Selected(New TField("A", "Cierre_Monto_Apertura_Efect"))
            Catalogo.Selected(New TField("A", "Cierre_Monto_Apertura_Art"))

            Catalogo.Selected(New TField("A", "Cierre_FP_Efectivo"))
            Catalogo.Selected(New TField("A", "Cierre_FP_Tarjeta"))
            Catalogo.Selected(New TField("A", "Cierre_FP_Cheque"))
            Catalogo.Selected(New TField("A", "Cierre_FP_Cupon"))
            Catalogo.Selected(New TField("A", "Cierre_FP_Monedero"))
            Catalogo.Selected(New TField("A", "Cierre_FP_NotaCredito"))
            Catalogo.Selected(New TField("A", "Cierre_FP_Puntos"))
            Catalogo.Selected(New TField("A", "Cierre_FP_CoPago"))


            Catalogo.Selected(New TField("A", "Cierre_Ret_Efectivo"))
            Catalogo.Selected(New TField("A", "Cierre_Ret_Tarjeta"))
            Catalogo.Selected(New TField("A", "Cierre_Ret_Cheque"))
            Catalogo.Selected(New TField("A", "Cierre_Ret_Cupon"))
            Catalogo.Selected(New TField("A", "Cierre_Ret_Monedero"))
            Catalogo.Selected(New TField("A", "Cierre_Ret_NotaCredito"))


            Catalogo.Selected(New TField("A", "Cierre_Devoluciones"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_Credito"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_Efectivo"))
            Catalogo.Selected(New TField("A", "Cierre_Deposito"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo"))
            Catalogo.Selected(New TField("A", "Cierre_Retiro_Monto_Apertura"))

            Catalogo.Selected(New TField("A", "Cierre_Inicial_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Final_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Articulos_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Exento_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Gravado_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Descuento_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Impuesto_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Creditos_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_TC"))
            Catalogo.Selected(New TField("A", "Cierre_Notas_Credito_TC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Creditos_TC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Devoluciones_TC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Notas_Credito_TC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Contados_TC"))

            Catalogo.Selected(New TField("A", "Cierre_Articulos_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Exento_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Gravado_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Descuento_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Impuesto_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Creditos_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_FC"))
            Catalogo.Selected(New TField("A", "Cierre_Notas_Credito_FC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Creditos_FC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Devoluciones_FC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Notas_Credito_FC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Contados_FC"))

            Catalogo.Selected(New TField("A", "Cierre_Articulos_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Exento_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Gravado_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Descuento_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Impuesto_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Creditos_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_CF"))
            Catalogo.Selected(New TField("A", "Cierre_Notas_Credito_CF"))
            Catalogo.Selected(New TField("A", "Cierre_No_Creditos_CF"))
            Catalogo.Selected(New TField("A", "Cierre_No_Devoluciones_CF"))
            Catalogo.Selected(New TField("A", "Cierre_No_Notas_Credito_CF"))
            Catalogo.Selected(New TField("A", "Cierre_No_Contados_CF"))

            Catalogo.Selected(New TField("A", "Cierre_Articulos_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Exento_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Gravado_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Descuento_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Impuesto_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Creditos_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_NC"))
            Catalogo.Selected(New TField("A", "Cierre_Notas_Credito_NC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Creditos_NC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Devoluciones_NC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Notas_Credito_NC"))
            Catalogo.Selected(New TField("A", "Cierre_No_Contados_NC"))

            Catalogo.Selected(New TField("A", "Cierre_Articulos_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Exento_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Gravado_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Descuento_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Impuesto_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Redondeo_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Creditos_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Devoluciones_ND"))
            Catalogo.Selected(New TField("A", "Cierre_Notas_Credito_ND"))
            Catalogo.Selected(New TField("A", "Cierre_No_Creditos_ND"))
            Catalogo.Selected(New TField("A", "Cierre_No_Devoluciones_ND"))
            Catalogo.Selected(New TField("A", "Cierre_No_Notas_Credito_ND"))
            Catalogo.Selected(New TField("A", "Cierre_No_Contados_ND"))


            ' The filters below are combined as successive Where calls on alias A. The register is
            ' always fixed by company, branch and register id.
            Catalogo.From(New TFrom("Caja_Cierre", "A", True))
            Catalogo.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Catalogo.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Catalogo.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            ' Only sessions whose state is exactly "CLOSE" are returned, so a session still "OPEN"
            ' never appears here even when its id or date matches.
            Catalogo.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

            ' pTipo_Busqueda chooses the mode. When it is True, pCierre_Id is ignored and the
            ' opening date must lie in the inclusive range from pFecg_Desde to pFech_Hasta.
            ' Otherwise both dates are ignored and only the one closing id is matched.
            If pTipo_Busqueda Then
                Catalogo.Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.MayorOIgual, New TValue(pFecg_Desde))
                Catalogo.Where(New TField("A", "Cierre_Fecha_Apertura"), OperadoresFiltros.MenorOIgual, New TValue(pFech_Hasta))
            Else
                Catalogo.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(pCierre_Id))
            End If

            If Catalogo.Open Then
                If Catalogo.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the new table is added, so whatever it resets is
                    ' reset before the result lands in _Data.
                    Clear()
                    ' The table is named before it is added, so callers can find it in _Data by
                    ' the name "Cierres".
                    Catalogo.Data.TableName = "Cierres"
                    _Data.Tables.Add(Catalogo.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                ' On an empty result _Cols is reinitialized, so no column values from an earlier
                ' load remain.
                _Cols.Initialize()
                Return False
            Else
                ' A query that fails to open is logged together with the query's own message. That
                ' message is also copied to _MsgError for the caller.
                Metodos.Save_Msg(Me, Catalogo.MSG_Error, "ListKey")
                _MsgError = Catalogo.MSG_Error
                Return False
            End If


        Catch ex As Exception
            ' Exceptions are logged with their message and source and turned into a False return.
            ' They are never rethrown.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the summary of open sessions for the branch in Param. It also adds a writable Retirar
    ''' flag, set to True for each session whose opening cash plus pending amount exceeds its
    ''' register's Monto_Maximo_Acumulado.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim MontoMaximoCaja As Double = 0
            Dim Catalogo As New TQuery(_Transaccion.Conexion)
            ' Builds "Caja_Id - Caja_Nombre" under the alias Caja. The loop below parses the id
            ' back out of this text by searching for "-", so the id must stay first and the
            ' separator must stay a hyphen.
            Dim ExMoneda As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), New TField("C", "Caja_Nombre"), "Caja", " - ")
            Catalogo.Selected(New TDateTOString(New TField("A", "Cierre_Fecha_Apertura"), FormatoFechas.ddMMYYYY, "Fecha"))
            ' Facturado is a left-nested sum built in steps, with the alias given only to the
            ' outermost expression. For example, Efectivo 100, Tarjeta 50, Cheque 0, Cupon 20 and
            ' NotaCredito 30 give 200.
            Dim ExMontoFacturado As New TExpOperation(New TField("A", "Cierre_FP_Efectivo"), OperacionExp.Suma, New TField("A", "Cierre_FP_Tarjeta"))

            ExMontoFacturado = New TExpOperation(ExMontoFacturado, OperacionExp.Suma, New TField("A", "Cierre_FP_Cheque"))
            ExMontoFacturado = New TExpOperation(ExMontoFacturado, OperacionExp.Suma, New TField("A", "Cierre_FP_Cupon"))
            ExMontoFacturado = New TExpOperation(ExMontoFacturado, OperacionExp.Suma, New TField("A", "Cierre_FP_NotaCredito"), "Facturado")

            ' Retirado sums the same five withdrawal columns in the same order. Monedero, Puntos
            ' and CoPago enter neither this sum nor Facturado.
            Dim ExMontoRetirado As New TExpOperation(New TField("A", "Cierre_Ret_Efectivo"), OperacionExp.Suma, New TField("A", "Cierre_Ret_Tarjeta"))
            ExMontoRetirado = New TExpOperation(ExMontoRetirado, OperacionExp.Suma, New TField("A", "Cierre_Ret_Cheque"))
            ExMontoRetirado = New TExpOperation(ExMontoRetirado, OperacionExp.Suma, New TField("A", "Cierre_Ret_Cupon"))
            ExMontoRetirado = New TExpOperation(ExMontoRetirado, OperacionExp.Suma, New TField("A", "Cierre_Ret_NotaCredito"), "Retirado")

            ' Pendiente is Facturado minus Retirado, for example 200 − 80 = 120.
            Dim ExMontoPendiente As New TExpOperation(ExMontoFacturado, OperacionExp.Resta, ExMontoRetirado, "Pendiente")

            Catalogo.Selected(New TField("A", "Operacion_Id", "Operacion_Id"))
            Catalogo.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            Catalogo.Selected(New TField("A", "Cierre_Monto_Apertura_Efect", "Monto_Apertura"))
            Catalogo.Selected(ExMoneda)
            Catalogo.Selected(New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), New TField("B", "Usuario_Nombre"), "Usuario", " - "))

            Catalogo.Selected(ExMontoFacturado)
            Catalogo.Selected(ExMontoRetirado)
            Catalogo.Selected(ExMontoPendiente)
            ' Adds a constant False column named Retirar. It serves as a per-row flag that the
            ' loop below turns on.
            Catalogo.Selected(New TValue(False, "Retirar"))

            ' The three tables are joined through the Where conditions on aliases B and C rather
            ' than through explicit join clauses.
            Catalogo.From(New TFrom("Caja_Cierre", "A", True))
            Catalogo.From(New TFrom("Seg_Usuario", "B", True))
            Catalogo.From(New TFrom("Caja", "C", True))

            Catalogo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Catalogo.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Only sessions in state "OPEN" are listed, which is the opposite of
            ' ObtenerCierres_Caja.
            Catalogo.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))

            Catalogo.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            Catalogo.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            Catalogo.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Catalogo.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Catalogo.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))

            If Catalogo.Open Then
                ' An empty result still returns True. Callers must check _Eof to tell that no open
                ' session was found.
                _Eof = (Catalogo.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Catalogo.Data)
                ' The Retirar column comes from the query and must be made writable here. Without
                ' this step, assigning it in the loop would fail.
                _Data.Tables(0).Columns("Retirar").ReadOnly = False

                ' Each row triggers its own TCaja lookup to read the register's configured
                ' maximum.
                For Each Moneda As Data.DataRow In _Data.Tables(0).Rows
                    Dim Mon As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                    Mon.Col.Emp_Id = Param.Empresa
                    Mon.Col.Suc_Id = Param.Sucursal
                    ' For example, Caja "3 - Principal" gives Substring(0, 2) = "3 ", which is
                    ' trimmed to "3" and converted to 3. If the text had no hyphen, IndexOf would
                    ' return −1 and Substring would throw, and the method would end in the Catch.
                    Mon.Col.Caja_Id = CInt(Moneda("Caja").ToString.Substring(0, Moneda("Caja").ToString.IndexOf("-")).Trim)

                    If Mon.ListKey Then
                        MontoMaximoCaja = Mon.Col.Monto_Maximo_Acumulado
                    Else
                        ' When the register lookup fails, the maximum is 0. Any positive total
                        ' then marks the row for withdrawal.
                        MontoMaximoCaja = 0
                    End If

                    ' For example, an opening of 500 plus a pending amount of 1200 gives 1700.
                    ' Against a maximum of 1500 the row is flagged. Rows at or below the maximum
                    ' keep the False from the query.
                    If (Moneda("Monto_Apertura") + Moneda("Pendiente")) > MontoMaximoCaja Then
                        Moneda("Retirar") = True
                    End If

                Next
                ' On success _MsgError is cleared and _Cols is reinitialized. The listing
                ' therefore leaves no current record loaded.
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Metodos.Save_Msg(Me, Catalogo.MSG_Error, "List")
                _MsgError = Catalogo.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

  

    ''' <summary>
    ''' Reports whether a closing with the full key now held in _Cols (company, branch, register and
    ''' closing id) already exists, regardless of its state. The result is assigned to the function
    ''' name, so every path, including the Catch, sets it.
    ''' </summary>
    Public Function Exists() As Boolean

        Try
            Dim Catalogo As New TQuery(_Transaccion.Conexion)

            Catalogo.Selected(New TField("A", "Emp_id"))
            Catalogo.From(New TFrom("Caja_Cierre", "A", True))
            Catalogo.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Catalogo.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Catalogo.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Catalogo.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))


            If Catalogo.Open Then
                ' Any row at all counts as existing. Only the first key column is selected,
                ' because the row count is all that is read.
                Exists = (Catalogo.RowCount > 0)
            Else
                Metodos.Save_Msg(Me, Catalogo.MSG_Error, "Exists")
                _MsgError = Catalogo.MSG_Error
                ' A failed query returns False, which callers cannot tell apart from "not found"
                ' without checking _MsgError.
                Exists = False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Exists = False
        End Try
    End Function
End Class
