' Records the counted quantity of one article in an inventory count and keeps that article's lot
' rows in step with it. Every statement is filtered by the enterprise, branch, count id and count
' type held in _Cols, and runs on the connection of the shared _Transaccion, so both must be ready
' before any method is called. Borrar_Detalle soft-deletes a detail row and then drops its lots.
' The two web update methods either overwrite the counted quantity or add to it. Lot rows are
' rebuilt from the in-memory "DataMatrix" table. Errors are logged with Save_Msg, copied to
' _MsgError and returned as False rather than raised.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TConteoProducto

    Inherits TManagerTable

        ''' <summary>
        ''' Marks the matching detail row as state "BO" with a count of 0 instead of deleting it.
        ''' Unlike the web updates, the match also requires Bodega_id. Eliminar_Conteo_Detalle_Lote
        ''' runs only after this update succeeds, and its result is ignored, so True only means the
        ''' detail update went through.
        ''' </summary>
        Public Function Borrar_Detalle(ByVal pArticulo_Id As String) As Boolean

            Try

                Dim sSql As New TUpdate(_Transaccion.Conexion)

                sSql.Table = "INV_Conteo_Detalle"

                sSql.SetValue("Detalle_Estado", New TValue("BO"))
                sSql.SetValue("Detalle_Existencia_Conteo", New TValue(0))

                sSql.Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                sSql.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                sSql.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                sSql.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))
                sSql.Where(New TField("Bodega_id"), Nothing, New TValue(_Cols.Bodega_id))

                If sSql.Execute Then
                    Eliminar_Conteo_Detalle_Lote(pArticulo_Id)
                    Return True
                Else
                    Save_Msg(Me, sSql.MSG_Error, "Conteo_Borrar_Detalle")
                    _MsgError = sSql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                ' Exceptions get the same handling as a failed Execute: logged with the exception
                ' source as context, stored in _MsgError, and reported as False.
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

        End Function

        ''' <summary>
        ''' pEfecto "Sumar" adds pCantidad to the stored count, and any other value overwrites it.
        ''' For example, with 5 already stored and pCantidad 3, "Sumar" writes 8, while any other
        ''' pEfecto writes 3.
        ''' </summary>
        Public Function Conteo_WebUpdate(ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pEfecto As String) As Boolean

            Try

                Dim sSql As New TUpdate(_Transaccion.Conexion)
                Dim sQuery As New TQuery(_Transaccion.Conexion)

                ' The read is filtered without Bodega_id. If several rows match, only the first
                ' row's count is added.
                If pEfecto = "Sumar" Then
                    'Se requiere la cantidad actual
                    sQuery.Selected(New TField("Detalle_Existencia_Conteo"))
                    sQuery.From(New TFrom("INV_Conteo_Detalle", True))

                    sQuery.Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                    sQuery.Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                    sQuery.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                    sQuery.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                    sQuery.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))

                    If sQuery.Open Then
                        ' When no row matches, pCantidad stays as passed, and the UPDATE below
                        ' then matches no row either.
                        If sQuery.RowCount > 0 Then
                            ' CDbl throws on a DBNull count. The Catch below turns that into a
                            ' False result.
                            pCantidad += CDbl(sQuery.Data.Rows(0).Item("Detalle_Existencia_Conteo"))
                        End If
                    Else
                        Save_Msg(Me, sQuery.MSG_Error, "Conteo_WebUpdate")
                        _MsgError = sQuery.MSG_Error
                        Return False
                    End If

                End If

                ' The final quantity is written to every row matching the same five-column filter
                ' used for the read.
                sSql.Table = "INV_Conteo_Detalle"

                sSql.SetValue("Detalle_Existencia_Conteo", New TValue(pCantidad))

                sSql.Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                sSql.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                sSql.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                sSql.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))

                If sSql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, sSql.MSG_Error, "Conteo_WebUpdate")
                    _MsgError = sSql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Replaces all lot rows for the article, matched by the count key plus Bodega_id, with one
        ''' row per DataMatrix row. A missing DataMatrix skips all work and still returns True. An
        ''' empty one deletes the lots and inserts nothing. Any failure is thrown to the Catch.
        ''' Statements already executed are not undone here.
        ''' </summary>
        Public Function Conteo_Actualiza_Detalle_Lote(ByVal pArticulo_Id As String, pUsuarioId As Integer) As Boolean
            Try

                If _Data.Tables.Contains("DataMatrix") Then

                    Dim sSql As New TDelete(_Transaccion.Conexion)
                    Dim sInsert As TInsert

                    sSql.Table = "Inv_Conteo_Detalle_Lote"

                    sSql.Where(New TField("Emp_Id"), Nothing, New TValue(_Cols.Emp_id))
                    sSql.Where(New TField("Suc_Id"), Nothing, New TValue(_Cols.Suc_id))
                    sSql.Where(New TField("Bodega_Id"), Nothing, New TValue(_Cols.Bodega_id))
                    sSql.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                    sSql.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                    sSql.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))

                    If sSql.Execute Then

                        ' One TInsert is reused for every row. Clear resets it each time so
                        ' columns from the previous row do not carry over.
                        sInsert = New TInsert(_Transaccion.Conexion)

                        For Each mDr As DataRow In _Data.Tables("DataMatrix").Rows
                            sInsert.Clear()
                            sInsert.Table = "Inv_Conteo_Detalle_Lote"
                            sInsert.Into("Emp_Id", New TValue(_Cols.Emp_id))
                            sInsert.Into("Suc_id", New TValue(_Cols.Suc_id))
                            sInsert.Into("Bodega_id", New TValue(_Cols.Bodega_id))
                            sInsert.Into("Conteo_Tipo", New TValue(_Cols.Tipo))
                            sInsert.Into("Conteo_id", New TValue(_Cols.Conteo_id))
                            ' The article id comes from each DataMatrix row, not from
                            ' pArticulo_Id. The delete above only covers pArticulo_Id.
                            sInsert.Into("Articulo_id", New TValue(mDr.Item("Articulo_id")))
                            sInsert.Into("Lote_Numero", New TValue(mDr.Item("Lote")))
                            sInsert.Into("Lote_Cantidad", New TValue(mDr.Item("Cantidad")))

                            ' Parsing, formatting as a short date and parsing again drops the time
                            ' of day, using the current culture's date format. An empty or
                            ' unparseable value throws here and fails the whole rebuild.
                            Dim row_fv As Date = DateTime.Parse(mDr.Item("Fecha_Vencimiento").ToString())
                            Dim fvs As String = row_fv.ToShortDateString
                            Dim rvenc As Date = CDate(fvs)
                            sInsert.Into("Lote_Vence", New TValue(mDr.Item("Vence")))
                            sInsert.Into("Lote_Fecha_Vencimiento", New TValue(rvenc))

                            sInsert.Into("Usuario_Id", New TValue(pUsuarioId))
                            sInsert.Into("Fecha_Actualizacion", New TValue(Now))

                            If sInsert.Execute = False Then
                                ' The generated SQL is appended to the message so that the logged
                                ' error shows the failing statement.
                                Throw New Exception("Conteo_ActualizaDetalle_LoteTF " & sInsert.MSG_Error & " " & sInsert.SQL)
                            End If
                        Next


                    Else
                        Throw New Exception("Conteo_ActualizaDetalle_LoteTF " & sSql.MSG_Error & " " & sSql.SQL)
                    End If
                End If

                Return True

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Works like Conteo_WebUpdate but also rebuilds the lot rows, attributed to pUsuarioId,
        ''' before the count is written. The lot steps' results are ignored. If the final update
        ''' fails, the lot changes have already been executed.
        ''' </summary>
        Public Function Conteo_WebUpdateTF(ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pEfecto As String, pUsuarioId As Integer) As Boolean

            Try

                Dim sSql As New TUpdate(_Transaccion.Conexion)
                Dim sQuery As New TQuery(_Transaccion.Conexion)

                If pEfecto = "Sumar" Then
                    'Se requiere la cantidad actual
                    sQuery.Selected(New TField("Detalle_Existencia_Conteo"))
                    sQuery.From(New TFrom("INV_Conteo_Detalle", True))

                    sQuery.Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                    sQuery.Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                    sQuery.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                    sQuery.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                    sQuery.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))

                    If sQuery.Open Then
                        If sQuery.RowCount > 0 Then
                            pCantidad += CDbl(sQuery.Data.Rows(0).Item("Detalle_Existencia_Conteo"))
                        End If
                    Else
                        ' Logs under the name "Conteo_WebUpdate", the same as the non-TF method,
                        ' so log entries from the two methods cannot be told apart by that name.
                        Save_Msg(Me, sQuery.MSG_Error, "Conteo_WebUpdate")
                        _MsgError = sQuery.MSG_Error
                        Return False
                    End If

                End If

                ' Lots are rebuilt only when DataMatrix exists and has rows. An empty grid leaves
                ' existing lots untouched, unlike Conteo_Actualiza_Detalle_Lote, which deletes
                ' them. Insertar runs only if the delete reports success.
                If _Data.Tables.Contains("DataMatrix") Then
                    If _Data.Tables("DataMatrix").Rows.Count > 0 Then
                        If Eliminar_Conteo_Detalle_Lote(pArticulo_Id) Then
                            Insertar_Conteo_Detalle_Lote(pUsuarioId)
                        End If
                    End If
                End If


                ' The count update happens after the lot rebuild and uses the same filter as the
                ' read, so rows in any warehouse for this article are set to pCantidad.
                sSql.Table = "INV_Conteo_Detalle"

                sSql.SetValue("Detalle_Existencia_Conteo", New TValue(pCantidad))

                sSql.Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                sSql.Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                sSql.Where(New TField("Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                sSql.Where(New TField("Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                sSql.Where(New TField("Articulo_id"), Nothing, New TValue(pArticulo_Id))

                If sSql.Execute Then
                    Return True
                Else
                    Save_Msg(Me, sSql.MSG_Error, "Conteo_WebUpdate")
                    _MsgError = sSql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

        End Function
    End Class
