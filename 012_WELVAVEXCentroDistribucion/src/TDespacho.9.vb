' Loads one dispatch header row into the column object, numbers new sub-orders within an order,
' and builds and sends an HTML notification email from templates stored in the database. The email
' runs in this order: Construir_Email passes the detail table to Construir_HTML, which fills
' header, detail and footer templates from instance fields, and then to Enviar_Email, which sends
' the result. Two lookups tied to a pre-invoice return the linked web order through ByRef
' parameters and attach sponsor and coupon rows to the invoice data set. All queries use the
' connection of the current transaction, and errors are reported through _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports Newtonsoft.Json


Partial Public Class TDespacho
    Inherits TManagerTable


#Region "Campos"


#End Region

#Region "Metodos"

    ''' <summary>
    ''' Reads the first row of the first loaded table, so the caller must have loaded at least one
    ''' row. Initialize runs first so that no value from an earlier record stays in _Cols. Columns
    ''' stored with a "Desp_" prefix map to properties without the prefix, for example Desp_Total to
    ''' Total.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.CEDI_Id = .Item("CEDI_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Bodega_CEDI = .Item("Bodega_CEDI")
            _Cols.Pedido_Id = .Item("Pedido_Id")
            _Cols.SubPedido_Id = .Item("SubPedido_Id")
            _Cols.Guia_id = .Item("Guia_id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Tipo = .Item("Desp_Tipo")
            _Cols.Subtotal = .Item("Desp_Subtotal")
            _Cols.Descuento = .Item("Desp_Descuento")
            _Cols.Impuesto = .Item("Desp_Impuesto")
            _Cols.Total = .Item("Desp_Total")
            _Cols.Precio_Total = .Item("Desp_Precio_Total")
            _Cols.Comentario = .Item("Desp_Comentario")
            _Cols.Estado = .Item("Desp_Estado")
            _Cols.Original_Lineas = .Item("Desp_Original_Lineas")
            _Cols.Original_Cantidad = .Item("Desp_Original_Cantidad")
            _Cols.Despachado_Lineas = .Item("Desp_Despachado_Lineas")
            _Cols.Despachado_Cantidad = .Item("Desp_Despachado_Cantidad")
            _Cols.Fecha_Prepara = .Item("Desp_Fecha_Prepara")
            _Cols.Usuario_Prepara = .Item("Desp_Usuario_Prepara")
            _Cols.Fecha_Auditoria = .Item("Desp_Fecha_Auditoria")
            _Cols.Usuario_Auditoria = .Item("Desp_Usuario_Auditoria")
            _Cols.Fecha_Aplicado = .Item("Desp_Fecha_Aplicado")
            _Cols.Usuario_Aplica = .Item("Desp_Usuario_Aplica")
            _Cols.Fecha_Transporte = .Item("Desp_Fecha_Transporte")
            _Cols.Fecha_Recibido = .Item("Desp_Fecha_Recibido")
            _Cols.Fecha_Anulado = .Item("Desp_Fecha_Anulado")
            _Cols.Usuario_Anula = .Item("Desp_Usuario_Anula")
            _Cols.Fecha_Activado = .Item("Desp_Fecha_Activado")
            _Cols.Usuario_Activa = .Item("Desp_Usuario_Activa")
            _Cols.Impreso = .Item("Desp_Impreso")
            _Cols.Impreso_Fecha = .Item("Desp_Impreso_Fecha")
            _Cols.Usuario_Despacha = .Item("Desp_Usuario_Despacha")
            _Cols.Estado_Despacho = .Item("Desp_Estado_Despacho")
            _Cols.Usuario_Conteo = .Item("Desp_Usuario_Conteo")

        End With

    End Sub

    ''' <summary>
    ''' Numbers sub-orders within one order: it takes the highest SubPedido_Id for the same company,
    ''' branch, distribution center and order, and adds one. For example, existing sub-orders 1 and
    ''' 2 give 3, and an order with none gives 1. The key fields in _Cols must be set before this is
    ''' called.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TField("A", "SubPedido_Id"), "Maximo"))
        Query.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Query.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
        Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

        If Query.Open = True Then

            ' MAX over zero matching rows returns NULL, which is the case of the first sub-order
            ' of an order.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0)("Maximo") + 1
            End If

        Else

            ' A failed query throws with the query's error.
            Throw New Exception(Query.MSG_Error)

        End If

    End Function

    ''' <summary>
    ''' Loads the general parameters, which configure the mail sender, and the branch parameters,
    ''' which give the billing manager's address as the recipient. The subject reuses _TituloHtml,
    ''' the same text that replaces the [TITULO] tag in the body. Returns False with the mailer's
    ''' error in _MsgError when sending fails.
    ''' </summary>
    Private Function Enviar_Email(ByVal pBody As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean
        Dim ResParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        Dim SucParam As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
        ResParam.Load()
        SucParam.Load(pEmp_Id, pSuc_Id)
        Dim Mail As New WELVAVEX.Comunicacion.TEmail(ResParam.Param)


        With Mail.Col
            .From = _SucEmail
            ._To = SucParam.Param.Email_Encargado_Facturacion
            .Format = WELVAVEX.AccesoTablas.EmailFormat.HTML
            .Body = pBody
            .Subject = _TituloHtml

            If Mail.Send = False Then
                _MsgError = Mail.MsgError
                Return False
            End If

        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds the email body from the template rows of the configured email type, read in order of
    ''' section and then position. Each row's HTML is appended to the result followed by a carriage
    ''' return. A failed query, or any exception, records the error and returns an empty string. A
    ''' schema with no rows also returns an empty string, which the caller treats as failure.
    ''' </summary>
    Private Function Construir_HTML(ByVal pTabla As DataTable) As String

        Try
            Dim _Texto As String = ""
            Dim Html_Seccion As String = ""
            Dim Etiqueta As String = ""
            Dim _Query As New TQuery(_Transaccion.Conexion)

            'Buscar encabezado
            _Query.Selected(New TField("A", "Email_Seccion", "Seccion"))
            _Query.Selected(New TField("A", "Email_Posicion", "Posicion"))
            _Query.Selected(New TField("A", "Email_Html", "Html"))
            _Query.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            _Query.From(New TFrom("EsquemaEmail", "A", True))
            _Query.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(_Esquema_Email_Factura))
            _Query.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            _Query.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If _Query.Open Then

                If _Query.RowCount > 0 Then

                    For Each Fila As DataRow In _Query.Data.Rows

                        Html_Seccion = Fila.Item("Html")
                        Dim Seccion As Integer = Fila.Item("Seccion")
                        Dim Posicion As Integer = Fila.Item("Posicion")

                        ' Section rows for Encabezado and Pie replace only the tags named in their
                        ' own Etiquetas column. Detail rows repeat once for each row of pTabla,
                        ' using a fixed set of tags.
                        Select Case Seccion

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Encabezado

                                If Fila.Item("Etiquetas") <> "" Then

                                    ' The tag list is pipe-separated, so "[TITULO]|[FECHA]" names
                                    ' two tags. Matching against the upper-case form accepts any
                                    ' casing in the list, but Replace uses the tag exactly as
                                    ' written in the list, so the list must match the casing used
                                    ' in the HTML.
                                    Dim Palabras() As String = Fila.Item("Etiquetas").ToString.Split("|")

                                    For Each Palabra As String In Palabras
                                        Etiqueta = Palabra

                                        Select Case Palabra.ToUpper

                                            Case "[TITULO]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _TituloHtml)

                                            Case "[EMPRESA]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _EmpresaNombre)

                                            Case "[SUCURSAL]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _SucursalActual)

                                            Case "[FACTURA]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _DocumentoActual)

                                            Case "[CLIENTE]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _ClienteActual)

                                            Case "[TELEFONO]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _ClienteTelefono)

                                            Case "[DIRECCION]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _ClienteDireccion)

                                            Case "[EMAIL]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _ClienteEmail)

                                            Case "[FECHA]"
                                                ' The date is the time the email is built, not any
                                                ' date stored on the dispatch.
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, Format(Now, "dd/MM/yyyy"))

                                            Case "[NUM_LINEAS]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, _Cant_Lineas)
                                        End Select
                                    Next
                                End If

                                _Texto = _Texto & Html_Seccion & vbCr

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Detalle
                                Dim Html_Detalle As String = Html_Seccion
                                Dim Num_Fila As Integer = 1

                                ' Every row starts again from the unmodified template, so one
                                ' item's values never carry over to the next. An empty pTabla adds
                                ' no detail lines.
                                For Each Det_Fila As DataRow In pTabla.Rows
                                    Html_Detalle = Html_Seccion

                                    Html_Detalle = Html_Detalle.Replace("[Descripcion]", Det_Fila.Item("Articulo_Nombre"))
                                    ' Detail tags are case-sensitive literals. Amounts are
                                    ' formatted with thousands separators and two decimals, so
                                    ' 1234.5 becomes "1,234.50".
                                    Html_Detalle = Html_Detalle.Replace("[Cantidad]", Format(CDbl(Det_Fila.Item("Cantidad")), "###,##0.00"))
                                    Html_Detalle = Html_Detalle.Replace("[PrecioUnitario]", Format(CDbl(Det_Fila.Item("PrecioUnitario")), "###,###,###,##0.00"))
                                    Html_Detalle = Html_Detalle.Replace("[Descuento]", Format(CDbl(Det_Fila.Item("Descuento")), "###,###,###,##0.00"))
                                    Html_Detalle = Html_Detalle.Replace("[Impuesto]", Format(CDbl(Det_Fila.Item("Impuesto")), "###,###,###,##0.00"))
                                    Html_Detalle = Html_Detalle.Replace("[Gasto]", Format(CDbl(Det_Fila.Item("Gasto")), "###,###,###,##0.00"))
                                    ' The line total is computed here as unit price times
                                    ' quantity, not read from the PrecioTotal column. For example,
                                    ' quantity 3 at 12.5 gives "37.50".
                                    Html_Detalle = Html_Detalle.Replace("[PrecioTotal]", Format(CDbl(Det_Fila.Item("PrecioUnitario") * Det_Fila.Item("Cantidad")), "###,###,###,##0.00"))

                                    Num_Fila = Num_Fila + 1

                                    _Texto = _Texto & Html_Detalle & vbCr

                                Next

                            Case WELVAVEX.Comunicacion.TSeccion_Email.Pie

                                ' An empty tag list leaves this footer row as stored.
                                If Fila.Item("Etiquetas").ToString <> "" Then

                                    Dim Palabras() As String = Fila.Item("Etiquetas").ToString.Split("|")

                                    For Each Palabra As String In Palabras

                                        Etiqueta = Palabra

                                        Select Case Palabra.ToUpper

                                            Case "[SUBTOTAL]"
                                                ' Footer totals come from the instance fields
                                                ' _CBTotal, _DescTotal, _ImpuestoTotal and _CNTotal,
                                                ' which must be set before the body is built.
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, Format(_CBTotal, "###,##0.00"))

                                            Case "[DESCTOTAL]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, Format(_DescTotal, "###,##0.00"))

                                            Case "[IMPUESTOTOTAL]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, Format(_ImpuestoTotal, "###,##0.00"))

                                            Case "[TOTAL]"
                                                Html_Seccion = Html_Seccion.Replace(Etiqueta, Format(_CNTotal, "###,##0.00"))

                                        End Select

                                    Next

                                End If

                                _Texto = _Texto & Html_Seccion & vbCr

                        End Select

                    Next

                End If

                Return _Texto

            End If

            Save_Msg(Me, _Query.MSG_Error, "Enviar_Email")
            _MsgError = _Query.MSG_Error
            Return ""

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends the email only when a non-empty body was built from _DtDetalle. An empty body returns
    ''' False at once, keeping any message Construir_HTML left in _MsgError.
    ''' </summary>
    Private Function Construir_Email(pEmp_Id As Integer, pSuc_Id As Integer) As Boolean

        Try

            Dim Body As String = Construir_HTML(_DtDetalle)

            If Body = "" Then Return False

            Return Enviar_Email(Body, pEmp_Id, pSuc_Id)
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty table whose column names match those Construir_HTML reads from detail rows.
    ''' The columns are added without a type, so each one holds strings, and the amounts are
    ''' converted with CDbl when the email is built.
    ''' </summary>
    Private Function ConstruirTablaDetalle() As DataTable

        Dim _Temporal As New DataTable("Detalle")

        With _Temporal

            .Columns.Add("Articulo")
            .Columns.Add("Articulo_Nombre")
            .Columns.Add("Cantidad")
            .Columns.Add("PrecioUnitario")
            .Columns.Add("Descuento")
            .Columns.Add("Impuesto")
            .Columns.Add("Gasto")
            .Columns.Add("PrecioTotal")

        End With

        Return _Temporal
    End Function

    ''' <summary>
    ''' Returns its results through the ByRef parameters. pPedidoWeb_Id set to 0 means no web order
    ''' is linked to the pre-invoice, or a lookup failed. In those cases the other outputs are not
    ''' assigned.
    ''' </summary>
    Private Sub Prefacura_Asociada_PedidoWeb(ByVal pPreFactura_id As Long, ByRef pPedidoWeb_Id As Integer, ByRef pSucursal_Id As Integer, ByRef pProv_Id As Integer, ByRef pAgencia_Id As Integer)

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("PedidoWeb_Id"))
            Query.Selected(New TField("Detalle_Prov_Id"))
            Query.Selected(New TField("Detalle_Agencia_id"))
            Query.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPreFactura_id))

            If Query.Open Then

                If Query.RowCount > 0 Then

                    ' Only the first matching status row is used, even if several rows share the
                    ' pre-invoice.
                    pPedidoWeb_Id = Query.Data.Rows(0).Item("PedidoWeb_Id")
                    pProv_Id = Query.Data.Rows(0).Item("Detalle_Prov_Id")
                    pAgencia_Id = Query.Data.Rows(0).Item("Detalle_Agencia_id")
                    ' Clear empties the query so the same object can run the second lookup, which
                    ' reads the header of the web order just found.
                    Query.Clear()

                    Query.Selected(New TField("Suc_Id"))
                    Query.From(New TFrom("Inv_Pedido_Web_Encabezado", True))
                    Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Query.Where(New TField("PedidoWeb_Id"), OperadoresFiltros.Igual, New TValue(pPedidoWeb_Id))

                    If Query.Open = True Then

                        If Query.RowCount > 0 Then

                            ' The branch comes from the web order header, not from the dispatch.
                            ' If the header is missing, pSucursal_Id stays as the caller passed
                            ' it.
                            pSucursal_Id = Query.Data.Rows(0).Item("Suc_Id")

                        End If
                    End If
                Else

                    pPedidoWeb_Id = 0

                End If

            Else
                pPedidoWeb_Id = 0
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            pPedidoWeb_Id = 0

        End Try

    End Sub

    ''' <summary>
    ''' Attaches the sponsor and coupon data of the pre-invoice to the invoice data set as a table
    ''' named "Patrocinador". Finding no rows still returns True and adds nothing. Only a query
    ''' failure or an exception returns False, with the error in _MsgError.
    ''' </summary>
    Private Function Agregar_Prefactura_Cupones(ByVal pPreFactura_id As Long, ByVal pTipoDoc As Integer) As Boolean

        Try

            ' A DataSet cannot hold two tables with the same name, so a copy left by an earlier
            ' call is removed before the new one is added.
            If _Factura.Data.Tables.Contains("Patrocinador") Then _Factura.Data.Tables.Remove(_Factura.Data.Tables("Patrocinador"))

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("Emp_Id"))
            ' The document type, cash register and invoice number are not read from the table.
            ' They are added to every row as constant columns, taken from the parameter and the
            ' current cash register, so each row carries the invoice it belongs to.
            Query.Selected(New TValue(pTipoDoc, "TipoDoc_id"))
            Query.Selected(New TField("Suc_Id"))
            Query.Selected(New TValue(_Caja.Col.Caja_Id, "Caja_Id"))
            Query.Selected(New TValue(_Caja.Col.Factura, "Factura_Id"))
            Query.Selected(New TField("Promocion_Id"))
            Query.Selected(New TField("Promocion_Cant_Cupones"))
            Query.Selected(New TField("Promocion_Cant_Patrocinadores"))
            Query.Selected(New TField("Promocion_Limite_Cupones"))
            Query.From(New TFrom("PV_Prefactura_Patrocinador", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPreFactura_id))

            If Query.Open Then

                If Query.RowCount > 0 Then

                    ' The query's result table is renamed and moved into the invoice data set.
                    Query.Data.TableName = "Patrocinador"
                    _Factura.Data.Tables.Add(Query.Data)

                End If

                Return True

            Else
                Save_Msg(Me, Query.MSG_Error, "Prefacura_Cupones_Acumulados")
                _MsgError = Query.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function
#End Region

End Class
