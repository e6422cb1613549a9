' Builds the HTML body of a local-order email from template rows stored in the EsquemaEmail table.
' Each of the two functions reads the rows of one email type, ordered by section and then by
' position, and joins them in that order. Section 1 rows get their pipe-separated tags replaced
' with class fields or fixed Spanish labels. Detail rows are repeated once per row of the
' DataTable passed in, and section 3 rows are appended unchanged. On a failed query or an
' exception the error is logged through Save_Msg, copied to _MsgError, and an empty string is
' returned.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TOrdenLocal
    Inherits TManagerTable
#Region "Variables Locales"

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Uses the TTipo_Email.Orden_Local_1 template. pTabla must supply the columns Cantidad,
    ''' Articulo, Codigo_Parte and Articulo_Nombre, because every section 2 row reads all four for
    ''' each detail row.
    ''' </summary>
    Private Function ConstruirHTML3(ByVal pTabla As DataTable) As String
        Try
            Dim mHTML As String = ""
            Dim mLine As String = ""
            Dim mEtiqueta As String = ""
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Email_Seccion", "Seccion"))
            cmd.Selected(New TField("A", "Email_Posicion", "Posicion"))
            cmd.Selected(New TField("A", "Email_Html", "Html"))
            cmd.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            cmd.From(New TFrom("EsquemaEmail", "A"))
            cmd.Where(New TField("A", "Email_Tipo"), , New TValue(TTipo_Email.Orden_Local_1))
            ' The result is built by plain concatenation in row order, so these two sorts decide
            ' the layout: lower section numbers come first, and rows within a section follow their
            ' position.
            cmd.OrdenBy("A", "Email_Seccion")
            cmd.OrdenBy("A", "Email_Posicion")
            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    '==========================================================================================================
                    For Each Fila As DataRow In cmd.Data.Rows
                        ' CStr on a DBNull Html value throws, which lands in the Catch and makes
                        ' the whole result an empty string.
                        mLine = CStr(Fila("Html"))
                        Dim mSeccion As Integer = CInt(Fila("Seccion"))
                        Dim mPosicion As Integer = CInt(Fila("Posicion"))
                        Select Case mSeccion
                            Case 1
                                'Reemplazar las etiquetas
                                If Fila("Etiquetas") <> "" Then
                                    ' Each stored tag text is used as-is in Replace, while the
                                    ' Case match uses ToUpper. A stored "[titulo]" therefore
                                    ' matches [TITULO] but replaces only the lowercase text in the
                                    ' line. Tags with no matching Case stay in the output.
                                    Dim Array() As String = Fila("Etiquetas").ToString.Split("|"c)
                                    For Each Item As String In Array
                                        mEtiqueta = Item
                                        Select Case Item.ToUpper
                                            Case "[TITULO]" : mLine = mLine.Replace(mEtiqueta, _TituloHtml)
                                            ' The branch name is appended after two spaces.
                                            ' Company "X" and branch "Y" become "X  Suc.: Y".
                                            Case "[EMPRESA]" : mLine = mLine.Replace(mEtiqueta, _EmpresaNombre & "  Suc.: " & _SucursalActual)
                                            Case "[LBL_ORDEN]" : mLine = mLine.Replace(mEtiqueta, "Número de Orden Local")
                                            Case "[NUMERO_ORDEN]" : mLine = mLine.Replace(mEtiqueta, CStr(_DocumentoActual))
                                            Case "[LBL_PO]" : mLine = mLine.Replace(mEtiqueta, "P.O.")
                                            Case "[PO]" : mLine = mLine.Replace(mEtiqueta, _PO)
                                            Case "[LBL_TELEFONO]" : mLine = mLine.Replace(mEtiqueta, "Teléfono")
                                            Case "[TELEFONO]" : mLine = mLine.Replace(mEtiqueta, _SucTelefono)
                                            Case "[LBL_PROV]" : mLine = mLine.Replace(mEtiqueta, "Proveedor")
                                            Case "[PROVEEDOR]" : mLine = mLine.Replace(mEtiqueta, _ProveedorActual)
                                            Case "[LBL_AGENCIA]" : mLine = mLine.Replace(mEtiqueta, "Agencia")
                                            Case "[AGENCIA]" : mLine = mLine.Replace(mEtiqueta, _AgenciaActual)
                                            Case "[EMAIL]" : mLine = mLine.Replace(mEtiqueta, _SucEmail)
                                            Case "[LBL_DIRECCION]" : mLine = mLine.Replace(mEtiqueta, "Dirección")
                                            Case "[LBL_FECHA]" : mLine = mLine.Replace(mEtiqueta, "Fecha")
                                            ' Today's date is rebuilt with no time part and
                                            ' formatted with two-digit day and month.
                                            Case "[FECHA]" : mLine = mLine.Replace(mEtiqueta, Format(New Date(Now.Year, Now.Month, Now.Day), "dd/MM/yyyy"))
                                            Case "[LBL_CANTIDAD]" : mLine = mLine.Replace(mEtiqueta, "Cantidad")
                                            Case "[LBL_CODIGO]" : mLine = mLine.Replace(mEtiqueta, "Código")
                                            Case "[LBL_CODIGO_PARTE]" : mLine = mLine.Replace(mEtiqueta, "Código Parte")
                                            Case "[LBL_NOMBRE]" : mLine = mLine.Replace(mEtiqueta, "Nombre")
                                            Case "[OBSERVACIONES]" : mLine = mLine.Replace(mEtiqueta, _Observacion)
                                            Case "[CONTACTO]" : mLine = mLine.Replace(mEtiqueta, _Contacto)
                                            Case "[LBL_DIR_ENVIO]" : mLine = mLine.Replace(mEtiqueta, "Dirección Envío")
                                            Case "[DIR_ENVIO]" : mLine = mLine.Replace(mEtiqueta, _Dir_Envio)
                                        End Select
                                    Next
                                End If
                                ' Each template line ends with a lone carriage return (vbCr), not
                                ' CR+LF.
                                mHTML &= mLine & vbCr
                            ' The section 2 template line stays intact in mLine and is copied for
                            ' every detail row, so each row's placeholders are filled fresh. The
                            ' tag list is not consulted here; the placeholders are fixed. An empty
                            ' pTabla produces no detail lines.
                            Case 2 'Detalle
                                Dim mLine2 As String = mLine
                                Dim mNum As Integer = 1
                                For Each FilaD As DataRow In pTabla.Rows
                                    mLine2 = mLine
                                    ' mNum numbers the detail rows from 1. Three rows give [NUM]
                                    ' values 1, 2 and 3.
                                    mLine2 = mLine2.Replace("[NUM]", CStr(mNum))
                                    ' Cantidad must convert to Double. The format gives at least
                                    ' one integer digit and two decimals: 1234.5 becomes
                                    ' "1,234.50" and 0 becomes "0.00", with the current culture's
                                    ' separators.
                                    mLine2 = mLine2.Replace("[CANTIDAD]", Format(CDbl(FilaD("Cantidad")), "###,##0.00"))
                                    mLine2 = mLine2.Replace("[CODIGO]", CStr(FilaD("Articulo")))
                                    mLine2 = mLine2.Replace("[CODIGO_PARTE]", CStr(FilaD("Codigo_Parte")))
                                    mLine2 = mLine2.Replace("[NOMBRE]", CStr(FilaD("Articulo_Nombre")))
                                    mNum = mNum + 1
                                    mHTML &= mLine2 & vbCr
                                Next
                            ' Section 3 rows are appended without any replacement. A row in any
                            ' section other than 1 to 3 matches no Case and is left out of the
                            ' HTML.
                            Case 3
                                mHTML &= mLine & vbCr
                        End Select

                    Next
                    '==========================================================================================================

                End If
                ' When the query succeeds but finds no template rows, mHTML is still empty, so the
                ' caller gets the same empty string as on failure.
                Return mHTML
            Else
                ' A failed query is logged under the source "EnviarEmail", and its message is kept
                ' in _MsgError for the caller.
                Save_Msg(Me, cmd.MSG_Error, "EnviarEmail")
                _MsgError = cmd.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            ' A missing column, or a DBNull value that cannot be cast, ends up here, logged with
            ' the exception's own source.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses email type 4. Section 2 is split further by position: position 1 gives two instruction
    ''' lines, position 2 gives the column headings, and position 3 gives one line per pTabla row.
    ''' </summary>
    Private Function ConstruirHTML2(ByVal pTabla As DataTable) As String
        Try
            Dim mHTML As String = ""
            Dim mLine As String = ""
            Dim mEtiqueta As String = ""
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Email_Seccion", "Seccion"))
            cmd.Selected(New TField("A", "Email_Posicion", "Posicion"))
            cmd.Selected(New TField("A", "Email_Html", "Html"))
            cmd.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            cmd.From(New TFrom("EsquemaEmail", "A"))
            cmd.Where(New TField("A", "Email_Tipo"), , New TValue(4))
            ' The second filter, using the Menor operator, restricts the read to sections below 4,
            ' matching the three sections handled in the loop.
            cmd.Where(New TField("A", "Email_Seccion"), OperadoresFiltros.Menor, New TValue(4))
            cmd.OrdenBy("A", "Email_Seccion")
            cmd.OrdenBy("A", "Email_Posicion")
            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    '==========================================================================================================
                    For Each Fila As DataRow In cmd.Data.Rows
                        mLine = CStr(Fila("Html"))
                        Dim mSeccion As Integer = CInt(Fila("Seccion"))
                        Dim mPosicion As Integer = CInt(Fila("Posicion"))
                        Select Case mSeccion
                            Case 1
                                'Reemplazar las etiquetas
                                If Fila("Etiquetas") <> "" Then
                                    Dim Array() As String = Fila("Etiquetas").ToString.Split("|"c)
                                    For Each Item As String In Array
                                        mEtiqueta = Item
                                        Select Case Item.ToUpper
                                            Case "[TITULO]" : mLine = mLine.Replace(mEtiqueta, _TituloHtml)
                                            ' Unlike ConstruirHTML3, the company name is inserted
                                            ' without the branch suffix.
                                            Case "[EMPRESA]" : mLine = mLine.Replace(mEtiqueta, _EmpresaNombre)
                                            Case "[LBL_ORDEN]" : mLine = mLine.Replace(mEtiqueta, "Número de Orden Local")
                                            Case "[SLOGAN]" : mLine = mLine.Replace(mEtiqueta, _Empresa_Slogan)
                                            ' [EMAIL] is filled with _ProvAgenciaEmail here, while
                                            ' ConstruirHTML3 uses the branch email.
                                            Case "[EMAIL]" : mLine = mLine.Replace(mEtiqueta, _ProvAgenciaEmail)
                                            Case "[ORDEN]" : mLine = mLine.Replace(mEtiqueta, CStr(_DocumentoActual))
                                            Case "[LBL_PROVEEDOR]" : mLine = mLine.Replace(mEtiqueta, "Proveedor")
                                            Case "[PROVEEDOR]" : mLine = mLine.Replace(mEtiqueta, _ProveedorActual)
                                            Case "[LBL_FECHA]" : mLine = mLine.Replace(mEtiqueta, "Fecha")
                                            ' CStr(Now) gives the full date and time in the
                                            ' current culture's format, not the dd/MM/yyyy date
                                            ' used by ConstruirHTML3.
                                            Case "[FECHA]" : mLine = mLine.Replace(mEtiqueta, CStr(Now))
                                            Case "[LBL_DESCUENTO]" : mLine = mLine.Replace(mEtiqueta, "Descuento")
                                            ' The discount total is converted with CStr and no
                                            ' number format, so its decimals appear as stored.
                                            Case "[DESCUENTO]" : mLine = mLine.Replace(mEtiqueta, CStr(_DescTotal))
                                            Case "[LBL_DIRECCION]" : mLine = mLine.Replace(mEtiqueta, "Dirección")
                                            Case "[DIRECCION]" : mLine = mLine.Replace(mEtiqueta, _SucDireccion)
                                            Case "[LBL_ENVIO]" : mLine = mLine.Replace(mEtiqueta, "Envio")
                                            ' [ENVIO] and [INSTRUCCIONES] are filled with fixed
                                            ' text, not with order data.
                                            Case "[ENVIO]" : mLine = mLine.Replace(mEtiqueta, "Algún envio")
                                            Case "[INSTRUCCIONES]" : mLine = mLine.Replace(mEtiqueta, "Instrucciones para envío y entrega")
                                        End Select
                                    Next
                                End If
                                mHTML &= mLine & vbCr
                            Case 2 'Instrucciones
                                Dim mLine2 As String = mLine
                                Select Case mPosicion
                                    ' A position 1 row is written twice from the same template,
                                    ' numbered "1" and "2". mLine2 is reset to mLine between the
                                    ' copies so that the second copy still has its placeholders.
                                    Case 1
                                        mLine2 = mLine2.Replace("[NUM_INS]", "1")
                                        mLine2 = mLine2.Replace("[INSTRUCCION]", "INSTRUCCION NUMERO 1")
                                        mHTML &= mLine2 & vbCr
                                        mLine2 = mLine
                                        mLine2 = mLine2.Replace("[NUM_INS]", "2")
                                        mLine2 = mLine2.Replace("[INSTRUCCION]", "INSTRUCCION NUMERO 2")
                                        mHTML &= mLine2 & vbCr
                                    Case 2 'Detalle
                                        ' The heading labels are filled directly, even though they
                                        ' are not listed in the row's tags.
                                        mLine2 = mLine2.Replace("[LBL_CANTIDAD]", "Cantidad")
                                        mLine2 = mLine2.Replace("[LBL_CODIGO]", "Codigo")
                                        mLine2 = mLine2.Replace("[LBL_NOMBRE]", "Nombre")
                                        mHTML &= mLine2 & vbCr
                                    ' Works like the detail block of ConstruirHTML3 but leaves out
                                    ' Codigo_Parte, so pTabla only needs Cantidad, Articulo and
                                    ' Articulo_Nombre here. Section 2 rows at any position other
                                    ' than 1 to 3 are dropped.
                                    Case 3 'Detalle
                                        Dim mNum As Integer = 1
                                        For Each FilaD As DataRow In pTabla.Rows
                                            mLine2 = mLine
                                            mLine2 = mLine2.Replace("[NUM]", CStr(mNum))
                                            mLine2 = mLine2.Replace("[CANTIDAD]", Format(CDbl(FilaD("Cantidad")), "###,##0.00"))
                                            mLine2 = mLine2.Replace("[CODIGO]", CStr(FilaD("Articulo")))
                                            mLine2 = mLine2.Replace("[NOMBRE]", CStr(FilaD("Articulo_Nombre")))
                                            mNum = mNum + 1
                                            mHTML &= mLine2 & vbCr
                                        Next
                                End Select
                            ' Closing rows are appended unchanged. Section 4 and above were
                            ' already excluded by the query.
                            Case 3
                                mHTML &= mLine & vbCr
                        End Select

                    Next
                    '==========================================================================================================
                End If
                ' Returns an empty string when type 4 has no rows below section 4.
                Return mHTML
            Else
                ' Same error path as ConstruirHTML3, logged under the source "EnviarEmail".
                Save_Msg(Me, cmd.MSG_Error, "EnviarEmail")
                _MsgError = cmd.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function
#End Region

End Class
