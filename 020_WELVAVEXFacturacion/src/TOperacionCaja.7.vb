' Builds and runs cash-register closing queries with the TQuery builder on the connection of the
' shared _Transaccion. CajaPendienteOpenHold answers only yes or no: it checks whether one
' register has an OPEN or HOLD closing with any recorded movement. The three ObtenerCierres
' methods list X closings, Z closings and monthly Z closings for a company and branch within a
' date range. When one of them succeeds, it replaces the instance's loaded data with the query
' table. Every method logs failures through Save_Msg, stores the text in _MsgError and returns
' False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.InterfazContaFactory
Imports WELVAVEX.CuentasXCobrar.TManejadorOperacion


Imports WELVAVEX.InterfazContaFactory.Transacciones


Partial Public Class TOperacionCaja
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when the query opens and yields at least one row. A failed query, an
    ''' exception and an empty result all return False, so a caller must read _MsgError to tell
    ''' "nothing pending" from an error. The selected columns are never read here.
    ''' </summary>
    Public Function CajaPendienteOpenHold(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), _
                                      New TField("C", "Caja_Nombre"), "Caja", " - ")


            ' Selected first, so the opening date formatted as day-month-year is the first result
            ' column, aliased Fecha.
            Sql.Selected(New TDateTOString(New TField("A", "Cierre_Fecha_Apertura"), FormatoFechas.ddMMYYYY, "Fecha"))

            ' Each step adds one more payment column to the previous expression, giving
            ' (((Efectivo + Tarjeta) + Cheque) + Cupon) + NotaCredito. For example, 100 + 50 + 0 +
            ' 10 + 5 = 165.
            Dim EFECT As New TExpOperation(New TField("A", "Cierre_FP_Efectivo"), OperacionExp.Suma, New TField("A", "Cierre_FP_Tarjeta"))
            Dim TARJE As New TExpOperation(EFECT, OperacionExp.Suma, New TField("A", "Cierre_FP_Cheque"))
            Dim CUPON As New TExpOperation(TARJE, OperacionExp.Suma, New TField("A", "Cierre_FP_Cupon"))
            Dim NDEBI As New TExpOperation(CUPON, OperacionExp.Suma, New TField("A", "Cierre_FP_NotaCredito"))
            ' Adding the literal 0 only gives the payment total an alias, Facturado, so it can be
            ' selected as a named column.
            Dim Facturado As New TExpOperation(NDEBI, OperacionExp.Suma, New TValue(0), "Facturado")

            ' Sums the five credit columns in the same left-nested way as the payment total.
            Dim CAJAS As New TExpOperation(New TField("A", "Cierre_Creditos_TC"), OperacionExp.Suma, New TField("A", "Cierre_Creditos_FC"))
            CAJAS = New TExpOperation(CAJAS, OperacionExp.Suma, New TField("A", "Cierre_Creditos_CF"))
            CAJAS = New TExpOperation(CAJAS, OperacionExp.Suma, New TField("A", "Cierre_Creditos_ND"))
            CAJAS = New TExpOperation(CAJAS, OperacionExp.Suma, New TField("A", "Cierre_Creditos_NC"))
            ' Reassigns CAJAS to payments plus credits, starting from the unaliased payment chain.
            ' This total is used only as a filter and is never selected.
            CAJAS = New TExpOperation(NDEBI, OperacionExp.Suma, CAJAS, "")

            Sql.Selected(New TField("A", "Operacion_Id", "Operacion_Id"))
            Sql.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            Sql.Selected(New TField("A", "Cierre_Monto_Apertura_Efect", "Monto_Apertura"))
            Sql.Selected(Caja)
            Sql.Selected(Facturado)
            Sql.Selected(New TField("A", "Cierre_Estado", "Estado"))

            ' The three tables are listed as separate sources and joined through the equality
            ' conditions below. Users are matched on Usuario_Id, and registers on company, branch
            ' and register id.
            Sql.From(New TFrom("Caja_Cierre", "A", True))
            Sql.From(New TFrom("Seg_Usuario", "B", True))
            Sql.From(New TFrom("Caja", "C", True))

            ' Restricts rows to the company, branch and single register given in Param.
            Sql.Where((New TField("A", "Emp_Id")), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where((New TField("A", "Suc_Id")), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Sql.Where((New TField("A", "Caja_Id")), OperadoresFiltros.Igual, New TValue(Param.Caja))

            Sql.Where((New TField("B", "Usuario_Id")), OperadoresFiltros.Igual, (New TField("A", "Usuario_Id")))

            Sql.Where((New TField("C", "Emp_Id")), OperadoresFiltros.Igual, (New TField("A", "Emp_Id")))
            Sql.Where((New TField("C", "Suc_Id")), OperadoresFiltros.Igual, (New TField("A", "Suc_Id")))
            Sql.Where((New TField("C", "Caja_Id")), OperadoresFiltros.Igual, (New TField("A", "Caja_Id")))

            ' The closing state must be OPEN or HOLD. The two values are added through WhereOR as
            ' alternatives, not through Where.
            Sql.WhereOR((New TField("A", "Cierre_Estado")), OperadoresFiltros.Igual, (New TValue("OPEN")))
            Sql.WhereOR((New TField("A", "Cierre_Estado")), OperadoresFiltros.Igual, New TValue("HOLD"))

            ' Excludes closings whose combined payments and credits are not above zero. A closing
            ' that was opened but has no movement therefore does not count as pending. For
            ' example, payments of 165 and credits of 0 pass; all zeros do not.
            Sql.Where(CAJAS, OperadoresFiltros.Mayor, (New TValue(0)))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "CajaPendienteOpenHold")
                _MsgError = Sql.MSG_Error
            End If

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists closed (CLOSE) rows of Caja_Cierre for every register of the company and branch whose
    ''' closing date falls between FechaDesde and FechaHasta. It returns True even when no rows
    ''' match; in that case _Eof is True.
    ''' </summary>
    Function ObtenerCierres_X(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' Joins the register id, converted to text, with the register name, using " - " as the
            ' separator. The column is aliased Caja; the user column below is built the same way.
            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), _
                                      New TField("C", "Caja_Nombre"), "Caja", " - ")

            Dim Usuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), _
                                      New TField("B", "Usuario_Nombre"), "Usuario", " - ")


            Sql.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            Sql.Selected(New TDateTOString(New TField("A", "Cierre_Fecha_Cierre"), FormatoFechas.ddMMYYYY, "Fecha"))
            Sql.Selected(Caja)
            Sql.Selected(Usuario)

            Sql.From(New TFrom("Caja_Cierre", "A", True))
            Sql.From(New TFrom("Seg_Usuario", "B", True))
            Sql.From(New TFrom("Caja", "C", True))

            Sql.Where((New TField("A", "Emp_Id")), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where((New TField("A", "Suc_Id")), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Sql.Where((New TField("B", "Usuario_Id")), OperadoresFiltros.Igual, (New TField("A", "Usuario_Id")))

            Sql.Where((New TField("C", "Emp_Id")), OperadoresFiltros.Igual, (New TField("A", "Emp_Id")))
            Sql.Where((New TField("C", "Suc_Id")), OperadoresFiltros.Igual, (New TField("A", "Suc_Id")))
            Sql.Where((New TField("C", "Caja_Id")), OperadoresFiltros.Igual, (New TField("A", "Caja_Id")))

            Sql.Where((New TField("A", "Cierre_Estado")), OperadoresFiltros.Igual, (New TValue("CLOSE")))
            ' Both sides are reduced to the date only. The column is formatted as year-month-day,
            ' and each parameter is formatted as yyyy/MM/dd and turned back into a Date. The range
            ' therefore works by calendar day and includes both end days, whatever the time part
            ' of FechaDesde or FechaHasta.
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha_Cierre"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MayorOIgual, (New TValue(CDate(Param.FechaDesde.ToString("yyyy/MM/dd")))))
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha_Cierre"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MenorOIgual, (New TValue(CDate(Param.FechaHasta.ToString("yyyy/MM/dd")))))

            ' Sorts by register first, then by closing date within each register.
            Sql.OrdenBy("A", "Caja_id", TipoOrden.Ascendente)
            Sql.OrdenBy("A", "Cierre_Fecha_Cierre", TipoOrden.Ascendente)

            If Sql.Open Then
                ' _Eof marks an empty result set; an empty set is still a success.
                _Eof = (Sql.RowCount <= 0)

                ' Clear runs before the new table is added, and _Cols.Initialize runs after it.
                ' The column setup therefore works on the table just loaded, and _MsgError is
                ' reset to show success.
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                ' On a failed open, the method name is logged as the source and the loaded data is
                ' left as it was.
                Save_Msg(Me, Sql.MSG_Error, "ObtenerCierres_X")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from building or opening the query land here and are logged with the
            ' exception's own source.
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists rows of Caja_Cierre_Z by Cierre_Fecha for the company and branch, with the same joins
    ''' and output columns as ObtenerCierres_X. It has no state filter, so every row in the date
    ''' range is returned.
    ''' </summary>
    Function ObtenerCierres_Z(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), _
                                      New TField("C", "Caja_Nombre"), "Caja", " - ")

            Dim Usuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), _
                                      New TField("B", "Usuario_Nombre"), "Usuario", " - ")


            Sql.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            Sql.Selected(New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            Sql.Selected(Caja)
            Sql.Selected(Usuario)

            Sql.From(New TFrom("Caja_Cierre_Z", "A", True))
            Sql.From(New TFrom("Seg_Usuario", "B", True))
            Sql.From(New TFrom("Caja", "C", True))

            Sql.Where((New TField("A", "Emp_Id")), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where((New TField("A", "Suc_Id")), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Sql.Where((New TField("B", "Usuario_Id")), OperadoresFiltros.Igual, (New TField("A", "Usuario_Id")))

            Sql.Where((New TField("C", "Emp_Id")), OperadoresFiltros.Igual, (New TField("A", "Emp_Id")))
            Sql.Where((New TField("C", "Suc_Id")), OperadoresFiltros.Igual, (New TField("A", "Suc_Id")))
            Sql.Where((New TField("C", "Caja_Id")), OperadoresFiltros.Igual, (New TField("A", "Caja_Id")))

            ' Same calendar-day range as in ObtenerCierres_X, but applied to Cierre_Fecha. Both
            ' ends are inclusive.
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MayorOIgual, (New TValue(CDate(Param.FechaDesde.ToString("yyyy/MM/dd")))))
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MenorOIgual, (New TValue(CDate(Param.FechaHasta.ToString("yyyy/MM/dd")))))

            Sql.OrdenBy("A", "Caja_id", TipoOrden.Ascendente)
            Sql.OrdenBy("A", "Cierre_Fecha", TipoOrden.Ascendente)

            If Sql.Open Then
                ' The success path follows ObtenerCierres_X: it sets _Eof, replaces the data,
                ' clears the message and reinitializes the columns.
                _Eof = (Sql.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "ObtenerCierres_Z")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same query as ObtenerCierres_Z, but reads Caja_Cierre_Z_Mensual, so it returns the monthly
    ''' closing rows in the range.
    ''' </summary>
    Function ObtenerCierres_Z_Mensual(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Dim Caja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), _
                                      New TField("C", "Caja_Nombre"), "Caja", " - ")

            Dim Usuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), _
                                      New TField("B", "Usuario_Nombre"), "Usuario", " - ")


            Sql.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            Sql.Selected(New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))

            Sql.Selected(Caja)
            Sql.Selected(Usuario)

            Sql.From(New TFrom("Caja_Cierre_Z_Mensual", "A", True))
            Sql.From(New TFrom("Seg_Usuario", "B", True))
            Sql.From(New TFrom("Caja", "C", True))

            Sql.Where((New TField("A", "Emp_Id")), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where((New TField("A", "Suc_Id")), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Sql.Where((New TField("B", "Usuario_Id")), OperadoresFiltros.Igual, (New TField("A", "Usuario_Id")))

            Sql.Where((New TField("C", "Emp_Id")), OperadoresFiltros.Igual, (New TField("A", "Emp_Id")))
            Sql.Where((New TField("C", "Suc_Id")), OperadoresFiltros.Igual, (New TField("A", "Suc_Id")))
            Sql.Where((New TField("C", "Caja_Id")), OperadoresFiltros.Igual, (New TField("A", "Caja_Id")))

            ' Range filter on Cierre_Fecha by calendar day, inclusive at both ends.
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MayorOIgual, (New TValue(CDate(Param.FechaDesde.ToString("yyyy/MM/dd")))))
            Sql.Where((New TDateTOString(New TField("A", "Cierre_Fecha"), FormatoFechas.YYYYMMdd, "")), OperadoresFiltros.MenorOIgual, (New TValue(CDate(Param.FechaHasta.ToString("yyyy/MM/dd")))))

            Sql.OrdenBy("A", "Caja_id", TipoOrden.Ascendente)
            Sql.OrdenBy("A", "Cierre_Fecha", TipoOrden.Ascendente)

            If Sql.Open Then
                ' After a successful open, the previous data is replaced by this table, even when
                ' it is empty.
                _Eof = (Sql.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                ' The log source is this method's name; _MsgError keeps the query error for the
                ' caller.
                Save_Msg(Me, Sql.MSG_Error, "ObtenerCierres_Z_Mensual")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
