' Builds and sends an HTML purchase-suggestion email and reads filter lists from the XML parameter
' text held in _Cols.Parametros. EnviarEmail takes template fragments from the EsquemaEmail table,
' fills their placeholders from class fields and the rows of _DtDetalle, and sends the joined
' result to the supplier address. ConstruirTablaDetalle builds the empty table whose column names
' the detail section of EnviarEmail reads. ObtenerFiltros walks the XML and turns one named
' section into a comma-separated string, appending to class fields as it goes.
Imports System.Data.SqlClient
Imports System.Xml
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas

Partial Public Class TSugerido
    Inherits TManagerTable

#Region "Campos Privados"

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Returns True when the template query opens, even if it returns no rows, in which case
    ''' nothing is sent; returns False with _MsgError set when the query fails or any step throws,
    ''' including the send.
    ''' </summary>
    Private Function EnviarEmail(ByVal pObservacion As String) As Boolean
        Try

            Dim Body As String = ""
            Dim Html2 As String = ""
            Dim Tag As String = ""

            Dim L1 As TQuery
            Dim ParamGral As Welvavex.Parametros.TParametrosGeneral

            L1 = New TQuery(_Transaccion.Conexion)
            ParamGral = New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            ' The general parameters are loaded first because their Param value configures the
            ' TEmail sender further down.
            ParamGral.Load()

            L1.Selected(New TField("A", "Email_Seccion", "Seccion"))
            L1.Selected(New TField("A", "Email_Html", "Html"))
            L1.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            L1.From(New TFrom("EsquemaEmail", "A", True))
            ' Only template fragments whose Email_Tipo equals the suggestion's Sugerido_Tipo are
            ' used, so each suggestion type can have its own layout.
            L1.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_Tipo))

            ' Sorting by section and then by position sets the order in which fragments are
            ' appended to the body, since Body is built strictly in row order.
            L1.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            L1.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If L1.Open Then
                If L1.RowCount > 0 Then
                    For Each R1 As DataRow In L1.Data.Rows
                        ' Each fragment starts from its raw HTML; replacements below work on this
                        ' copy only.
                        Html2 = R1("Html")

                        ' Title fragments fill header placeholders. Detail fragments are repeated
                        ' once per detail row, and every other section fills totals and the
                        ' observation.
                        If R1("Seccion") = TSeccion_Email.Titulo Then
                            If R1("Etiquetas") <> "" Then
                                ' A pipe found after the first character means several tags, for
                                ' example "[EMPRESA]|[FECHA]" gives two passes. Otherwise the
                                ' whole field is treated as one tag.
                                If R1("Etiquetas").ToString.IndexOf("|") > 0 Then
                                    For Each xTag As String In R1("Etiquetas").ToString.Split("|")
                                        Tag = xTag
                                        ' The match ignores case, but Replace uses the tag exactly
                                        ' as stored, so the stored spelling must match the HTML
                                        ' text. For example, "[Empresa]" matches the case but only
                                        ' replaces "[Empresa]" in the HTML.
                                        Select Case Tag.ToUpper
                                            Case "[TITULO]"
                                                Html2 = Html2.Replace(Tag, _TituloHtml)
                                            Case "[EMPRESA]"
                                                Html2 = Html2.Replace(Tag, _EmpresaNombre)
                                            Case "[SUCURSAL]"
                                                Html2 = Html2.Replace(Tag, _SucursalActual)
                                            Case "[SUBTITULO]"
                                                ' Title and subtitle both take _TituloHtml, so they
                                                ' show the same text.
                                                Html2 = Html2.Replace(Tag, _TituloHtml)
                                            Case "[NUMERO]"
                                                Html2 = Html2.Replace(Tag, _DocumentoActual)
                                            Case "[DIRECCION]"
                                                Html2 = Html2.Replace(Tag, _SucDireccion)
                                            Case "[TELEFONO]"
                                                Html2 = Html2.Replace(Tag, _SucTelefono)
                                            Case "[EMAIL]"
                                                Html2 = Html2.Replace(Tag, _SucEmail)
                                            Case "[FECHA]"
                                                ' The date comes from the local clock in the current
                                                ' culture's short format at send time.
                                                Html2 = Html2.Replace(Tag, Now.ToShortDateString)
                                            Case "[PROVEEDOR]"
                                                Html2 = Html2.Replace(Tag, _ProveedorActual)
                                        End Select
                                    Next
                                Else
                                    ' Single-tag branch; the Select is the same as the multi-tag
                                    ' loop above.
                                    Tag = R1("Etiquetas")
                                    Select Case Tag.ToUpper
                                        Case "[TITULO]"
                                            Html2 = Html2.Replace(Tag, _TituloHtml)
                                        Case "[EMPRESA]"
                                            Html2 = Html2.Replace(Tag, _EmpresaNombre)
                                        Case "[SUCURSAL]"
                                            Html2 = Html2.Replace(Tag, _SucursalActual)
                                        Case "[SUBTITULO]"
                                            Html2 = Html2.Replace(Tag, _TituloHtml)
                                        Case "[NUMERO]"
                                            Html2 = Html2.Replace(Tag, _DocumentoActual)
                                        Case "[DIRECCION]"
                                            Html2 = Html2.Replace(Tag, _SucDireccion)
                                        Case "[TELEFONO]"
                                            Html2 = Html2.Replace(Tag, _SucTelefono)
                                        Case "[EMAIL]"
                                            Html2 = Html2.Replace(Tag, _SucEmail)
                                        Case "[FECHA]"
                                            Html2 = Html2.Replace(Tag, Now.ToShortDateString)
                                        Case "[PROVEEDOR]"
                                            Html2 = Html2.Replace(Tag, _ProveedorActual)
                                    End Select
                                End If
                            End If
                            ' Fragments are joined with a carriage return; the HTML layout comes
                            ' from the fragments themselves, not from this separator.
                            Body = Body & Html2 & Chr(13)
                        Else
                            If R1("Seccion") = TSeccion_Email.Detalle Then
                                Dim Row2 As DataRow
                                Dim Html3 As String = ""
                                ' One copy of the detail fragment is produced per row of
                                ' _DtDetalle, so an empty table leaves no detail lines in the
                                ' body.
                                For Each Row2 In _DtDetalle.Rows()
                                    ' Html3 is reset from the unfilled fragment on each row so
                                    ' that one row's values never carry into the next.
                                    Html3 = Html2
                                    Html3 = Html3.Replace("[Articulo]", Row2("Articulo"))
                                    Html3 = Html3.Replace("[Cantidad]", Row2("Cantidad"))
                                    Html3 = Html3.Replace("[Bonificacion]", Row2("Bonificacion"))
                                    ' Money columns go through CDbl and are formatted with two
                                    ' decimals and thousands grouping. For example, 1234.5 gives
                                    ' "1,234.50", with separators set by the current culture. A
                                    ' non-numeric value throws and is caught below as a failed
                                    ' send.
                                    Html3 = Html3.Replace("[CostoBruto]", Format(CDbl(Row2("CostoBruto")), "###,##0.00"))
                                    Html3 = Html3.Replace("[Descuento]", Format(CDbl(Row2("Descuento")), "###,##0.00"))
                                    Html3 = Html3.Replace("[ProntoPago]", Format(CDbl(Row2("ProntoPago")), "###,##0.00"))
                                    Html3 = Html3.Replace("[CostoNeto]", Format(CDbl(Row2("CostoNeto")), "###,##0.00"))
                                    Body = Body & Html3 & Chr(13)
                                Next

                            Else
                                ' Footer fragments take the observation passed by the caller and
                                ' the four running totals held in class fields.
                                If R1("Etiquetas").ToString.IndexOf("|") > 0 Then
                                    For Each xTag As String In R1("Etiquetas").ToString.Split("|")
                                        Tag = xTag
                                        Select Case Tag.ToUpper
                                            Case "[OBSERVACION]"
                                                Html2 = Html2.Replace(Tag, pObservacion)
                                            Case "[SUBTOTAL]"
                                                ' _CBTotal, _DescTotal, _PPTotal and _CNTotal must
                                                ' already hold the totals before this call, because
                                                ' they are only read here.
                                                Html2 = Html2.Replace(Tag, Format(_CBTotal, "###,##0.00"))
                                            Case "[DESCTOTAL]"
                                                Html2 = Html2.Replace(Tag, Format(_DescTotal, "###,##0.00"))
                                            Case "[PRONTOPAGOTOTAL]"
                                                Html2 = Html2.Replace(Tag, Format(_PPTotal, "###,##0.00"))
                                            Case "[TOTAL]"
                                                Html2 = Html2.Replace(Tag, Format(_CNTotal, "###,##0.00"))
                                        End Select
                                    Next
                                Else
                                    Tag = R1("Etiquetas")
                                    Select Case Tag.ToUpper
                                        Case "[OBSERVACION]"
                                            Html2 = Html2.Replace(Tag, pObservacion)
                                        Case "[SUBTOTAL]"
                                            Html2 = Html2.Replace(Tag, Format(_CBTotal, "###,##0.00"))
                                        Case "[DESCTOTAL]"
                                            Html2 = Html2.Replace(Tag, Format(_DescTotal, "###,##0.00"))
                                        Case "[PRONTOPAGOTOTAL]"
                                            Html2 = Html2.Replace(Tag, Format(_PPTotal, "###,##0.00"))
                                        Case "[TOTAL]"
                                            Html2 = Html2.Replace(Tag, Format(_CNTotal, "###,##0.00"))
                                    End Select
                                End If

                                ' Unlike the title branch, this one does not test for an empty tag
                                ' field; an empty value simply matches no case and the fragment is
                                ' added unchanged.
                                Body = Body & Html2 & Chr(13)
                            End If
                        End If
                    Next

                    Dim X As TEmail
                    Dim R As TRegEmail

                    ' The message is built on the record exposed by X.Col, so fields set on R are
                    ' what Send uses.
                    X = New TEmail(ParamGral.Param)

                    R = X.Col
                    ' The sender is the branch email and the recipient is the supplier email, both
                    ' taken from class fields.
                    R.From = _SucEmail
                    R._To = _ProvEmail

                    R.Format = EmailFormat.Html
                    R.Body = Body
                    R.Subject = _TituloHtml

                    X.Send()
                End If

                ' Success is reported whenever the query opened, whether or not any fragment rows
                ' existed.
                EnviarEmail = True
            Else
                ' Query errors are passed on through the query's own message.
                _MsgError = L1.MSG_Error
                EnviarEmail = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            EnviarEmail = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new empty table each call; the column names must match the names EnviarEmail reads
    ''' from _DtDetalle, or those lookups fail. Columns are added without a type, so they hold
    ''' strings and amounts are converted again when the email is written.
    ''' </summary>
    Private Function ConstruirTablaDetalle() As DataTable
        Dim dt As New DataTable("Detalle")

        With dt.Columns
            .Add("Articulo")
            .Add("Cantidad")
            .Add("Bonificacion")
            .Add("CostoBruto")
            .Add("Descuento")
            .Add("ProntoPago")
            .Add("CostoNeto")
        End With

        ConstruirTablaDetalle = dt
    End Function

    ''' <summary>
    ''' Returns the filter named by pNombre as text, or an empty string for an unknown name, a
    ''' missing section or any parse error. Results are appended to class fields (_SucList,
    ''' _ArtRotacion, _CasaList, _ProvList) and not cleared first, so repeated calls also return
    ''' values left from earlier calls.
    ''' </summary>
    Private Function ObtenerFiltros(ByVal pNombre As String) As String
        Try
            Dim Valor As String = ""
            Dim xDoc As XmlDocument
            Dim Nodo As XmlNode
            Dim Child As XmlNode

            xDoc = New XmlDocument
            ' ChildNodes(1) below is the document's second child, which is the root element when
            ' the XML begins with a declaration.
            xDoc.LoadXml(_Cols.Parametros)

            Select Case pNombre
                Case "Sucursales"
                    ' Each child of the Sucursales node gives its first attribute value, and the
                    ' values are joined with commas, for example "1,4,7".
                    For Each Nodo In xDoc.ChildNodes(1)
                        If Nodo.Name = pNombre Then
                            For Each Child In Nodo
                                Dim Att As XmlNamedNodeMap = Child.Attributes
                                If _SucList = "" Then
                                    _SucList &= Att.Item(0).Value
                                Else
                                    _SucList &= "," & Att.Item(0).Value
                                End If
                            Next
                            Valor = _SucList
                        End If
                    Next
                Case "Rotacion"
                    Dim Att As XmlNamedNodeMap
                    Dim Item As XmlNode
                    ' Rotation codes are quoted, for example "'A1','B2'", so the result can go
                    ' straight into an SQL IN list.
                    For Each Nodo In xDoc.ChildNodes(1)
                        If Nodo.Name = "Articulos" Then
                            For Each Child In Nodo
                                Att = Child.Attributes

                                If Child.Name = "Rotacion" Then
                                    For Each Item In Child
                                        Att = Item.Attributes
                                        If _ArtRotacion <> "" Then
                                            _ArtRotacion &= ","
                                        End If
                                        _ArtRotacion &= "'" & Att.Item(0).Value & "'"
                                    Next
                                End If
                            Next
                        End If
                        ' Valor is set on every top-level node, but it always reads the same
                        ' field, so the final value is the accumulated list.
                        Valor = _ArtRotacion
                    Next
                Case "Categoria"
                    Dim Att As XmlNamedNodeMap
                    For Each Nodo In xDoc.ChildNodes(1)
                        If Nodo.Name = "Articulos" Then
                            For Each Child In Nodo
                                If Child.Name = "Categoria" Then
                                    Att = Child.Attributes
                                    ' When several Categoria children exist, the last one wins;
                                    ' Subcategoria below follows the same rule.
                                    _ArtCat = Att.Item(0).Value
                                End If
                            Next
                            Valor = _ArtCat
                        End If
                    Next
                Case "Subcategoria"
                    Dim Att As XmlNamedNodeMap

                    For Each Nodo In xDoc.ChildNodes(1)
                        If Nodo.Name = "Articulos" Then
                            For Each Child In Nodo
                                If Child.Name = "Subcategoria" Then
                                    Att = Child.Attributes
                                    _ArtSubCat = Att.Item(0).Value
                                End If
                            Next
                            Valor = _ArtSubCat
                        End If
                    Next
                Case "Casas"
                    Dim Att As XmlNamedNodeMap
                    For Each Nodo In xDoc.ChildNodes(1)
                        If Nodo.Name = "Casas" Then
                            If Nodo.HasChildNodes Then
                                For Each Child In Nodo
                                    Att = Child.Attributes
                                    ' The attribute string is compared with zero through VB
                                    ' conversion, so only positive codes are added and a
                                    ' non-numeric value throws into the catch.
                                    If Att.Item(0).Value > 0 Then
                                        If _CasaList <> "" Then
                                            _CasaList &= ","
                                        End If
                                        _CasaList &= Att.Item(0).Value
                                    End If
                                Next
                                Valor = _CasaList
                            End If
                        End If
                    Next
                Case "Proveedores"
                    Dim Att As XmlNamedNodeMap
                    For Each Nodo In xDoc.ChildNodes(1)
                        Att = Nodo.Attributes
                        If Nodo.Name = "TipoProveedor" Then
                            If Nodo.HasChildNodes Then
                                _TipoProv = Att.Item(0).Value
                                ' A supplier list is built only when the TipoProveedor value is
                                ' greater than 1. For 1 or lower, the result stays empty while
                                ' _TipoProv still records the type.
                                If _TipoProv > 1 Then
                                    For Each Child In Nodo
                                        Att = Child.Attributes
                                        If _ProvList <> "" Then
                                            _ProvList &= ","
                                        End If
                                        _ProvList &= Att.Item(0).Value
                                    Next

                                    Valor = _ProvList
                                End If
                            End If
                        End If
                    Next
                Case Else
                    Valor = ""
            End Select

            ObtenerFiltros = Valor
        Catch ex As Exception
            ' Any exception, including malformed XML or a node without attributes, yields an empty
            ' filter rather than an error.
            ObtenerFiltros = ""
        End Try
    End Function


#End Region
End Class
