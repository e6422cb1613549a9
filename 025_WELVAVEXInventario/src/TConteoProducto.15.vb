' Runs reports and lookups on one stock count. Each method builds a TQuery from the keys held in
' _Cols and, on success, clears the object and adds the result to _Data as a table. The valuation
' report first refreshes final stock with Actualizar_ExistenciaFinal. It then keeps only detail
' lines whose counted stock differs from final stock, within a quantity range and a value range,
' priced from the branch article table. The two lookups read the header's state and the login of
' the user who applied the count. Every method logs a failure through Save_Msg, stores the text in
' _MsgError and returns False instead of throwing.
Option Strict Off
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Comunicacion.Tablas
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros

Partial Public Class TConteoProducto
    Inherits TManagerTable

    ''' <summary>
    ''' Lists the count lines whose counted stock differs from final stock, filtered by the size of
    ''' the difference in units and in money. When the count header is of the physical kind, it
    ''' returns that user's sub-count headers instead of the lines. Returns True with the chosen
    ''' table in _Data, or False with _MsgError set.
    ''' </summary>
    Public Function Imprimir_Valoracion_Diferencia_Precio(ByVal pCantidad_Desde As Double, ByVal pCantidad_Hasta As Double, ByVal pCosto_Desde As Double, ByVal pCosto_Hasta As Double, ByVal pUsuario_id As Integer) As Boolean
        Try
            Dim wSql As New TQuery(_Transaccion.Conexion)
            ' ListKey must succeed before anything else runs; otherwise the exception carries
            ' _MsgError, and the catch below logs it and writes it back.
            If ListKey() = True Then

                Dim wParam As Welvavex.Parametros.TParametrosEmpresa
                Dim wParamEmp As WELVAVEX.AccesoTablas.TRegParamEmpresa = Nothing
                wParam = New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                ' Company parameters decide whether prices come from a branch-chosen price column
                ' or always from the first one.
                If wParam.Load(_Cols.Emp_id) = True Then
                    wParamEmp = wParam.Param
                End If

                Dim wParamSuc As Welvavex.Parametros.TParametrosSucursal
                Dim wParamSuc_REg As WELVAVEX.AccesoTablas.TRegParamSucursal = Nothing
                wParamSuc = New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                ' Branch parameters supply the price column number used when the company setting
                ' is on.
                If wParamSuc.Load(_Cols.Emp_id, _Cols.Suc_id) = True Then
                    wParamSuc_REg = wParamSuc.Param
                End If
                ' Final stock is recalculated before the query so that the differences compared
                ' below use current values; on failure the method stops with _Data untouched.
                If Not Actualizar_ExistenciaFinal() Then Return False

                wSql.Selected(New TField("A", "Emp_id"))
                wSql.Selected(New TField("A", "Suc_id"))
                wSql.Selected(New TField("A", "Bodega_id"))
                wSql.Selected(New TField("A", "Conteo_id"))
                wSql.Selected(New TField("A", "Articulo_id"))
                wSql.Selected(New TField("B", "Articulo_Nombre"))
                wSql.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                wSql.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                wSql.Selected(New TField("A", "Detalle_Existencia_Final"))
                ' The price column name is built from the branch setting; for example, a branch
                ' value of 3 reads AxS_Precio3, exposed under the alias Detalle_Costo_Actual.
                If wParamEmp.Tipo_Precio_Sucursal = True Then
                    wSql.Selected(New TField("AXS", "AxS_Precio" & wParamSuc_REg.Tipo_Precio_Sucursal, "Detalle_Costo_Actual"))
                Else
                    wSql.Selected(New TField("AXS", "AxS_Precio1", "Detalle_Costo_Actual"))
                End If

                wSql.Selected(New TField("A", "Detalle_Costo_Actual"))
                wSql.Selected(New TField("A", "Detalle_Estado"))
                wSql.Selected(New TField("A", "Mov_id"))
                wSql.Selected(New TField("A", "Conteo_Tipo"))

                wSql.Selected(New TField("C", "AxB_Posicion_A1"))
                wSql.Selected(New TField("C", "AxB_Posicion_A2"))
                wSql.Selected(New TField("C", "AxB_Posicion_A3"))

                ' The header's Tipo_TF is read back after the query to choose which table the
                ' caller receives.
                wSql.Selected(New TField("E", "Conteo_Tipo_TF", "Tipo_TF"))

                ' The five tables are joined only through the equality conditions added below.
                wSql.From(New TFrom("INV_Conteo_Encabezado", "E", True))
                wSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
                wSql.From(New TFrom("Articulo_Info", "B", True))
                wSql.From(New TFrom("Articulo_X_Bodega", "C", True))
                wSql.From(New TFrom("Articulo_x_Sucursal", "AXS", True))

                wSql.Where(New TField("E", "Emp_id"), Filtros.Igual, New TValue(_Cols.Emp_id))
                wSql.Where(New TField("E", "Suc_id"), Filtros.Igual, New TValue(_Cols.Suc_id))
                wSql.Where(New TField("E", "Bodega_id"), Filtros.Igual, New TValue(_Cols.Bodega_id))
                wSql.Where(New TField("E", "Conteo_Tipo"), Filtros.Igual, New TValue(_Cols.Tipo))
                wSql.Where(New TField("E", "Conteo_id"), Filtros.Igual, New TValue(_Cols.Conteo_id))

                wSql.Where(New TField("E", "Emp_id"), Filtros.Igual, New TField("A", "Emp_id"))
                wSql.Where(New TField("E", "Suc_id"), Filtros.Igual, New TField("A", "Suc_id"))
                wSql.Where(New TField("E", "Bodega_id"), Filtros.Igual, New TField("A", "Bodega_id"))
                wSql.Where(New TField("E", "Conteo_Tipo"), Filtros.Igual, New TField("A", "Conteo_Tipo"))
                wSql.Where(New TField("E", "Conteo_id"), Filtros.Igual, New TField("A", "Conteo_id"))
                ' Only lines whose final stock differs from the count are kept.
                wSql.Where(New TField("A", "Detalle_Existencia_Final"), Filtros.Diferente, New TField("A", "Detalle_Existencia_Conteo"))

                wSql.Where(New TField("A", "Emp_id"), Filtros.Igual, New TField("B", "Emp_id"))
                wSql.Where(New TField("A", "Articulo_id"), Filtros.Igual, New TField("B", "Articulo_id"))

                wSql.Where(New TField("A", "Emp_id"), Filtros.Igual, New TField("C", "Emp_id"))
                wSql.Where(New TField("A", "Suc_id"), Filtros.Igual, New TField("C", "Suc_id"))
                wSql.Where(New TField("A", "Bodega_id"), Filtros.Igual, New TField("C", "Bodega_id"))
                wSql.Where(New TField("B", "Articulo_id"), Filtros.Igual, New TField("C", "Articulo_id"))

                ' The branch article row is tied to both the detail and the warehouse article row,
                ' so all three refer to the same company, branch and article.
                wSql.Where(New TField("A", "Emp_id"), Filtros.Igual, New TField("AXS", "Emp_id"))
                wSql.Where(New TField("A", "Suc_id"), Filtros.Igual, New TField("AXS", "Suc_id"))
                wSql.Where(New TField("A", "Articulo_id"), Filtros.Igual, New TField("AXS", "Articulo_id"))
                wSql.Where(New TField("C", "Emp_id"), Filtros.Igual, New TField("AXS", "Emp_id"))
                wSql.Where(New TField("C", "Suc_id"), Filtros.Igual, New TField("AXS", "Suc_id"))
                wSql.Where(New TField("C", "Articulo_id"), Filtros.Igual, New TField("AXS", "Articulo_id"))

                ' The unit difference is taken as an absolute value, so shortages and surpluses
                ' are filtered alike; counted 10 against final 7 gives 3, which passes a range of
                ' 1 to 5.
                wSql.Where(New TAbs(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final"))), Filtros.MayorOIgual, New TValue(pCantidad_Desde))
                wSql.Where(New TAbs(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final"))), Filtros.MenorOIgual, New TValue(pCantidad_Hasta))

                ' The value filter must use the same price column as the selected price; counted
                ' 10, final 7 and price 2.5 give an absolute value of 7.5, which is compared with
                ' pCosto_Desde and pCosto_Hasta.
                If wParamEmp.Tipo_Precio_Sucursal = True Then
                    wSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("AXS", "AxS_Precio" & wParamSuc_REg.Tipo_Precio_Sucursal))), Filtros.MayorOIgual, New TValue(pCosto_Desde))
                    wSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("AXS", "AxS_Precio" & wParamSuc_REg.Tipo_Precio_Sucursal))), Filtros.MenorOIgual, New TValue(pCosto_Hasta))
                Else
                    wSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("AXS", "AxS_Precio1"))), Filtros.MayorOIgual, New TValue(pCosto_Desde))
                    wSql.Where(New TAbs(New TExpOperation(New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final")), OperacionExp.Mult, New TField("AXS", "AxS_Precio1"))), Filtros.MenorOIgual, New TValue(pCosto_Hasta))
                End If


                ' Lines are sorted by the three bin position fields and then by article name, so
                ' they come out grouped by location in the warehouse.
                wSql.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
                wSql.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
                wSql.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
                wSql.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                If wSql.Open Then
                    ' _Eof is reset to False after Clear, whatever the row count.
                    _Eof = (wSql.RowCount <= 0)
                    Clear()
                    _Eof = False
                    If wSql.RowCount > 0 Then
                        ' The header is filtered on its full key, so every row carries the same
                        ' Tipo_TF and checking the first row decides for all of them.
                        If wSql.Data.Rows(0)("Tipo_TF") = TipoTF_Conteo.CONTEO_TF_A_FISICO Then


                            ' For this count kind, the result is the sub-count headers belonging
                            ' to pUsuario_id, with a constant Tipo_TF column added so callers can
                            ' tell which table they received.
                            Dim wSql2 As New TQuery(_Transaccion.Conexion)
                            wSql2.Selected(New TField("A", "SubConteo_id"))
                            wSql2.Selected(New TField("A", "SubConteo_Estado", "Estado"))
                            wSql2.Selected(New TValue(CInt(TipoTF_Conteo.CONTEO_TF_A_FISICO), "Tipo_TF"))
                            wSql2.From(New TFrom("INV_SubConteo_Encabezado", "A", True))
                            wSql2.Where(New TField("A", "Emp_id"), Filtros.Igual, New TValue(_Cols.Emp_id))
                            wSql2.Where(New TField("A", "Suc_id"), Filtros.Igual, New TValue(_Cols.Suc_id))
                            wSql2.Where(New TField("A", "Bodega_id"), Filtros.Igual, New TValue(_Cols.Bodega_id))
                            wSql2.Where(New TField("A", "Conteo_Tipo"), Filtros.Igual, New TValue(_Cols.Tipo))
                            wSql2.Where(New TField("A", "Conteo_id"), Filtros.Igual, New TValue(_Cols.Conteo_id))
                            wSql2.Where(New TField("A", "SubConteo_Usuario"), Filtros.Igual, New TValue(pUsuario_id))
                            If wSql2.Open Then
                                ' An empty sub-count result is added too, so the caller always
                                ' gets a table after a True result.
                                If wSql2.RowCount > 0 Then
                                    _Data.Tables.Add(wSql2.Data)
                                Else
                                    _Data.Tables.Add(wSql2.Data)
                                End If
                            Else
                                ' A failed sub-count query is logged under its own label and ends
                                ' the method without adding any table.
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, wSql2.MSG_Error, "ListaEncabezado")
                                _MsgError = wSql2.MSG_Error
                                Return False
                            End If
                            wSql2 = Nothing
                        Else
                            ' For other count kinds, the filtered detail lines themselves become
                            ' the loaded table.
                            _Data.Tables.Add(wSql.Data)
                        End If
                    Else
                        ' With no matching lines, the empty result is still added, so callers see
                        ' columns and zero rows rather than no table.
                        _Data.Tables.Add(wSql.Data)
                    End If
                    Return True
                Else
                    ' A failed main query is raised here so that the shared catch logs it and
                    ' returns False.
                    Throw New Exception(wSql.MSG_Error)
                End If
            Else
                Throw New Exception(_MsgError)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads Conteo_Estado for the count identified by the company, branch, count id and type in
    ''' _Cols, replacing any previously loaded data.
    ''' </summary>
    Public Function Conteo_ObtenerEstado() As Boolean
        Try

            Dim wSql As New TQuery(_Transaccion.Conexion)
            wSql.Selected(New TField("A", "Conteo_Estado"))
            wSql.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            wSql.Where(New TField("A", "Emp_id"), Filtros.Igual, New TValue(_Cols.Emp_id))
            wSql.Where(New TField("A", "Suc_id"), Filtros.Igual, New TValue(_Cols.Suc_id))
            wSql.Where(New TField("A", "Conteo_id"), Filtros.Igual, New TValue(_Cols.Conteo_id))
            wSql.Where(New TField("A", "Conteo_Tipo"), Filtros.Igual, New TValue(_Cols.Tipo))
            ' A Bodega_id of zero leaves the warehouse unfiltered, so counts with the same id in
            ' several warehouses can all be returned.
            If _Cols.Bodega_id <> 0 Then
                wSql.Where(New TField("A", "Bodega_id"), Filtros.Igual, New TValue(_Cols.Bodega_id))
            End If
            ' A query that opens with no rows still counts as success and leaves an empty table.
            If wSql.Open = True Then
                _Eof = False
                Me.Clear()
                _Data.Tables.Add(wSql.Data)
                _MsgError = ""
                ' _Cols.Initialize runs only after the key values have been used in the filter.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, wSql.MSG_Error, "ObtenerEstadoConteo")
                _MsgError = wSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the login of the user recorded as having applied the count, as a single-column table
    ''' in _Data.
    ''' </summary>
    Public Function Conteo_ObtenerUsuarioAplica() As Boolean
        Try

            Dim wSql As New TQuery(_Transaccion.Conexion)
            wSql.Selected(New TField("B", "Usuario_Login"))
            wSql.From(New TFrom("INV_Conteo_Encabezado", "A", True))
            wSql.From(New TFrom("seg_usuario", "B", True))

            ' The user is found by matching Conteo_Usuario_Aplica to Usuario_Id; a header whose
            ' value matches no user yields an empty table, which is still reported as success.
            wSql.Where(New TField("A", "Conteo_Usuario_Aplica"), Filtros.Igual, New TField("B", "Usuario_Id"))
            wSql.Where(New TField("A", "Emp_id"), Filtros.Igual, New TValue(_Cols.Emp_id))
            wSql.Where(New TField("A", "Suc_id"), Filtros.Igual, New TValue(_Cols.Suc_id))
            ' Neither count type nor warehouse is filtered, so headers that share this id across
            ' types or warehouses each contribute a row.
            wSql.Where(New TField("A", "Conteo_id"), Filtros.Igual, New TValue(_Cols.Conteo_id))

            If wSql.Open = True Then
                _Eof = False
                Me.Clear()
                _Data.Tables.Add(wSql.Data)
                _MsgError = ""
                ' As in Conteo_ObtenerEstado, _Cols.Initialize runs after the query has used the
                ' key values.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, wSql.MSG_Error, "Conteo_ObtenerUsuarioAplica")
                _MsgError = wSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
