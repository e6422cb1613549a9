' Loads purchase data for an article into the shared _Data DataSet, and builds and sends an HTML
' email. Estadistica_Temporada runs a stored procedure and Historico_Compras runs a composed
' query. After a successful call, each one clears _Data and adds its result table; on failure it
' returns False and puts the message in _MsgError. Construir_EMail joins the HTML from
' ConstruirHTML3 and ConstruirHTML_PedEsp and passes it to EnviarEmail. EnviarEmail reads
' _ProvAgenciaEmail, _SucEmail and _TituloHtml, so those fields must hold the recipient, reply-to
' and subject before the call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Manejadores.ManejadorInventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Configura
Imports WELVAVEX.Estructura
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Lenguaje
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion.ManejadorFacturacion.TDocResult
Imports WELVAVEX.Contabilidad
Imports WELVAVEX.Cobro
Imports WELVAVEX.Integracion
Imports WELVAVEX.TypeHttp
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Devoluciones
Imports WELVAVEX.Manejadores
Imports WELVAVEX.Impresion
Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region "metodos"


    ''' <summary>
    ''' Sends company and article as two positional input parameters, in that order, so the order
    ''' must match the procedure's parameter list.
    ''' </summary>
    Public Function Estadistica_Temporada(pParam As ParamFilter) As Boolean
        Dim Query As TStoreProcedure
        Try
            ' ResultData = True makes the procedure's result set available in Query.Data.
            Query = New TStoreProcedure(_Transaccion.Conexion) With {.ResultData = True, .SpName = "Estadistica_Temporada"}
            Query.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
            Query.Param(New TValue(pParam.Articulo), TTipoParamSP.Input)

            If Not Query.Execute() Then
                Save_Msg(Me, Query.MSG_Error, "Estadistica_Temporada")
                _MsgError = Query.MSG_Error
                Return False
            End If

            ' Clear runs only after a successful execute, so a failed call leaves the previously
            ' loaded tables in _Data.
            Clear()
            ' The fixed table name lets callers find the result in _Data by name.
            Query.Data.TableName = "Estadistica_Temporada"
            _Data.Tables.Add(Query.Data)

            Return True

        Catch ex As Exception
            ' Exceptions are logged with their source and turned into a False result instead of
            ' being raised.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns at most the five latest historical receipt lines of Param.Articulo for the given
    ''' company and branch, excluding warehouse 1, each paired with an approved supplier return of
    ''' the same article on the same receipt.
    ''' </summary>
    Public Function Historico_Compras(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim QueryDev As New TQuery(_Transaccion.Conexion)

            '*******************************************************************
            '* obtengo las compras a las que le hicieron devoluciones aplicadas
            '* Buscar última devolución del artículo aún cuando sea de otra boleta
            '*******************************************************************
            QueryDev.Selected(New TField("D", "Emp_id"))
            QueryDev.Selected(New TField("D", "Suc_id"))
            QueryDev.Selected(New TField("D", "Boleta_id"))
            QueryDev.Selected(New TField("D", "Devolucion_Id"))
            QueryDev.Selected(New TField("E", "Articulo_Id"))
            QueryDev.Selected(New TField("E", "Detalle_Cantidad"))
            ' The subquery joins return headers D with their detail lines E on company, branch,
            ' warehouse and return id, and keeps only headers in status "AP".
            QueryDev.From(New TFrom("Inv_Dev_Proveedor_Encabezado", "D", True))
            QueryDev.From(New TFrom("Inv_Dev_Proveedor_Detalle", "E", True))
            QueryDev.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            QueryDev.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            QueryDev.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
            QueryDev.Where(New TField("E", "Devolucion_Id"), OperadoresFiltros.Igual, New TField("D", "Devolucion_Id"))
            QueryDev.Where(New TField("D", "Devolucion_Estado"), OperadoresFiltros.Igual, New TValue("AP"))


            ' Because this is an inner join, receipt lines with no matching approved return are
            ' left out. A line matching several return lines appears once per match.
            Dim JoinDev As New TJoin(TTipoJoin.Inner,
                                    QueryDev,
                                    "F")

            JoinDev.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JoinDev.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            JoinDev.Where(New TField("F", "Boleta_Id"), OperadoresFiltros.Igual, New TField("C", "Boleta_Id"))
            JoinDev.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

            ' Each TExpOperation multiplies two columns and exposes the product under the alias.
            ' For example, Detalle_Cantidad_Entrada 10 and Detalle_Impuesto 1.3 give Imp_Articulo
            ' 13. Imp_Bonificado multiplies the bonus quantity instead of the received quantity.
            Dim Imp_Articulo As New TExpOperation(New TField("C", "Detalle_Cantidad_Entrada"),
                                                  OperacionExp.Mult,
                                                  New TField("C", "Detalle_Impuesto"), "Imp_Articulo")
            Dim Imp_Bonificado As New TExpOperation(New TField("C", "Detalle_Bonificacion"),
                                                  OperacionExp.Mult,
                                                  New TField("C", "Detalle_Impuesto_Bonifica"), "Imp_Bonificado")
            Dim Total_Descuento As New TExpOperation(New TField("C", "Detalle_Cantidad_Entrada"),
                                                 OperacionExp.Mult,
                                                 New TField("C", "Detalle_Descuento"), "Total_Descuento")
            Dim Gasto As New TExpOperation(New TField("C", "Detalle_Cantidad_Entrada"),
                                                 OperacionExp.Mult,
                                                 New TField("C", "Detalle_Gasto"), "Gasto")
            Dim Gasto_Externo As New TExpOperation(New TField("C", "Detalle_Cantidad_Entrada"),
                                                 OperacionExp.Mult,
                                                 New TField("C", "Detalle_Gasto_Externo"), "Gasto_Externo")

            ' Together with the descending order on Boleta_Fecha_Aplica, Top 5 keeps the five most
            ' recently applied rows.
            Query.Top = 5

            Query.Selected(New TField("B", "Prov_Id"))
            Query.Selected(New TField("B", "Prov_Nombre"))
            Query.Selected(New TField("A", "Boleta_Fecha_Aplica", "Fecha_Aplica"))
            Query.Selected(New TField("A", "Orden_Id"))
            Query.Selected(New TField("A", "Boleta_Id"))
            Query.Selected(New TField("C", "Detalle_Cantidad_Entrada", "Cantidad_Entrada"))
            Query.Selected(New TField("C", "Detalle_Bonificacion", "Cantidad_Bonificacion"))
            Query.Selected(New TField("C", "Detalle_Costo_Bruto", "Costo_Unitario"))
            Query.Selected(New TField("C", "Detalle_Total"))
            Query.Selected(Total_Descuento)
            Query.Selected(Imp_Articulo)
            Query.Selected(Imp_Bonificado)
            Query.Selected(Gasto)
            Query.Selected(Gasto_Externo)
            Query.Selected(New TField("F", "Devolucion_Id", "Devolucion_id"))
            Query.Selected(New TField("F", "Detalle_Cantidad", "Devolucion_Cantidad"))


            Query.From(New TFrom("Boleta_Local_Encabezado_hist", "A", True))

            Query.From(New TFrom("Proveedor", "B", True))
            Query.From(New TFrom("Boleta_Local_Detalle_Hist", "C", True))
            Query.From(JoinDev)

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Receipts from warehouse 1 are excluded.
            Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(1))

            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            Query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Query.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            Query.Where(New TField("C", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            ' The article filter applies to the detail rows C, so each row is one receipt line of
            ' that article.
            Query.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            Query.OrdenBy("A", "Boleta_Fecha_Aplica", TipoOrden.Descendente)

            If Query.Open() Then
                ' _Eof is True when no rows came back. The old tables are cleared only after the
                ' query opens successfully.
                _Eof = (Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The failure is logged under the label "Estadistica_Compras".
                Save_Msg(Me, Query.MSG_Error, "Estadistica_Compras")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' _MsgError is not set here, so after an exception it still holds its earlier value.
            Return False
        End Try
    End Function

#End Region
#Region "Utilerías"

    ''' <summary>
    ''' Returns True only if the send succeeds. ConstruirHTML_PedEsp returns "" on failure, so in
    ''' that case the email still goes out with only the first part of the body.
    ''' </summary>
    Private Function Construir_EMail() As Boolean
        Try
            Dim sHtml As String = ConstruirHTML3(_DtDetalle)

            sHtml += ConstruirHTML_PedEsp(_DtDetalle)

            If EnviarEmail(sHtml) = True Then
                Construir_EMail = True
            Else
                Construir_EMail = False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds one HTML block per distinct client of the special orders, using the DirecctoProveedor
    ''' email templates ordered by section and then position. Section 4 fills the title and
    ''' subtitle, section 5 repeats once per article line of the client, and section 6 is copied as
    ''' is.
    ''' </summary>
    Private Function ConstruirHTML_PedEsp(pTabla As DataTable) As String

        Try
            Dim Html As String = ""
            Dim htmlEstructura As String = ""
            Dim EtiquetaName As String = ""
            Dim QryCorreosHtml As New TQuery(_Transaccion.Conexion)
            QryCorreosHtml.Selected(New TField("A", "Email_Seccion", "Seccion"))
            QryCorreosHtml.Selected(New TField("A", "Email_Html", "Html"))
            QryCorreosHtml.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))

            QryCorreosHtml.From(New TFrom("EsquemaEmail", "A", True))
            QryCorreosHtml.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Email.DirecctoProveedor))
            ' Only sections above 3 are read. The Select Case below handles only 4, 5 and 6, so
            ' any other section is skipped.
            QryCorreosHtml.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Mayor, New TValue(3))

            QryCorreosHtml.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            QryCorreosHtml.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)


            If QryCorreosHtml.Open Then


                If QryCorreosHtml.RowCount > 0 Then
                    Dim ListClientes As DataTable = ListKey_PedidoEsp()
                    Dim NewView As New DataView(ListClientes)
                    ' ToTable(True, Campos) returns distinct Cliente_Id/Cliente_Nombre pairs, so
                    ' each client gets exactly one block.
                    Dim Campos As String() = New String(1) {}
                    Campos(0) = "Cliente_Id"
                    Campos(1) = "Cliente_Nombre"
                    Dim DtClientes = NewView.ToTable(True, Campos)

                    ' Clients are the outer loop, so the whole template sequence repeats for each
                    ' client. For example, two clients with sections 4, 5 and 6 produce 4, 5, 6,
                    ' 4, 5, 6.
                    For Each row1 As DataRow In DtClientes.Rows ' ---- Agrupa los etiquetas del HTML por Cliente
                        For Each RowHtml As DataRow In QryCorreosHtml.Data.Rows


                            htmlEstructura = CType(RowHtml("Html"), String)

                            Dim Seccion As Integer = CType(RowHtml("Seccion"), Integer)
                            Select Case Seccion

                                Case 4
                                    EtiquetaName = CType(RowHtml("Etiquetas"), String)

                                    ' The match ignores case, but Replace uses the stored
                                    ' Etiquetas value. The tag text inside Html must therefore
                                    ' have the same casing as that value.
                                    Select Case EtiquetaName.ToUpper()

                                        Case "[TITULO]"   ' titulo
                                            htmlEstructura = htmlEstructura.Replace(EtiquetaName, "Pedido Especial")

                                        Case "[SUBTITULO]" ' detalle

                                            htmlEstructura = htmlEstructura.Replace(EtiquetaName, "Cliente: " & row1("Cliente_Id") & " - " & row1("Cliente_Nombre"))

                                    End Select
                                    '--- -- -- --Concatena lo ya nuevamente 

                                    Html += htmlEstructura + vbCr

                                Case 5
                                    Dim Regfilas As DataRow
                                    Dim HtmlFilas = ""
                                    ' The filter is reset on the shared view for each client, so
                                    ' Dt holds only that client's rows. The id is quoted and
                                    ' compared as a string.
                                    NewView.RowFilter = "Cliente_Id = '" & row1("Cliente_Id") & "'"
                                    Dim Dt As DataTable = NewView.ToTable
                                    For Each Regfilas In Dt.Rows
                                        ' Each article row starts again from the unfilled
                                        ' template, so placeholders are replaced fresh for every
                                        ' line.
                                        HtmlFilas = htmlEstructura
                                        HtmlFilas = HtmlFilas.Replace("[ARTICULO]", Regfilas("Articulo"))
                                        HtmlFilas = HtmlFilas.Replace("[CANTIDAD]", Regfilas("Cantidad"))
                                        Html += HtmlFilas + vbCr
                                    Next

                                ' Section 6 is appended without any substitution.
                                Case 6
                                    Html += htmlEstructura + vbCr

                            End Select

                        Next
                    Next

                End If
                ' When no template rows exist, the result is an empty string.
                Return Html
            Else
                ' The failure is logged under the label "EnviarEmail".
                Save_Msg(Me, QryCorreosHtml.MSG_Error, "EnviarEmail")
                _MsgError = QryCorreosHtml.MSG_Error
                Return ""
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds the mail from the general parameters: the sender is the configured mail user, the
    ''' recipient is _ProvAgenciaEmail, the reply-to is _SucEmail and the subject is _TituloHtml.
    ''' There is no Try here, so exceptions reach the caller, which is Construir_EMail.
    ''' </summary>
    Private Function EnviarEmail(pBody As String) As Boolean

        Dim ParamGen As New TParametrosGeneral(_Transaccion.Conexion)
        ParamGen.Load()

        Dim Email = New TEmail(ParamGen.Param)
        With Email.Col
            .From = ParamGen.Param.MailUsername
            ._To = _ProvAgenciaEmail
            .ReplyTo = _SucEmail
            ' HTML format is needed because the body is assembled from HTML template fragments.
            .Format = EmailFormat.Html
            .Body = pBody
            .Subject = _TituloHtml
        End With

        ' On a failed send, the email object's message is copied into _MsgError for the caller.
        If Email.Send = False Then

            _MsgError = Email.MsgError
            Return False

        End If

        Return True

    End Function
#End Region

End Class
