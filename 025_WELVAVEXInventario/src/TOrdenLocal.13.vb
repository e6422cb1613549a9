' Builds the HTML body of an order email from template rows stored in the EsquemaEmail table for
' the OTM email type. Rows of sections 1 to 3 are read in section and position order. Section 1
' rows fill header tags from the instance's company, branch, supplier and document fields. Section
' 2 rows are repeated once per row of the detail table passed in, and section 3 rows fill
' observation and total tags from the instance's running totals. Each filled piece is appended
' with a carriage return, and any failure is logged through Save_Msg, kept in _MSGError and
' reported as an empty string.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros.TSistema
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.AccesoTablas

Partial Public Class TOrdenLocal
    Inherits TManagerTable


    ''' <summary>
    ''' pTabla must carry the columns Articulo, Cantidad, Bonificacion, Pedido_Esp, CostoBruto,
    ''' Descuento, Impuesto and CostoNeto, because section 2 reads each by name for every row. The
    ''' header and totals fields of the instance should be set before the call.
    ''' </summary>
    Private Function ConstruirHTML(pTabla As DataTable) As String
        Try
            Dim Respuesta As String = ""
            Dim Seccion As String = ""
            Dim Etiqueta As String = ""
            ' The query runs on the connection of the current _Transaccion, so it sees that
            ' transaction's data.
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "Email_Seccion", "Seccion"))
            Q1.Selected(New TField("A", "Email_Html", "Html"))
            Q1.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            Q1.From(New TFrom("EsquemaEmail", "A", True))
            Q1.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Email.OTM))
            ' Only sections below 4 are fetched. A section number other than 1, 2 or 3 that still
            ' passes this filter matches no Case below and adds nothing to the result.
            Q1.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Menor, New TValue(4))
            ' Ordering by section and then position keeps the header pieces ahead of the detail
            ' lines and the totals. Within a section, the stored position decides the order of the
            ' pieces.
            Q1.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            Q1.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)
            If Q1.Open Then
                ' With no template rows the result is an empty string, the same value returned on
                ' failure. Only _MSGError tells the two apart.
                If Q1.RowCount > 0 Then
                    For Each Renglon As DataRow In Q1.Data.Rows
                        ' Seccion is reloaded from each template row, so tag replacements never
                        ' carry over from one row to the next.
                        Seccion = CStr(Renglon("Html"))
                        Dim S As Integer = CInt(Renglon("Seccion"))
                        Select Case S
                            Case 1
                                If Renglon("Etiquetas") <> "" Then
                                    ' A pipe counts as a separator only when it is not the first
                                    ' character. A list such as "[TITULO]|[FECHA]" is split, while
                                    ' a single tag goes to the Else branch.
                                    If Renglon("Etiquetas").ToString().IndexOf("|") > 0 Then
                                        Dim Etq() As String = Renglon("Etiquetas").ToString().Split(CChar("|"))
                                        For Each _Etq As String In Etq
                                            Etiqueta = _Etq
                                            ' The tag is matched case-insensitively against the
                                            ' known names, but Replace below uses the tag exactly
                                            ' as written. The text in Etiquetas must therefore
                                            ' match the HTML's casing. Unknown tags are left
                                            ' untouched.
                                            Dim Etiq As String = Etiqueta.ToUpper
                                            Select Case Etiq
                                                Case "[TITULO]"
                                                    Seccion = Seccion.Replace(Etiqueta, _TituloHtml)
                                                Case "[EMPRESA]"
                                                    Seccion = Seccion.Replace(Etiqueta, _EmpresaNombre)
                                                Case "[SUCURSAL]"
                                                    Seccion = Seccion.Replace(Etiqueta, _SucursalActual)
                                                Case "[SUBTITULO]"
                                                    ' [SUBTITULO] is filled with the same _TituloHtml
                                                    ' value as [TITULO].
                                                    Seccion = Seccion.Replace(Etiqueta, _TituloHtml)
                                                Case "[NUMERO]"
                                                    Seccion = Seccion.Replace(Etiqueta, CStr(_DocumentoActual))
                                                Case "[DIRECCION]"
                                                    Seccion = Seccion.Replace(Etiqueta, _SucDireccion)
                                                Case "[TELEFONO]"
                                                    Seccion = Seccion.Replace(Etiqueta, _SucTelefono)
                                                Case "[EMAIL]"
                                                    Seccion = Seccion.Replace(Etiqueta, _SucEmail)
                                                Case "[FECHA]"
                                                    ' The date is the current machine date in the short
                                                    ' format of the running culture, not a date read
                                                    ' from the order.
                                                    Seccion = Seccion.Replace(Etiqueta, Now.ToShortDateString)
                                                Case "[PROVEEDOR]"
                                                    Seccion = Seccion.Replace(Etiqueta, _ProveedorActual)
                                            End Select
                                        Next
                                    Else
                                        Etiqueta = CStr(Renglon("Etiquetas"))
                                        Dim Etiq As String = Etiqueta.ToUpper
                                        Select Case Etiq
                                            Case "[TITULO]"
                                                Seccion = Seccion.Replace(Etiqueta, _TituloHtml)
                                            Case "[EMPRESA]"
                                                Seccion = Seccion.Replace(Etiqueta, _EmpresaNombre)
                                            Case "[SUCURSAL]"
                                                Seccion = Seccion.Replace(Etiqueta, _SucursalActual)
                                            Case "[SUBTITULO]"
                                                Seccion = Seccion.Replace(Etiqueta, _TituloHtml)
                                            Case "[NUMERO]"
                                                Seccion = Seccion.Replace(Etiqueta, CStr(_DocumentoActual))
                                            Case "[DIRECCION]"
                                                Seccion = Seccion.Replace(Etiqueta, _SucDireccion)
                                            Case "[TELEFONO]"
                                                Seccion = Seccion.Replace(Etiqueta, _SucTelefono)
                                            Case "[EMAIL]"
                                                Seccion = Seccion.Replace(Etiqueta, _SucEmail)
                                            Case "[FECHA]"
                                                Seccion = Seccion.Replace(Etiqueta, Now.ToShortDateString)
                                            Case "[PROVEEDOR]"
                                                Seccion = Seccion.Replace(Etiqueta, _ProveedorActual)
                                        End Select
                                    End If
                                End If
                                ' vbCr is a lone carriage return with no line feed, so pieces are
                                ' separated by CR only.
                                Respuesta += Seccion & vbCr
                            Case 2
                                Dim RenglonDetalle As DataRow
                                Dim RenglonReplace As String = ""
                                ' The section 2 template is copied for every detail row, so each
                                ' copy starts from the unfilled HTML. An empty pTabla adds no
                                ' detail lines.
                                For Each RenglonDetalle In pTabla.Rows
                                    RenglonReplace = Seccion
                                    RenglonReplace = RenglonReplace.Replace("[Articulo]", CStr(RenglonDetalle("Articulo")))
                                    RenglonReplace = RenglonReplace.Replace("[Cantidad]", CStr(RenglonDetalle("Cantidad")))
                                    RenglonReplace = RenglonReplace.Replace("[Bonificacion]", CStr(RenglonDetalle("Bonificacion")))
                                    RenglonReplace = RenglonReplace.Replace("[Especial]", CStr(RenglonDetalle("Pedido_Esp")))
                                    ' Money columns are converted to Double and formatted with two
                                    ' decimals and grouping. For example, a CostoNeto of 1234.5
                                    ' becomes "1,234.50" under a culture that uses comma grouping.
                                    ' A DBNull value in any of these columns makes the conversion
                                    ' throw, which ends in the Catch.
                                    RenglonReplace = RenglonReplace.Replace("[CostoBruto]", Format(CDbl(RenglonDetalle("CostoBruto")), "###,##0.00"))
                                    RenglonReplace = RenglonReplace.Replace("[Descuento]", Format(CDbl(RenglonDetalle("Descuento")), "###,##0.00"))
                                    RenglonReplace = RenglonReplace.Replace("[Impuesto]", Format(CDbl(RenglonDetalle("Impuesto")), "###,##0.00"))
                                    RenglonReplace = RenglonReplace.Replace("[CostoNeto]", Format(CDbl(RenglonDetalle("CostoNeto")), "###,##0.00"))
                                    Respuesta += RenglonReplace & vbCr
                                Next
                            Case 3
                                ' The Etiquetas column is not checked for empty here, unlike
                                ' section 1. A row with no tags simply matches no Case and is
                                ' appended as stored.
                                If Renglon("Etiquetas").ToString().IndexOf("|") > 0 Then
                                    Dim _Etiqueta() As String = Renglon("Etiquetas").ToString().Split(CChar("|"))
                                    For Each Cursor As String In _Etiqueta
                                        Etiqueta = Cursor
                                        Select Case Cursor.ToUpper
                                            Case "[OBSERVACION]"
                                                Seccion = Seccion.Replace(Etiqueta, _Observacion)
                                            Case "[SUBTOTAL]"
                                                ' [SUBTOTAL] takes _CBTotal and [TOTAL] takes
                                                ' _CNTotal. These use the same two-decimal format as
                                                ' the detail lines.
                                                Seccion = Seccion.Replace(Etiqueta, Format(_CBTotal, "###,##0.00"))
                                            Case "[DESCTOTAL]"
                                                Seccion = Seccion.Replace(Etiqueta, Format(_DescTotal, "###,##0.00"))
                                            Case "[IMPUESTOTOTAL]"
                                                Seccion = Seccion.Replace(Etiqueta, Format(_ImpuestoTotal, "###,##0.00"))
                                            Case "[TOTAL]"
                                                Seccion = Seccion.Replace(Etiqueta, Format(_CNTotal, "###,##0.00"))
                                        End Select
                                    Next
                                Else
                                    Etiqueta = CStr(Renglon("Etiquetas"))
                                    Select Case Etiqueta.ToUpper
                                        Case "[OBSERVACION]"
                                            Seccion = Seccion.Replace(Etiqueta, _Observacion)
                                        Case "[SUBTOTAL]"
                                            Seccion = Seccion.Replace(Etiqueta, Format(_CBTotal, "###,##0.00"))
                                        Case "[DESCTOTAL]"
                                            Seccion = Seccion.Replace(Etiqueta, Format(_DescTotal, "###,##0.00"))
                                        Case "[IMPUESTOTOTAL]"
                                            Seccion = Seccion.Replace(Etiqueta, Format(_ImpuestoTotal, "###,##0.00"))
                                        Case "[TOTAL]"
                                            Seccion = Seccion.Replace(Etiqueta, Format(_CNTotal, "###,##0.00"))
                                    End Select
                                End If
                                Respuesta += Seccion & vbCr
                        End Select
                    Next
                End If
                ' The accumulated HTML is returned even when no section 2 row exists. In that case
                ' the email has only the header and totals pieces.
                Return Respuesta
            Else
                ' A failed Open is logged under the "EnviarEmail" label rather than this method's
                ' name.
                Save_Msg(Me, Q1.MSG_Error, "EnviarEmail")
                _MSGError = Q1.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            ' Any exception, including a failed conversion of a detail or template value, is
            ' logged with its own source. The empty string it returns tells the caller that the
            ' body could not be built.
            Save_Msg(Me, ex.Message, ex.Source)
            _MSGError = ex.Message
            Return ""
        End Try
    End Function

End Class
