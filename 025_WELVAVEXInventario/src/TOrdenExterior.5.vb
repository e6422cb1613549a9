' Builds HTML email bodies for external orders by reading template fragments from the EsquemaEmail
' table and filling their placeholder tags. One routine builds a special-orders body: it reads the
' special-order templates with section above 3, then replays them once for each distinct client in
' ListKey_PedidoEsp, emitting heading, per-article and closing fragments. The other reads type 4
' templates with section below 4 and fills header tags from instance fields. It then emits
' instruction rows and numbered item rows from the two tables passed in, followed by the closing
' fragment. When the template query fails or an exception is thrown, both routines log the message
' through Metodos.Save_Msg, store it in _MsgError and return an empty string.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.OleDb
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenExterior
    Inherits TManagerTable

#Region "Generar Correo - Pedidos Especiales"


    ''' <summary>
    ''' The ordered template set is replayed in full for each distinct client, so a body for two
    ''' clients holds the section 4 to 6 fragments twice, one after the other, joined by vbCr.
    ''' </summary>
    Private Function ConstruirHTML_PedEsp(ByVal pTabla As DataTable) As String

        Try
            ' Lista de clientes de los Pedidos Especiales
            Dim vTablaList As DataTable

            ' Holds the two column names used below to project distinct client pairs out of the
            ' order view.
            Dim vArr(1) As String
            Dim vBody As String = ""

            Dim vHtml As String = ""
            Dim vDef As String = ""

            Dim vSql As New TQuery(_Transaccion.Conexion)

            vSql.Selected(New TField("A", "Email_Seccion", "Seccion"))
            vSql.Selected(New TField("A", "Email_Html", "Html"))
            vSql.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))

            vSql.From(New TFrom("EsquemaEmail", "A", True))

            vSql.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Email.Orden_Especial))
            ' Only sections 4, 5 and 6 produce output below; any other section above 3 is read but
            ' skipped, because the Select Case has no Case Else.
            vSql.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Mayor, New TValue(3))

            vSql.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            vSql.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If vSql.Open Then

                If vSql.RowCount > 0 Then

                    ' The same view is used twice: first to derive the distinct clients, then,
                    ' inside section 5, with its RowFilter reset for each client.
                    Dim vView As New DataView(ListKey_PedidoEsp)

                    ' Agrupar en una tabla las claves y no repetir 
                    vArr(0) = "Cliente_Id"
                    vArr(1) = "Cliente_Nombre"

                    ' ToTable(True, ...) keeps distinct Cliente_Id/Cliente_Nombre pairs; three
                    ' order rows for one client and one row for another yield two rows.
                    vTablaList = vView.ToTable(True, vArr)

                    For Each vTablaRow As DataRow In vTablaList.Rows

                        For Each vFilaHtml As DataRow In vSql.Data.Rows

                            ' vDef is reset to the raw template for each fragment, so replacements
                            ' made for one client never carry into the next.
                            vDef = vFilaHtml.Item("Html")
                            Select Case CInt(vFilaHtml.Item("Seccion"))
                                Case 4

                                    ' Here Etiquetas is treated as a single tag, not a
                                    ' pipe-separated list. The match is case-insensitive, but
                                    ' Replace searches for the stored spelling.
                                    vHtml = vFilaHtml.Item("Etiquetas")

                                    Select Case vHtml.ToUpper
                                        Case "[TITULO]"
                                            vDef = vDef.Replace(vHtml, "Pedido Especial")
                                        Case "[SUBTITULO]"
                                            vDef = vDef.Replace(vHtml, "Cliente: " & vTablaRow.Item("Cliente_Id") & " - " & vTablaRow.Item("Cliente_Nombre"))
                                    End Select
                                    ' Section 4 fragments are appended even when their tag matched
                                    ' neither case, in which case they are left unchanged.
                                    vBody = vBody + vDef + vbCr

                                Case 5

                                    Dim vLin As String = ""
                                    Dim vFilaPedido As DataRow

                                    ' Single quotes in the client id are doubled so the filter
                                    ' stays a valid string literal; O'Neil becomes 'O''Neil'.
                                    vView.RowFilter = "Cliente_Id = '" & vTablaRow.Item("Cliente_Id").ToString.Replace("'", "''") & "'"

                                    ' ToTable with no arguments copies only the rows passing the
                                    ' current filter, so one template line is emitted per ordered
                                    ' article of this client.
                                    For Each vFilaPedido In vView.ToTable.Rows
                                        vLin = vDef

                                        vLin = vLin.Replace("[ARTICULO]", vFilaPedido("Articulo"))
                                        vLin = vLin.Replace("[CANTIDAD]", vFilaPedido("Cantidad"))
                                        vBody = vBody + vLin + vbCr

                                    Next

                                Case 6
                                    vBody = vBody + vDef + vbCr
                            End Select
                        Next

                    Next
                End If
                ' A successful query with no template rows also returns an empty string, so an
                ' empty result alone does not show which case occurred.
                Return vBody
            Else
                Metodos.Save_Msg(Me, vSql.MSG_Error, "EnviarEmail")
                _MsgError = vSql.MSG_Error
                Return ""
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
#End Region

