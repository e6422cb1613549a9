' Part of TFactura, holding three operations that share the object's transaction connection and
' its _MsgError, _Eof and _Data state. CambiarSeries swaps serial numbers on ticket detail lines
' inside one transaction. For each changed row, it marks the old serial as returned and inserts
' the new serial under the next Detalle_Id. verificarSeries writes an OK or ER status into each
' row of the caller's dataset, without changing the database. List_Factura_Consumo unions the
' invoice and ticket lines of one client and loads the result as this object's data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Accesotablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.InterfazConta


Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.MENSAJES
Imports System.Data.SqlClient

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Cambiar Series Detalle Factura"
    ''' <summary>
    ''' Each row in pSeries supplies the detail key, the new Serie, the old Serie_ant, the Reinicia
    ''' flag, and the date and guarantee days to carry over. It returns True only after the commit.
    ''' On any failure, the message goes to _MsgError, everything is rolled back and it returns
    ''' False.
    ''' </summary>
    Public Function CambiarSeries(ByVal pSeries As DataSet) As Boolean
        Dim r As DataRow
        Dim vUpdate As TUpdate
        Dim vInsert As TInsert  'Insert Tabla Detalle_Serie
        Dim vQuery As TQuery
        Dim vNumLast As Integer

        Try
            vUpdate = New TUpdate(_Transaccion.Conexion)
            vInsert = New TInsert(_Transaccion.Conexion)
            vQuery = New TQuery(_Transaccion.Conexion)
            vNumLast = 0

            ' The transaction opens before the loop, so the updates and inserts for all rows
            ' commit or roll back together.
            _Transaccion.BeginTransaction()

            For Each r In pSeries.Tables(0).Rows
                ' Rows with an empty Serie are skipped, so their stored serial stays untouched.
                If r("Serie") <> "" Then
                    vUpdate.Clear()
                    vUpdate.Table = "Ticket_Detalle_Serie"
                    ' The old serial is not deleted; it is kept as a returned row stamped with the
                    ' current time.
                    vUpdate.SetValue("Detalle_Devuelto", New TValue(True))
                    vUpdate.SetValue("Detalle_Fecha_Dev", New TValue(Now))

                    'Filtros update(DEvuelto)
                    vUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(r("Emp_Id")))
                    vUpdate.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(r("TipoDoc_id")))
                    vUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(r("Suc_Id")))
                    vUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(r("Caja_Id")))
                    vUpdate.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(r("Factura_Id")))
                    vUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(r("Articulo_Id")))
                    ' Serie_ant picks out which serial of this article on this document is being
                    ' replaced.
                    vUpdate.Where(New TField("Detalle_Serie"), OperadoresFiltros.Igual, New TValue(r("Serie_ant")))
                    If vUpdate.Execute() Then
                        vQuery.Clear()
                        ' This reads the highest Detalle_id among all serial rows of this document
                        ' and article. It runs after the update in the same transaction. For
                        ' example, with existing ids 1 and 2, the new row gets 3.
                        vQuery.Selected(New TMax(New TField("Detalle_id"), "Valor"))
                        vQuery.From(New TFrom("Ticket_Detalle_Serie", True))
                        vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(r("Emp_Id")))
                        vQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(r("TipoDoc_id")))
                        vQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(r("Suc_Id")))
                        vQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(r("Caja_Id")))
                        vQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(r("Factura_Id")))
                        vQuery.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(r("Articulo_Id")))
                        If vQuery.Open Then
                            If vQuery.RowCount > 0 Then
                                vNumLast = vQuery.Data.Rows(0).Item("Valor")
                            End If
                        Else
                            ' A failed read throws, which drops into the Catch and rolls back the
                            ' rows already processed.
                            Throw New Exception(vQuery.MSG_Error)
                        End If

                        vInsert.Clear()
                        'Insert the table
                        vInsert.Table = "Ticket_Detalle_Serie"
                        'Insert fields to be insert
                        vInsert.Into("Emp_Id", New TValue(r("Emp_Id")))
                        vInsert.Into("TipoDoc_id", New TValue(r("TipoDoc_id")))
                        vInsert.Into("Suc_Id", New TValue(r("Suc_Id")))
                        vInsert.Into("Caja_Id", New TValue(r("Caja_Id")))
                        vInsert.Into("Factura_Id", New TValue(r("Factura_Id")))
                        vInsert.Into("Articulo_Id", New TValue(r("Articulo_Id")))
                        vInsert.Into("Detalle_Id", New TValue(vNumLast + 1))
                        vInsert.Into("Detalle_Serie", New TValue(r("Serie")))
                        ' With Reinicia set, the new serial's date starts now. Otherwise it keeps
                        ' the Detalle_Fecha passed in the row.
                        If r("Reinicia") Then
                            vInsert.Into("Detalle_Fecha", New TValue(Now))
                        Else
                            vInsert.Into("Detalle_Fecha", New TValue(r("Detalle_Fecha")))
                        End If
                        vInsert.Into("Detalle_DiasGarantia", New TValue(r("Detalle_DiasGarantia")))
                        ' The new serial goes in as not returned. verificarSeries filters on this
                        ' same flag.
                        vInsert.Into("Detalle_Devuelto", New TValue(False))
                        vInsert.Into("Detalle_Fecha_Dev", New TValue(Now))
                        If Not vInsert.Execute Then
                            Throw New Exception(vInsert.MSG_Error)
                        End If
                    Else
                        ' A failed update throws in the same way, so a serial is never inserted
                        ' without the old one having been marked.
                        Throw New Exception(vUpdate.MSG_Error)
                    End If
                End If
            Next

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            ' The rollback covers every row handled in this call, not only the one that failed.
            _Transaccion.RollBack()
            Return False
        End Try


    End Function
