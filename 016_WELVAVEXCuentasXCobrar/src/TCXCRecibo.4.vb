' Loads a stored receipt, either for reprinting or as an external-service receipt, using TQuery on
' the main transaction connection, plus a second _Transaccion_FAS connection for customer and
' collector names. List_Recibo_Reimprimir reads the receipt header into _Cols, then calls
' List_Recibo_Documentos and List_Recibo_Pagos to attach detail and payment tables. All of these
' queries are keyed by the same _Cols values (company, Sucursal, Caja_ID, Numero), so the caller
' must set them before any call. GetReciboServicioExterno instead puts a single result table into
' _Data. Both Boolean methods report a failure by setting _MsgError and returning False; when no
' rows are found they also set _Eof and reinitialise _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Partial Public Class TCXCRecibo
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when the type-2 receipt for _Cols' company, branch, cash register and
    ''' number exists; _Cols then holds the header values, the detail and payment tables and the
    ''' looked-up names.
    ''' </summary>
    Public Function List_Recibo_Reimprimir() As Boolean
        Dim lQuery As TQuery
        Dim lQuery_FAS As TQuery

        Try
            lQuery = New TQuery(_Transaccion.Conexion)
            With lQuery
                'CamposC
                .Selected(New TField("A", "Cliente_id"))
                .Selected(New TField("A", "Cobrador_id"))
                .Selected(New TField("A", "Usuario_id"))
                .Selected(New TField("A", "Recibo_Fecha"))
                .Selected(New TField("A", "Recibo_Monto"))
                .Selected(New TField("A", "Recibo_Saldo"))
                .Selected(New TField("A", "Recibo_Mora"))
                .Selected(New TField("A", "Saldo_Anterior"))
                .Selected(New TField("A", "Saldo_Mora_Anterior"))
                .Selected(New TField("B", "Cadena_Id"))
                .Selected(New TField("C", "Usuario_Nombre"))

                ' The three tables are listed side by side and tied together by the field-to-field
                ' conditions below, so a receipt whose branch or user row is missing yields no row
                ' at all.
                .From(New TFrom("cxc_Recibo", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Seg_Usuario", "C", True))

                ' The receipt is filtered by _Cols.Emp_Id, whereas the later name lookups use
                ' _Cols.Empresa, which is assigned from Sucursal.Cadena_Id only after the row is
                ' read.
                .Where(New TField("A", "Emp_id"), Comparacion.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_id"), Comparacion.Igual, New TValue(_Cols.Sucursal))
                .Where(New TField("A", "Tipo_id"), Comparacion.Igual, New TValue(2))
                .Where(New TField("A", "Caja_id"), Comparacion.Igual, New TValue(_Cols.Caja_ID))
                .Where(New TField("A", "Recibo_id"), Comparacion.Igual, New TValue(_Cols.Numero))

                .Where(New TField("A", "Emp_id"), Comparacion.Igual, New TField("B", "Emp_id"))
                .Where(New TField("A", "Suc_id"), Comparacion.Igual, New TField("B", "Suc_id"))
                .Where(New TField("A", "Usuario_id"), Comparacion.Igual, New TField("C", "Usuario_id"))

            End With
            ' A failed Open goes to the logging branch, while a successful Open with zero rows
            ' gives "No hay datos" without logging.
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the row is copied, so the values written below are the
                    ' ones kept.
                    Clear()
                    ' A NULL in any of these columns makes the CLng, CDbl, CDate or CStr
                    ' conversion throw, and the Catch turns that into a False result carrying the
                    ' exception message.
                    _Cols.Empresa = CLng(lQuery.Data.Rows(0)("Cadena_id"))
                    _Cols.Cliente = CLng(lQuery.Data.Rows(0)("Cliente_id"))
                    _Cols.Cobrador = CLng(lQuery.Data.Rows(0)("Cobrador_id"))
                    _Cols.Fecha = CDate(lQuery.Data.Rows(0)("Recibo_Fecha"))
                    _Cols.Monto = CDbl(lQuery.Data.Rows(0)("Recibo_Monto"))
                    _Cols.Saldo = CDbl(lQuery.Data.Rows(0)("Recibo_Saldo"))
                    _Cols.Recibo_Mora = CDbl(lQuery.Data.Rows(0)("Recibo_Mora"))
                    _Cols.Saldo_Anterior = CDbl(lQuery.Data.Rows(0)("Saldo_Anterior"))
                    _Cols.Saldo_Mora_anterior = CDbl(lQuery.Data.Rows(0)("Saldo_Mora_Anterior"))
                    _Cols.Usuario_id = CInt(lQuery.Data.Rows(0)("Usuario_id"))
                    _Cols.Usuario_Nombre = CStr(lQuery.Data.Rows(0)("Usuario_Nombre"))
                    ' New DataSets are created on each call, so tables from an earlier receipt are
                    ' not carried over; each one gets one table from a helper query that reads the
                    ' same _Cols key.
                    _Cols.Detalle = New DataSet
                    _Cols.Pago = New DataSet

                    _Cols.Detalle.Tables.Add(List_Recibo_Documentos())
                    _Cols.Pago.Tables.Add(List_Recibo_Pagos())

                    ' The customer and collector names are read over the second connection, keyed
                    ' by the company (Cadena_Id) plus the IDs stored on the receipt.
                    lQuery_FAS = New TQuery(_Transaccion_FAS.Conexion)
                    lQuery_FAS.Clear()
                    lQuery_FAS.Selected(New TField("A", "Numero"))
                    lQuery_FAS.Selected(New TField("A", "Nombre"))
                    lQuery_FAS.From(New TFrom("CxC_Clientes", "A", True))
                    lQuery_FAS.Where(New TField("A", "Empresa"), Comparacion.Igual, New TValue(_Cols.Empresa))
                    lQuery_FAS.Where(New TField("A", "ID"), Comparacion.Igual, New TValue(_Cols.Cliente))

                    ' These fields are reset before the lookups, so a receipt whose customer is
                    ' absent does not keep the number or names of a previously loaded receipt.
                    _Cols.Cliente_id = 0
                    _Cols.Cliente_Nombre = String.Empty
                    _Cols.Cobrador_Nombre = String.Empty
                    If lQuery_FAS.Open() Then
                        ' If the client or collector is not found, their fields stay
                        ' empty and the method still returns True.
                        If lQuery_FAS.RowCount > 0 Then
                            ' Cliente_id receives the customer's Numero column, while
                            ' _Cols.Cliente keeps the receipt's Cliente_id that served as the
                            ' lookup ID.
                            _Cols.Cliente_id = CInt(lQuery_FAS.Data.Rows(0)("Numero"))
                            _Cols.Cliente_Nombre = CStr(lQuery_FAS.Data.Rows(0)("Nombre"))
                        End If
                    End If

                    ' The same query object is cleared and rebuilt for the agent lookup, which
                    ' reads only Nombre.
                    lQuery_FAS.Clear()
                    lQuery_FAS.Selected(New TField("A", "Nombre"))
                    lQuery_FAS.From(New TFrom("CxC_Agentes", "A", True))
                    lQuery_FAS.Where(New TField("A", "Empresa"), Comparacion.Igual, New TValue(_Cols.Empresa))
                    lQuery_FAS.Where(New TField("A", "ID"), Comparacion.Igual, New TValue(_Cols.Cobrador))
                    If lQuery_FAS.Open() Then
                        If lQuery_FAS.RowCount > 0 Then
                            _Cols.Cobrador_Nombre = CStr(lQuery_FAS.Data.Rows(0)("Nombre"))
                        End If
                    End If

                    Return True
                Else
                    ' On no rows _Cols is reinitialised, so callers must not read header values
                    ' after a False result.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The connection's error text is logged under the "Reimpresion" context and also
                ' kept in _MsgError for the caller.
                Save_Msg(Me, lQuery.MSG_Error, "Reimpresion")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Reimpresion")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the receipt's document lines, with TipoDocDetalle and NumDocDetalle renamed Tipo and
    ''' Numero and a constant NC column of 0 on every row. It returns Nothing when the query fails
    ''' or finds no rows. There is no Try here, so exceptions reach the caller.
    ''' </summary>
    Public Function List_Recibo_Documentos() As DataTable
        Dim lQuery As TQuery
        Dim lTabla As DataTable = Nothing

        lQuery = New TQuery(_Transaccion.Conexion)
        With lQuery
            'CamposC
            .Selected(New TField("A", "TipoDocDetalle", "Tipo"))
            .Selected(New TField("A", "NumDocDetalle", "Numero"))
            .Selected(New TField("A", "Fecha"))
            .Selected(New TField("A", "Abono"))
            .Selected(New TValue(0, "NC"))

            .From(New TFrom("CXC_Recibo_Documentos", "A", True))

            .Where(New TField("A", "Emp_id"), Comparacion.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_id"), Comparacion.Igual, New TValue(_Cols.Sucursal))
            .Where(New TField("A", "Caja_id"), Comparacion.Igual, New TValue(_Cols.Caja_ID))
            ' Uses the same type-2 filter as the header query, so lines belonging to other receipt
            ' types with the same number are excluded.
            .Where(New TField("A", "Tipo_id"), Comparacion.Igual, New TValue(2))
            .Where(New TField("A", "Recibo_id"), Comparacion.Igual, New TValue(_Cols.Numero))

        End With
        If lQuery.Open Then
            If lQuery.RowCount > 0 Then
                lTabla = lQuery.Data
            End If
        End If

        Return lTabla
    End Function

    ''' <summary>
    ''' Returns each payment row's type and total (Pago_Total renamed Total), or Nothing when the
    ''' query fails or finds no rows.
    ''' </summary>
    Public Function List_Recibo_Pagos() As DataTable
        Dim lQuery As TQuery
        Dim lTabla As DataTable = Nothing

        lQuery = New TQuery(_Transaccion.Conexion)
        With lQuery
            'CamposC
            .Selected(New TField("A", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("A", "Pago_Total", "Total"))

            .From(New TFrom("CXC_Recibo_Pago", "A", True))

            ' The key has no Tipo_id condition, so payment rows of every receipt type with this
            ' company, branch, register and number are returned.
            .Where(New TField("A", "Emp_id"), Comparacion.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_id"), Comparacion.Igual, New TValue(_Cols.Sucursal))
            .Where(New TField("A", "Caja_id"), Comparacion.Igual, New TValue(_Cols.Caja_ID))
            .Where(New TField("A", "Recibo_id"), Comparacion.Igual, New TValue(_Cols.Numero))

        End With
        If lQuery.Open Then
            If lQuery.RowCount > 0 Then
                lTabla = lQuery.Data
            End If
        End If

        Return lTabla
    End Function

    ''' <summary>
    ''' Reads the type-3 receipt for the key in _Cols, taking the company from _Cols.Empresa, into
    ''' _Data as one table. pAutorizador_Id and pServicio_Id only supply fallback service names, and
    ''' pAnulacion_Recibo chooses which date is reported.
    ''' </summary>
    Public Function GetReciboServicioExterno(pAutorizador_Id As Integer, pServicio_Id As Integer, pAnulacion_Recibo As Boolean) As Boolean
        Dim lQuery As TQuery

        Try
            ' These stay empty strings when the service lookup fails or finds nothing, and then
            ' serve as the fallback names.
            Dim lTmp_Servicio As String = String.Empty
            Dim lTmp_Servicio_Tipo As String = String.Empty

            'Get Nombre de Servicio
            lQuery = New TQuery(_Transaccion.Conexion)
            With lQuery
                'CamposC
                .Selected(New TField("SE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("SETi", "Tipo_Nombre", "Tipo"))

                .From(New TFrom("Servicio_Externo", "SE", True))
                .From(New TFrom("Servicio_Externo_Tipo", "SETi", True))

                .Where(New TField("SE", "Emp_Id"), Comparacion.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("SE", "Autorizador_Id"), Comparacion.Igual, New TValue(pAutorizador_Id))
                .Where(New TField("SE", "Servicio_Id"), Comparacion.Igual, New TValue(pServicio_Id))
                .Where(New TField("SE", "Emp_Id"), Comparacion.Igual, New TField("SETi", "Emp_Id"))
                .Where(New TField("SE", "Servicio_Tipo"), Comparacion.Igual, New TField("SETi", "Tipo_Id"))

            End With
            ' A failure of this lookup is not reported; the method goes on to the receipt query.
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    lTmp_Servicio = lQuery.Data.Rows(0)("Servicio").ToString
                    lTmp_Servicio_Tipo = lQuery.Data.Rows(0)("Tipo").ToString
                End If
            End If
            lQuery = Nothing

            ' Monto_Cancelado is the amount minus the cash change; for example, Recibo_Monto 100
            ' and Recibo_Cambio_Efectivo 15 give 85.
            Dim lExpOperation As New TExpOperation(New TField("CR", "Recibo_Monto"), OperacionExp.Resta, New TField("CR", "Recibo_Cambio_Efectivo"), "Monto_Cancelado")

            ' The inner join drops the receipt entirely when its customer row is missing, which
            ' leads to the "No hay datos" result.
            Dim lJoin1 As New TJoin(TTipoJoin.Inner, "Cliente", "C", True)
            lJoin1.Where(New TField("CR", "Emp_Id"), Comparacion.Igual, New TField("C", "Emp_Id"))
            lJoin1.Where(New TField("CR", "Cliente_Id"), Comparacion.Igual, New TField("C", "Cliente_Id"))

            ' The left joins keep the receipt when it has no linked external service; the service
            ' and type columns then come back NULL.
            Dim lJoin2 As New TJoin(TTipoJoin.Left, "CxC_Recibo_ServExterno", "CRS", True)
            lJoin2.Where(New TField("CR", "Emp_Id"), Comparacion.Igual, New TField("CRS", "Emp_Id"))
            lJoin2.Where(New TField("CR", "Suc_Id"), Comparacion.Igual, New TField("CRS", "Suc_Id"))
            lJoin2.Where(New TField("CR", "Caja_Id"), Comparacion.Igual, New TField("CRS", "Caja_Id"))
            lJoin2.Where(New TField("CR", "Recibo_Id"), Comparacion.Igual, New TField("CRS", "Recibo_Id"))
            lJoin2.Where(New TField("CR", "Tipo_Id"), Comparacion.Igual, New TField("CRS", "Tipo_Id"))

            Dim lJoin3 As New TJoin(TTipoJoin.Left, "Servicio_Externo", "SE", True)
            lJoin3.Where(New TField("CRS", "Emp_Id"), Comparacion.Igual, New TField("SE", "Emp_Id"))
            lJoin3.Where(New TField("CRS", "Autorizador_Id"), Comparacion.Igual, New TField("SE", "Autorizador_Id"))
            lJoin3.Where(New TField("CRS", "Servicio_Id"), Comparacion.Igual, New TField("SE", "Servicio_Id"))

            Dim lJoin4 As New TJoin(TTipoJoin.Left, "Servicio_Externo_Tipo", "SETi", True)
            lJoin4.Where(New TField("SE", "Emp_Id"), Comparacion.Igual, New TField("SETi", "Emp_Id"))
            lJoin4.Where(New TField("SE", "Servicio_Tipo"), Comparacion.Igual, New TField("SETi", "Tipo_Id"))

            lQuery = New TQuery(_Transaccion.Conexion)
            With lQuery
                'CamposC
                If pAnulacion_Recibo Then
                    .Selected(New TField("CR", "Recibo_Fecha_Anula", "Fecha"))
                Else
                    .Selected(New TField("CR", "Recibo_Fecha", "Fecha"))
                End If

                .Selected(New TField("CR", "Cliente_Id", "Cliente"))
                .Selected(New TField("C", "Cliente_Nombre", "Nombre"))
                .Selected(New TField("CR", "Suc_Id", "Sucursal"))
                .Selected(New TField("CR", "Caja_Id", "Caja"))
                .Selected(New TField("CR", "Recibo_Id", "Recibo"))
                ' TIsNull substitutes the names found by the first query when the joins give NULL.
                ' For example, a receipt without a CxC_Recibo_ServExterno row shows the type and
                ' service named by pAutorizador_Id and pServicio_Id.
                .Selected(New TIsNull(New TField("SETi", "Tipo_Nombre", "Tipo"), New TValue(lTmp_Servicio_Tipo), "Tipo"))
                .Selected(New TIsNull(New TField("SE", "Servicio_Nombre", "Servicio"), New TValue(lTmp_Servicio), "Servicio"))
                .Selected(New TField("CR", "Recibo_Monto", "Monto"))
                .Selected(lExpOperation)
                .Selected(New TField("CR", "Recibo_Cambio_Efectivo", "Cambio"))
                .Selected(New TField("CR", "Recibo_FP_Efectivo", "Efectivo"))
                .Selected(New TField("CR", "Recibo_FP_Tarjeta", "Tarjeta"))
                .Selected(New TField("CR", "Recibo_FP_Cheque", "Cheque"))
                .Selected(New TField("CR", "Recibo_Estado", "Estado"))
                .Selected(New TField("CR", "Recibo_Servicio_Externo", "Servicio_Externo"))
                .Selected(New TField("CR", "Recibo_Tipo_Cambio", "Tipo_Cambio"))

                .From(New TFrom("CxC_Recibo", "CR", True))
                .From(lJoin1)
                .From(lJoin2)
                .From(lJoin3)
                .From(lJoin4)

                .Where(New TField("CR", "Emp_Id"), Comparacion.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("CR", "Suc_Id"), Comparacion.Igual, New TValue(_Cols.Sucursal))
                .Where(New TField("CR", "Caja_Id"), Comparacion.Igual, New TValue(_Cols.Caja_ID))
                .Where(New TField("CR", "Recibo_Id"), Comparacion.Igual, New TValue(_Cols.Numero))
                ' Only type-3 receipts are read here, unlike the type-2 reprint path.
                .Where(New TField("CR", "Tipo_Id"), Comparacion.Igual, New TValue(3))

            End With
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result table is added to _Data.
                    Clear()
                    _Data.Tables.Add(lQuery.Data)
                    Return True
                Else
                    ' On no rows _Cols is reinitialised, just as in the reprint path.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The error is logged under the "GetReciboServicioExterno" context and also kept
                ' in _MsgError.
                Save_Msg(Me, lQuery.MSG_Error, "GetReciboServicioExterno")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "GetReciboServicioExterno")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
