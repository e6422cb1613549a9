' Looks up the external-service sale recorded under the current document key and, for a print
' step, loads the rows into this object's data set. It builds two queries with the same shape. One
' reads the ticket tables and the other reads the invoice tables. Each query joins the document to
' its seller, its service detail lines, the authorizer terminal and the service footer text. A
' union merges the two queries, so the method finds the document whichever table holds it.
' Failures become a saved message and a False result rather than an exception.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports NReco.PdfGenerator
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AsientosLdCom
Imports Welvavex.Parametros
Imports WELVAVEX.InterfazContaCtble
Imports QRCoder

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True only when the union opens and yields at least one row, and in that case the
    ''' result table is added to _Data. It returns False when no rows match or when any error
    ''' occurs. Callers must fill the key columns in _Cols before calling.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_TeleDolar() As Boolean
        Try
            ' This is the ticket branch. Its SELECT list must keep the same count, order and
            ' aliases as _Tabla_2, because the union lines the two queries up by position. For
            ' example, Sucursal comes first and Leyenda comes next to last in both queries.
            Dim _Tabla_1 As TQuery = New TQuery(_Transaccion.Conexion)
            With _Tabla_1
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
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                ' Each branch emits the constant "Factura" under the alias Identificador, so this
                ' column carries the same value whichever table supplied the row.
                .Selected(New TValue("Factura", "Identificador"))
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TSE", True))
                .From(New TFrom("Autorizador_Servicio", "ATS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                ' The five key parts from _Cols are Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and
                ' Factura_Id. Together they pin a single document. For example, for branch 3,
                ' register 1 and number 1520, only that header row qualifies.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' The joins are written as WHERE equalities, so they behave as inner joins. A
                ' document without a matching seller, authorizer terminal or service row produces
                ' no output, and the method then returns False.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TSE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TSE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TSE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TSE", "Caja_Id"))
                ' A document with several external-service detail lines gives one output row per
                ' line, and each row repeats the header and seller fields.
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TSE", "Factura_Id"))
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ATS", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ATS", "Autorizador_Id"))
                ' The Servicio_Externo row is matched on company, authorizer and service id
                ' together. This join supplies the footer text that is printed as Leyenda.
                .Where(New TField("TSE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("TSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("TSE", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))
            End With

            ' This is the invoice branch. It mirrors the ticket query column for column, and only
            ' the header and detail tables differ. A change to one query's fields must be made to
            ' the other in the same position.
            Dim _Tabla_2 As TQuery = New TQuery(_Transaccion.Conexion)
            With _Tabla_2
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
                .Selected(New TField("ATS", "Autorizador_Terminal", "Terminal"))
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

            Dim Union As TUnion = New TUnion(_Transaccion.Conexion)
            With Union
                ' The union is built with its union-all option turned off. Both branches are added
                ' in order: tickets first, then invoices.
                .Aplicar_Union_All = False
                .AddSql(_Tabla_1)
                .AddSql(_Tabla_2)
                ' A failed Open is turned into an exception that carries the union's own error
                ' text, so that the catch below records it in the same way as any other error.
                If .Open Then
                    If .RowCount > 0 Then
                        ' Clear runs only when rows were found. An empty result therefore leaves
                        ' the earlier contents of _Data as they were.
                        Call Clear()
                        ' The union's result table is placed into _Data, which is where the
                        ' printing code reads the fields by their aliases, such as Telefono, Llave
                        ' and Monto.
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            ' The error message is stored against this object under the method's name, and False
            ' is returned instead of rethrowing. Callers must check the return value to tell a
            ' failure apart from success.
            Call Metodos.Save_Msg(Me, ex.Message, "Imprimir_ServicioExterno_TeleDolar")
            Return False
        End Try
    End Function

End Class
