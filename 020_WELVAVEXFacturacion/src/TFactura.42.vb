' Loads the data needed to print an external-service receipt for the current document, identified
' by the company, document type, branch, register and number held in _Cols. The method first
' checks whether the service's authorizer is set up per chain, first for the ticket detail and
' then for the invoice detail. That check decides where each query's Terminal column comes from:
' either the chain's fixed terminal value or the authorizer's own terminal field. It then builds
' the ticket query and the invoice query with the same column layout and combines them in one
' union. When that union returns rows, the result is placed in _Data for printing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX
Imports WELVAVEX.inventario
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.InterfazConta
Imports ComunParam = WELVAVEX.Collections.Comun.ParametrosGenerales


Partial Public Class TFactura : Inherits TManagerTable

#Region "Miembros"
#End Region

#Region "Imprimir Factura"

    ' Imprime Servicio Externo para Alo Telefonia
    Public Function Imprimir_ServicioExterno_Alo() As Boolean
        ' Every exception in this block is caught at the end, including the one raised when the
        ' union fails to open. The caller then only sees False, so an error looks the same as
        ' finding no receipt.
        Try
            Dim Sql1 As TQuery
            Dim Sql2 As TQuery
            Dim Sql3 As TQuery
            Dim UniSql As TUnion
            ' This flag and Terminal_Id are shared by both authorizer lookups and both receipt
            ' queries. With the defaults of False and 0, a query takes its terminal from
            ' Autorizador_Servicio rather than from the per-chain table.
            Dim Parametirzacion_Cadena As Boolean = False
            Dim Terminal_Id As Integer = 0

            'CONSULTANDO LA PARAMETRIZACION POR CADENA DEL AUTORIZADOR 
            Dim SqlAutorizador As New TQuery(_Transaccion.Conexion)
            ' This lookup starts from the ticket's service detail and reads the per-chain setup.
            ' It is opened right away because its result must be known before Sql1 picks its
            ' Terminal column.
            With SqlAutorizador
                .Selected(New TField("ASE", "Autorizador_Parametrizacion_Cadena", "Parametrizacion_Cadena"))
                .Selected(New TField("ASxC", "AxC_Terminal", "Terminal"))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TSE", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Autorizador_Servicio", "ASe", True))
                .From(New TFrom("Autorizador_Servicio_x_Cadena", "ASxC", True))
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TSE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TSE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TSE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("TSE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' The joins go from the detail to its branch, then to the service's authorizer,
                ' then to the authorizer's row for the chain that branch belongs to. If any link
                ' is missing, no row comes back.
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("TSE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASe", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASe", "Autorizador_Id"))
                .Where(New TField("ASe", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Emp_Id"))
                .Where(New TField("ASe", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Autorizador_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Cadena_Id"))
                ' If the query fails to open or returns no rows, the flag and terminal keep their
                ' defaults. No error is raised here.
                If .Open Then
                    If .RowCount > 0 Then
                        ' Only the first row is read. The Object values are converted implicitly
                        ' to Boolean and Integer, so a null in either column throws and ends in
                        ' the catch.
                        Parametirzacion_Cadena = .Data.Rows(0).Item("Parametrizacion_Cadena")
                        Terminal_Id = .Data.Rows(0).Item("Terminal")
                    End If
                End If
            End With

            ' Sql1 is only built here, not opened. The union below runs it as part of the combined
            ' query.
            Sql1 = New TQuery(_Transaccion.Conexion)
            With Sql1
                .Selected(New TField("TE", "Suc_Id", "Sucursal"))
                .Selected(New TField("TE", "Caja_Id", "Caja"))
                .Selected(New TField("TE", "Factura_Id", "Numero"))
                .Selected(New TField("TSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("TSE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("TE", "Factura_Fecha", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("TSE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("TSE", "pReferencia", "Telefono"))
                .Selected(New TField("TSE", "NumAutorizacion", "Llave"))
                .Selected(New TField("TSE", "pMonto", "Monto"))
                'CONSULTANDO EL COD DEL TERMINAL PARA LA CADENA SI APLICA
                If Parametirzacion_Cadena = True Then
                    .Selected(New TValue(Terminal_Id, "Terminal"))
                Else
                    .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                End If
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' Both halves of the union tag their rows with the same constant "Factura".
                .Selected(New TValue("Factura", "Identificador"))
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                ' The five values from _Cols pin down a single document. The remaining conditions
                ' tie in its seller, its external-service lines, the authorizer and the service
                ' record.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TSE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TSE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TSE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TSE", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TSE", "Factura_Id"))
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("TSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))
            End With

            ' Sql2 repeats the per-chain lookup against the invoice's service detail. It runs
            ' after Sql1 was already built, so its result can only change the Terminal choice in
            ' Sql3.
            Sql2 = New TQuery(_Transaccion.Conexion)
            With Sql2
                .Selected(New TField("ASE", "Autorizador_Parametrizacion_Cadena", "Parametrizacion_Cadena"))
                .Selected(New TField("ASxC", "AxC_Terminal", "Terminal"))
                .From(New TFrom("Factura_Detalle_ServExterno", "FSE", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Autorizador_Servicio", "ASe", True))
                .From(New TFrom("Autorizador_Servicio_x_Cadena", "ASxC", True))
                .Where(New TField("FSE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FSE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FSE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FSE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FSE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .Where(New TField("FSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("FSE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("FSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASe", "Emp_Id"))
                .Where(New TField("FSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASe", "Autorizador_Id"))
                .Where(New TField("ASe", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Emp_Id"))
                .Where(New TField("ASe", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Autorizador_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Cadena_Id"))
                If .Open Then
                    ' When the invoice has no matching per-chain row, the values found for the
                    ' ticket, or the defaults, carry over into Sql3.
                    If .RowCount > 0 Then
                        Parametirzacion_Cadena = .Data.Rows(0).Item("Parametrizacion_Cadena")
                        Terminal_Id = .Data.Rows(0).Item("Terminal")
                    End If
                End If
            End With

            ' Sql3 mirrors Sql1 column for column: Sucursal through Identificador, in the same
            ' order and with the same aliases. Any column added to one query must be added to the
            ' other at the same position for the union to line up.
            Sql3 = New TQuery(_Transaccion.Conexion)
            With Sql3
                .Selected(New TField("FE", "Suc_Id", "Sucursal"))
                .Selected(New TField("FE", "Caja_Id", "Caja"))
                .Selected(New TField("FE", "Factura_Id", "Numero"))
                .Selected(New TField("FSE", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("FSE", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("FE", "Factura_Fecha", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("FSE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("FSE", "pReferencia", "Telefono"))
                .Selected(New TField("FSE", "NumAutorizacion", "Llave"))
                .Selected(New TField("FSE", "pMonto", "Monto"))
                'CONSULTANDO EL COD DEL TERMINAL PARA LA CADENA SI APLICA
                If Parametirzacion_Cadena = True Then
                    .Selected(New TValue(Terminal_Id, "Terminal"))
                Else
                    .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                End If
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TValue("Factura", "Identificador"))
                .From(New TFrom("Factura_Encabezado", "FE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Factura_Detalle_ServExterno", "FSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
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

            ' Only the two receipt queries are combined; the two authorizer lookups served just to
            ' choose the Terminal column. A document can produce rows from its ticket tables, its
            ' invoice tables, or both.
            UniSql = New TUnion(_Transaccion.Conexion)
            With UniSql
                .Aplicar_Union_All = False
                .AddSql(Sql1)
                .AddSql(Sql3)
                If .Open Then
                    If .RowCount > 0 Then
                        ' Clear() runs only when rows came back. An empty result therefore leaves
                        ' whatever _Data already held untouched.
                        Clear()
                        ' The union's data table is added to _Data so the printing code can read
                        ' the receipt rows from there.
                        _Data.Tables.Add(CType(UniSql, TSql).Data)
                        Return True
                    Else
                        ' No matching rows returns False without recording any message.
                        Return False
                    End If
                Else
                    ' A failed open is turned into an exception carrying the union's own error
                    ' text. The catch below records that text.
                    Throw New Exception(CType(UniSql, TSql).MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The message is saved under this method's name before returning False. This matches
            ' the no-rows case, so callers must check the saved message to tell the two apart.
            Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_Alo")
            Return False
        End Try
    End Function

#End Region

End Class
