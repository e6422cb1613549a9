' Loads the print data for the external-service lines of one sale document into this object's data
' set. Two queries with the same shape are built, one over the ticket tables and one over the
' invoice tables. Both are filtered by the company, document type, branch, register and number
' held in _Cols, and each links its header to the seller, its external-service detail lines, the
' service authorizer and the external-service catalog. The two queries are combined through
' TUnion, and the resulting table replaces the earlier contents only when at least one row comes
' back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros

Partial Public Class TFactura
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True when rows were found and loaded. It returns False when nothing matched or when
    ''' any step failed; in the failure case the error text is saved through MENSAJES instead of
    ''' being raised to the caller.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Local() As Boolean
        Try
            'Ticket
            Dim Tij_Impr_Serv_Exter_01 As New TQuery(Me._Transaccion.Conexion)
            ' The ticket half of the union. Its selection list must keep the same columns, order
            ' and aliases as the invoice half below, so a change to one list has to be repeated in
            ' the other.
            With Tij_Impr_Serv_Exter_01
                .Selected(New TField("TE", "Suc_Id", "Sucursal"))
                .Selected(New TField("TE", "Caja_Id", "Caja"))
                .Selected(New TField("TE", "Factura_Id", "Numero"))
                .Selected(New TField("TSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("TSE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("TE", "Factura_Fecha", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("TSE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("TSE", "pMonto", "Monto"))
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' This constant column holds the same literal in both halves, so it does not show
                ' whether a row came from a ticket or from an invoice.
                .Selected(New TValue("Factura", "Identificador"))
                .Selected(New TField("ATS", "Autorizador_Requiere_WebService", "Requiere_WebServices"))
                .Selected(New TField("SE", "Servicio_Moneda", "Moneda"))
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                ' These five filters pin the query to the single document identified by the
                ' current _Cols key values.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                ' The header is linked to its seller by company and seller id, which gives each
                ' row the seller's id and full name.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                ' The detail table is matched on all five key parts. A ticket with two
                ' external-service detail lines therefore yields two rows, and a ticket with no
                ' such lines yields none from this half.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TSE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TSE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TSE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TSE", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TSE", "Factura_Id"))

                ' The authorizer row supplies the terminal column and the flag for whether a web
                ' service is required.
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))

                ' The service row is found by company, authorizer and service id together, because
                ' one service id alone is matched only within its authorizer. It supplies the
                ' footer text and the currency.
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("TSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))
            End With

            'Factura
            Dim Fat_Impr_Serv_Exter_01 As New TQuery(Me._Transaccion.Conexion)
            ' The invoice half mirrors the ticket half column for column and filter for filter,
            ' over the invoice header and invoice detail tables.
            With Fat_Impr_Serv_Exter_01
                .Selected(New TField("FE", "Suc_Id", "Sucursal"))
                .Selected(New TField("FE", "Caja_Id", "Caja"))
                .Selected(New TField("FE", "Factura_Id", "Numero"))
                .Selected(New TField("FSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("FSE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("FE", "Factura_Fecha", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("FSE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("FSE", "pMonto", "Monto"))
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TValue("Factura", "Identificador"))
                .Selected(New TField("ATS", "Autorizador_Requiere_WebService", "Requiere_WebServices"))
                .Selected(New TField("SE", "Servicio_Moneda", "Moneda"))
                .From(New TFrom("Factura_Encabezado", "FE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Factura_Detalle_ServExterno", "FSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("FE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FSE", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FSE", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FSE", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FSE", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FSE", "Factura_Id"))

                .Where(New TField("FSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("FSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))

                .Where(New TField("FSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("FSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("FSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))
            End With


            'Load
            Dim Consulta_Union As New TUnion(Me._Transaccion.Conexion)
            With Consulta_Union
                ' The union-all option is turned off for this combination of the ticket and
                ' invoice results.
                .Aplicar_Union_All = False
                .AddSql(Tij_Impr_Serv_Exter_01)
                .AddSql(Fat_Impr_Serv_Exter_01)
                ' A failed Open is turned into an exception carrying the union's error text. The
                ' Catch below then records it and returns False.
                If .Open() Then
                    If .RowCount > 0 Then
                        ' Clear runs only after rows have been found. If the query returns
                        ' nothing, the data that was already loaded stays in place.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Return True
                    Else
                        ' An empty result and a failure both return False. Only the saved message
                        ' tells the two apart.
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            ' The message is stored together with this object and the method name so the error can
            ' be traced back to this print path.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, NameOf(Imprimir_ServicioExterno_Local))
            Imprimir_ServicioExterno_Local = False
        End Try
    End Function

End Class
