' Lists one company and branch's sale documents that may be returned, combining invoice headers
' and ticket headers in a single result. Two queries with identical columns, one per header table,
' are joined to Sucursal and filtered by document id or by date. They then run together through a
' TUnion on the transaction's connection. The table is stored in _Data, and the first row's
' document type can send the call into a layaway lookup that decides the Boolean result.
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion.Encabezado
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Partial Public Class TFactura
    Inherits TManagerTable

#Region "Buscar"

    ''' <summary>
    ''' Returns False on a query failure, an exception or a matching layaway search, and True
    ''' otherwise; Param supplies Empresa, Sucursal, TipoFiltro, Id, FechaDesde and Cadena.
    ''' </summary>
    Public Overloads Function List_Fact_For_Devolucion_ApartadoEncabezado(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry_Fact, Qry_Tkte As TQuery
            Dim Union As TUnion

            ' All three objects use the connection of _Transaccion, so these reads run in the same
            ' session as the rest of its work.
            Qry_Fact = New TQuery(_Transaccion.Conexion)
            Qry_Tkte = New TQuery(_Transaccion.Conexion)
            Union = New TUnion(_Transaccion.Conexion)

            ' These fourteen columns must keep the same order and count as the ticket query, since
            ' the union stacks rows by position.
            Qry_Fact.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Qry_Fact.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Qry_Fact.Selected(New TField("A", "TipoDoc_id"))
            Qry_Fact.Selected(New TField("A", "Caja_Id", "Caja"))
            Qry_Fact.Selected(New TField("A", "Factura_Id", "Factura"))
            Qry_Fact.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Qry_Fact.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Qry_Fact.Selected(New TField("A", "CF_Tarjeta_Id"))
            Qry_Fact.Selected(New TField("A", "Factura_Total", "Monto"))
            Qry_Fact.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            Qry_Fact.Selected(New TField("A", "Cliente_Id"))
            Qry_Fact.Selected(New TField("A", "Usuario_Id"))
            Qry_Fact.Selected(New TField("A", "Vendedor_Id"))
            Qry_Fact.Selected(New TField("A", "PreFactura_id"))
            Qry_Fact.From(New TFrom("Sucursal", "S", True))
            Qry_Fact.From(New TFrom("Factura_Encabezado", "A", True))
            ' Sucursal is tied to the header through Emp_Id and Suc_Id, and return documents are
            ' left out by the TipoDoc_id inequality.
            Qry_Fact.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry_Fact.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Qry_Fact.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))

            Qry_Fact.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(TTipoDoc.Devolucion))
            Qry_Fact.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' An Id filter matches one document number; otherwise the date is turned into ddMMyyyy
            ' text and compared with FechaDesde, so FechaDesde must be text in that same format
            ' and the time of day is ignored.
            If Param.TipoFiltro = TParam.Id Then
                Qry_Fact.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                Qry_Fact.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMyyyy, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
            End If

            Qry_Tkte.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Qry_Tkte.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Qry_Tkte.Selected(New TField("A", "TipoDoc_id"))
            Qry_Tkte.Selected(New TField("A", "Caja_Id", "Caja"))
            Qry_Tkte.Selected(New TField("A", "Factura_Id", "Factura"))
            Qry_Tkte.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            Qry_Tkte.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            Qry_Tkte.Selected(New TField("A", "CF_Tarjeta_Id"))
            Qry_Tkte.Selected(New TField("A", "Factura_Total", "Monto"))
            Qry_Tkte.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            Qry_Tkte.Selected(New TField("A", "Cliente_Id"))
            Qry_Tkte.Selected(New TField("A", "Usuario_Id"))
            Qry_Tkte.Selected(New TField("A", "Vendedor_Id"))
            Qry_Tkte.Selected(New TField("A", "PreFactura_id"))
            Qry_Tkte.From(New TFrom("Sucursal", "S", True))
            Qry_Tkte.From(New TFrom("Ticket_Encabezado", "A", True))
            Qry_Tkte.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry_Tkte.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Qry_Tkte.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Qry_Tkte.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(TTipoDoc.Devolucion))
            Qry_Tkte.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            If Param.TipoFiltro = TParam.Id Then
                Qry_Tkte.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                Qry_Tkte.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMyyyy, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
            End If
            ' Ordering is attached only to the ticket query: branch name ascending, then document
            ' id descending.
            Qry_Tkte.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
            Qry_Tkte.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)


            ' Invoices are added before tickets, and Open runs both queries together.
            Union.AddSql(Qry_Fact)
            Union.AddSql(Qry_Tkte)

            If Union.Open() Then
                _Eof = (Union.RowCount <= 0)

                ' Clear runs before the new table is added, so _Data holds only this result.
                Clear()
                _Data.Tables.Add(Union.Data)
                If Union.RowCount > 0 Then
                    ' Only the first row's TipoDoc_Id is checked; any value other than 2 falls
                    ' through to the normal success path.
                    Dim Row As DataRow = Union.Data.Rows.Item(0)
                    Select Case Row("TipoDoc_Id")
                        Case 2
                            ' The layaway header gets the same company and branch with Estado
                            ' "AN", then is searched with "AP", Param.Cadena and the Id as text; a
                            ' True search gives False here. Both returns skip the _MsgError and
                            ' _Cols reset below.
                            Dim Enc_Ape As New TApartadoEncabezado(_Transaccion.Conexion)
                            Enc_Ape.Col.Emp_Id = Param.Empresa
                            Enc_Ape.Col.Suc_Id = Param.Sucursal
                            Enc_Ape.Col.Estado = "AN"
                            If Enc_Ape.Buscar_Apartados("AP", Param.Cadena, CStr(Param.Id)) Then
                                Return False
                            Else
                                Return True
                            End If
                    End Select
                End If

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The log entry is tagged "List_Fact_For_Devolucion" and the union's own error
                ' text is kept in _MsgError.
                Metodos.Save_Msg(Me, Union.MSG_Error, "List_Fact_For_Devolucion")
                _MsgError = Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged with its message and source, and the method reports False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
