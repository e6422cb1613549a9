' Records the side effects of a return document on the shared transaction. It copies the return's
' observation rows into Ticket_Detalle_Observacion. It also cancels the linked express order when
' the returned invoice came from an express, e-commerce or pick-up channel and is now fully
' returned. Anular_Orden_Express_Devuelta drives the cancellation: for each return row it reads
' the invoice origin and asks Detalle_Devuelto_Completo whether every invoice line is settled. It
' then calls Cambiar_Estado_Orden_Express twice and Express_Pasa_Orden_Historia_Cola once. All
' helpers run on _Transaccion.Conexion and report failures through the shared _MsgError field,
' which Anular_Orden_Express_Devuelta rethrows as an exception.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos



Partial Public Class TDevolucion
    Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Copies each row of the optional Observaciones table into Ticket_Detalle_Observacion column
    ''' for column, and a missing table counts as success. On the first failed insert it stops and
    ''' puts the failing SQL into _MsgError; rows already inserted are not removed by this method.
    ''' </summary>
    Protected Function Insertar_Observaciones() As Boolean
        Try
            If _Data.Tables.Contains("Observaciones") Then
                Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                For Each _Row As DataRow In _Data.Tables("Observaciones").Rows

                    ' Clear drops the columns set for the previous row, so one TInsert can be
                    ' reused for every row.
                    _Insert.Clear()
                    _Insert.Table = "Ticket_Detalle_Observacion"
                    _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Emp_Id")))
                    _Insert.Into("TipoDoc_Id", New WELVAVEX.AccesoDatos.TValue(_Row("TipoDoc_Id")))
                    _Insert.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Suc_Id")))
                    _Insert.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Caja_Id")))
                    _Insert.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Factura_Id")))
                    _Insert.Into("GrupoObs_Id", New WELVAVEX.AccesoDatos.TValue(_Row("GrupoObs_Id")))
                    _Insert.Into("Observ_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Observ_Id")))
                    _Insert.Into("Observ_Custom_Id", New WELVAVEX.AccesoDatos.TValue(_Row("Observ_Custom_Id")))
                    _Insert.Into("FacObs_Valor", New WELVAVEX.AccesoDatos.TValue(_Row("FacObs_Valor")))
                    _Insert.Into("FacObs_Nombre", New WELVAVEX.AccesoDatos.TValue(_Row("FacObs_Nombre")))
                    _Insert.Into("FacObs_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(_Row("FacObs_Fec_Actualizacion")))
                    _Insert.Into("GrupoObs_Tipo", New WELVAVEX.AccesoDatos.TValue(_Row("GrupoObs_Tipo")))


                    If Not _Insert.Execute Then
                        _MsgError = "Observaciones " & _Insert.MSG_Error & " " & _Insert.SQL
                        Return False
                    End If
                Next
            End If

            Insertar_Observaciones = True

        Catch ex As Exception
            _MsgError = "Observaciones " & ex.Message
            Insertar_Observaciones = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when every line of the original invoice is returned in full, counting the
    ''' quantities in this return's Detalle table. A False with _MsgError empty means only that the
    ''' return is partial, while a False with _MsgError set means a lookup failed;
    ''' Anular_Orden_Express_Devuelta relies on that difference.
    ''' </summary>
    Private Function Detalle_Devuelto_Completo(ByVal pRowDevolucion As DataRow) As Boolean
        Try
            Detalle_Devuelto_Completo = True

            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Mi_Row1 As DataRow = Nothing
            Dim Mi_Row2 As DataRow = Nothing
            Dim EncontroArticulo As Boolean
            EncontroArticulo = False
            ' Emptying the message here is what lets the caller tell a query failure apart from a
            ' merely partial return.
            _MsgError = ""

            _Query.Selected(New WELVAVEX.AccesoDatos.TField("Articulo_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("Detalle_Cantidad"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("Detalle_Saldo"))
            ' Invoice lines are looked for in Ticket_Detalle first, keyed by the return row's
            ' TipoDoc_Factura, Suc_Factura and Caja_Factura columns rather than the return's own
            ' ids.
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Detalle", True))
            _Query.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Emp_Id")))
            _Query.Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("TipoDoc_Factura")))
            _Query.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Suc_Factura")))
            _Query.Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Caja_Factura")))
            _Query.Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Factura_Id")))

            If Not _Query.Open Then
                Throw New Exception(_Query.MSG_Error)
            Else
                ' Factura_Detalle is tried only when the ticket table has no lines; if both are
                ' empty the loops below never run and the result stays True.
                If _Query.RowCount = 0 Then
                    _Query.Clear()
                    _Query.Selected(New WELVAVEX.AccesoDatos.TField("Articulo_Id"))
                    _Query.Selected(New WELVAVEX.AccesoDatos.TField("Detalle_Cantidad"))
                    _Query.Selected(New WELVAVEX.AccesoDatos.TField("Detalle_Saldo"))
                    _Query.From(New WELVAVEX.AccesoDatos.TFrom("Factura_Detalle", True))
                    _Query.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Emp_Id")))
                    _Query.Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("TipoDoc_Factura")))
                    _Query.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Suc_Factura")))
                    _Query.Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Caja_Factura")))
                    _Query.Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pRowDevolucion("Factura_Id")))

                    If Not _Query.Open Then
                        Throw New Exception(_Query.MSG_Error)
                    End If
                End If
            End If

            ' For each invoice line, the first Detalle row with the same Articulo_Id decides it:
            ' the line is complete when Detalle_Cantidad equals Detalle_Saldo plus the quantity
            ' returned now. Example: Cantidad 5 and Saldo 2 with 3 returned gives 5 = 2 + 3, so it
            ' is complete; with 2 returned the sum is 4, so it is not.
            For Each Mi_Row2 In _Query.Data.Rows
                For Each Mi_Row1 In _Data.Tables("Detalle").Rows
                    If Mi_Row2("Articulo_Id") = Mi_Row1("Articulo_Id") Then
                        EncontroArticulo = True
                        If Mi_Row2("Detalle_Cantidad") <> Mi_Row2("Detalle_Saldo") + Mi_Row1("Cantidad") Then
                            Detalle_Devuelto_Completo = False
                        End If
                        Exit For
                    End If
                Next
                ' An invoice line absent from this return must already have Detalle_Saldo equal to
                ' Detalle_Cantidad, for example 4 and 4, to count as complete.
                If EncontroArticulo = False And Detalle_Devuelto_Completo Then
                    If Mi_Row2("Detalle_Cantidad") <> Mi_Row2("Detalle_Saldo") Then
                        Detalle_Devuelto_Completo = False
                    End If
                End If
                ' Reset for each invoice line so that one match does not carry over to the next
                ' line.
                EncontroArticulo = False
                ' The first incomplete line ends the scan, since the answer can no longer turn
                ' back to True.
                If Detalle_Devuelto_Completo = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            Detalle_Devuelto_Completo = False
            _MsgError = "Detalle_Devuelto_Completo " & ex.Message
        End Try
    End Function
    '
    'Insertar las ordenes en las colas de respaldos.
    '
    Private Function Express_Pasa_Orden_Historia_Cola(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Integer, ByVal pUsuario As Integer) As Boolean
        ' Queues the order for backup by adding one row to Exp_Cola_Respaldo_Orden with the acting
        ' user and a TGetDate value as the inclusion date.
        Try
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            _Insert.Table = "Exp_Cola_Respaldo_Orden"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            _Insert.Into("CC_Id", New WELVAVEX.AccesoDatos.TValue(pCC_Id))
            _Insert.Into("Orden_Id", New WELVAVEX.AccesoDatos.TValue(pOrden_Id))
            _Insert.Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuario))
            _Insert.Into("Cola_Fec_Inclusion", New WELVAVEX.AccesoDatos.TGetDate())

            If _Insert.Execute Then
                Express_Pasa_Orden_Historia_Cola = True
            Else
                ' On failure the message is both logged through Save_Msg and left in _MsgError,
                ' where Anular_Orden_Express_Devuelta picks it up and rethrows it.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Insert.MSG_Error, "Express_Pasa_Orden_Historia_Cola")
                _MsgError = _Insert.MSG_Error
                Express_Pasa_Orden_Historia_Cola = False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Express_Pasa_Orden_Historia_Cola = False
        End Try
    End Function
    ''' <summary>
    ''' Marks an express order with status "A" in the given header table, recording the annulling
    ''' user and date from _Cols, then sets the same status on its suborder headers. Either failing
    ''' update raises and yields False with the message in _MsgError.
    ''' </summary>
    Private Function Cambiar_Estado_Orden_Express(ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Integer) As Boolean
        Try
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            _Update.Table = pTabla
            _Update.SetValue("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("A"))
            _Update.SetValue("Orden_Usuario_Anula", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            _Update.SetValue("Orden_Fec_Anula", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha))
            _Update.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Update.Where(New TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Update.Where(New TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pOrden_Id))

            If Not _Update.Execute() Then Throw New Exception(_Update.MSG_Error)

            ' Clear drops the previous table, SET values and WHERE terms; without it the suborder
            ' update would also try to write the annul user and date columns and would repeat the
            ' filters.
            _Update.Clear()
            ' The suborder table follows the order table: Exp_Orden_Encabezado_Par leads to
            ' Exp_Suborden_Encabezado_Par, and any other name, including Exp_Orden_Encabezado,
            ' leads to Exp_Suborden_Encabezado.
            If pTabla = "Exp_Orden_Encabezado_Par" Then
                _Update.Table = "Exp_Suborden_Encabezado_Par"
            Else
                _Update.Table = "Exp_Suborden_Encabezado"
            End If

            _Update.SetValue("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("A"))
            _Update.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Update.Where(New TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Update.Where(New TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pOrden_Id))

            If Not _Update.Execute() Then Throw New Exception(_Update.MSG_Error)

            Cambiar_Estado_Orden_Express = True
        Catch ex As Exception
            _MsgError = ex.Message
            Cambiar_Estado_Orden_Express = False
        End Try
    End Function
    ''' <summary>
    ''' For every row of the Devolucion table, cancels the express order linked to the returned
    ''' invoice when the invoice origin is express, e-commerce or pick-up and the return leaves all
    ''' its lines fully returned. Any failure stops the loop and returns False, with the method name
    ''' prefixed to _MsgError.
    ''' </summary>
    Protected Function Anular_Orden_Express_Devuelta() As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _Query2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _Row As DataRow = Nothing

            For Each _Row In _Data.Tables("Devolucion").Rows

                ' _Query is empty on each pass because it is cleared at the end of the previous
                ' one.
                _Query.Selected(New WELVAVEX.AccesoDatos.TField("Factura_Origen"))
                _Query.From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Encabezado", True))
                _Query.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Emp_Id")))
                _Query.Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("TipoDoc_Factura")))
                _Query.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Suc_Factura")))
                _Query.Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Caja_Factura")))
                _Query.Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Factura_Id")))
                If Not _Query.Open Then Throw New Exception(_Query.MSG_Error)

                ' As in Detalle_Devuelto_Completo, Ticket_Encabezado is tried before
                ' Factura_Encabezado.
                If _Query.RowCount = 0 Then
                    _Query.Clear()
                    _Query.Selected(New WELVAVEX.AccesoDatos.TField("Factura_Origen"))
                    _Query.From(New WELVAVEX.AccesoDatos.TFrom("Factura_Encabezado", True))
                    _Query.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Emp_Id")))
                    _Query.Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("TipoDoc_Factura")))
                    _Query.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Suc_Factura")))
                    _Query.Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Caja_Factura")))
                    _Query.Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Factura_Id")))
                    If Not _Query.Open Then Throw New Exception(_Query.MSG_Error)
                End If

                ' An invoice found in neither table is treated as an error rather than skipped.
                If _Query.RowCount = 0 Then
                    Throw New Exception("La factura devuelta no fue encontrada para evaluar si su origen era EXPRESS o ECOMMERCE")
                End If

                If (_Query.Data.Rows(0)("Factura_Origen") = Factura_Origen_EXPRESS) _
                    Or (_Query.Data.Rows(0)("Factura_Origen") = Factura_Origen_ECOMMERCE) _
                    Or (_Query.Data.Rows(0)("Factura_Origen") = Factura_Origen_PickUp) Then

                    ' A False here without a message just means the return is partial, so the
                    ' order is left as it is; a message means the completeness check itself
                    ' failed.
                    If Detalle_Devuelto_Completo(_Row) Then
                        _Query2.Clear()
                        _Query2.Selected(New WELVAVEX.AccesoDatos.TField("CC_Id"))
                        _Query2.Selected(New WELVAVEX.AccesoDatos.TField("Orden_Id"))
                        _Query2.From(New WELVAVEX.AccesoDatos.TFrom("Exp_Factura_Express", True))
                        _Query2.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Emp_Id")))
                        _Query2.Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("TipoDoc_Factura")))
                        _Query2.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Suc_Factura")))
                        _Query2.Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Caja_Factura")))
                        _Query2.Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Row("Factura_Id")))
                        If Not _Query2.Open Then Throw New Exception(_Query2.MSG_Error)

                        ' An invoice with no row in Exp_Factura_Express has no order to cancel,
                        ' and when several rows exist only the first is used.
                        If _Query2.RowCount > 0 Then
                            ' The order is cancelled in the _Par tables first, then in the main
                            ' tables, and only then queued for backup. ElseIf stops at the first
                            ' helper that fails, and that helper's _MsgError becomes the exception
                            ' text.
                            If Not Cambiar_Estado_Orden_Express("Exp_Orden_Encabezado_Par", _Row("Emp_Id"), _Query2.Data.Rows(0)("CC_Id"), _Query2.Data.Rows(0)("Orden_Id")) Then
                                Throw New Exception(_MsgError)
                            ElseIf Not Cambiar_Estado_Orden_Express("Exp_Orden_Encabezado", _Row("Emp_Id"), _Query2.Data.Rows(0)("CC_Id"), _Query2.Data.Rows(0)("Orden_Id")) Then
                                Throw New Exception(_MsgError)
                            ElseIf Not Express_Pasa_Orden_Historia_Cola(_Row("Emp_Id"), _Query2.Data.Rows(0)("CC_Id"), _Query2.Data.Rows(0)("Orden_Id"), _Cols.Usuario_Id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    Else
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If
                ' Clearing here, on every path through the loop body, keeps the WHERE terms of one
                ' return row out of the next row's query.
                _Query.Clear()
            Next


            Anular_Orden_Express_Devuelta = True
        Catch ex As Exception
            Anular_Orden_Express_Devuelta = False
            _MsgError = "Anular_Orden_Express_Devuelta " & ex.Message
        End Try
    End Function

End Class
