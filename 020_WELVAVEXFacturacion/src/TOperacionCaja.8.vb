' Reads and closes Z-type closing records for one cash register, identified by the company, branch
' and register held in _Cols. ListKey_CierreZ queries Caja_Cierre_Z and fetches either a single
' closing by id or every closing on one date. On success it replaces the instance's dataset with
' the rows found. CerrarCaja_CierreZMensual runs a monthly closing procedure inside a transaction
' on the same connection. Neither method throws: both return False and leave the reason in
' _MsgError, so callers must fill _Cols first and check the result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TOperacionCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when at least one row matches, with _Eof set to False. _Cols is reset
    ''' whenever the query opens, whether or not rows come back, so its filter values must be set
    ''' again before the next call. If the query fails to open or throws, _Cols keeps its values.
    ''' </summary>
    Public Function ListKey_CierreZ() As Boolean
        Try
            ' The query is built on the connection owned by _Transaccion, the same one
            ' CerrarCaja_CierreZMensual uses for its procedure.
            Dim _QueryComp As TQuery = New TQuery(_Transaccion.Conexion)
            ' The columns from here to Cierre_No_Contados_NC are the overall totals and counts for
            ' the closing.
            _QueryComp.Selected(New TField("A", "Emp_id"))
            _QueryComp.Selected(New TField("A", "Suc_id"))
            _QueryComp.Selected(New TField("A", "Caja_id"))
            _QueryComp.Selected(New TField("A", "Cierre_id"))
            _QueryComp.Selected(New TField("A", "Cierre_Anio"))
            _QueryComp.Selected(New TField("A", "Cierre_Mes"))
            _QueryComp.Selected(New TField("A", "Cierre_Dia"))
            _QueryComp.Selected(New TField("A", "Cierre_Fecha"))
            _QueryComp.Selected(New TField("A", "Usuario_id"))
            _QueryComp.Selected(New TField("A", "Cierre_Tiquete_Inicial"))
            _QueryComp.Selected(New TField("A", "Cierre_Tiquete_Final"))
            _QueryComp.Selected(New TField("A", "Cierre_Articulos"))
            _QueryComp.Selected(New TField("A", "Cierre_Exento"))
            _QueryComp.Selected(New TField("A", "Cierre_Gravado"))
            _QueryComp.Selected(New TField("A", "Cierre_Descuento"))
            _QueryComp.Selected(New TField("A", "Cierre_Impuesto"))
            _QueryComp.Selected(New TField("A", "Cierre_Redondeo"))
            _QueryComp.Selected(New TField("A", "Cierre_Creditos"))
            _QueryComp.Selected(New TField("A", "Cierre_Devoluciones"))
            _QueryComp.Selected(New TField("A", "Cierre_Notas_Credito"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Creditos"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Devoluciones"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Notas_Credito"))
            _QueryComp.Selected(New TField("A", "Cierre_Retencion"))
            _QueryComp.Selected(New TField("A", "Cierre_Retencion_Contado"))
            _QueryComp.Selected(New TField("A", "Cierre_Retencion_Credito"))
            _QueryComp.Selected(New TField("A", "Cierre_Percepcion"))
            _QueryComp.Selected(New TField("A", "Cierre_Percepcion_Contado"))
            _QueryComp.Selected(New TField("A", "Cierre_Percepcion_Credito"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Contados_TC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Contados_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Contados_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Contados_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Contados_NC"))


            ' Each of the four suffixed blocks (FC, CF, NC, ND) selects the same thirteen
            ' measures. A new measure has to be added to every block to keep them aligned.
            _QueryComp.Selected(New TField("A", "Cierre_Exento_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Gravado_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Descuento_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Impuesto_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Redondeo_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Creditos_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Devoluciones_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Notas_Credito_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Creditos_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Devoluciones_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Notas_Credito_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Retencion_FC"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Percepcion_FC"))

            _QueryComp.Selected(New TField("A", "Cierre_Exento_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Gravado_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Descuento_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Impuesto_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Redondeo_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Creditos_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Devoluciones_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Notas_Credito_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Creditos_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Devoluciones_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Notas_Credito_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Retencion_CF"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Percepcion_CF"))

            _QueryComp.Selected(New TField("A", "Cierre_Exento_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Gravado_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Descuento_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Impuesto_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Redondeo_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Creditos_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Devoluciones_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Notas_Credito_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Creditos_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Devoluciones_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Notas_Credito_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Retencion_NC"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Percepcion_NC"))

            _QueryComp.Selected(New TField("A", "Cierre_Exento_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Gravado_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Descuento_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Impuesto_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Redondeo_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Creditos_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Devoluciones_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Notas_Credito_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Creditos_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Devoluciones_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_No_Notas_Credito_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Retencion_ND"))
            _QueryComp.Selected(New TField("A", "Cierre_Monto_Percepcion_ND"))

            ' The table is aliased A, and every selected field and filter refers to that alias.
            _QueryComp.From(New TFrom("Caja_Cierre_Z", "A", True))

            ' These three equality filters are applied in both branches below, so results never
            ' cross registers.
            _QueryComp.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _QueryComp.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _QueryComp.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            'Búsqueda por llave Primaria o filtro por fecha 
            '   dependiendo del parámetro de cierre

            If _Cols.Cierre_id = 0 Then
                ' A Cierre_id of 0 switches to a date search. The column is rendered as YYYYMMdd
                ' text and compared with Fecha_Cierre. Formatting Fecha_Cierre through
                ' "yyyy/MM/dd" drops its time of day, so any time on the same day compares equal.
                ' One day can hold several closings, and all of them are loaded.
                _QueryComp.Where(New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMdd, ""),
                                 OperadoresFiltros.Igual, New TValue(CDate(_Cols.Fecha_Cierre.ToString("yyyy/MM/dd"))))
            Else
                ' Any nonzero Cierre_id takes this branch, so the date in Fecha_Cierre is ignored.
                _QueryComp.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            End If



            ' Open returning False means a query error, not an empty result. It is logged under
            ' this method's name.
            If _QueryComp.Open() Then
                ' A count of zero falls to the "no data" branch below rather than loading an empty
                ' table.
                If _QueryComp.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first ensures _Data holds only this result as its single table.
                    Me.Clear()
                    Me._Data.Tables.Add(_QueryComp.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    ' An empty result also returns False. Callers can tell it apart from an error
                    ' because only this path sets _Eof to True; the error paths leave _Eof
                    ' unchanged.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The query's own error text is both logged and copied to _MsgError for the
                ' caller.
                MENSAJES.Metodos.Save_Msg(Me, _QueryComp.MSG_Error, "ListKey_CierreZ")
                _MsgError = _QueryComp.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The exception is logged under ex.Source rather than the method name used for query
            ' failures.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the monthly Z closing for the register in _Cols, for the given year and month, as the
    ''' user in _Cols.Usuario_id. pAnio and pMes are passed through without any range check here.
    ''' </summary>
    Public Function CerrarCaja_CierreZMensual(ByVal pAnio As Integer, ByVal pMes As Integer) As Boolean
        Try
            ' The transaction opens before the procedure is built, and every exit below either
            ' commits or rolls it back.
            _Transaccion.BeginTransaction()

            Dim _SpCab As TStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)
            _SpCab.SpName = "PV_Cerrar_Caja_Cierre_Z_Mensual"
            ' The parameters are positional. Their order (company, branch, register, year, month,
            ' user) must match the procedure's declared order.
            _SpCab.Param(New TValue(_Cols.Emp_id), TTipoParamSP.INPUT)
            _SpCab.Param(New TValue(_Cols.Suc_id), TTipoParamSP.INPUT)
            _SpCab.Param(New TValue(_Cols.Caja_id), TTipoParamSP.INPUT)
            _SpCab.Param(New TValue(pAnio), TTipoParamSP.INPUT)
            _SpCab.Param(New TValue(pMes), TTipoParamSP.INPUT)
            _SpCab.Param(New TValue(_Cols.Usuario_id), TTipoParamSP.INPUT)

            ' A failed Execute rolls back and returns the procedure's message. Unlike the
            ' exception path, it is not passed to Save_Msg.
            If Not _SpCab.Execute() Then
                _MsgError = _SpCab.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            ' Commit is reached only after Execute succeeds.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolling back here undoes the transaction when an exception is raised after it was
            ' opened, for example during Execute or Commit.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
End Class