#End Region

#Region "Verificar Series Detalle Factura"

    ''' <summary>
    ''' The Estado column of each row is set in place, and the same DataSet is returned. A serial is
    ''' OK only when no unreturned row has that serial for the same article. A query failure does
    ''' not throw: it marks the row ER and saves the message, so _MsgError ends with the last
    ''' failure.
    ''' </summary>
    Public Function verificarSeries(ByVal pSeries As DataSet, ByVal pEsCambio As Boolean) As DataSet
        Dim r As DataRow
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        _MsgError = ""
        For Each r In pSeries.Tables(0).Rows
            If r("Serie") <> "" Then
                vQuery.Clear()
                vQuery.Selected(New TValue(0))
                ' There is no filter on company, branch or document, so a serial still active on
                ' any document counts as taken.
                vQuery.From(New TFrom("Ticket_Detalle_Serie", "A", True))
                vQuery.Where(New TField("A", "Detalle_Serie"), OperadoresFiltros.Igual, New TValue(r("Serie")))
                vQuery.Where(New TField("A", "Detalle_Devuelto"), OperadoresFiltros.Igual, New TValue(False))
                vQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(r("Articulo_id")))

                If vQuery.Open Then
                    'Si ya existe no permite agregarlo en la configuracion
                    If vQuery.RowCount > 0 Then
                        r("Estado") = "ER"
                    Else
                        r("Estado") = "OK"
                    End If
                    ' _Eof is overwritten on every checked row, so after the loop it reflects only
                    ' the last one.
                    _Eof = vQuery.RowCount <= 0
                    Me.Clear()
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "verificarSeries")
                    _MsgError = vQuery.MSG_Error
                    r("Estado") = "ER"
                End If
            Else
                ' A blank serial counts as acceptable only during a change, which fits
                ' CambiarSeries skipping blank rows.
                If pEsCambio Then
                    r("Estado") = "OK"
                Else
                    r("Estado") = "ER"
                End If
            End If
        Next
        Return pSeries
    End Function
#End Region