#Region "Generar Correo"
    ''' <summary>
    ''' Emits the template rows in section and position order. pTabla supplies Cantidad, Articulo
    ''' and Articulo_Nombre for item lines, and pInstrucciones supplies Inst_Id and Inst_Texto.
    ''' </summary>
    Private Function ConstruirHTML2(ByVal pTabla As DataTable, pInstrucciones As DataTable) As String
        Try
            Dim vBody As String = ""
            Dim vDef As String = ""
            Dim Etiqueta As String = ""

            Dim vSql As New TQuery(_Transaccion.Conexion)

            vSql.Selected(New TField("A", "Email_Seccion", "Seccion"))
            vSql.Selected(New TField("A", "Email_Posicion", "Posicion"))
            vSql.Selected(New TField("A", "Email_Html", "Html"))
            vSql.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))

            vSql.From(New TFrom("EsquemaEmail", "A", True))

            ' Sections below 4 are taken here, which does not overlap with the section range read
            ' by ConstruirHTML_PedEsp.
            vSql.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(4))
            vSql.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Menor, New TValue(4))

            vSql.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            vSql.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If vSql.Open Then

                If vSql.RowCount > 0 Then

                    For Each vFilaHtml As DataRow In vSql.Data.Rows

                        vDef = vFilaHtml.Item("Html")
                        Dim vSeccion As Integer = vFilaHtml.Item("Seccion")
                        Dim vPosicion As Integer = vFilaHtml.Item("Posicion")

                        Select Case vSeccion
                            Case TSeccion_Email.Titulo
                                ' Etiquetas may list several tags separated by "|". Each tag is
                                ' matched case-insensitively, but it is replaced using its stored
                                ' spelling, so a tag written with different case in Html stays in
                                ' place.
                                If vFilaHtml.Item("Etiquetas") <> "" Then
                                    Dim vEtiq() As String = vFilaHtml.Item("Etiquetas").ToString.Split("|")

                                    For Each Etiqueta In vEtiq

                                        Dim vEtq As String = Etiqueta.ToUpper()

                                        Select Case vEtq
                                            Case "[TITULO]"
                                                vDef = vDef.Replace(Etiqueta, _TituloHtml)

                                            Case "[EMPRESA]"
                                                vDef = vDef.Replace(Etiqueta, _EmpresaNombre)

                                            Case "[LBL_ORDEN]"
                                                vDef = vDef.Replace(Etiqueta, "Número de Orden Exterior")

                                            Case "[SLOGAN]"
                                                vDef = vDef.Replace(Etiqueta, _Empresa_Slogan)

                                            Case "[EMAIL]"
                                                vDef = vDef.Replace(Etiqueta, _ProvEmail)

                                            Case "[ORDEN]"
                                                vDef = vDef.Replace(Etiqueta, _DocumentoActual)

                                            Case "[LBL_PROVEEDOR]"
                                                vDef = vDef.Replace(Etiqueta, "Proveedor")

                                            Case "[PROVEEDOR]"
                                                vDef = vDef.Replace(Etiqueta, _ProveedorActual)

                                            Case "[LBL_FECHA]"
                                                vDef = vDef.Replace(Etiqueta, "Fecha")

                                            Case "[FECHA]"
                                                ' Now is turned into text through implicit
                                                ' conversion, so the date format follows the current
                                                ' culture.
                                                vDef = vDef.Replace(Etiqueta, Now)

                                            Case "[LBL_DESCUENTO]"
                                                vDef = vDef.Replace(Etiqueta, "Descuento")

                                            Case "[DESCUENTO]"
                                                vDef = vDef.Replace(Etiqueta, _DescTotal)

                                            Case "[LBL_DIRECCION]"
                                                vDef = vDef.Replace(Etiqueta, "Dirección")

                                            Case "[DIRECCION]"
                                                vDef = vDef.Replace(Etiqueta, _EmpresaDireccion)

                                            Case "[LBL_ENVIO]"
                                                vDef = vDef.Replace(Etiqueta, "Envio")

                                            Case "[ENVIO]"
                                                vDef = vDef.Replace(Etiqueta, _Dir_Entrega)

                                            Case "[INSTRUCCIONES]"
                                                vDef = vDef.Replace(Etiqueta, "Instrucciones para envío y entrega")
                                        End Select

                                    Next

                                End If

                                vBody = vBody + vDef + vbCr

                            Case TSeccion_Email.Detalle
                                ' vHtml starts as the raw template; a Detalle position that none
                                ' of the cases below matches adds nothing to the body.
                                Dim vHtml As String = vDef
                                Select Case vPosicion
                                    Case TPosicionEmail.Inst_Inicio
                                        ' Emits one fragment per instruction row, restarting from
                                        ' the template each time; an empty instruction table adds
                                        ' nothing.
                                        For Each vFila As DataRow In pInstrucciones.Rows
                                            vHtml = vDef
                                            vHtml = vHtml.Replace("[NUM_INS]", vFila.Item("Inst_Id"))
                                            vHtml = vHtml.Replace("[INSTRUCCION]", vFila.Item("Inst_Texto"))
                                            vBody = vBody + vHtml + vbCr
                                        Next

                                    Case TPosicionEmail.Inicio
                                        vHtml = vHtml.Replace("[LBL_CANTIDAD]", "Cantidad")
                                        vHtml = vHtml.Replace("[LBL_CODIGO]", "Codigo")
                                        vHtml = vHtml.Replace("[LBL_NOMBRE]", "Nombre")
                                        vBody = vBody + vHtml + vbCr

                                    Case TPosicionEmail.Detalle
                                        ' Item rows are numbered from 1 in table order, so three
                                        ' rows get 1, 2 and 3.
                                        Dim vNum As Integer = 1
                                        For Each vFila As DataRow In pTabla.Rows
                                            vHtml = vDef
                                            vHtml = vHtml.Replace("[NUM]", vNum)
                                            ' The quantity gets digit grouping and two decimals;
                                            ' 1234.5 becomes "1,234.50" in a culture with comma
                                            ' grouping and a dot decimal separator.
                                            vHtml = vHtml.Replace("[CANTIDAD]", Format(CDbl(vFila.Item("Cantidad")), "###,##0.00"))
                                            vHtml = vHtml.Replace("[CODIGO]", vFila.Item("Articulo"))
                                            vHtml = vHtml.Replace("[NOMBRE]", vFila.Item("Articulo_Nombre"))
                                            vNum = vNum + 1
                                            vBody = vBody + vHtml + vbCr
                                        Next
                                End Select

                            ' Closing fragments are appended without any tag replacement.
                            Case TSeccion_Email.Pie
                                vBody = vBody + vDef + vbCr
                        End Select

                    Next
                End If

                ' As in the special-order routine, an empty body here may also come from a query
                ' that ran successfully but found no templates.
                Return vBody
            Else
                ' Query failures are logged under the fixed label "EnviarEmail" instead of an
                ' exception source.
                Metodos.Save_Msg(Me, vSql.MSG_Error, "EnviarEmail")
                _MsgError = vSql.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
#End Region

End Class
