' Reads and records delivery details for one sales document, and reads the database server's
' clock. Detalle_Factura_Entregar looks up the document in the ticket tables first and falls back
' to the invoice tables. A left join to Factura_Documento_Entregado lets each item line carry a
' delivered quantity, and the result is appended to _Data as table "Detalle".
' Inserta_Documentos_Entregados takes its key from the first row of _Data's first table and runs
' Eliminar_Documentos_Entregados and then Agregar_Documentos_Entregados inside one transaction. On
' failure every method sets _MsgError and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True only when the ticket lookup or the invoice fallback finds rows. It sets
    ''' _MsgError to "El documento no existe" when both find none.
    ''' </summary>
    Function Detalle_Factura_Entregar() As Boolean
        Try
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            ' The join is Left, so an item line with no delivered record gets a null C.Cantidad;
            ' TIsNull turns that into 0 under the alias Entregado.
            Dim FieldEntregado As New TIsNull(New TField("C", "Cantidad"), New TValue(0), "Entregado")
            ' All six key columns are matched, Articulo_Id included, so each detail line only
            ' picks up delivered records for its own article on the same document.
            Dim _Join As New TJoin(TTipoJoin.Left, "Factura_Documento_Entregado", "C", True)
            _Join.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Join.Where(New TField("C", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            _Join.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _Join.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_id"))
            _Join.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_id"))
            _Join.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            ' Header A is filtered by the key held in _Cols. Detail B is tied to A through the
            ' five document key columns, which gives one row per detail line with the header
            ' fields repeated.
            With Q2
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Factura_Cliente", "Cliente"))
                .Selected(New TField("A", "Factura_Total", "Monto"))
                .Selected(New TField("A", "Factura_Fecha", "Fecha"))

                .Selected(New TField("B", "Articulo_Id", "Codigo"))
                .Selected(New TField("B", "Detalle_Articulo_Nombre", "Nombre"))
                .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
                .Selected(FieldEntregado)

                .From(New TFrom("Ticket_Encabezado", "A", True))
                .From(New TFrom("Ticket_Detalle", "B", True))
                .From(_Join)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                .Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
            End With
            If Q2.Open Then
                If Q2.RowCount > 0 Then
                    ' The name "Detalle" is how callers find this table. DataSet.Tables.Add throws
                    ' if _Data already holds a table of that name, and the catch then returns
                    ' False.
                    Q2.Data.TableName = "Detalle"
                    _Data.Tables.Add(Q2.Data)
                    Return True
                Else
                    With Q2
                        ' The same TQuery, FieldEntregado and _Join are reused. The columns, join
                        ' and filters are rebuilt against Factura_Encabezado and Factura_Detalle,
                        ' so both sources give callers an identical column layout.
                        .Clear()
                        .Selected(New TField("A", "TipoDoc_Id"))
                        .Selected(New TField("A", "Factura_Cliente", "Cliente"))
                        .Selected(New TField("A", "Factura_Total", "Monto"))
                        .Selected(New TField("A", "Factura_Fecha", "Fecha"))

                        .Selected(New TField("B", "Articulo_Id", "Codigo"))
                        .Selected(New TField("B", "Detalle_Articulo_Nombre", "Nombre"))
                        .Selected(New TField("B", "Detalle_Cantidad", "Cantidad"))
                        .Selected(FieldEntregado)

                        .From(New TFrom("Factura_Encabezado", "A", True))
                        .From(New TFrom("Factura_Detalle", "B", True))
                        .From(_Join)

                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                        .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                        .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                        .Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
                        .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                        .Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                        .Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                    End With
                    If Q2.Open Then
                        If Q2.RowCount > 0 Then
                            Q2.Data.TableName = "Detalle"
                            _Data.Tables.Add(Q2.Data)
                            Return True
                        Else
                            ' Reached only when neither the ticket nor the invoice tables have
                            ' matching rows.
                            _MsgError = "El documento no existe"
                            Return False
                        End If
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, Q2.MSG_Error, "Detalle_Factura_Entregar")
                        _MsgError = Q2.MSG_Error
                        Return False
                    End If
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q2.MSG_Error, "Detalle_Factura_Entregar")
                _MsgError = Q2.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Detalle_Factura_Entregar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) must have at least one row holding Emp_Id, TipoDoc_Id, Suc_Id,
    ''' Caja_Id and Factura_Id.
    ''' </summary>
    Function Inserta_Documentos_Entregados() As Boolean
        Try
            With Me._Data.Tables(0).Rows(0)
                ' The helpers report failure through _MsgError. Rethrowing that message sends
                ' control to the catch, so a delete that succeeded is not committed when the add
                ' fails.
                _Transaccion.BeginTransaction()
                If Not Eliminar_Documentos_Entregados(.Item("Emp_Id"), .Item("TipoDoc_Id"), .Item("Suc_Id"), .Item("Caja_Id"), .Item("Factura_Id")) Then Throw New Exception(_MsgError)
                If Not Agregar_Documentos_Entregados() Then Throw New Exception(_MsgError)
                _Transaccion.Commit()
                Return True
            End With
        Catch ex As Exception
            ' Undoes any work done since BeginTransaction. The error is then logged and kept in
            ' _MsgError.
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Inserta_Documentos_Entregados")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result comes back as an Object holding a Boolean.
    ''' </summary>
    Function Obtiene_FechaServer()
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With Q1
                ' Selects SQL Server's GETDATE() with no table and names the column FechaServer.
                .Selected(New TField("", "Getdate()", "FechaServer"))
                If .Open Then
                    If .RowCount > 0 Then
                        ' _Data is cleared and replaced only when a row came back, so a failed
                        ' call leaves _Data unchanged.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Return True
                    Else
                        ' This branch returns False without setting _MsgError.
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Obtiene_FechaServer")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Unlike the other handlers, this one logs through the exception overload instead of
            ' passing Me and the method name.
            MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

End Class
