' Builds three inventory-count difference reports, each returning a result table loaded into this
' object. Every method follows the same path: ListKey and then Actualizar_ExistenciaFinal must
' both succeed before a TQuery is built on _Transaccion.Conexion. The query joins count-detail
' rows (A), article info (B) and article-by-warehouse rows (C) through WHERE equalities, filters
' on the key values held in _Cols, and orders by warehouse position and then article name. On
' success the result replaces the loaded data, _Eof and _MsgError are set, and _Cols is
' reinitialized. On failure the error is logged and kept in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits TManagerTable

    '-----------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------
    Public Function Imprimir_Diferencia_Conteo() As Boolean
        ' Any exception from the steps below is caught at the end, so callers only ever see True
        ' or False and read the reason from _MsgError.
        Try

            ' A False from ListKey returns False without running the update or the query.
            If ListKey() Then

                ' The update runs before the query, which filters on Detalle_Existencia_Final. If
                ' it fails, the method stops with False and the currently loaded data is left
                ' untouched.
                If Not Actualizar_ExistenciaFinal() Then
                    Return False
                End If

                Dim vSql As New TQuery(_Transaccion.Conexion)

                ' Campos 
                vSql.Selected(New TField("A", "Emp_id"))
                vSql.Selected(New TField("A", "Suc_id"))
                vSql.Selected(New TField("A", "Bodega_id"))
                vSql.Selected(New TField("A", "Conteo_id"))

                vSql.Selected(New TField("A", "Articulo_id"))
                vSql.Selected(New TField("B", "Articulo_Nombre"))

                vSql.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Final"))

                vSql.Selected(New TField("A", "Detalle_Costo_Actual"))
                vSql.Selected(New TField("A", "Detalle_Estado"))
                vSql.Selected(New TField("A", "Mov_id"))
                vSql.Selected(New TField("A", "Conteo_Tipo"))

                vSql.Selected(New TField("C", "AxB_Posicion_A1"))
                vSql.Selected(New TField("C", "AxB_Posicion_A2"))
                vSql.Selected(New TField("C", "AxB_Posicion_A3"))

                ' The company and branch values are written into the text of the Obtener_Vales
                ' call, while the article comes from each row's B.Articulo_Id. A null result is
                ' replaced by 0 and exposed as the column Vales.
                vSql.Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & _Cols.Emp_id & "," & _Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))

                ' The three tables are listed as separate sources, and their joins are the
                ' field-to-field equalities added as WHERE conditions below.
                vSql.From(New TFrom("Articulo_Info", "B", True))
                vSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
                vSql.From(New TFrom("Articulo_X_Bodega", "C", True))

                vSql.Where(New TField("B", "Emp_id"), New TValue(_Cols.Emp_id))

                ' The join conditions link A to B by company and article, and C to A/B by company,
                ' branch, warehouse and article. An article with no matching Articulo_X_Bodega row
                ' is therefore left out of the report.
                vSql.Where(New TField("A", "Emp_id"), New TField("B", "Emp_id"))
                vSql.Where(New TField("A", "Suc_id"), New TValue(_Cols.Suc_id))
                vSql.Where(New TField("A", "Bodega_id"), New TValue(_Cols.Bodega_id))
                vSql.Where(New TField("A", "Conteo_Tipo"), New TValue(_Cols.Tipo))
                vSql.Where(New TField("A", "Conteo_id"), New TValue(_Cols.Conteo_id))

                vSql.Where(New TField("A", "Articulo_id"), New TField("B", "Articulo_id"))

                ' Only detail rows whose Detalle_Estado equals "GU" are reported.
                vSql.Where(New TField("A", "Detalle_Estado"), New TValue("GU"))

                ' Keeps only articles whose final stock differs from the counted stock. For
                ' example, counted 10 and final 8 is listed, while counted 10 and final 10 is not.
                vSql.Where(New TField("A", "Detalle_Existencia_Final"), OperadoresFiltros.Diferente, New TField("A", "Detalle_Existencia_Conteo"))

                vSql.Where(New TField("C", "Emp_id"), New TField("A", "Emp_id"))
                vSql.Where(New TField("C", "Suc_id"), New TField("A", "Suc_id"))
                vSql.Where(New TField("C", "Bodega_id"), New TField("A", "Bodega_id"))
                vSql.Where(New TField("C", "Articulo_id"), New TField("B", "Articulo_id"))

                ' Rows are ordered by the three warehouse position columns, with article name as
                ' the last tie-breaker.
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A1"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A2"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A3"))
                vSql.OrdenBy(New TField("B", "Articulo_Nombre"))

                If vSql.Open Then

                    ' _Eof is True when the query returned no rows, and that case still counts as
                    ' success.
                    _Eof = vSql.RowCount <= 0

                    ' Clear runs before the new table is added to _Data.Tables, so the add happens
                    ' after whatever clearing it does.
                    Me.Clear()

                    _Data.Tables.Add(vSql.Data)

                    _MsgError = ""

                    ' _Cols is reinitialized only after all its key values have already been read
                    ' into the query.
                    _Cols.Initialize()

                    Return True

                Else

                    ' A query failure is logged with the method name as its source and copied to
                    ' _MsgError for the caller.
                    Save_Msg(Me, vSql.MSG_Error, "Imprimir_Diferencia_Conteo")
                    _MsgError = vSql.MSG_Error

                    Return False

                End If

            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------------------
    Public Function Imprimir_Diferencia_Saldo() As Boolean
        ' Same flow, joins, columns and ordering as Imprimir_Diferencia_Conteo. The only
        ' difference is the filter comparing starting stock with final stock instead of counted
        ' stock.
        Try

            If ListKey() Then

                ' A False from Actualizar_ExistenciaFinal ends the method before any query is
                ' built.
                If Not Actualizar_ExistenciaFinal() Then
                    Return False
                End If

                Dim vSql As New TQuery(_Transaccion.Conexion)

                ' Campos 
                vSql.Selected(New TField("A", "Emp_id"))
                vSql.Selected(New TField("A", "Suc_id"))
                vSql.Selected(New TField("A", "Bodega_id"))
                vSql.Selected(New TField("A", "Conteo_id"))

                vSql.Selected(New TField("A", "Articulo_id"))
                vSql.Selected(New TField("B", "Articulo_Nombre"))

                vSql.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Final"))

                vSql.Selected(New TField("A", "Detalle_Costo_Actual"))
                vSql.Selected(New TField("A", "Detalle_Estado"))
                vSql.Selected(New TField("A", "Mov_id"))
                vSql.Selected(New TField("A", "Conteo_Tipo"))

                vSql.Selected(New TField("C", "AxB_Posicion_A1"))
                vSql.Selected(New TField("C", "AxB_Posicion_A2"))
                vSql.Selected(New TField("C", "AxB_Posicion_A3"))

                ' The Vales column comes from Obtener_Vales for the current company and branch,
                ' with null turned into 0.
                vSql.Selected(New TIsNull(New TField("dbo", "Obtener_Vales(" & _Cols.Emp_id & "," & _Cols.Suc_id & ",B.Articulo_Id)"), New TValue(0), "Vales"))

                vSql.From(New TFrom("Articulo_Info", "B", True))
                vSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
                vSql.From(New TFrom("Articulo_X_Bodega", "C", True))

                vSql.Where(New TField("B", "Emp_id"), New TValue(_Cols.Emp_id))

                vSql.Where(New TField("A", "Emp_id"), New TField("B", "Emp_id"))
                vSql.Where(New TField("A", "Suc_id"), New TValue(_Cols.Suc_id))
                vSql.Where(New TField("A", "Bodega_id"), New TValue(_Cols.Bodega_id))
                vSql.Where(New TField("A", "Conteo_Tipo"), New TValue(_Cols.Tipo))
                vSql.Where(New TField("A", "Conteo_id"), New TValue(_Cols.Conteo_id))

                vSql.Where(New TField("A", "Articulo_id"), New TField("B", "Articulo_id"))

                ' As in the count report, only detail rows in state "GU" are included.
                vSql.Where(New TField("A", "Detalle_Estado"), New TValue("GU"))

                ' Keeps articles whose final stock differs from their starting stock. For example,
                ' start 20 and final 17 is listed, while start 20 and final 20 is not.
                vSql.Where(New TField("A", "Detalle_Existencia_Inicio"), OperadoresFiltros.Diferente, New TField("A", "Detalle_Existencia_Final"))

                vSql.Where(New TField("C", "Emp_id"), New TField("A", "Emp_id"))
                vSql.Where(New TField("C", "Suc_id"), New TField("A", "Suc_id"))
                vSql.Where(New TField("C", "Bodega_id"), New TField("A", "Bodega_id"))
                vSql.Where(New TField("C", "Articulo_id"), New TField("B", "Articulo_id"))

                vSql.OrdenBy(New TField("C", "AxB_Posicion_A1"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A2"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A3"))
                vSql.OrdenBy(New TField("B", "Articulo_Nombre"))


                If vSql.Open Then

                    ' _Eof is True when no row matched, and the method still returns True.
                    _Eof = vSql.RowCount <= 0

                    Me.Clear()

                    _Data.Tables.Add(vSql.Data)

                    _MsgError = ""

                    ' Key values in _Cols have already been consumed by the query, so
                    ' reinitializing here does not affect this result.
                    _Cols.Initialize()

                    Return True

                Else

                    ' The query error is logged under this method's name and also kept in
                    ' _MsgError.
                    Save_Msg(Me, vSql.MSG_Error, "Imprimir_Diferencia_Saldo")
                    _MsgError = vSql.MSG_Error

                    Return False

                End If

            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------------------
    Public Function Imprimir_Valoracion_Diferencia(pCantidad_Desde As Double, pCantidad_Hasta As Double, pCosto_Desde As Double, pCosto_Hasta As Double) As Boolean
        ' Uses the same joins and key filters as the count report, but it has no Vales column and
        ' no Detalle_Estado filter. It adds inclusive range filters on the absolute quantity
        ' difference and the absolute cost difference.
        Try

            If ListKey() Then

                ' Final stock is refreshed first because every range filter below is computed from
                ' Detalle_Existencia_Final.
                If Not Actualizar_ExistenciaFinal() Then
                    Return False
                End If

                Dim vSql As New TQuery(_Transaccion.Conexion)

                ' Campos 
                vSql.Selected(New TField("A", "Emp_id"))
                vSql.Selected(New TField("A", "Suc_id"))
                vSql.Selected(New TField("A", "Bodega_id"))
                vSql.Selected(New TField("A", "Conteo_id"))

                vSql.Selected(New TField("A", "Articulo_id"))
                vSql.Selected(New TField("B", "Articulo_Nombre"))

                vSql.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                vSql.Selected(New TField("A", "Detalle_Existencia_Final"))

                vSql.Selected(New TField("A", "Detalle_Costo_Actual"))
                vSql.Selected(New TField("A", "Detalle_Estado"))
                vSql.Selected(New TField("A", "Mov_id"))
                vSql.Selected(New TField("A", "Conteo_Tipo"))

                vSql.Selected(New TField("C", "AxB_Posicion_A1"))
                vSql.Selected(New TField("C", "AxB_Posicion_A2"))
                vSql.Selected(New TField("C", "AxB_Posicion_A3"))

                vSql.From(New TFrom("Articulo_Info", "B", True))
                vSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
                vSql.From(New TFrom("Articulo_X_Bodega", "C", True))

                vSql.Where(New TField("B", "Emp_id"), New TValue(_Cols.Emp_id))

                vSql.Where(New TField("A", "Emp_id"), New TField("B", "Emp_id"))
                vSql.Where(New TField("A", "Suc_id"), New TValue(_Cols.Suc_id))
                vSql.Where(New TField("A", "Bodega_id"), New TValue(_Cols.Bodega_id))
                vSql.Where(New TField("A", "Conteo_Tipo"), New TValue(_Cols.Tipo))
                vSql.Where(New TField("A", "Conteo_id"), New TValue(_Cols.Conteo_id))

                vSql.Where(New TField("A", "Articulo_id"), New TField("B", "Articulo_id"))

                ' Because final must differ from counted, zero differences never appear, even when
                ' pCantidad_Desde is 0.
                vSql.Where(New TField("A", "Detalle_Existencia_Final"), OperadoresFiltros.Diferente, New TField("A", "Detalle_Existencia_Conteo"))

                vSql.Where(New TField("C", "Emp_id"), New TField("A", "Emp_id"))
                vSql.Where(New TField("C", "Suc_id"), New TField("A", "Suc_id"))
                vSql.Where(New TField("C", "Bodega_id"), New TField("A", "Bodega_id"))
                vSql.Where(New TField("C", "Articulo_id"), New TField("B", "Articulo_id"))

                ' Cantidad y Costo Desde - Hasta
                vSql.Where(New TAbs(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final"))), OperadoresFiltros.MayorOIgual, New TValue(pCantidad_Desde))
                vSql.Where(New TAbs(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final"))), OperadoresFiltros.MenorOIgual, New TValue(pCantidad_Hasta))
                ' Cost range: |(Conteo − Final) × Detalle_Costo_Actual| must lie within
                ' [pCosto_Desde, pCosto_Hasta]. For example, a difference of −3 at cost 4.5 gives
                ' 13.5. A row must satisfy both the quantity range and the cost range.
                vSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("A", "Detalle_Costo_Actual"))), OperadoresFiltros.MayorOIgual, New TValue(pCosto_Desde))
                vSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("A", "Detalle_Costo_Actual"))), OperadoresFiltros.MenorOIgual, New TValue(pCosto_Hasta))

                vSql.OrdenBy(New TField("C", "AxB_Posicion_A1"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A2"))
                vSql.OrdenBy(New TField("C", "AxB_Posicion_A3"))
                vSql.OrdenBy(New TField("B", "Articulo_Nombre"))


                If vSql.Open Then

                    ' An empty result sets _Eof to True but still returns True.
                    _Eof = vSql.RowCount <= 0

                    Me.Clear()

                    _Data.Tables.Add(vSql.Data)

                    _MsgError = ""

                    _Cols.Initialize()

                    Return True

                Else

                    ' The query error is recorded under this method's name and copied to
                    ' _MsgError.
                    Save_Msg(Me, vSql.MSG_Error, "Imprimir_Valoracion_Diferencia")
                    _MsgError = vSql.MSG_Error

                    Return False

                End If

            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source and their message is returned through
            ' _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
