' Loads one local order header, joined to its supplier, using the key already set in _Cols
' (Emp_Id, Suc_Id, Orden_Id), so callers must fill those three fields first.
' Consultar_Generar_Entrada and ListOrdenConteoInterfaz put the header into _Data as table
' "Encabezado", then call Record_Load, fill the detail and call Devuelve_Cantidad_Pendiente, in
' that order. ListOrdenConteoInterfaz can also merge third-party count quantities into the
' "Detalle" table and drop uncounted lines. ListOrden only checks that the order exists. None of
' the methods lets an exception out: each logs through Save_Msg, stores the text in _MsgError and
' returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Loads the header and its entry-oriented detail for the order keyed in _Cols. It returns True
    ''' only when the query finds a row; only an active supplier (Proveedor_Activo = 1) can match.
    ''' An order whose supplier is inactive is reported as "No hay datos", as if it did not exist.
    ''' </summary>
    Public Function Consultar_Generar_Entrada() As Boolean
        Try
            ' The query runs on the connection held by _Transaccion, so it shares that connection
            ' with the rest of the work done through it.
            Dim Query As New AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_Id"))
            Query.Selected(New AccesoDatos.TField("B", "Prov_Nombre"))
            Query.Selected(New AccesoDatos.TField("A", "Agencia_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Observacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_ProntoPago"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Impuesto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Gasto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Bonificacion_Monto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Estado"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Consignacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_distribuye"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Entrada_Estimada"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Dias_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Contador"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Estado_Interfaz"))
            Query.Selected(New AccesoDatos.TField("A", "Pedido_Id"))

            ' Both tables are listed as plain sources; the join itself is made by the B-to-A
            ' equality filters on Emp_Id and Prov_Id below.
            Query.From(New TFrom("Orden_Local_Encabezado", "A", True))
            Query.From(New TFrom("Proveedor", "B", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            ' These two field-to-field conditions link each order to its own supplier row within
            ' the same company; without them every supplier would pair with the order.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            ' This filter excludes inactive suppliers, so the whole lookup fails for their orders
            ' rather than returning a header without a name.
            Query.Where(New TField("B", "Proveedor_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, and the table is named
                    ' "Encabezado". Record_Load and the detail loaders then work on this order's
                    ' header.
                    Clear()
                    Query.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Query.Data)

                    ' The order matters: the header record is loaded first, then the detail is
                    ' filled, and only then are pending quantities computed.
                    Record_Load()
                    LlenarDetalleOrdenLocal_Carga_Entrada()
                    Devuelve_Cantidad_Pendiente()
                    Return True
                Else
                    ' With no matching row, _Cols.Initialize resets the key fields. A caller that
                    ' wants to retry must set Emp_Id, Suc_Id and Orden_Id again.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed Open is logged with the method name as its source, and the query's
                ' error text is copied to _MsgError for the caller.
                Save_Msg(Me, Query.MSG_Error, "Consultar_Generar_Entrada")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception from the loaders ends here too, so the caller sees only False plus
            ' _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the same header as Consultar_Generar_Entrada, but fills the detail with
    ''' LlenarDetalleOrdenLocal. When the order takes part in a third-party interface, it overlays
    ''' counted quantities on each detail line.
    ''' </summary>
    Public Function ListOrdenConteoInterfaz() As Boolean
        Try
            Dim Query As New AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_Id"))
            Query.Selected(New AccesoDatos.TField("B", "Prov_Nombre"))
            Query.Selected(New AccesoDatos.TField("A", "Agencia_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Observacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_ProntoPago"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Impuesto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Gasto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Bonificacion_Monto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Estado"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Consignacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_distribuye"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Entrada_Estimada"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Dias_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Contador"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Estado_Interfaz"))
            Query.Selected(New AccesoDatos.TField("A", "Pedido_Id"))

            Query.From(New TFrom("Orden_Local_Encabezado", "A", True))
            Query.From(New TFrom("Proveedor", "B", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            Query.Where(New TField("B", "Proveedor_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Query.Data.TableName = "Encabezado"
                    Me._Data.Tables.Add(Query.Data)

                    Me.Record_Load()
                    LlenarDetalleOrdenLocal()
                    Devuelve_Cantidad_Pendiente()

                    ' Orders whose interface status is "NA" skip the count overlay and return with
                    ' the detail exactly as loaded.
                    If Query.Data.Rows(0)("Orden_Estado_Interfaz") <> "NA" Then
                        Dim parametros As New Welvavex.Parametros.TParametrosSucursal(Me._Transaccion.Conexion)
                        ' The branch parameters are loaded for the same company and branch. A
                        ' non-empty error from them is rethrown, so the Catch below reports it.
                        parametros.Load(_Cols.Emp_Id, _Cols.Suc_Id)

                        If String.IsNullOrEmpty(parametros.MSG_Error) = False Then
                            Throw New Exception(parametros.MSG_Error)
                        Else
                            If parametros.Param.Interfaz_Tercero = True Then
                                ' The count is located by company, branch, the order id as
                                ' Conteo_Documento and the Local count type. CInt throws if
                                ' Orden_Id cannot be converted, and that also ends in the Catch.
                                Dim ConteoEntrada As New TConteoEntrada((Me._Transaccion.Conexion))
                                ConteoEntrada.Col.Emp_id = _Cols.Emp_Id
                                ConteoEntrada.Col.Suc_id = _Cols.Suc_Id
                                ConteoEntrada.Col.Conteo_Documento = CInt(_Cols.Orden_Id)
                                ConteoEntrada.Col.Conteo_Tipo = TConteoEntrada.Tipo_Conteo.Local
                                ' These two Int32 columns are added to an already filled table, so
                                ' every existing detail row starts with DBNull in them. The
                                ' deletion pass below relies on that to find lines no count
                                ' touched.
                                _Data.Tables("Detalle").Columns.Add(New DataColumn("Cantidad_Recibida_Conteo", Type.GetType("System.Int32")))
                                _Data.Tables("Detalle").Columns.Add(New DataColumn("Cantidad_Bonificada_Conteo", Type.GetType("System.Int32")))

                                If ConteoEntrada.ListKey_X_Documento() = False Then
                                    Throw New Exception(ConteoEntrada.MSG_Error)
                                Else

                                    ' Each detail line is compared with every count line by
                                    ' Articulo_Id. If several count lines share an article, the
                                    ' last one processed overwrites the values set by earlier
                                    ' ones.
                                    For Each item As DataRow In _Data.Tables("Detalle").Rows

                                        For Each detalle As DataRow In ConteoEntrada.Data.Tables("Conteo_Entrada_Detalle").Rows

                                            If item("Articulo_Id") = detalle("Articulo_Id") Then

                                                ' The counted quantity is split into bonus and
                                                ' received. Counted 12 with Detalle_Bonifica 2 gives
                                                ' bonus 2 and received 10. Counted 2 with bonus 2 is
                                                ' not greater, so it gives bonus 0 and received 2.
                                                ' Counted 1 with bonus 3 gives bonus 0 and received
                                                ' 1.
                                                If detalle("Detalle_Cantidad_Conteo") > item("Detalle_Bonifica") Then

                                                    item("Cantidad_Bonificada_Conteo") = item("Detalle_Bonifica")
                                                    item("Cantidad_Recibida_Conteo") = detalle("Detalle_Cantidad_Conteo") - item("Detalle_Bonifica")
                                                Else
                                                    item("Cantidad_Bonificada_Conteo") = 0
                                                    item("Cantidad_Recibida_Conteo") = detalle("Detalle_Cantidad_Conteo")

                                                End If

                                                ' An empty invoice value from the count is stored as
                                                ' 0 instead of being written through as an empty
                                                ' string.
                                                item("Detalle_Factura") = CDec(IIf(String.IsNullOrEmpty(CStr(detalle("Detalle_Factura"))), 0, detalle("Detalle_Factura")))
                                                ' The detail's cost is replaced by the cost recorded
                                                ' with the count, so later totals use the counted
                                                ' cost, not the loaded one.
                                                item("Detalle_Costo") = CDbl(detalle("Detalle_Costo"))

                                            End If
                                        Next
                                    Next

                                    ' The loop walks backward so that, if Delete removes a row at
                                    ' once, the indices of the rows not yet visited stay valid.
                                    ' Any line whose article never appeared in the count is
                                    ' dropped.
                                    For i As Integer = _Data.Tables("Detalle").Rows.Count - 1 To 0 Step -1

                                        Dim row As DataRow = _Data.Tables("Detalle").Rows(i)

                                        If IsDBNull(row("Cantidad_Recibida_Conteo")) Then
                                            row.Delete()
                                        End If
                                    Next
                                    ' AcceptChanges commits the deletions, so the marked rows
                                    ' leave the table. It also marks every row in every table of
                                    ' _Data, "Encabezado" included, as unchanged, which resets
                                    ' change tracking for whatever code reads _Data next.
                                    _Data.AcceptChanges()
                                End If
                            End If

                        End If
                    End If
                    ' True is returned whether or not the count overlay ran, so True does not show
                    ' that count data was merged.
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Failures here are logged under the label "ListKey", not this method's name, so
                ' log searches must use that label.
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only whether the order keyed in _Cols exists. The result rows are discarded, and
    ''' _Data, _Eof and _Cols are left untouched. Unlike the two loaders, this query has no
    ''' Proveedor_Activo filter, so an order with an inactive supplier returns True here but "No hay
    ''' datos" there.
    ''' </summary>
    Public Function ListOrden() As Boolean
        Try
            Dim Query As New AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_Id"))
            Query.Selected(New AccesoDatos.TField("B", "Prov_Nombre"))
            Query.Selected(New AccesoDatos.TField("A", "Agencia_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Global"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Observacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Bruto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_ProntoPago"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Impuesto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Gasto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Bonificacion_Monto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Tipo_Transito"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Costo_Neto"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Estado"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Consignacion"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Crea"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Aplica"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Usuario_Anula"))
            Query.Selected(New AccesoDatos.TField("A", "Prov_distribuye"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Fecha_Entrada_Estimada"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Dias_Descuento_Financiero"))
            Query.Selected(New AccesoDatos.TField("A", "Orden_Contador"))

            Query.From(New TFrom("Orden_Local_Encabezado", "A", True))
            Query.From(New TFrom("Proveedor", "B", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' The selected columns are fetched only to count rows; nothing from the result
                    ' is kept.
                    Return True
                Else
                    ' An order that is not found returns False without setting _MsgError or _Eof.
                    ' Callers cannot tell it from an error unless they check _MsgError, which may
                    ' still hold a message from an earlier call.
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are logged and reported through _MsgError only, as in the other two
            ' methods.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
