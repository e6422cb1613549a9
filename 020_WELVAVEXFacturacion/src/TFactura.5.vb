' Builds search listings of sales documents for one company and branch and loads the result into
' the table manager's own data set. The first method runs two queries with identical column lists
' and filters, one over invoice headers and one over ticket headers, and joins them with a union.
' The second runs a single query over regalia headers. Both choose an extra filter from the
' parameter's filter type: an exact id, a date range, or a client-name match with an optional date
' range. On success each clears the object, adds the result table, blanks the error text and
' reinitializes the column set; on failure they log the error, keep its text and return False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.SEGURIDAD
Imports WELVAVEX.INVENTARIO
Imports WELVAVEX.CATALOGOS
Imports WELVAVEX.CFISCAL
Imports WELVAVEX.CXC
Imports InterfazAPI

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "MEtodos Para Listar"

    ''' <summary>
    ''' Returns True once the combined invoice and ticket rows are loaded into _Data. Each returned
    ''' row carries branch id and name, document type, register, id, date, client, card id, total,
    ''' client id, user, seller, prefactura and document number.
    ''' </summary>
    Public Function List_Fact_Para_Busqueda(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql_Fact As New TQuery(_Transaccion.Conexion)
            Dim Sql_Tick As New TQuery(_Transaccion.Conexion)
            Dim Union As New TUnion(_Transaccion.Conexion)
            Dim Prnt_Emp As New TParametrosEmpresa(_Transaccion.Conexion)

            Prnt_Emp.Load(Param.Empresa)

            Dim Fecha As Date = Now.AddDays(Prnt_Emp.Param.Dias_Maximo_NC_Forma_Pago * -1)

            ' The select list must stay identical in count, order and alias with the ticket query
            ' below, because a SQL union lines up columns by position; adding a column here means
            ' adding it there too.
            Sql_Fact.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Sql_Fact.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Sql_Fact.Selected(New TField("A", "TipoDoc_id"))
            Sql_Fact.Selected(New TField("A", "Caja_Id", "Caja"))
            Sql_Fact.Selected(New TField("A", "Factura_Id", "Factura"))
            Sql_Fact.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Sql_Fact.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Sql_Fact.Selected(New TField("A", "CF_Tarjeta_Id"))
            Sql_Fact.Selected(New TField("A", "Factura_Total", "Monto"))
            Sql_Fact.Selected(New TField("A", "Cliente_Id"))
            Sql_Fact.Selected(New TField("A", "Usuario_Id"))
            Sql_Fact.Selected(New TField("A", "Vendedor_Id"))
            Sql_Fact.Selected(New TField("A", "PreFactura_id"))
            Sql_Fact.Selected(New TField("A", "Factura_Numero"))
            Sql_Fact.From(New TFrom("Sucursal", "S", True))
            Sql_Fact.From(New TFrom("Factura_Encabezado", "A", True))
            ' Branch and header are joined on both company and branch id, so a branch row only
            ' pairs with headers of the same company.
            Sql_Fact.Where(New TField("S", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            Sql_Fact.Where(New TField("S", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("A", "Suc_Id"))
            Sql_Fact.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            Sql_Fact.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(Param.TipoDocumento))
            Sql_Fact.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Sucursal))
            ' A register value of zero or less leaves the register unfiltered, listing every
            ' register of the branch.
            If Param.Caja > 0 Then
                Sql_Fact.Where(New TField("A", "Caja_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Caja))
            End If
            ' Only these three filter kinds add a condition; any other TipoFiltro value lists
            ' every document of the company, type, branch and register.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Numerico Then
                Sql_Fact.Where(New TField("A", "Factura_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Fecha Then
                Sql_Fact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                ' The upper bound is the day after FechaHasta with a strict less-than, so
                ' documents stamped at any time on the last day still match. With FechaHasta at
                ' midnight, a document timed late that afternoon passes because the bound is the
                ' next midnight.
                Sql_Fact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.NumeroPlaca Then
                ' The date range is applied only when both bounds are later than the sentinel date
                ' in the check; if either is left at or before it, only the client-name condition
                ' filters.
                If Param.FechaDesde.Date > CDate("1900/01/01") And Param.FechaHasta.Date > CDate("1900/01/01") Then
                    Sql_Fact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    Sql_Fact.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
                End If
                ' The client name goes through the Parecido operator wrapped in a TConjunto,
                ' rather than the plain equality used for ids.
                Sql_Fact.Where(New TField("A", "Factura_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Sql_Tick.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Sql_Tick.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Sql_Tick.Selected(New TField("A", "TipoDoc_id"))
            Sql_Tick.Selected(New TField("A", "Caja_Id", "Caja"))
            Sql_Tick.Selected(New TField("A", "Factura_Id", "Factura"))
            Sql_Tick.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Sql_Tick.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Sql_Tick.Selected(New TField("A", "CF_Tarjeta_Id"))
            Sql_Tick.Selected(New TField("A", "Factura_Total", "Monto"))
            Sql_Tick.Selected(New TField("A", "Cliente_Id"))
            Sql_Tick.Selected(New TField("A", "Usuario_Id"))
            Sql_Tick.Selected(New TField("A", "Vendedor_Id"))
            Sql_Tick.Selected(New TField("A", "PreFactura_id"))
            Sql_Tick.Selected(New TField("A", "Factura_Numero"))
            Sql_Tick.From(New TFrom("Sucursal", "S", True))
            ' The ticket header is read with the same invoice column names (Factura_Id,
            ' Factura_Fecha, Factura_Cliente and so on), so that table must expose those names for
            ' the query to open.
            Sql_Tick.From(New TFrom("Ticket_Encabezado", "A", True))
            Sql_Tick.Where(New TField("S", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            Sql_Tick.Where(New TField("S", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("A", "Suc_Id"))
            Sql_Tick.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            Sql_Tick.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(Param.TipoDocumento))
            Sql_Tick.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Sucursal))
            If Param.Caja > 0 Then
                Sql_Tick.Where(New TField("A", "Caja_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Caja))
            End If
            ' This filter block repeats the invoice block condition for condition; the two must be
            ' changed together or the union would mix differently filtered sets.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Numerico Then
                Sql_Tick.Where(New TField("A", "Factura_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Fecha Then
                Sql_Tick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                Sql_Tick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.NumeroPlaca Then
                If Param.FechaDesde.Date > CDate("1900/01/01") And Param.FechaHasta.Date > CDate("1900/01/01") Then
                    Sql_Tick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    Sql_Tick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
                End If
                Sql_Tick.Where(New TField("A", "Factura_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' Ordering by branch name ascending and then id descending is attached only to the
            ' ticket query, the last one added to the union.
            Sql_Tick.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
            Sql_Tick.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)

            ' Invoice rows are added to the union before ticket rows.
            Union.AddSql(Sql_Fact)
            Union.AddSql(Sql_Tick)
            If Union.Open() Then
                ' _Eof is set True when the union returned no rows, so callers can test for an
                ' empty listing without reading the table.
                _Eof = (Union.RowCount <= 0)
                Me.Clear()
                ' The union's table is added after Me.Clear() runs, so the data set holds only
                ' this listing's result.
                _Data.Tables.Add(Union.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Union.MSG_Error, "List_Fact_Devolucion")
                _MsgError = Union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' The exception's Source is passed as the location for the log, unlike the failed-open
            ' branch, which passes a fixed label.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once regalia rows for the company and branch are loaded into _Data. Unlike the
    ''' invoice listing, it has no document type filter, no union and no ordering.
    ''' </summary>
    Public Function List_Regalia_Para_Busqueda(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql_Fact As New TQuery(_Transaccion.Conexion)
            Sql_Fact.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Sql_Fact.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Sql_Fact.Selected(New TField("A", "Caja_Id", "Caja"))
            ' The id column is aliased with an accented name, so code reading the result by column
            ' name must use that exact spelling.
            Sql_Fact.Selected(New TField("A", "Regalia_Id", "Regalía"))
            Sql_Fact.Selected(New TField("A", "Regalia_Fecha", "Fecha"))
            Sql_Fact.Selected(New TField("A", "Regalia_Cliente", "Cliente"))
            Sql_Fact.Selected(New TField("A", "Regalia_Total", "Monto"))
            Sql_Fact.Selected(New TField("A", "Cliente_Id"))
            Sql_Fact.Selected(New TField("A", "Usuario_Id"))
            Sql_Fact.Selected(New TField("A", "Vendedor_Id"))
            Sql_Fact.From(New TFrom("Sucursal", "S", True))
            Sql_Fact.From(New TFrom("Regalia_Encabezado", "A", True))
            Sql_Fact.Where(New TField("S", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            Sql_Fact.Where(New TField("S", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("A", "Suc_Id"))
            Sql_Fact.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            Sql_Fact.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Sucursal))
            ' As in the invoice listing, a register of zero or less means all registers.
            If Param.Caja > 0 Then
                Sql_Fact.Where(New TField("A", "Caja_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Caja))
            End If
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Numerico Then
                Sql_Fact.Where(New TField("A", "Regalia_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Fecha Then
                Sql_Fact.Where(New TField("A", "Regalia_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                ' Same end-of-day handling: the next day with a strict less-than keeps every
                ' regalia dated on FechaHasta.
                Sql_Fact.Where(New TField("A", "Regalia_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.NumeroPlaca Then
                ' Both bounds must exceed the sentinel date for the range to apply; otherwise only
                ' the client-name pattern below narrows the rows.
                If Param.FechaDesde.Date > CDate("1900/01/01") And Param.FechaHasta.Date > CDate("1900/01/01") Then
                    Sql_Fact.Where(New TField("A", "Regalia_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    Sql_Fact.Where(New TField("A", "Regalia_Fecha"), OperadoresFiltros.MENOR, New TValue(Param.FechaHasta.AddDays(1)))
                End If
                Sql_Fact.Where(New TField("A", "Regalia_Cliente"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' Success mirrors the invoice listing: empty flag from the row count, clear, add the
            ' table, blank error, reinitialize columns.
            If Sql_Fact.Open() Then
                _Eof = (Sql_Fact.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql_Fact.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' On a failed open the query's own error text is logged under this method's name
                ' and kept in _MsgError for the caller.
                Save_Msg(Me, Sql_Fact.MSG_Error, "List_Regalia_Para_Busqueda")
                _MsgError = Sql_Fact.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from building or opening the query end here with the message stored and
            ' False returned, so callers never see the exception itself.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


End Class
