' Reads a cash register's monthly Z-closing records and runs the stored procedure that closes the
' register. The three listing functions build a TQuery on Caja_Cierre_Z_Mensual, filtered by the
' company, branch, register and closing keys held in _Cols; two of them also join card or bank
' detail rows and their name tables. On success a function replaces the object's data with the
' query's result table, clears _MsgError and resets _Cols, so the caller must set the keys again
' before each call. CerrarCaja_CierreZ runs one stored procedure inside a transaction that it
' begins, then commits or rolls back itself.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TOperacionCaja
    Inherits TManagerTable

#Region " Listar Registros "

    ''' <summary>
    ''' Loads the monthly Z-closing header rows for one register, either by exact Cierre_id or by
    ''' the year and month of Fecha_Cierre. It returns True only when at least one row came back; an
    ''' empty result and a failed query both return False.
    ''' </summary>
    Public Function ListKey_CierreZMensual() As Boolean
        Try
            Dim _Quer As New TQuery(_Transaccion.Conexion)

            ' The column list has an overall block of totals and counts, then repeated blocks with
            ' the suffixes _FC, _CF, _NC and _ND; any new column needs adding to the matching
            ' block.
            _Quer.Selected(New TField("A", "Emp_id"))
            _Quer.Selected(New TField("A", "Suc_id"))
            _Quer.Selected(New TField("A", "Caja_id"))
            _Quer.Selected(New TField("A", "Cierre_id"))
            _Quer.Selected(New TField("A", "Cierre_Anio"))
            _Quer.Selected(New TField("A", "Cierre_Mes"))
            _Quer.Selected(New TField("A", "Cierre_Fecha"))
            _Quer.Selected(New TField("A", "Usuario_id"))
            _Quer.Selected(New TField("A", "Cierre_Tiquete_Inicial"))
            _Quer.Selected(New TField("A", "Cierre_Tiquete_Final"))
            _Quer.Selected(New TField("A", "Cierre_Articulos"))
            _Quer.Selected(New TField("A", "Cierre_Exento"))
            _Quer.Selected(New TField("A", "Cierre_Gravado"))
            _Quer.Selected(New TField("A", "Cierre_Descuento"))
            _Quer.Selected(New TField("A", "Cierre_Impuesto"))
            _Quer.Selected(New TField("A", "Cierre_Redondeo"))
            _Quer.Selected(New TField("A", "Cierre_Creditos"))
            _Quer.Selected(New TField("A", "Cierre_Devoluciones"))
            _Quer.Selected(New TField("A", "Cierre_Notas_Credito"))
            _Quer.Selected(New TField("A", "Cierre_No_Creditos"))
            _Quer.Selected(New TField("A", "Cierre_No_Devoluciones"))
            _Quer.Selected(New TField("A", "Cierre_No_Notas_Credito"))
            _Quer.Selected(New TField("A", "Cierre_Retencion"))
            _Quer.Selected(New TField("A", "Cierre_Retencion_Contado"))
            _Quer.Selected(New TField("A", "Cierre_Retencion_Credito"))
            _Quer.Selected(New TField("A", "Cierre_Percepcion"))
            _Quer.Selected(New TField("A", "Cierre_Percepcion_Contado"))
            _Quer.Selected(New TField("A", "Cierre_Percepcion_Credito"))
            _Quer.Selected(New TField("A", "Cierre_No_Contados_TC"))
            _Quer.Selected(New TField("A", "Cierre_No_Contados_FC"))
            _Quer.Selected(New TField("A", "Cierre_No_Contados_CF"))
            _Quer.Selected(New TField("A", "Cierre_No_Contados_ND"))
            _Quer.Selected(New TField("A", "Cierre_No_Contados_NC"))
            _Quer.Selected(New TField("A", "Cierre_Exento_FC"))
            _Quer.Selected(New TField("A", "Cierre_Gravado_FC"))
            _Quer.Selected(New TField("A", "Cierre_Descuento_FC"))
            _Quer.Selected(New TField("A", "Cierre_Impuesto_FC"))
            _Quer.Selected(New TField("A", "Cierre_Redondeo_FC"))
            _Quer.Selected(New TField("A", "Cierre_Creditos_FC"))
            _Quer.Selected(New TField("A", "Cierre_Devoluciones_FC"))
            _Quer.Selected(New TField("A", "Cierre_Notas_Credito_FC"))
            _Quer.Selected(New TField("A", "Cierre_No_Creditos_FC"))
            _Quer.Selected(New TField("A", "Cierre_No_Devoluciones_FC"))
            _Quer.Selected(New TField("A", "Cierre_No_Notas_Credito_FC"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Retencion_FC"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Percepcion_FC"))
            _Quer.Selected(New TField("A", "Cierre_Exento_CF"))
            _Quer.Selected(New TField("A", "Cierre_Gravado_CF"))
            _Quer.Selected(New TField("A", "Cierre_Descuento_CF"))
            _Quer.Selected(New TField("A", "Cierre_Impuesto_CF"))
            _Quer.Selected(New TField("A", "Cierre_Redondeo_CF"))
            _Quer.Selected(New TField("A", "Cierre_Creditos_CF"))
            _Quer.Selected(New TField("A", "Cierre_Devoluciones_CF"))
            _Quer.Selected(New TField("A", "Cierre_Notas_Credito_CF"))
            _Quer.Selected(New TField("A", "Cierre_No_Creditos_CF"))
            _Quer.Selected(New TField("A", "Cierre_No_Devoluciones_CF"))
            _Quer.Selected(New TField("A", "Cierre_No_Notas_Credito_CF"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Retencion_CF"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Percepcion_CF"))
            _Quer.Selected(New TField("A", "Cierre_Exento_NC"))
            _Quer.Selected(New TField("A", "Cierre_Gravado_NC"))
            _Quer.Selected(New TField("A", "Cierre_Descuento_NC"))
            _Quer.Selected(New TField("A", "Cierre_Impuesto_NC"))
            _Quer.Selected(New TField("A", "Cierre_Redondeo_NC"))
            _Quer.Selected(New TField("A", "Cierre_Creditos_NC"))
            _Quer.Selected(New TField("A", "Cierre_Devoluciones_NC"))
            _Quer.Selected(New TField("A", "Cierre_Notas_Credito_NC"))
            _Quer.Selected(New TField("A", "Cierre_No_Creditos_NC"))
            _Quer.Selected(New TField("A", "Cierre_No_Devoluciones_NC"))
            _Quer.Selected(New TField("A", "Cierre_No_Notas_Credito_NC"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Retencion_NC"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Percepcion_NC"))
            _Quer.Selected(New TField("A", "Cierre_Exento_ND"))
            _Quer.Selected(New TField("A", "Cierre_Gravado_ND"))
            _Quer.Selected(New TField("A", "Cierre_Descuento_ND"))
            _Quer.Selected(New TField("A", "Cierre_Impuesto_ND"))
            _Quer.Selected(New TField("A", "Cierre_Redondeo_ND"))
            _Quer.Selected(New TField("A", "Cierre_Creditos_ND"))
            _Quer.Selected(New TField("A", "Cierre_Devoluciones_ND"))
            _Quer.Selected(New TField("A", "Cierre_Notas_Credito_ND"))
            _Quer.Selected(New TField("A", "Cierre_No_Creditos_ND"))
            _Quer.Selected(New TField("A", "Cierre_No_Devoluciones_ND"))
            _Quer.Selected(New TField("A", "Cierre_No_Notas_Credito_ND"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Retencion_ND"))
            _Quer.Selected(New TField("A", "Cierre_Monto_Percepcion_ND"))

            _Quer.From(New TFrom("Caja_Cierre_Z_Mensual", "A", True))

            ' These three key filters always apply; the branch below only chooses how the closing
            ' itself is identified.
            _Quer.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Quer.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Quer.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            ' A Cierre_id of 0 switches to a period lookup, which can match several closings in
            ' the same month. For example, a Fecha_Cierre in March gives Cierre_Mes "03",
            ' zero-padded, and Cierre_Anio as four digits; both are passed as strings, not
            ' numbers.
            If _Cols.Cierre_id = 0 Then
                _Quer.Where(New TField("A", "Cierre_Anio"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Cierre.ToString("yyyy")))
                _Quer.Where(New TField("A", "Cierre_Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Cierre.ToString("MM")))
            Else
                _Quer.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            End If

            ' Open returns False when the query fails, which is kept apart from a query that
            ' succeeds with no rows.
            If _Quer.Open Then
                If _Quer.RowCount > 0 Then
                    _Eof = False
                    ' Clear() runs before the result is added, so _Data ends up holding this
                    ' call's table, and _Eof False marks rows as available.
                    Clear()
                    _Data.Tables.Add(_Quer.Data)
                    Me._MsgError = ""
                    ' The keys are reset after a successful read, and again in the empty branch,
                    ' so filter values never carry over into the next call.
                    _Cols.Initialize()
                    Return True
                Else
                    ' With no rows, _Data is left as it was, so a table from an earlier call is
                    ' still there. Callers can tell this case from a failure only by _Eof or the
                    ' "No hay datos" message.
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The method name is logged as the source. _Cols is not reset on this path, so a
                ' retry reuses the same keys.
                MENSAJES.Metodos.Save_Msg(Me, _Quer.MSG_Error, "ListKey_CierreZMensual")
                Me._MsgError = _Quer.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions, for example from building the query or reading _Transaccion.Conexion,
            ' are logged with ex.Source and turned into a False return, not passed up to the
            ' caller.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the per-card amounts and document counts for one closing, one row per card with the
    ''' header columns repeated on each row.
    ''' </summary>
    Public Function ListTarjeta_CierreZMensual() As Boolean
        Try
            Dim _Quer As New TQuery(_Transaccion.Conexion)

            _Quer.Selected(New TField("A", "Emp_id"))
            _Quer.Selected(New TField("A", "Suc_id"))
            _Quer.Selected(New TField("A", "Caja_id"))
            _Quer.Selected(New TField("A", "Cierre_id"))
            _Quer.Selected(New TField("A", "Cierre_Anio"))
            _Quer.Selected(New TField("A", "Cierre_Mes"))
            _Quer.Selected(New TField("A", "Cierre_Fecha"))
            _Quer.Selected(New TField("A", "Usuario_id"))
            _Quer.Selected(New TField("B", "Tarjeta_id"))
            _Quer.Selected(New TField("B", "Cierre_Monto"))
            _Quer.Selected(New TField("B", "Cierre_No_Documentos"))

            ' Tarjeta_Nombre comes from the Tarjeta table, so each row also carries the card's
            ' display name.
            _Quer.Selected(New TField("T", "Tarjeta_Nombre"))

            ' The three tables are listed side by side; the field-to-field Where conditions below
            ' are what join them, so dropping one of them would multiply rows.
            _Quer.From(New TFrom("Caja_Cierre_Z_Mensual", "A", True))
            _Quer.From(New TFrom("Caja_Cierre_Z_Mensual_Tarjeta", "B", True))
            _Quer.From(New TFrom("Tarjeta", "T", True))

            _Quer.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Quer.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Quer.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            ' Unlike ListKey_CierreZMensual, there is no year and month fallback here: Cierre_id
            ' is matched exactly, even when it is 0.
            _Quer.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

            ' The detail rows must share the header's full four-part key.
            _Quer.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _Quer.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            _Quer.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
            _Quer.Where(New TField("B", "Cierre_id"), OperadoresFiltros.Igual, New TField("A", "Cierre_id"))

            ' Cards are matched on company and card id only, not on branch. A detail row with no
            ' matching Tarjeta row is left out of the result.
            _Quer.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Quer.Where(New TField("T", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("B", "Tarjeta_id"))

            ' Result handling is the same as in ListKey_CierreZMensual: the table is replaced,
            ' _Cols is reset, and an empty result returns False with _Eof True.
            If _Quer.Open Then
                If _Quer.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Quer.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Quer.MSG_Error, "ListTarjeta_CierreZMensual")
                Me._MsgError = _Quer.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the per-bank amounts and document counts for one closing, built like the card listing
    ''' but joined to the bank detail and Banco tables.
    ''' </summary>
    Public Function ListBanco_CierreZMensual() As Boolean
        Try
            Dim _Quer As New TQuery(_Transaccion.Conexion)

            _Quer.Selected(New TField("A", "Emp_id"))
            _Quer.Selected(New TField("A", "Suc_id"))
            _Quer.Selected(New TField("A", "Caja_id"))
            _Quer.Selected(New TField("A", "Cierre_id"))
            _Quer.Selected(New TField("A", "Cierre_Anio"))
            _Quer.Selected(New TField("A", "Cierre_Mes"))
            _Quer.Selected(New TField("A", "Cierre_Fecha"))
            _Quer.Selected(New TField("A", "Usuario_id"))
            _Quer.Selected(New TField("B", "Banco_id"))
            _Quer.Selected(New TField("B", "Cierre_Monto"))
            _Quer.Selected(New TField("B", "Cierre_No_Documentos"))

            ' The bank table uses alias C, unlike the T alias in the card listing; the Where
            ' conditions below must use the same alias.
            _Quer.Selected(New TField("C", "Banco_Nombre"))

            _Quer.From(New TFrom("Caja_Cierre_Z_Mensual", "A", True))
            _Quer.From(New TFrom("Caja_Cierre_Z_Mensual_Banco", "B", True))
            _Quer.From(New TFrom("Banco", "C", True))

            _Quer.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Quer.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Quer.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            ' Cierre_id is matched exactly here as well, so it must be set to a real closing
            ' before the call.
            _Quer.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

            _Quer.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _Quer.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            _Quer.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
            _Quer.Where(New TField("B", "Cierre_id"), OperadoresFiltros.Igual, New TField("A", "Cierre_id"))

            ' Banks are matched on company and Banco_id. A detail row whose bank is missing from
            ' Banco is dropped.
            _Quer.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Quer.Where(New TField("C", "Banco_id"), OperadoresFiltros.Igual, New TField("B", "Banco_id"))

            ' Empty and failed results behave as in the other listings. Only the method name
            ' passed to Save_Msg differs.
            If _Quer.Open Then
                If _Quer.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Quer.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Quer.MSG_Error, "ListBanco_CierreZMensual")
                Me._MsgError = _Quer.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Closes the register by running PV_Cerrar_Caja_Cierre_Z for the keys, closing date and user
    ''' in _Cols. It owns its transaction, so it must not be called while _Transaccion already has
    ''' one open.
    ''' </summary>
    Public Function CerrarCaja_CierreZ() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' The procedure runs on the same connection as _Transaccion, so its work falls inside
            ' the transaction begun just above.
            Dim _Sp As New TStoreProcedure(_Transaccion.Conexion)

            _Sp.SpName = "PV_Cerrar_Caja_Cierre_Z"

            ' The parameters are passed by position only, so this order (company, branch,
            ' register, date, user) must match the procedure's parameter order.
            _Sp.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            _Sp.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            _Sp.Param(New TValue(_Cols.Caja_id), TTipoParamSP.Input)
            ' Fecha_Cierre is passed as the value itself, not as the year and month strings that
            ' ListKey_CierreZMensual builds from it.
            _Sp.Param(New TValue(_Cols.Fecha_Cierre), TTipoParamSP.Input)
            _Sp.Param(New TValue(_Cols.Usuario_id), TTipoParamSP.Input)

            ' The commit happens only when Execute reports success. _Cols is not reset here,
            ' unlike in the listing functions.
            If _Sp.Execute() Then
                _Transaccion.Commit()
                Return True
            Else
                ' The procedure's message is kept before the rollback. This path does not call
                ' Save_Msg, so a failed Execute is reported only through _MsgError.
                _MsgError = _Sp.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including one from BeginTransaction, rolls back before logging, and
            ' the method returns False without rethrowing.
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

End Class
