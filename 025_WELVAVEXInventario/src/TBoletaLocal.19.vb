' Deletes and rewrites the rows that hang off the current boleta: detail lines, lots, discounts,
' taxes, invoice headers, invoice details, invoice taxes and expenses. It also updates the state
' of selected CEDI invoices. Every statement runs on the connection of _Transaccion and takes its
' key values from _Cols, except the CEDI update, which reads its keys from the rows it is given.
' Each Modificar_ method deletes first and only inserts if the delete succeeded. Errors are never
' rethrown: every method logs through Save_Msg, stores the text in _MsgError and returns False, so
' a caller must check each Boolean before going on.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

#Region "DETALLE"

    ''' <summary>
    ''' Replaces the detail lines by deleting them all and inserting them again. If Borrar_Detalle
    ''' fails, Insertar_Detalle is never called, so the new lines are not added on top of the old
    ''' ones. When the insert runs, its own result is returned as it is.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If Borrar_Detalle() Then
                Return Insertar_Detalle()
            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions thrown by either call end here. The caller gets False plus the message in
            ' _MsgError, the same as when a statement fails.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same delete-then-insert pattern for the lot rows. pCalcular is not used here and is passed
    ''' unchanged to Insertar_Detalle_Lotes.
    ''' </summary>
    Private Function Modificar_Detalle_Lotes(pCalcular As Boolean) As Boolean
        Try
            If Borrar_Detalle_Lote() Then
                Return Insertar_Detalle_Lotes(pCalcular)
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every discount row of this boleta. The rows are matched on four keys: company,
    ''' branch, boleta and warehouse. Modificar_Descuentos calls it before Insertar_Descuentos.
    ''' </summary>
    Private Function Borrar_Descuentos() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "boleta_local_detalle_Desc"
                ' Each Where call adds a filter on one key column, taking its value from the
                ' boleta loaded in _Cols. These must be set before the delete runs.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

                ' A False from Execute is a statement failure, not an exception. It is logged with
                ' the statement's MSG_Error and copied to _MsgError so the caller can show it.
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Descuentos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Line-level variant that adds Articulo_Id as a fifth filter. Only that article's discount
    ''' rows are removed. For example, with Articulo_Id "A1", rows for article "A2" on the same
    ''' boleta stay in place.
    ''' </summary>
    Private Function Borrar_Descuentos_Linea(Articulo_Id As String) As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "boleta_local_detalle_Desc"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Descuentos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every tax row of this boleta from Boleta_Local_Detalle_Imp, using the same four keys
    ''' as the discount delete. Modificar_Impuestos calls it before Insertar_Impuestos.
    ''' </summary>
    Private Function Borrar_Impuestos() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Detalle_Imp"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Impuestos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Line-level variant for taxes. The extra Articulo_Id filter limits the delete to one
    ''' article's tax rows on this boleta.
    ''' </summary>
    Private Function Borrar_Impuestos_Linea(Articulo_Id As String) As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Detalle_Imp"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Impuestos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the discounts as a whole. Borrar_Descuentos must succeed before Insertar_Descuentos
    ''' runs, otherwise False is returned and nothing is inserted.
    ''' </summary>
    Private Function Modificar_Descuentos() As Boolean
        Try
            If Borrar_Descuentos() Then
                Return Insertar_Descuentos()
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the taxes the same way: Borrar_Impuestos first, then Insertar_Impuestos only on
    ''' success.
    ''' </summary>
    Private Function Modificar_Impuestos() As Boolean
        Try
            If Borrar_Impuestos() Then
                Return Insertar_Impuestos()
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Factura_Estado on Boleta_Local_Factura_CEDI for each row of the CEDI_Fact_Sel table in
    ''' pDatos. The keys come from each row, not from _Cols. If that table is missing,
    ''' DataSet.Tables returns Nothing, and the loop throws into the Catch, which returns False.
    ''' </summary>
    Private Function Modificar_Facturas_CEDI(ByVal pDatos As DataSet) As Boolean
        Try
            ' One TUpdate is built once and reused for every row of the loop.
            Dim tUpdateD As New TUpdate(_Transaccion.Conexion)

            ' With an empty table the loop body never runs and the method returns True without
            ' touching the database.
            For Each row As DataRow In pDatos.Tables("CEDI_Fact_Sel").Rows
                With tUpdateD
                    .Table = "Boleta_Local_Factura_CEDI"

                    .SetValue("Factura_Estado", New TValue(row("Factura_Estado")))

                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(row("Emp_Id")))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(row("Suc_Id")))
                    .Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(row("Pedido_Id")))
                    .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(row("Factura_Id")))

                    ' Clear is called after each successful update so the reused TUpdate starts
                    ' the next row without the previous row's value and filters.
                    If .Execute() Then
                        tUpdateD.Clear()
                    Else
                        Save_Msg(Me, .MSG_Error, "Modificar_Facturas_CEDI")
                        _MsgError = .MSG_Error
                        ' The loop stops at the first failing row. Rows already updated stay
                        ' changed inside the transaction, so undoing them depends on how the
                        ' caller ends _Transaccion.
                        Return False
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the invoice rows of this boleta. Besides the four boleta keys it also filters on
    ''' Prov_Id and Agencia_Id, so only invoices for the provider and agency held in _Cols are
    ''' removed.
    ''' </summary>
    Private Function Borrar_BoletaFacturas() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Factura"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Facturas")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes invoice header rows using the same six keys, including provider and agency, as the
    ''' invoice delete above.
    ''' </summary>
    Private Function Borrar_BoletaFacturasEncabezado() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Fact_Enc"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Facturas")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes invoice expense rows on only the four boleta keys. Unlike the header and detail
    ''' deletes, rows are removed whatever their provider or agency.
    ''' </summary>
    Private Function Borrar_BoletaFacturasGastos() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Factura_Gasto"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Facturas_Gasto")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes invoice detail rows with the six-key filter, matching the invoice header delete, so
    ''' only the current provider's and agency's details are removed.
    ''' </summary>
    Private Function Borrar_BoletaFacturasDetalle() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Fact_Det"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_Facturas")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes invoice detail tax rows on only the four boleta keys. Tax rows for invoices of any
    ''' provider or agency on this boleta are all removed.
    ''' </summary>
    Private Function Borrar_BoletaFacturasDetalle_Imp() As Boolean
        Try
            Dim tDeleteD As New TDelete(_Transaccion.Conexion)
            With tDeleteD
                .Table = "Boleta_Local_Fact_Det_Imp"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Borrar_BoletaFacturasDetalle_Imp")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