#Region "List Factura Consumo"
    ''' <summary>
    ''' Param supplies the company, client, branch set, date range and document type. It returns
    ''' True after the union result replaces this object's data, and False with _MsgError set when
    ''' the query fails or throws.
    ''' </summary>
    Public Function List_Factura_Consumo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Query As TQuery
        Dim QueryC As TQuery
        Dim QueryU As TUnion
        Try
            Query = New TQuery(_Transaccion.Conexion)
            QueryC = New TQuery(_Transaccion.Conexion)
            QueryU = New TUnion(_Transaccion.Conexion)

            'Primer query
            'Factura
            Query.Selected(New TField("A", "Factura_Id", "Factura"))
            Query.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Query.Selected(New TField("A", "Factura_Total", "Monto"))

            'Factura Detalle
            Query.Selected(New TField("B", "Articulo_Id", "Codigo_Articulo"))
            Query.Selected(New TField("B", "Detalle_Articulo_Nombre", "Nombre_Articulo"))
            Query.Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
            Query.Selected(New TField("B", "Detalle_Total", "Total"))

            'From
            Query.From(New TFrom("Factura_Encabezado", "A", True))
            Query.From(New TFrom("Factura_Detalle", "B", True))

            ' These five conditions join each detail line to its header on the full document key.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Query.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            Query.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            ' Only branches listed in Param.Sucursales are included; the IN set comes straight
            ' from that list.
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Param.Sucursales))

            ' The invoice date is turned into ddMMYYYY text before it is compared, so FechaDesde
            ' and FechaHasta must be given in that same text format.
            Query.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, ""), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Query.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, ""), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            ' A TipoDoc of -1 means no single type was chosen. The filter then accepts either
            ' FACTURA_MOSTRADOR or FACTURA_CAJA through WhereOR.
            If Param.TipoDoc <> -1 Then
                Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))
            Else
                Query.WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA_MOSTRADOR))
                Query.WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA_CAJA))
            End If

            'Segundo Unión
            'Ticket
            QueryC.Selected(New TField("A", "Factura_Id", "Factura"))
            QueryC.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            QueryC.Selected(New TField("A", "Factura_Total", "Monto"))

            'Ticket Detalle
            QueryC.Selected(New TField("B", "Articulo_Id", "Codigo_Articulo"))
            QueryC.Selected(New TField("B", "Detalle_Articulo_Nombre", "Nombre_Articulo"))
            QueryC.Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
            QueryC.Selected(New TField("B", "Detalle_Total", "Total"))

            'From
            QueryC.From(New TFrom("Ticket_Encabezado", "A", True))
            QueryC.From(New TFrom("Ticket_Detalle", "B", True))

            ' The header-to-detail join uses the same five keys, this time over the ticket tables.
            QueryC.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            QueryC.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            QueryC.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            QueryC.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            QueryC.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            QueryC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            QueryC.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            QueryC.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Param.Sucursales))

            QueryC.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, ""), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            QueryC.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, ""), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            ' The type filter is repeated here so both halves of the union return the same kinds
            ' of document.
            If Param.TipoDoc <> -1 Then
                QueryC.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))
            Else
                QueryC.WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA_MOSTRADOR))
                QueryC.WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA_CAJA))
            End If

            'Query Union
            QueryC.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)

            ' The invoice query is added first and the ticket query second.
            QueryU.AddSql(Query)
            QueryU.AddSql(QueryC)

            If QueryU.Open Then
                ' _Eof is True when neither invoices nor tickets matched.
                _Eof = QueryU.RowCount <= 0
                ' Clear runs before the new table is added, and _Cols.Initialize runs after it, so
                ' the columns are set up once the union result is in place.
                Me.Clear()
                Me._Data.Tables.Add(QueryU.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QueryU.MSG_Error, "List_Factura_Consumo")
                _MsgError = QueryU.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions raised while building or opening the query are logged with ex.Source as
            ' their origin instead of the method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
