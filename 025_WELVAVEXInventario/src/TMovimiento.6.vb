' Supporting queries and deletes for an inventory movement, filtered by the keys held in _Cols and
' run on the connection of the shared _Transaccion. Numbering takes the highest movement id in the
' header table and checks the candidate against that same table before returning it. Lot lookups
' and the three delete helpers return False on failure and put the error text in _MsgError rather
' than throwing, so "not found" and "failed" look alike unless _MsgError is read. Two express
' checks apply to transfers linked to an order: one asks whether a suborder points at this
' movement, the other whether the order's status is acceptable.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar
Imports Welvavex.Parametros


Partial Public Class TMovimiento

    Inherits TManagerTable

    ''' <summary>
    ''' True when a header with the same company, branch and warehouse already uses pValor as its
    ''' Mov_Id. If the query does not open, no Return is reached and the function yields False, the
    ''' Boolean default.
    ''' </summary>
    Private Function Valor_Registrado(pValor As Int64) As Boolean

        Dim cSql As New TQuery(_Transaccion.Conexion)

        cSql.Selected(New TField("A", "Mov_Id"))
        cSql.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
        cSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        cSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        cSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        cSql.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(pValor))

        If cSql.Open() Then
            Return (cSql.RowCount > 0)
        End If

    End Function

    ''' <summary>
    ''' Numbers run per company, branch and warehouse as the highest Mov_Id plus one, e.g. a maximum
    ''' of 41 gives 42. A NULL maximum (no movements yet) gives 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64

        Dim cSql As New TQuery(_Transaccion.Conexion)
        Dim cId As Int64 = 0

        cSql.Selected(New TMax(New TField("A", "Mov_Id"), "Maximo"))
        cSql.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
        cSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        cSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        cSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

        If cSql.Open() Then

            ' MAX without GROUP BY always yields one row, so Rows(0) exists even for an empty
            ' warehouse and only its value can be NULL.
            If IsDBNull(cSql.Data.Rows(0)("Maximo")) Then
                cId = 1
            Else : cId = cSql.Data.Rows(0)("Maximo") + 1
            End If

            ' If the candidate is already present at this check, the whole calculation runs again
            ' with a fresh maximum rather than simply adding one.
            If Valor_Registrado(cId) Then
                cId = GetNext_Identity()
            End If

            Return cId

        Else : Throw New Exception(cSql.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Looks the lot up at company level only (Emp_Id, article, lot number), without branch or
    ''' warehouse. A failed query or exception returns False, the same as a missing lot.
    ''' </summary>
    Private Function Existe_Articulo_Lote(ByVal pArticulo As String, ByVal pLoteNumero As String) As Boolean

        Try
            Dim cSql As New TQuery(_Transaccion.Conexion)

            cSql.Selected(New TField("A", "Articulo_Id", "Id"))
            cSql.From(New TFrom("Articulo_Lote", "A", True))

            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            cSql.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))


            If cSql.Open Then
                Return cSql.RowCount > 0
            Else
                Save_Msg(Me, cSql.MSG_Error, NameOf(Existe_Articulo_Lote))
                _MsgError = cSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, NameOf(Existe_Articulo_Lote))
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same check against per-warehouse stock rows, so a lot can exist in the catalog yet fail here
    ''' for this company, branch and warehouse.
    ''' </summary>
    Private Function Existe_ExistenciasArticulo_Lote(ByVal pArticulo As String, ByVal pLoteNumero As String) As Boolean

        Try
            Dim cSql As New TQuery(_Transaccion.Conexion)

            cSql.Selected(New TField("A", "Articulo_Id", "Id"))
            cSql.From(New TFrom("Articulo_x_bodega_x_lote", "A", True))

            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            cSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            cSql.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))


            If cSql.Open Then
                Return cSql.RowCount > 0
            Else
                ' Failures here are logged under the Existe_Articulo_Lote label, so log entries
                ' from both lookups share one name.
                Save_Msg(Me, cSql.MSG_Error, NameOf(Existe_Articulo_Lote))
                _MsgError = cSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, NameOf(Existe_Articulo_Lote))
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the current movement's header only when its adjustment type also matches
    ''' _Cols.Tipo_Ajuste, so a header with the same key and a different type stays in place.
    ''' </summary>
    Private Function BorrarEncabezado() As Boolean

        Try
            Dim cSql As New TDelete(_Transaccion.Conexion)

            cSql.Table = "Mov_Inventario_Encabezado"

            cSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            cSql.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
            cSql.Where(New TField("Mov_Tipo_Ajuste"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Ajuste))

            If cSql.Execute() Then
                Return True
            Else
                ' Failed deletes are logged under the name Remove rather than this function's own
                ' name.
                Save_Msg(Me, cSql.MSG_Error, NameOf(Remove))
                _MsgError = cSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes every detail line of the current movement by key alone, with no adjustment-type
    ''' filter, unlike the header delete.
    ''' </summary>
    Private Function BorrarDetalle() As Boolean

        Try
            Dim cSql As New TDelete(_Transaccion.Conexion)

            cSql.Table = "Mov_Inventario_Detalle"

            cSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            cSql.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

            If cSql.Execute() Then
                Return True
            Else
                Save_Msg(Me, cSql.MSG_Error, NameOf(BorrarDetalle))
                _MsgError = cSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the lot breakdown of every detail line of the movement, filtered the same way as the
    ''' detail delete. Failures are logged under the BorrarDetalle label.
    ''' </summary>
    Private Function BorrarDetalle_Lotes() As Boolean

        Try
            Dim cSql As New TDelete(_Transaccion.Conexion)

            cSql.Table = "Mov_Inventario_Detalle_Lote"

            cSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            cSql.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

            If cSql.Execute() Then
                Return True
            Else
                Save_Msg(Me, cSql.MSG_Error, NameOf(BorrarDetalle))
                _MsgError = cSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True only for a transfer tied to an express order, when the company parameter is "SI" and a
    ''' suborder of that order names this movement's warehouse and Mov_Id. Suborders are looked for
    ''' first in Exp_SubOrden_Encabezado_Par and then in Exp_SubOrden_Encabezado. Any other case, a
    ''' failed query or an exception all return False.
    ''' </summary>
    Private Function ValidaMovimientoExpress() As Boolean
        Try
            ' Both conditions are checked for every call; an Orden_Id of 0 or less means no
            ' express order and skips straight to False.
            If _Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado And _Cols.Orden_Id > 0 Then

                Dim parametro = New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                ' Only the exact value "SI" turns the check on; any other text, empty included,
                ' leaves it off.
                Dim Comprometer_Existencia_Express_Preventa As Boolean = IIf(parametro.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)

                If Comprometer_Existencia_Express_Preventa Then
                    Dim cSql As New TQuery(_Transaccion.Conexion)

                    cSql.Selected(New TValue(1))
                    cSql.From(New TFrom("Exp_SubOrden_Encabezado_Par", "A", True))
                    cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    cSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    cSql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                    ' The suborder matches by pointing back at this movement through its own
                    ' warehouse and movement columns, together with company, branch and order.
                    cSql.Where(New TField("A", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    cSql.Where(New TField("A", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

                    If cSql.Open Then

                        If cSql.RowCount = 0 Then
                            ' Clear resets the query so the fallback lookup is built from scratch,
                            ' with the same filters, against the second suborder table.
                            cSql.Clear()

                            cSql.Selected(New TValue(1))
                            cSql.From(New TFrom("Exp_SubOrden_Encabezado", "A", True))
                            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            cSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            cSql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                            cSql.Where(New TField("A", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                            cSql.Where(New TField("A", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

                            If cSql.Open Then
                                Return cSql.RowCount > 0
                            Else
                                GoTo Validacion
                            End If

                        Else
                            ' A match in the first table is enough, and the second table is not
                            ' queried.
                            Return True

                        End If

                    Else
                        GoTo Validacion
                    End If


                End If

            End If


' Reached when the check does not apply or a query fails to open, giving the same False as "no
' suborder found".
Validacion:
            Return False

        Catch ex As Exception
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when the order is acceptable and otherwise a message. Statuses "M"
    ''' and "B" are rejected, while a missing order row passes. A failed query is raised and then
    ''' caught, so its text comes back as the message, and any non-empty result should be treated as
    ''' a rejection.
    ''' </summary>
    Private Function ValidaEstadoOrdenExpress() As String
        Dim msgError As String = ""
        Try


            Dim cSql As New TQuery(_Transaccion.Conexion)

            cSql.Selected(New TField("A", "Estatus_Id"))
            cSql.From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
            cSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Filters only by company and order, not branch, and does not first check that
            ' Orden_Id is greater than zero.
            cSql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If cSql.Open Then
                If cSql.RowCount > 0 Then
                    If cSql.Data.Rows(0)("Estatus_Id") = "M" Or cSql.Data.Rows(0)("Estatus_Id") = "B" Then
                        msgError = "La orden de express no tiene un estado válido."
                    End If
                End If
            Else
                Throw New Exception(cSql.MSG_Error)
            End If


            Return msgError
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
