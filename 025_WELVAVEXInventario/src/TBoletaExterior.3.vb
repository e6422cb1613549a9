' Loads report and listing data for one boleta, identified by the company, branch, warehouse and
' boleta ids held in _Cols. Each function builds a TQuery on the current transaction's connection
' by naming the selected columns, the aliased source tables and the equality conditions that link
' them. It then opens the query and adds the resulting table to the shared _Data set. Every
' failure is handled the same way: the message is logged through Save_Msg, stored in _MsgError,
' and the function returns False. Lista_Boleta_Exterior also resets state and hands off to a
' detail loader, or to a history search when nothing is found.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaExterior
    Inherits TManagerTable

#Region " "

#End Region

#Region " Procedimientos "

#Region " Procedimientos de Consulta "

    ''' <summary>
    ''' Produces the printable boleta: one row per detail line, with the header, user, branch,
    ''' warehouse and provider columns repeated on each row. For example, a boleta with three detail
    ''' lines yields three rows that share the same header values.
    ''' </summary>
    Public Function Imprimir() As Boolean

        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            With Sql

                ' Header columns come from alias A; the readable names come from the joined tables
                ' D (branch), E (warehouse), F (provider) and C (user).
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("D", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("E", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("F", "Prov_Nombre"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("C", "Usuario_Nombre"))
                .Selected(New TField("A", "Boleta_Fecha"))
                .Selected(New TField("A", "Boleta_Subtotal"))
                .Selected(New TField("A", "Boleta_Descuento"))
                .Selected(New TField("A", "Boleta_Impuesto"))
                .Selected(New TField("A", "Boleta_Total"))
                .Selected(New TField("A", "Boleta_Estado"))
                .Selected(New TField("A", "Boleta_Fecha_Aplica"))
                .Selected(New TField("A", "Boleta_Usuario_Aplica"))
                .Selected(New TValue("", "Boleta_Usuario_Aplica_Nombre"))
                .Selected(New TField("A", "Boleta_Fecha_Calculo"))
                .Selected(New TField("A", "Boleta_Usuario_Calculo"))
                .Selected(New TValue("", "Boleta_Usuario_Calculo_Nombre"))

                ' Detail columns from alias B, which is what multiplies the result into one row
                ' per detail line.
                .Selected(New TField("B", "Detalle_Num_Factura"))
                .Selected(New TField("B", "Articulo_Id"))
                .Selected(New TField("B", "Detalle_Art_Nombre"))
                .Selected(New TField("B", "Detalle_Tipo_Linea"))
                .Selected(New TField("B", "Detalle_Cantidad_Facturada"))
                .Selected(New TField("B", "Detalle_Cantidad_Scaneo"))
                .Selected(New TField("B", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("B", "Detalle_Costo_Bruto"))
                .Selected(New TField("B", "Detalle_Descuento"))
                .Selected(New TField("B", "Detalle_Costo_Neto"))
                .Selected(New TField("B", "Detalle_Impuesto"))
                .Selected(New TField("B", "Detalle_Total"))

                .From(New TFrom("Boleta_Local_Encabezado", "A", True))
                .From(New TFrom("Boleta_Local_Detalle", "B", True))
                .From(New TFrom("Seg_Usuario", "C", True))
                .From(New TFrom("Sucursal", "D", True))
                .From(New TFrom("Bodega", "E", True))
                .From(New TFrom("Proveedor", "F", True))

                ' The four key values from _Cols select exactly one header; the remaining
                ' conditions attach the related rows to it.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                ' Detail rows must match the header on all four key parts, so lines from another
                ' branch or warehouse with the same Boleta_Id are not mixed in.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

                ' The user join uses only Usuario_Id, the creating user stored on the header, not
                ' the users who applied or calculated it.
                .Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

                ' The warehouse is matched through the branch row's company and branch ids. These
                ' equal A's ids by the two conditions above, plus A's Bodega_Id.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("F", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            End With

            ' RowCount is not checked here, so a key that matches no rows still returns True and
            ' adds an empty table.
            If Sql.Open Then
                _Data.Tables.Add(Sql.Data)
                Return True
            Else
                ' The literal "Imprimir" is passed as the logging context so the message
                ' identifies this query.
                Save_Msg(Me, Sql.MSG_Error, "Imprimir")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the context rather than the function name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the quantity and cost differences recorded for the boleta, with provider, branch and
    ''' warehouse names and the invoice number. It fails with a user-facing message when there are
    ''' none.
    ''' </summary>
    Public Function Imprimir_Diferencias() As Boolean


        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            With Sql

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("D", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("E", "Bodega_Nombre"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Boleta_Art_Nombre"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("B", "Detalle_Num_Factura"))
                .Selected(New TField("A", "Orden_Cantidad"))
                .Selected(New TField("A", "Orden_Costo_Neto"))
                .Selected(New TField("A", "Factura_Cantidad"))
                .Selected(New TField("A", "Boleta_Cantidad"))
                .Selected(New TField("A", "Boleta_Costo_Neto"))
                .Selected(New TField("A", "Detalle_Nota"))
                .Selected(New TField("A", "Boleta_Scaneo"))
                .Selected(New TField("A", "Detalle_Faltante"))
                .Selected(New TField("A", "Detalle_Devolucion"))
                .Selected(New TField("A", "Detalle_Dif_Costo"))

                ' Estado "AP" reads the history table; any other state reads the working
                ' difference table. Both are given alias A, so the rest of the query is shared.
                If _Cols.Estado = "AP" Then
                    .From(New TFrom("Inv_Entrada_Diferencia_Hist", "A", True))
                Else
                    .From(New TFrom("Inv_Entrada_Diferencia", "A", True))
                End If

                .From(New TFrom("Boleta_Local_Factura", "B", True))
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "D", True))
                .From(New TFrom("Bodega", "E", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                ' Only difference rows typed "LOCAL" are included, regardless of which table was
                ' chosen above.
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue("LOCAL"))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                ' Matching on Factura_Numero as well as the boleta key ties each difference row to
                ' its own invoice row, which supplies Detalle_Num_Factura.
                .Where(New TField("B", "Factura_Numero"), OperadoresFiltros.Igual, New TField("A", "Factura_Numero"))

                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

                ' The branch row D is matched by company and branch; the warehouse row E below is
                ' chained through D's ids in the same way as in Imprimir.
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            End With

            If Sql.Open Then
                ' An empty result is treated as a failure. "No hay diferencias" is stored in
                ' _MsgError without calling Save_Msg, so this case is not logged as an error.
                If Sql.RowCount > 0 Then
                    _Data.Tables.Add(Sql.Data)
                    Return True
                Else
                    _MsgError = "No hay diferencias"
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "Imprimir_Diferencias")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the boleta header together with its calculation's creation date. On success it names
    ''' the table Encabezado and loads the detail lines. When no header matches, it falls back to
    ''' Buscar_Boleta_Exterior_Historico and returns that result.
    ''' </summary>
    Public Function Lista_Boleta_Exterior() As Boolean

        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            With Sql

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                ' Calculo_Id links the header to alias B, whose Calculo_Fecha_Crea is the only
                ' column taken from that table.
                .Selected(New TField("A", "Calculo_Id"))
                .Selected(New TField("B", "Calculo_Fecha_Crea"))
                .Selected(New TField("A", "Usuario_Id"))
                ' These three entries pass a single string to TField, unlike the table-and-column
                ' pairs used elsewhere.
                .Selected(New TField("0 Prov_Id"))
                .Selected(New TField("0 Prov_Nombre"))
                .Selected(New TField("0 Orden_Consignacion"))
                .Selected(New TField("A", "Boleta_Fecha"))
                .Selected(New TField("A", "Boleta_Subtotal"))
                .Selected(New TField("A", "Boleta_Descuento"))
                .Selected(New TField("A", "Boleta_Impuesto"))
                .Selected(New TField("A", "Boleta_Total"))
                .Selected(New TField("A", "Boleta_Estado"))
                .Selected(New TField("A", "Boleta_Fecha_Aplica"))
                .Selected(New TField("A", "Boleta_Usuario_Aplica"))
                .Selected(New TField("A", "Boleta_Fecha_Anula"))
                .Selected(New TField("A", "Boleta_Usuario_Anula"))
                .Selected(New TField("A", "Boleta_Subtotal_Dolar"))
                .From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
                .From(New TFrom("Calculo_Encabezado", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                ' The calculation row is matched on company, branch and Calculo_Id only; warehouse
                ' is not part of this join.
                .Where(New TField("B", "Calculo_Id"), OperadoresFiltros.Igual, New TField("A", "Calculo_Id"))

            End With

            If Sql.Open Then

                If Sql.RowCount > 0 Then

                    ' _Eof is set to False only when a header was found; the empty-result branch
                    ' leaves it as the history search sets it.
                    _Eof = False

                    ' Clear runs before the new table is added, so whatever it resets cannot
                    ' remove this result.
                    Clear()

                    ' The table is named Encabezado so later code can find the header by name
                    ' within _Data.
                    Sql.Data.TableName = "Encabezado"

                    _Data.Tables.Add(Sql.Data)

                    ' Detail lines are loaded only after the header table exists in _Data. The
                    ' False argument is passed through to the loader, and its return value is
                    ' ignored, so this function still returns True.
                    Llenar_Boleta_Exterior_Detalle(False)

                    Return True

                Else
                    ' When the header is not found, the history search's True or False becomes
                    ' this function's result.
                    Return Buscar_Boleta_Exterior_Historico()
                End If

            Else
                ' A query that fails to open is logged with "Lista_Boleta_Exterior" as the context
                ' and does not try the history search.
                Save_Msg(Me, Sql.MSG_Error, "Lista_Boleta_Exterior")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
