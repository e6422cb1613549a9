' Reloads a return document so it can be reprinted. It first tries the ticket tables and falls
' back to the invoice tables, running the header, detail, service, tax, tax subtotal and
' observation loaders against whichever set answers. It then reads the Factura_Devolucion row that
' links the return to its original sale, completes that sale's electronic folio when the stored
' one is short, and builds a label, a formatted number and the original sale date into
' _RegFactura. Any exception is logged with Save_Msg and its message kept in _MsgError. The result
' is True only when every step found its rows.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazConta.TConta
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.ASIENTOSLDCOM
Imports Neodynamic.WinControls.BarcodeProfessional
Imports NReco.PdfGenerator

Partial Public Class TDevolucion
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True when the return and its original sale data were loaded into _RegFactura.
    ''' Returns False when the header is not found in either table set, when there is no link row,
    ''' or when the sale date cannot be found.
    ''' </summary>
    Public Function ReImprimir() As Boolean
        Dim Ok As Boolean = False
        ' This stays empty when the sale subtype is not TQ, FA or CO, so the stored text is then
        ' just the folio with no prefix.
        Dim estadoFacturaElectronica = ""
        Try

            ' Ticket tables are tried first. The invoice tables are only consulted when no ticket
            ' header matches. The result of Consulta_Detalle is not checked on either path.
            If Consulta_Encabezado("Ticket_Encabezado") Then

                Consulta_Detalle("Ticket_Detalle")

                ' A loader returning False with an empty _MsgError is taken as having nothing to
                ' load and is not an error. Only a non-empty message aborts, by throwing into the
                ' Catch below.
                If Not Carga_Servicios_Reimpresion("Ticket_Detalle_Servicio") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If

                If Not Carga_Impuesto_Reimpresion("Ticket") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If

                If Not Carga_Impuesto_Subtotal_Reimpresion("Ticket") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If

                If Not Carga_Observaciones_Reimpresion("Ticket_Detalle_Observacion") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If

                Ok = True

            Else
                ' The message left by the failed ticket header lookup is cleared here. Without
                ' this, an invoice-path loader that simply finds no rows would see the old text in
                ' _MsgError and throw.
                _MsgError = ""
                If Consulta_Encabezado("Factura_Encabezado") Then

                    Consulta_Detalle("Factura_Detalle")

                    If Not Carga_Servicios_Reimpresion("Factura_Detalle_Servicio") Then
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    If Not Carga_Impuesto_Reimpresion("Factura") Then
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    If Not Carga_Impuesto_Subtotal_Reimpresion("Factura") Then
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    If Not Carga_Observaciones_Reimpresion("Factura_Detalle_Observacion") Then
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    Ok = True

                End If

            End If

            If Ok Then
                ' Link row from Factura_Devolucion, keyed by company, the document type from
                ' _Cols, branch, register and the return id held in _RegFactura.Factura_Id. It
                ' yields the original sale's identifiers, folio and subtype.
                Dim Q1 As New TQuery(_Transaccion.Conexion)
                Q1.Selected(New TField("A", "Emp_id"))
                Q1.Selected(New TField("A", "TipoDoc_id"))
                Q1.Selected(New TField("A", "Suc_Factura"))
                Q1.Selected(New TField("A", "Caja_Factura"))
                Q1.Selected(New TField("A", "Factura_id"))
                Q1.Selected(New TField("A", "Factura_Numero"))
                Q1.Selected(New TField("A", "TipoDoc_Factura"))
                Q1.Selected(New TField("A", "Serie_id_Factura"))
                Q1.Selected(New TField("A", "Factura_Folio_Electronico"))
                Q1.Selected(New TField("A", "Factura_SubDoc_Tipo_Consecutivo"))
                Q1.From(New TFrom("Factura_Devolucion", "A", True))
                Q1.Where(New TField("A", "Emp_Id"), , New TValue(_RegFactura.Emp_Id))
                Q1.Where(New TField("A", "TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
                Q1.Where(New TField("A", "Suc_Id"), , New TValue(_RegFactura.Suc_Id))
                Q1.Where(New TField("A", "Caja_Id"), , New TValue(_RegFactura.Caja_Id))
                Q1.Where(New TField("A", "Devolucion_Id"), , New TValue(_RegFactura.Factura_Id))
                If Q1.Open Then
                    If Q1.RowCount > 0 Then
                        ' A folio under 20 characters is treated as incomplete, and a DBNull value
                        ' gives length 0 here. The folio and subtype are then fetched from the
                        ' sale header, invoice first and then ticket, and written into Q1's
                        ' in-memory row only.
                        If Q1.Data.Rows(0).Item("Factura_Folio_Electronico").ToString.Length < 20 Then
                            Dim QElect As New TQuery(_Transaccion.Conexion)
                            QElect.Selected(New TField("A", "Factura_Folio_Electronico"))
                            QElect.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                            QElect.From(New TFrom("Factura_Encabezado", "A", True))
                            QElect.Where(New TField("A", "Emp_Id"), , New TValue(Q1.Data.Rows(0).Item("Emp_Id")))
                            QElect.Where(New TField("A", "TipoDoc_id"), , New TValue(Q1.Data.Rows(0).Item("TipoDoc_Factura")))
                            QElect.Where(New TField("A", "Suc_Id"), , New TValue(Q1.Data.Rows(0).Item("Suc_Factura")))
                            QElect.Where(New TField("A", "Caja_Id"), , New TValue(Q1.Data.Rows(0).Item("Caja_Factura")))
                            QElect.Where(New TField("A", "Factura_id"), , New TValue(Q1.Data.Rows(0).Item("Factura_id")))
                            If QElect.Open Then
                                If QElect.RowCount > 0 Then
                                    Q1.Data.Rows(0).Item("Factura_Folio_Electronico") = QElect.Data.Rows(0).Item("Factura_Folio_Electronico")
                                    Q1.Data.Rows(0).Item("Factura_SubDoc_Tipo_Consecutivo") = QElect.Data.Rows(0).Item("SubDoc_Tipo_Consecutivo")
                                Else
                                    ' Clear resets the query so it can be rebuilt against
                                    ' Ticket_Encabezado with the same keys. If neither header has
                                    ' the sale, Q1 keeps its short folio.
                                    QElect.Clear()
                                    QElect.Selected(New TField("A", "Factura_Folio_Electronico"))
                                    QElect.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                                    QElect.From(New TFrom("Ticket_Encabezado", "A", True))
                                    QElect.Where(New TField("A", "Emp_Id"), , New TValue(Q1.Data.Rows(0).Item("Emp_Id")))
                                    QElect.Where(New TField("A", "TipoDoc_id"), , New TValue(Q1.Data.Rows(0).Item("TipoDoc_Factura")))
                                    QElect.Where(New TField("A", "Suc_Id"), , New TValue(Q1.Data.Rows(0).Item("Suc_Factura")))
                                    QElect.Where(New TField("A", "Caja_Id"), , New TValue(Q1.Data.Rows(0).Item("Caja_Factura")))
                                    QElect.Where(New TField("A", "Factura_id"), , New TValue(Q1.Data.Rows(0).Item("Factura_id")))
                                    If QElect.Open Then
                                        If QElect.RowCount > 0 Then
                                            Q1.Data.Rows(0).Item("Factura_Folio_Electronico") = QElect.Data.Rows(0).Item("Factura_Folio_Electronico")
                                            Q1.Data.Rows(0).Item("Factura_SubDoc_Tipo_Consecutivo") = QElect.Data.Rows(0).Item("SubDoc_Tipo_Consecutivo")

                                        End If
                                    End If
                                End If
                            End If

                        End If
                        ' The subtype picks the label prefix. For example, "TQ" with folio F
                        ' stores "Tiquete Electrónico: F" in Factura_Electronica_Devolucion.
                        If Q1.Data.Rows(0).Item("Factura_SubDoc_Tipo_Consecutivo") = "TQ" Then
                            estadoFacturaElectronica = "Tiquete Electrónico: "
                        ElseIf Q1.Data.Rows(0).Item("Factura_SubDoc_Tipo_Consecutivo") = "FA" Then
                            estadoFacturaElectronica = "Factura Electrónica: "
                        ElseIf Q1.Data.Rows(0).Item("Factura_SubDoc_Tipo_Consecutivo") = "CO" Then
                            estadoFacturaElectronica = "Contingencia: "
                        End If
                        _RegFactura.Factura_Electronica_Devolucion = estadoFacturaElectronica + Q1.Data.Rows(0).Item("Factura_Folio_Electronico")
                        _RegFactura.Caja_Devolucion = Q1.Data.Rows(0).Item("Caja_Factura")
                        _RegFactura.Factura_Devolucion_Numero = Q1.Data.Rows(0).Item("Factura_Numero")
                        'Numero de Factura
                        _RegFactura.Factura_Devolucion = Format(Q1.Data.Rows(0).Item("Suc_Factura"), "000") + "-" + Format(Q1.Data.Rows(0).Item("Caja_Factura"), "00") + "-" + Format(Q1.Data.Rows(0).Item("Factura_id"), "0000000")

                        ' TipoDoc_id and Factura_Serie_id in _RegFactura are overwritten with the
                        ' original sale's values. From here on they describe the sale, not the
                        ' return; the return's type was taken from _Cols above.
                        _RegFactura.TipoDoc_id = Q1.Data.Rows(0).Item("TipoDoc_Factura")
                        _RegFactura.Factura_Serie_id = Q1.Data.Rows(0).Item("Serie_id_Factura")

                        'Buscando Fecha Real Factura
                        Dim QTiquete3 As New TQuery(_Transaccion.Conexion)
                        QTiquete3.Selected(New TField("A", "Factura_Fecha"))
                        QTiquete3.From(New TFrom("Ticket_Encabezado", "A", True))
                        QTiquete3.Where(New TField("A", "Emp_Id"), , New TValue(_RegFactura.Emp_Id))
                        QTiquete3.Where(New TField("A", "TipoDoc_id"), , New TValue(Q1.Data.Rows(0).Item("TipoDoc_Factura")))
                        QTiquete3.Where(New TField("A", "Suc_Id"), , New TValue(Q1.Data.Rows(0).Item("Suc_Factura")))
                        QTiquete3.Where(New TField("A", "Caja_Id"), , New TValue(Q1.Data.Rows(0).Item("Caja_Factura")))
                        QTiquete3.Where(New TField("A", "Factura_Id"), , New TValue(Q1.Data.Rows(0).Item("Factura_id")))
                        If QTiquete3.Open = False Then
                            Throw New Exception(QTiquete3.MSG_Error)
                        End If
                        If QTiquete3.RowCount > 0 Then
                            _RegFactura.Factura_Devolucion_Fecha = QTiquete3.Data.Rows(0).Item("Factura_Fecha")

                            ' Ok set here and again after the If, so every path that finds a date
                            ' ends with True.
                            Ok = True
                        Else
                            ' The date query is reset and rebuilt against Factura_Encabezado with
                            ' the same keys.
                            QTiquete3.Clear()
                            QTiquete3.Selected(New TField("A", "Factura_Fecha"))
                            QTiquete3.From(New TFrom("Factura_Encabezado", "A", True))
                            QTiquete3.Where(New TField("A", "Emp_Id"), , New TValue(_RegFactura.Emp_Id))
                            QTiquete3.Where(New TField("A", "TipoDoc_id"), , New TValue(Q1.Data.Rows(0).Item("TipoDoc_Factura")))
                            QTiquete3.Where(New TField("A", "Suc_Id"), , New TValue(Q1.Data.Rows(0).Item("Suc_Factura")))
                            QTiquete3.Where(New TField("A", "Caja_Id"), , New TValue(Q1.Data.Rows(0).Item("Caja_Factura")))
                            QTiquete3.Where(New TField("A", "Factura_Id"), , New TValue(Q1.Data.Rows(0).Item("Factura_id")))
                            If QTiquete3.Open = False Then
                                Throw New Exception(QTiquete3.MSG_Error)
                            End If
                            If QTiquete3.RowCount > 0 Then
                                _RegFactura.Factura_Devolucion_Fecha = QTiquete3.Data.Rows(0).Item("Factura_Fecha")

                                Ok = True
                            Else
                                ' Leaves immediately when the sale date exists in neither header.
                                ' _MsgError is not set on this path, so the caller gets False
                                ' without a message.
                                Return False
                            End If
                        End If

                        Ok = True
                    Else
                        ' No link row for this return gives False with no message.
                        Ok = False
                    End If
                Else
                    ' A failed open of the link query is logged under "Reimprimir", and its error
                    ' text is kept for the caller.
                    Save_Msg(Me, Q1.MSG_Error, "Reimprimir")
                    _MsgError = Q1.MSG_Error
                    Ok = False
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged and its message stored in _MsgError. Ok is set to False so
            ' an incomplete record is not reported as loaded.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Ok = False
        End Try

        ' Ok is True only when a header was found, the link row exists and the sale date was
        ' found.
        Return Ok
    End Function

End Class
