' Loads and renders the detail of an external purchase order. ConstruirHTML reads the
' purchase-order email template from EsquemaEmail and joins its sections into one string. Header
' placeholders are filled from the class's document fields, the body section is repeated once per
' row of the product table passed in, and the remaining sections get the order totals.
' LlenarDetalleOrdenExt reads the order's detail lines, with article, unit and supplier-part data,
' into _Data as "Detalle" and then has discounts and taxes filled. It needs the "Encabezado" table
' already loaded in _Data. Both methods use _Transaccion.Conexion and catch every exception,
' returning "" or False instead of throwing.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Comunicacion

Partial Public Class TOrdenExterior
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' pTabla must have the columns Articulo, Cantidad, Bonificacion, CostoBruto, Descuento,
    ''' Impuesto and CostoNeto. A missing column or a non-numeric amount raises an exception inside
    ''' the loop, and the method then returns "".
    ''' </summary>
    Private Function ConstruirHTML(pTabla As DataTable) As String
        Try

            Dim idx As Int32
            Dim vHtmlTotal As String = ""
            Dim vHtml As String = ""
            Dim vEtiqueta As String = ""

            ' Each result row is one template fragment: its section, its HTML and a list of the
            ' placeholders it contains.
            Dim vQuery As New TQuery(_Transaccion.Conexion)

            Dim vParam As New WELVAVEX.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            vParam.Load()

            vQuery.Selected(New TField("A", "Email_Seccion", "Seccion"))
            vQuery.Selected(New TField("A", "Email_Html", "Html"))
            vQuery.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            vQuery.From(New TFrom("EsquemaEmail", "A", True))
            ' Only template rows of the purchase-order email type are read, and only sections
            ' above 4.
            vQuery.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Email.OrdenCompra))
            vQuery.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Mayor, New TValue(4))
            ' Sorting by section and then by position fixes the order in which fragments are
            ' joined. Body rows are expanded in place, so product lines land between the header
            ' and closing fragments according to their section number.
            vQuery.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            vQuery.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            ' When the query opens but returns no rows, the method returns "" with _MsgError
            ' untouched. A caller can tell that case from a failure only by checking _MsgError.
            If vQuery.Open Then
                If vQuery.RowCount > 0 Then

                    For Each vRow As DataRow In vQuery.Data.Rows
                        vHtml = CType(vRow("Html"), String)

                        ' Sections are handled three ways: the header takes document data, the
                        ' body takes product rows, and every other section takes totals.
                        If vRow("Seccion") = TSeccion_Email.Encabezado Then

                            ' An empty placeholder list skips all substitution, and the header
                            ' fragment is appended exactly as stored.
                            If vRow("Etiquetas") <> "" Then
                                ' The list is split only when a pipe appears after the first
                                ' character. For "[TITULO]|[NUMERO]" the loop replaces both
                                ' placeholders. A list with no pipe, or one that starts with a
                                ' pipe, goes to the single-placeholder branch below.
                                If vRow("Etiquetas").ToString.IndexOf("|") > 0 Then
                                    Dim vEtiquetas() As String = vRow("Etiquetas").ToString.Split("|"c)
                                    For idx = 0 To vEtiquetas.Length - 1
                                        vEtiqueta = vEtiquetas(idx)

                                        ' The Select compares the tag in upper case, but Replace
                                        ' searches for the tag as written in Etiquetas. For
                                        ' example, "[Titulo]" is matched here, yet it is replaced
                                        ' only if the HTML spells it "[Titulo]" with the same
                                        ' casing. Tags not listed leave the HTML unchanged.
                                        Select Case vEtiqueta.ToUpper
                                            Case "[TITULO]"
                                                vHtml = vHtml.Replace(vEtiqueta, _TituloHtml)
                                            Case "[EMPRESA]"
                                                vHtml = vHtml.Replace(vEtiqueta, _EmpresaNombre)
                                            Case "[SUCURSAL]"
                                                vHtml = vHtml.Replace(vEtiqueta, _SucursalActual)
                                            Case "[SUBTITULO]"
                                                ' [SUBTITULO] is filled with the same _TituloHtml
                                                ' value as [TITULO].
                                                vHtml = vHtml.Replace(vEtiqueta, _TituloHtml)
                                            Case "[NUMERO]"
                                                vHtml = vHtml.Replace(vEtiqueta, CStr(_DocumentoActual))
                                            Case "[DIRECCION]"
                                                vHtml = vHtml.Replace(vEtiqueta, _SucDireccion)
                                            Case "[TELEFONO]"
                                                vHtml = vHtml.Replace(vEtiqueta, _SucTelefono)
                                            Case "[EMAIL]"
                                                vHtml = vHtml.Replace(vEtiqueta, _SucEmail)
                                            Case "[FECHA]"
                                                ' The date is the current machine date in the
                                                ' current culture's short format, not a date read
                                                ' from the order.
                                                vHtml = vHtml.Replace(vEtiqueta, Now.ToShortDateString)
                                            Case "[PROVEEDOR]"
                                                vHtml = vHtml.Replace(vEtiqueta, _ProveedorActual)

                                        End Select

                                    Next

                                Else
                                    ' Single-placeholder case: the whole Etiquetas value is
                                    ' treated as one tag, with the same mapping as the loop above.
                                    vEtiqueta = CType(vRow("Etiquetas"), String)
                                    Select Case vEtiqueta.ToUpper
                                        Case "[TITULO]"
                                            vHtml = vHtml.Replace(vEtiqueta, _TituloHtml)
                                        Case "[EMPRESA]"
                                            vHtml = vHtml.Replace(vEtiqueta, _EmpresaNombre)
                                        Case "[SUCURSAL]"
                                            vHtml = vHtml.Replace(vEtiqueta, _SucursalActual)
                                        Case "[SUBTITULO]"
                                            vHtml = vHtml.Replace(vEtiqueta, _TituloHtml)
                                        Case "[NUMERO]"
                                            vHtml = vHtml.Replace(vEtiqueta, CStr(_DocumentoActual))
                                        Case "[DIRECCION]"
                                            vHtml = vHtml.Replace(vEtiqueta, _SucDireccion)
                                        Case "[TELEFONO]"
                                            vHtml = vHtml.Replace(vEtiqueta, _SucTelefono)
                                        Case "[EMAIL]"
                                            vHtml = vHtml.Replace(vEtiqueta, _SucEmail)
                                        Case "[FECHA]"
                                            vHtml = vHtml.Replace(vEtiqueta, Now.ToShortDateString)
                                        Case "[PROVEEDOR]"
                                            vHtml = vHtml.Replace(vEtiqueta, _ProveedorActual)
                                    End Select

                                End If
                            End If
                            ' Fragments are separated by a lone carriage return (ControlChars.Cr),
                            ' not CR+LF.
                            vHtmlTotal &= vHtml & ControlChars.Cr

                        Else

                            ' The body template is never altered itself. Each product gets a fresh
                            ' copy, so placeholders are still present for the next row.
                            If vRow("Seccion") = TSeccion_Email.Cuerpo Then

                                Dim vRowProducto As DataRow
                                Dim vHtmlDetalle As String = ""
                                ' With an empty pTabla the body section adds nothing, and only the
                                ' header and closing fragments remain.
                                For Each vRowProducto In pTabla.Rows

                                    vHtmlDetalle = vHtml
                                    ' Body placeholders are fixed strings with exact casing.
                                    ' Etiquetas is not read for this section.
                                    vHtmlDetalle = vHtmlDetalle.Replace("[Articulo]", CStr(vRowProducto("Articulo")))
                                    vHtmlDetalle = vHtmlDetalle.Replace("[Cantidad]", CStr(vRowProducto("Cantidad")))
                                    ' Amounts use "###,##0.00", which always shows two decimals
                                    ' and groups thousands. For example, 1234.5 becomes
                                    ' "1,234.50", and 0 becomes "0.00", with separators taken from
                                    ' the current culture.
                                    vHtmlDetalle = vHtmlDetalle.Replace("[Bonificacion]", Format(CDbl(vRowProducto("Bonificacion")), "###,##0.00"))
                                    vHtmlDetalle = vHtmlDetalle.Replace("[CostoBruto]", Format(CDbl(vRowProducto("CostoBruto")), "###,##0.00"))
                                    vHtmlDetalle = vHtmlDetalle.Replace("[Descuento]", Format(CDbl(vRowProducto("Descuento")), "###,##0.00"))
                                    vHtmlDetalle = vHtmlDetalle.Replace("[Impuesto]", Format(CDbl(vRowProducto("Impuesto")), "###,##0.00"))
                                    vHtmlDetalle = vHtmlDetalle.Replace("[CostoNeto]", Format(CDbl(vRowProducto("CostoNeto")), "###,##0.00"))
                                    ' One expanded copy is appended per product row, in the order
                                    ' of pTabla.Rows.
                                    vHtmlTotal &= vHtmlDetalle & ControlChars.Cr
                                Next

                            Else
                                ' Totals sections have no empty check. An empty Etiquetas falls to
                                ' the single-tag branch, matches no case and leaves the HTML
                                ' unchanged.
                                If vRow("Etiquetas").ToString.IndexOf("|") > 0 Then
                                    Dim vEtiquetas() As String = vRow("Etiquetas").ToString.Split("|"c)
                                    For idx = 0 To vEtiquetas.Length - 1
                                        vEtiqueta = vEtiquetas(idx)

                                        Select Case vEtiqueta.ToUpper
                                            Case "[OBSERVACION]"
                                                vHtml = vHtml.Replace(vEtiqueta, _Observacion)
                                            Case "[SUBTOTAL]"
                                                ' [SUBTOTAL] takes _CBTotal. Together with
                                                ' _DescTotal, _ImpuestoTotal and _CNTotal, these
                                                ' fields must already hold the order totals when
                                                ' this method runs.
                                                vHtml = vHtml.Replace(vEtiqueta, Format(_CBTotal, "###,##0.00"))
                                            Case "[DESCTOTAL]"
                                                vHtml = vHtml.Replace(vEtiqueta, Format(_DescTotal, "###,##0.00"))
                                            Case "[IMPUESTOTOTAL]"
                                                vHtml = vHtml.Replace(vEtiqueta, Format(_ImpuestoTotal, "###,##0.00"))
                                            Case "[TOTAL]"
                                                vHtml = vHtml.Replace(vEtiqueta, Format(_CNTotal, "###,##0.00"))
                                        End Select

                                    Next
                                Else
                                    ' Single-tag case for totals sections, with the same mapping
                                    ' and the same case-sensitive Replace as the loop above.
                                    vEtiqueta = CType(vRow("Etiquetas"), String)
                                    Select Case vEtiqueta.ToUpper
                                        Case "[OBSERVACION]"
                                            vHtml = vHtml.Replace(vEtiqueta, _Observacion)
                                        Case "[SUBTOTAL]"
                                            vHtml = vHtml.Replace(vEtiqueta, Format(_CBTotal, "###,##0.00"))
                                        Case "[DESCTOTAL]"
                                            vHtml = vHtml.Replace(vEtiqueta, Format(_DescTotal, "###,##0.00"))
                                        Case "[IMPUESTOTOTAL]"
                                            vHtml = vHtml.Replace(vEtiqueta, Format(_ImpuestoTotal, "###,##0.00"))
                                        Case "[TOTAL]"
                                            vHtml = vHtml.Replace(vEtiqueta, Format(_CNTotal, "###,##0.00"))
                                    End Select

                                End If

                                ' Every non-header, non-body section is appended once, after its
                                ' totals are substituted.
                                vHtmlTotal &= vHtml & ControlChars.Cr

                            End If

                        End If

                    Next

                End If
                ' Reached only when the query opened, including the zero-row case, which yields
                ' "".
                Return vHtmlTotal
            Else
                ' A query failure is logged under "EnviarEmail" and stored in _MsgError, and the
                ' method returns "".
                Save_Msg(Me, vQuery.MSG_Error, "EnviarEmail")
                _MsgError = vQuery.MSG_Error
            End If
            Return ""
        Catch ex As Exception
            ' Any exception, such as a missing pTabla column, is logged with its own source, and
            ' the method returns "", so no partial HTML comes back.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the detail query opens and its table is added to _Data. It has to run
    ''' after the "Encabezado" table holds the order header row.
    ''' </summary>
    Private Function LlenarDetalleOrdenExt() As Boolean

        Try
            ' The left join to Unidad keeps articles that have no volume unit. The TIsNull columns
            ' below then supply defaults in place of nulls.
            Dim vJoin As New TJoin(TTipoJoin.Left, "Unidad", "U", True)

            vJoin.Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            vJoin.Where(New TField("U", "Unidad_Id"), OperadoresFiltros.Igual, New TField("B", "unidad_id_Volumen"))
            ' An unmatched unit yields Unidad_Volumen "No Aplica", Simbolo_Unidad_Volumen "NA" and
            ' Unidad_Volumen_id 0. Consumers can therefore read these columns without null checks.
            Dim v_isNull As New TIsNull(New TField("U", "Unidad_Nombre"), New TValue("No Aplica"), "Unidad_Volumen")
            Dim v_isNull2 As New TIsNull(New TField("U", "Unidad_Simbolo"), New TValue("NA"), "Simbolo_Unidad_Volumen")
            Dim v_isNull3 As New TIsNull(New TField("U", "Unidad_id"), New TValue(0), "Unidad_Volumen_id")
            ' A and B are matched only through Where conditions on company and article. Each
            ' result row is one detail line paired with its article.
            Dim vQuery As New TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "Emp_Id"))
            vQuery.Selected(New TField("A", "Suc_Id"))
            vQuery.Selected(New TField("A", "Orden_Id"))
            vQuery.Selected(New TField("A", "Detalle_Id"))
            vQuery.Selected(New TField("A", "Articulo_Id"))
            vQuery.Selected(New TField("B", "Nauca_Id"))
            vQuery.Selected(New TField("B", "Articulo_Nombre"))
            vQuery.Selected(New TField("B", "Articulo_Costo_Actual"))
            vQuery.Selected(New TField("A", "Detalle_Transito"))
            vQuery.Selected(New TField("A", "Detalle_Fecha"))
            vQuery.Selected(New TField("A", "Detalle_Bulto"))
            vQuery.Selected(New TField("A", "Detalle_Cantidad"))
            vQuery.Selected(New TField("A", "Detalle_Cancelado"))
            vQuery.Selected(New TField("A", "Detalle_Recibido"))
            vQuery.Selected(New TField("A", "Detalle_Desalmacenado"))
            vQuery.Selected(New TField("A", "Detalle_Sugerido"))
            vQuery.Selected(New TField("A", "Detalle_Demanda"))
            vQuery.Selected(New TField("A", "Detalle_Bonifica"))
            vQuery.Selected(New TField("A", "Detalle_Factor_Unitario"))

            vQuery.Selected(New TField("A", "Detalle_Costo_Bruto"))
            vQuery.Selected(New TField("A", "Detalle_Porc_Descuento"))
            vQuery.Selected(New TField("A", "Detalle_Descuento"))
            vQuery.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
            vQuery.Selected(New TField("A", "Detalle_ProntoPago"))
            vQuery.Selected(New TField("A", "Detalle_Costo_Neto"))
            vQuery.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            vQuery.Selected(New TField("A", "Detalle_Impuesto"))
            vQuery.Selected(New TField("A", "Detalle_SubTotal_Bruto"))

            vQuery.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            vQuery.Selected(New TField("A", "Detalle_Total"))
            vQuery.Selected(New TField("A", "Detalle_Estado"))

            vQuery.Selected(New TField("A", "Detalle_Costo_Neto_Dolar"))
            vQuery.Selected(New TField("A", "Detalle_Tipo_Cambio"))
            vQuery.Selected(New TField("A", "Detalle_Factor_Empaque"))
            vQuery.Selected(New TField("A", "Detalle_Pedido_Esp"))
            vQuery.Selected(New TField("A", "Detalle_Cantidad_Fiscal"))
            ' The column Detalle_Cubicaje_Producto is filled from the article's
            ' Articulo_Cubicaje_Empaque, which is also selected under its own name.
            vQuery.Selected(New TField("B", "Articulo_Cubicaje_Empaque", "Detalle_Cubicaje_Producto"))
            vQuery.Selected(New TField("B", "Articulo_Cubicaje_Empaque"))
            vQuery.Selected(New TField("B", "Articulo_Cubicaje_Producto"))
            vQuery.Selected(New TField("B", "Articulo_Decimales"))
            vQuery.Selected(New TField("A", "Detalle_Cubicaje_Total"))

            ' The supplier's part code comes from Articulo_X_Proveedor and is exposed as
            ' Codigo_Parte.
            vQuery.Selected(New TField("C", "Prov_Parte", "Codigo_Parte"))
            vQuery.Selected(v_isNull)
            vQuery.Selected(v_isNull2)
            vQuery.Selected(v_isNull3)
            ' A detail line whose article has no Articulo_X_Proveedor row for the header's
            ' supplier fails the C conditions and is left out of "Detalle".
            vQuery.From(New TFrom("Orden_Exterior_Detalle", "A", True))
            vQuery.From(New TFrom("Articulo", "B", True))
            vQuery.From(vJoin)
            vQuery.From(New TFrom("Articulo_X_Proveedor", "C", True))
            ' The order key comes from _Cols, so _Cols must identify the current order before this
            ' runs.
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vQuery.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            vQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' The supplier id is read from the first row of _Data's "Encabezado" table. If that
            ' table is absent or empty, the exception is caught and the method returns False.
            vQuery.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField(CType(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id"), String)))

            If vQuery.Open Then

                ' The result is added to _Data as "Detalle". If _Data already contains a table
                ' with that name, DataSet.Tables.Add throws, and the catch makes the method return
                ' False.
                vQuery.Data.TableName = "Detalle"
                _Data.Tables.Add(vQuery.Data)

                ' Discounts and then taxes are filled only after the "Detalle" table is in _Data.
                LlenarDescuentosOrdenExterior("")
                LlenarImpuestosOrdenExterior()

                Return True
            Else
                ' On a query failure the error is logged but _MsgError is not set, unlike the
                ' exception path below.
                Save_Msg(Me, vQuery.MSG_Error, "LlenarDetalleOrdenExt")
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including a missing header row or a duplicate "Detalle" table, is
            ' logged and stored in _MsgError, and the method returns False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
