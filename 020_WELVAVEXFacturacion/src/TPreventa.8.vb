' Deletes a stored preventa from the database one table at a time. Each method issues a DELETE
' keyed on Emp_Id, Suc_Id and Preventa_Id, and reports failure by returning False with the reason
' in _MsgError. Eliminar_Detalle reads those keys from the first Detalle row into shared fields.
' It then calls ReversaComprometido to queue negative committed-stock entries before removing the
' detail lines. The optional child deletes reuse the same fields, so Eliminar_Detalle must run
' before them. Every statement runs on _Transaccion.Conexion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TPreventa
    Inherits TManagerTable

#Region "Variables Privadas"

#End Region

#Region "Metodos Eliminar"
    ''' <summary>
    ''' Deletes the header using keys read straight from the first Encabezado row of _Data, so
    ''' unlike the child deletes it does not depend on the shared key fields.
    ''' </summary>
    Protected Function Eliminar_Encabezado() As Boolean
        Try
            Dim _Query As New TDelete(_Transaccion.Conexion)
            ' Rows(0) throws when the Encabezado table is empty or absent; the Catch turns that
            ' into False with an "Encabezado" message.
            Dim _row As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' Copies the row keys into _Cols, with Preventa_Id stored as Factura_Id; nothing else
            ' in this method reads these values.
            _Cols.Emp_Id = _row("Emp_Id")
            _Cols.TipoDoc_id = _row("TipoDoc_id")
            _Cols.Suc_Id = _row("Suc_Id")
            _Cols.Factura_Id = _row("Preventa_Id")


            ' The filter has no TipoDoc_id condition, so every header row matching company, branch
            ' and preventa id is removed.
            _Query.Table = "PV_Preventa_Encabezado"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_row("Emp_Id")))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_row("Suc_Id")))
            _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_row("Preventa_Id")))

            If Not _Query.Execute Then
                ' The generated SQL is appended to the error text so the failing statement can be
                ' seen from _MsgError.
                _MsgError = "Encabezado " & _Query.MSG_Error & _Query.SQL
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues stock-commitment reversals for the current preventa's detail lines. It reads _Emp_Id,
    ''' _Suc_Id and _Preventa_Id, which Eliminar_Detalle sets before calling it.
    ''' </summary>
    Private Function ReversaComprometido() As Boolean
        ' The result starts as True and only the Catch sets False. Any run without an exception
        ' returns True, including when the company does not commit stock or the preventa is a
        ' proforma.
        ReversaComprometido = True
        Try
            Dim _Param As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            Dim _P As WELVAVEX.AccesoTablas.TRegParamEmpresa = Nothing
            Dim _Query As New TInsert(_Transaccion.Conexion)

            ' If Load fails, _P stays Nothing and the next line raises an exception, which the
            ' Catch reports as False.
            If _Param.Load(_Emp_Id) Then _P = _Param.Param
            ' The company setting is kept in the shared _AplicaComprometido field, so later code
            ' in the class sees the value used here.
            _AplicaComprometido = _P.Comprometer_Existencia_Express_Preventa

            If _AplicaComprometido Then
                ' Starts as non-proforma. If the header query fails or finds no row, the flag
                ' stays False and the reversal still runs.
                _Cols.Es_Proforma = False
                Dim _Q1 As New TQuery(_Transaccion.Conexion)
                _Q1.Selected(New TField("A", "Preventa_Tipo"))
                _Q1.From(New TFrom("PV_Preventa_Encabezado", "A", True))
                _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Q1.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))

                If _Q1.Open Then
                    If _Q1.Data.Rows.Count > 0 Then
                        ' A Preventa_Tipo of 1 marks a proforma; proformas skip the reversal
                        ' below.
                        _Cols.Es_Proforma = (_Q1.Data.Rows(0)("Preventa_Tipo") = 1)
                    End If
                End If

                If Not _Cols.Es_Proforma Then
                    ' Clear resets the query so the detail select does not inherit the header
                    ' select's fields and filters.
                    _Q1.Clear()
                    _Q1.Selected(New TField("A", "Bodega_Id"))
                    _Q1.Selected(New TField("A", "Articulo_id"))
                    _Q1.Selected(New TField("A", "Detalle_Cantidad"))
                    _Q1.From(New TFrom("PV_Preventa_Detalle", "A", True))
                    _Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    _Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    _Q1.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))

                    If _Q1.Open Then
                        ' One Inv_Cola_Comprometido row is queued per detail line. Two lines for
                        ' the same article give two separate entries.
                        For Each _Rows As DataRow In _Q1.Data.Rows
                            ' Clearing the insert on each pass stops values from the previous line
                            ' being carried into this row.
                            _Query.Clear()
                            _Query.Table = "Inv_Cola_Comprometido"
                            _Query.Into("Emp_id", New TValue(_Emp_Id))
                            _Query.Into("Suc_id", New TValue(_Suc_Id))
                            _Query.Into("Bodega_id", New TValue(_Rows("Bodega_Id")))
                            _Query.Into("Articulo_id", New TValue(_Rows("Articulo_id")))
                            _Query.Into("Cola_Fecha", New TValue(Now()))
                            ' The detail quantity is negated, so a line of 5 units queues -5
                            ' against its warehouse and article, tagged with document type "PRV"
                            ' and this preventa id.
                            _Query.Into("Cola_Cantidad", New TValue(_Rows("Detalle_Cantidad") * -1))
                            _Query.Into("Documento_tipo", New TValue("PRV"))
                            _Query.Into("Documento_id", New TValue(_Preventa_Id))
                            ' The thrown exception leaves the loop and the Catch returns False.
                            ' Entries already inserted earlier in the loop are not removed here.
                            If Not _Query.Execute Then
                                Throw New Exception("Comprometido " & _Query.MSG_Error & " " & _Query.SQL)
                            End If
                        Next
                    End If
                End If

            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all detail lines of the preventa after reversing their committed stock, and sets the
    ''' key fields the other Eliminar_Detalle_* methods rely on.
    ''' </summary>
    Protected Function Eliminar_Detalle() As Boolean
        Try
            Dim X As Integer
            Dim _Query As New TDelete(_Transaccion.Conexion)
            ' Rows(0) throws if the Detalle table is missing or empty, which the Catch reports as
            ' a "Detalle" error.
            Dim _row As DataRow = _Data.Tables("Detalle").Rows(0)

            ' These fields are the keys read by ReversaComprometido and by every child delete that
            ' follows.
            _Emp_Id = _row("Emp_Id")
            _Suc_Id = _row("Suc_Id")
            _Tipo_Doc_Id = _row("TipoDoc_id")
            _Preventa_Id = _row("Preventa_Id")

            ' The reversal must run before the delete because it selects the lines from
            ' PV_Preventa_Detalle. Deleting first would leave nothing to reverse.
            If Not ReversaComprometido() Then Return False

            _Query.Clear()
            _Query.Table = "PV_Preventa_Detalle"
            ' The filter uses only the three keys, so every stored line of the preventa is
            ' deleted, not just the first row of _Data.
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_row("Emp_Id")))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_row("Suc_Id")))
            _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_row("Preventa_Id")))
            If Not _Query.Execute() Then
                _MsgError = "Detalle " & _Query.MSG_Error & " " & _Query.SQL
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The guard checks only that a Descuento table exists in _Data, not that it has rows. When
    ''' present, every stored discount row for the preventa is deleted. When absent, the method
    ''' returns True without touching the database.
    ''' </summary>
    Protected Function Eliminar_Detalle_Descuento() As Boolean
        Try
            Dim X As Integer
            Dim _Query As New TDelete(_Transaccion.Conexion)

            If _Data.Tables.Contains("Descuento") Then

                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Descuento"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Descuentos " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Descuento " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Follows the same pattern for discount notes. It runs only when _Data has a Descuento_Nota
    ''' table and uses the key fields set by Eliminar_Detalle.
    ''' </summary>
    Protected Function Eliminar_Detalle_Descuento_Nota() As Boolean
        Try
            Dim X As Integer
            Dim _Query As New TDelete(_Transaccion.Conexion)

            If _Data.Tables.Contains("Descuento_Nota") Then

                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Descuento_Nota"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Descuento Nota " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Descuento " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Removes all stored series rows for the preventa when _Data carries a Serie table; without
    ''' that table it succeeds without issuing a statement.
    ''' </summary>
    Protected Function Eliminar_Detalle_Serie() As Boolean
        Try
            If _Data.Tables.Contains("Serie") Then
                Dim _Query As New TDelete(_Transaccion.Conexion)
                Dim X As Integer
                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Serie"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Series " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If


            End If
            Return True
        Catch ex As Exception
            _MsgError = "Series " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The _Data table is named Observaciones, but the rows are deleted from
    ''' PV_Preventa_Detalle_Observacion using the shared key fields.
    ''' </summary>
    Protected Function Eliminar_Detalle_Observaciones() As Boolean
        Try
            Dim X As Integer
            Dim _Query As New TDelete(_Transaccion.Conexion)

            If _Data.Tables.Contains("Observaciones") Then
                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Observacion"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))

                If Not _Query.Execute Then
                    _MsgError = "Observaciones " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Observaciones " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes service rows keyed by the shared fields. Eliminar_Detalle_Servicio_Impuesto is
    ''' guarded by its own table name in _Data, not by whether this method ran.
    ''' </summary>
    Protected Function Eliminar_Detalle_Servicio() As Boolean
        Try
            If _Data.Tables.Contains("Servicio") Then
                Dim _Query As New TDelete(_Transaccion.Conexion)
                Dim X As Integer

                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Servicio"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Servicio " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If


            End If
            Return True
        Catch ex As Exception
            _MsgError = "Servicio " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears pending-delivery rows for the preventa, guarded by a Pendiente_Entrega table in
    ''' _Data; its failure message carries the same prefix as its exception message.
    ''' </summary>
    Protected Function Eliminar_Detalle_Pendiente_Entrega() As Boolean
        Try
            If _Data.Tables.Contains("Pendiente_Entrega") Then
                Dim _Query As New TDelete(_Transaccion.Conexion)
                Dim X As Integer

                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Pendiente_Entrega"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Pendiente_Entrega " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If


            End If
            Return True
        Catch ex As Exception
            _MsgError = "Pendiente_Entrega " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes service tax rows for the preventa only when _Data includes a Servicio_Impuesto
    ''' table.
    ''' </summary>
    Protected Function Eliminar_Detalle_Servicio_Impuesto() As Boolean
        Try
            If _Data.Tables.Contains("Servicio_Impuesto") Then
                Dim _Query As New TDelete(_Transaccion.Conexion)
                Dim X As Integer

                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Servicio_Impuesto"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                If Not _Query.Execute Then
                    _MsgError = "Servicio_Impuesto " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If


            End If
            Return True
        Catch ex As Exception
            _MsgError = "Servicio_Impuesto " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes promotion rows for the preventa when _Data has a Promocion table; a missing table
    ''' counts as success.
    ''' </summary>
    Protected Function Eliminar_Detalle_Promocion() As Boolean
        Try
            Dim X As Integer
            Dim _Query As New TDelete(_Transaccion.Conexion)

            If _Data.Tables.Contains("Promocion") Then


                _Query.Clear()
                _Query.Table = "PV_Preventa_Detalle_Promocion"
                _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                _Query.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))

                If Not _Query.Execute Then
                    _MsgError = "Promociones " & _Query.MSG_Error & " " & _Query.SQL
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Promocion " & ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
