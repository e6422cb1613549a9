' Builds the data for an external-service payment receipt by joining the receipt, the collecting
' vendor, the external-service detail row and several lookup tables. The rows are filtered by the
' receipt key held in _Cols: company, branch, cash register, number and type. Both functions
' follow the same contract. When rows are found, the class's data set is cleared and the single
' result table is added, with _Eof set to False. When no rows are found, _Eof is set to True,
' _MsgError is set and _Cols is reset. Any query failure or exception is logged through
' Metodos.Save_Msg, copied to _MsgError, and the function returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TCXCRecibo
    Inherits TManagerTable

    ''' <summary>
    ''' Runs in two steps. A configuration query first decides where the Terminal column comes from,
    ''' then the main query fetches the receipt row. pReimpresion only changes which date is
    ''' returned as Fecha.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Alo(pReimpresion As Boolean) As Boolean
        Try
            ' These defaults stand when the configuration query fails to open or returns nothing.
            ' In that case Terminal is read from the Autorizador_Servicio join, not from a
            ' per-chain value.
            Dim Config_CadenaAutoriza As Boolean = False
            Dim Config_NumeroTerminal As Integer = 0
            Dim Consulta As WELVAVEX.AccesoDatos.TQuery
            ' Links the receipt's external-service row to its branch and authorizer service. It
            ' then reaches the authorizer-by-chain row whose Cadena_Id equals the branch's chain,
            ' so the terminal setting depends on which chain the branch belongs to.
            Dim Conf As New TQuery(_Transaccion.Conexion)

            With Conf
                .Selected(New TField("ASE", "Autorizador_Parametrizacion_Cadena", "Parametrizacion_Cadena"))
                .Selected(New TField("ASxC", "AxC_Terminal", "Terminal"))
                .From(New TFrom("CxC_Recibo_ServExterno", "CRS", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Autorizador_Servicio", "ASe", True))
                .From(New TFrom("Autorizador_Servicio_x_Cadena", "ASxC", True))
                .Where(New TField("CRS", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("CRS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                .Where(New TField("CRS", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
                .Where(New TField("CRS", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))
                .Where(New TField("CRS", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("CRS", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("CRS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("CRS", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASe", "Emp_Id"))
                .Where(New TField("CRS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASe", "Autorizador_Id"))
                .Where(New TField("ASe", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Emp_Id"))
                .Where(New TField("ASe", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Autorizador_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Cadena_Id"))
                ' A failed Open here raises nothing and the defaults above are kept. Only the main
                ' query turns a failed Open into an error.
                If .Open Then
                    If .RowCount > 0 Then
                        ' Only the first row is read. A null Parametrizacion_Cadena or Terminal
                        ' makes CBool or CInt throw, and the outer Catch then returns False
                        ' without running the main query.
                        Config_CadenaAutoriza = CBool(.Data.Rows(0)("Parametrizacion_Cadena"))
                        Config_NumeroTerminal = CInt(.Data.Rows(0)("Terminal"))
                    End If
                End If
            End With

            Consulta = New TQuery(_Transaccion.Conexion)

            With Consulta
                .Selected(New TField("CCR", "Suc_Id", "Sucursal"))
                .Selected(New TField("CCR", "Caja_Id", "Caja"))
                .Selected(New TField("CCR", "Recibo_Id", "Numero"))
                .Selected(New TField("RSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("RSE", "Servicio_Nombre", "Servicio"))
                ' A reprint shows the receipt's own date from CxC_Recibo. A first print shows the
                ' external transaction date. Both are aliased Fecha, so the consumer of the table
                ' sees one column either way.
                If pReimpresion Then
                    .Selected(New TField("CCR", "Recibo_Fecha", "Fecha"))
                Else
                    .Selected(New TField("RSE", "FechaTransaccion", "Fecha"))
                End If
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("RSE", "Recibo_Servicio_Externo", "Documento"))
                .Selected(New TField("RSE", "pReferencia", "Telefono"))
                .Selected(New TField("RSE", "NumAutorizacion", "Llave"))
                .Selected(New TField("RSE", "pMonto", "Monto"))
                ' For example, if the chain flag is True and its terminal is 12, every row carries
                ' the constant 12 as Terminal. Otherwise Terminal is Autorizador_Terminal from the
                ' ATS join.
                If Config_CadenaAutoriza Then
                    .Selected(New TValue(Config_NumeroTerminal, "Terminal"))
                Else
                    .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                End If
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' A constant column tagging each returned row with the text Recibo under the name
                ' Identificador.
                .Selected(New TValue("Recibo", "Identificador"))

                ' These tables are joined only through the Where equalities below. If any related
                ' row is missing (vendor, service detail, authorizer or service), the receipt
                ' drops out and the empty-result branch runs.
                .From(New TFrom("CxC_Recibo", "CCR", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("CxC_Recibo_ServExterno", "RSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                ' The receipt's collector id is matched against Vendedor_Id, so the Vendedor
                ' columns describe the collector.
                .Where(New TField("CCR", "Cobrador_id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                ' The service detail row must match all five receipt key parts, which ties it to
                ' exactly this receipt.
                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("RSE", "Emp_Id"))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TField("RSE", "Suc_Id"))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TField("RSE", "Caja_Id"))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Recibo_Id"))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Tipo_Id"))

                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))

                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("RSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))

                ' Results handling: rows found replace the current data, zero rows reset the
                ' state, and a query that cannot open is turned into an exception.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the add so an earlier loaded table does not remain
                        ' next to the new one. The query's own Data table is added as it is.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        ' The empty result is reported as a False return with a message rather
                        ' than an error. _Cols.Initialize also clears the key fields that were
                        ' used for this lookup.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' Throwing here sends query failures through the same Catch as other errors,
                    ' so they are logged and surfaced in _MsgError.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The method name is passed so logged messages can be traced to this routine before
            ' the message is copied to _MsgError.
            Metodos.Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_Alo")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A single query with no configuration step and no reprint switch, so Fecha is always the
    ''' external transaction date. It adds agency, message, bill number, period, due date, customer,
    ''' concepts, currency, exchange rate, chain identity and the special-print flag.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_BN() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            With Consulta
                .Selected(New TField("CCR", "Suc_Id", "Sucursal"))
                .Selected(New TField("CCR", "Caja_Id", "Caja"))
                .Selected(New TField("CCR", "Recibo_Id", "Numero"))
                ' Documento is read from CxC_Recibo here, whereas the other function reads it from
                ' the external-service row.
                .Selected(New TField("CCR", "Recibo_Servicio_Externo", "Documento"))
                .Selected(New TField("RSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("RSE", "Servicio_Agencia", "Agencia"))
                .Selected(New TField("RSE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("RSE", "FechaTransaccion", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("RSE", "Mensaje", "Mensaje"))
                .Selected(New TField("RSE", "pReferencia", "Telefono"))
                .Selected(New TField("RSE", "NumAutorizacion", "Llave"))
                .Selected(New TField("RSE", "pMonto", "Monto"))
                ' Servicio_Externo supplies the service company name, the footer legend and the
                ' special-print flag for this receipt's service.
                .Selected(New TField("SE", "Servicio_Empresa_Servicio_Nombre", "Empresa"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' The lookup-key name comes from Servicio_Externo_Llave_Consulta. It is matched
                ' below on company, authorizer, service and the key id stored on the
                ' external-service row.
                .Selected(New TField("SELC", "Servicio_Llave_Nombre", "Llave_Consulta"))
                .Selected(New TField("RSE", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("RSE", "Servicio_Recibo_Periodo", "Periodo"))
                .Selected(New TField("RSE", "Servicio_Recibo_Vencimiento", "Vencimiento"))
                .Selected(New TField("RSE", "Servicio_Recibo_Cliente", "Cliente"))
                .Selected(New TField("RSE", "Servicio_Recibo_Conceptos_Informativos", "Conceptos_Informativos"))
                .Selected(New TField("RSE", "Servicio_Recibo_Conceptos_Pagos", "Conceptos_Pagos"))
                .Selected(New TField("RSE", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("RSE", "Recibo_Moneda_Tipo_Cambio", "Tipo_Cambio"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))
                .Selected(New TField("SE", "Servicio_Impresion_Especial", "Impresion_Especial"))

                .From(New TFrom("CxC_Recibo", "CCR", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("CxC_Recibo_ServExterno", "RSE", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                ' Sucursal and Cadena are joined only so the branch's chain can supply its name,
                ' legal id and business name.
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "SELC", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Cadena", "C", True))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                ' As in the other function, the collector on the receipt is resolved against the
                ' vendor table.
                .Where(New TField("CCR", "Cobrador_id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("RSE", "Emp_Id"))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TField("RSE", "Suc_Id"))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TField("RSE", "Caja_Id"))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Recibo_Id"))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Tipo_Id"))

                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("RSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))

                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SELC", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SELC", "Autorizador_Id"))
                .Where(New TField("RSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Id"))
                ' Servicio_Llave_Consulta on the external-service row selects which of the
                ' service's lookup keys is named. If no key row matches, the whole receipt is
                ' dropped.
                .Where(New TField("RSE", "Servicio_Llave_Consulta"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Llave_Id"))

                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                ' The receipt's branch leads to its chain through Sucursal.Cadena_Id.
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))

                ' Same outcome handling as the other function: replace the data on rows, reset on
                ' none, and throw the query's error message when it cannot open.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clearing first keeps the data set holding only this result table.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' Resetting _Cols after an empty result means the caller must set the
                        ' receipt key again before retrying.
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' The query's own error text becomes the exception message, which the Catch
                    ' logs and stores.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' Logged under this function's name, then copied to _MsgError so callers can read why
            ' False was returned.
            Metodos.Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_BN")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
