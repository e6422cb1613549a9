' Builds the data behind printed receipts for external-service payments and writes the service
' detail row that those prints read back. The two print functions each join CxC_Recibo with
' Vendedor, CxC_Recibo_ServExterno, Autorizador_Servicio and Servicio_Externo for the single
' receipt keyed by _Cols. On success they put the result table into _Data and set _Eof. On failure
' they report through _MsgError and a False return instead of throwing. InsertReciboServExterno
' stores the CxC_Recibo_ServExterno row; it must be written with the same company, branch,
' register, receipt and type keys as the CxC_Recibo row, or the print queries find nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TCXCRecibo
    Inherits TManagerTable


#Region "Impresión Recibos"

#Region "Recibo Servicio Externo"

    ''' <summary>
    ''' Returns True only when the receipt key in _Cols matches at least one joined row; the
    ''' result's columns carry the aliases given in Selected, which the printing side reads by name.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_TeleDolar(ByVal pReimpresion As Boolean) As Boolean
        Try
            Dim MiQuery As New TQuery(_Transaccion.Conexion)


            With MiQuery
                .Selected(New TField("CCR", "Suc_Id", "Sucursal"))
                .Selected(New TField("CCR", "Caja_Id", "Caja"))
                .Selected(New TField("CCR", "Recibo_Id", "Numero"))
                .Selected(New TField("RSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("RSE", "Servicio_Nombre", "Servicio"))
                ' Both branches alias the date as Fecha, so consumers see one column whichever
                ' source is used: a reprint shows the receipt's own Recibo_Fecha, and a first
                ' print shows the service's FechaTransaccion.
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
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' Constant column: every row gets the literal "Recibo" under the name
                ' Identificador.
                .Selected(New TValue("Recibo", "Identificador"))

                .From(New TFrom("CxC_Recibo", "CCR", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("CxC_Recibo_ServExterno", "RSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))

                ' These five filters pin the query to one receipt, using the key values already
                ' loaded into _Cols; they must be set before calling.
                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo))

                'Relaciones de Vendedor 
                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                ' The joins are plain equality filters, so a receipt whose Cobrador_id has no
                ' Vendedor row in the same company returns no rows and ends as "No hay datos", not
                ' as an error.
                .Where(New TField("CCR", "Cobrador_id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                'Relaciones de Servicio Externo
                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("RSE", "Emp_Id"))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TField("RSE", "Suc_Id"))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TField("RSE", "Caja_Id"))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Recibo_Id"))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("RSE", "Tipo_Id"))

                ' Autorizador_Servicio is matched on company and authorizer only, so each such row
                ' for that pair yields its own result row.
                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))

                ' Servicio_Externo is matched on company, authorizer and service, which supplies
                ' the footer text (Leyenda) for the printed service.
                .Where(New TField("RSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("RSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("RSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))

                ' Open failing is turned into an exception so the Catch below logs it; an empty
                ' result is handled here without logging.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        ' Clear runs before the new table is attached to _Data, so the data held
                        ' afterwards comes from this query.
                        Clear()

                        _Data.Tables.Add(.Data)

                        Return True
                    Else
                        ' The no-rows case returns False with _Eof True and resets _Cols, so the
                        ' caller can tell "not found" apart from a query error, where _Eof is left
                        ' unchanged.
                        _Eof = True
                        _MsgError = "No hay datos"

                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With
        Catch ex As Exception
            ' Save_Msg records the error together with the method name; the message is also kept
            ' in _MsgError for the caller.
            Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_TeleDolar")

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same receipt lookup, joins and result handling as the TeleDolar variant, but with a
    ''' different column set: no Telefono or Llave, and added currency and exchange-rate columns.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Local(ByVal pReimpresion As Boolean) As Boolean
        Try
            Dim MiQuery As New TQuery(_Transaccion.Conexion)

            With MiQuery
                .Selected(New TField("CCR", "Suc_Id", "Sucursal"))
                .Selected(New TField("CCR", "Caja_Id", "Caja"))
                .Selected(New TField("CCR", "Recibo_Id", "Numero"))
                .Selected(New TField("RSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("RSE", "Servicio_Nombre", "Servicio"))

                If pReimpresion Then
                    .Selected(New TField("CCR", "Recibo_Fecha", "Fecha"))
                Else
                    .Selected(New TField("RSE", "FechaTransaccion", "Fecha"))
                End If


                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("RSE", "Recibo_Servicio_Externo", "Documento"))
                .Selected(New TField("RSE", "pMonto", "Monto"))
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TValue("Recibo", "Identificador"))
                ' Constant 0 under Requiere_WebServices, so every row of this variant carries that
                ' flag with the same value.
                .Selected(New TValue(0, "Requiere_WebServices"))
                ' Moneda and Tipo_Cambio come from the values stored by InsertReciboServExterno
                ' (ReciboMoneda and ReciboTipoCambio in its input).
                .Selected(New TField("RSE", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("RSE", "Recibo_Moneda_Tipo_Cambio", "Tipo_Cambio"))

                .From(New TFrom("CxC_Recibo", "CCR", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("CxC_Recibo_ServExterno", "RSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))


                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("CCR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("CCR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                .Where(New TField("CCR", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                .Where(New TField("CCR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo))

                'Relaciones de Vendedor 
                .Where(New TField("CCR", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("CCR", "Cobrador_id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                'Relaciones de Servicio Externo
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

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False

                        Clear()

                        _Data.Tables.Add(.Data)

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"

                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With
        Catch ex As Exception
            ' Errors are logged under this method's name, so log entries show which variant
            ' failed.
            Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_Local")

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of pReciboServExterno into CxC_Recibo_ServExterno through the class's
    ''' transaction connection; input column names differ from the table's, and the mapping below is
    ''' the only place they are paired.
    ''' </summary>
    Public Function InsertReciboServExterno(ByVal pReciboServExterno As DataTable) As Boolean
        Try
            ' A Nothing or empty table skips the insert and still returns True, so the caller gets
            ' no signal that nothing was written.
            If Not IsNothing(pReciboServExterno) Then
                If pReciboServExterno.Rows.Count > 0 Then

                    ' Only row 0 is read; any further rows are ignored.
                    Dim iRow As DataRow = pReciboServExterno.Rows(0)

                    Dim MyInsert As New TInsert(Me._Transaccion.Conexion)
                    With MyInsert
                        .Clear()
                        .Table = "CxC_Recibo_ServExterno"

                        .Into("Emp_Id", New TValue(iRow("Emp_Id")))
                        .Into("Suc_Id", New TValue(iRow("Suc_Id")))
                        .Into("Caja_Id", New TValue(iRow("Caja_Id")))
                        ' The receipt number comes from the input's Factura_id and the type from
                        ' TipoDoc_Id; these must equal the CxC_Recibo keys for the print joins to
                        ' match. For example, Factura_id 1500 with TipoDoc_Id 3 is found only by a
                        ' print call whose _Cols.Numero is 1500 and _Cols.Tipo is 3.
                        .Into("Recibo_Id", New TValue(iRow("Factura_id")))
                        .Into("Tipo_Id", New TValue(iRow("TipoDoc_Id")))

                        .Into("Servicio_Id", New TValue(iRow("Servicio_Id")))
                        .Into("Servicio_Nombre", New TValue(iRow("Servicio_Nombre")))
                        .Into("Autorizador_Id", New TValue(iRow("Autorizador_id")))
                        .Into("FechaTransaccion", New TValue(iRow("pFecha")))

                        .Into("Articulo_Id", New TValue(iRow("Articulo_Id")))
                        .Into("Articulo_Nombre", New TValue(iRow("Articulo_Nombre")))

                        .Into("pMonto", New TValue(iRow("pMonto")))

                        .Into("pApMaterno", New TValue(iRow("pApMaterno")))
                        .Into("pSKU", New TValue(iRow("pSKU")))

                        .Into("pTipoMensaje", New TValue(iRow("pTipoMensaje")))
                        .Into("pTipoServicio", New TValue(iRow("pTipoServicio")))
                        .Into("rCodigoRespuesta", New TValue(iRow("rCodigoRespuesta")))

                        .Into("Proveedor", New TValue(iRow("Proveedor")))
                        .Into("NumAutorizacion", New TValue(iRow("NumAutorizacion")))
                        .Into("Mensaje", New TValue(iRow("Mensaje")))

                        .Into("pReferencia", New TValue(iRow("pReferencia")))
                        .Into("Comision", New TValue(iRow("Comision")))

                        .Into("Servicio_Codigo_Externo", New TValue(iRow("CodigoExterno")))
                        .Into("Servicio_Agencia", New TValue(iRow("ServicioAgencia")))
                        .Into("Servicio_Empresa", New TValue(iRow("ServicioEmpresa")))
                        .Into("Servicio_Llave_Consulta", New TValue(iRow("ServicioTipoLlave")))

                        .Into("Servicio_Recibo_Cliente", New TValue(iRow("ReciboCliente")))
                        .Into("Servicio_Recibo_Numero", New TValue(iRow("ReciboNumFactura")))
                        .Into("Servicio_Recibo_Periodo", New TValue(iRow("ReciboPeriodo")))
                        .Into("Servicio_Recibo_Vencimiento", New TValue(iRow("ReciboFechaVencimiento")))
                        .Into("Servicio_Recibo_Conceptos_Informativos", New TValue(iRow("ReciboConcInformativos")))
                        .Into("Servicio_Recibo_Conceptos_Pagos", New TValue(iRow("ReciboConcPago")))
                        .Into("Servicio_Recibo_Consecutivo", New TValue(iRow("ReciboValorRecibo")))
                        .Into("Servicio_Recibo_Moneda", New TValue(iRow("ReciboMoneda")))
                        .Into("Servicio_Recibo_Estado", New TValue(iRow("ReciboEstado")))

                        ' FacturaServExterno is stored as Recibo_Servicio_Externo, which the print
                        ' functions return as Documento.
                        .Into("Recibo_Servicio_Externo", New TValue(iRow("FacturaServExterno")))

                        .Into("Recibo_Moneda_Tipo_Cambio", New TValue(iRow("ReciboTipoCambio")))

                        ' A missing input column makes iRow(...) throw before this point; both
                        ' that and a failed Execute end in the Catch.
                        If Not .Execute Then
                            Throw New Exception(.MSG_Error)
                        End If
                    End With

                End If
            End If

            Return True
        Catch ex As Exception
            ' Unlike the print functions, this path does not call Save_Msg; the error is only kept
            ' in _MsgError, prefixed with "ServExterno ".
            _MsgError = "ServExterno " & ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
