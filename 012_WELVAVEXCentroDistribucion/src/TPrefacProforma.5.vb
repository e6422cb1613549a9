' Manages prefactura and proforma records on top of TManagerTable, using the shared transaction
' connection, the `_Data` DataSet, the `_Cols` record and `_MsgError`. It can fetch the most
' recently updated web prefactura article, load a header row into `_Cols` (with Tipo choosing
' which extra columns are read), and compute the next document id per company and branch. It can
' mark a proforma header as used or restored and link a repair to a prefactura. It can also render
' a notification email from template rows and send it. The link updates write whatever
' `_Cols.Prefactura_Id` holds at call time, so it has to be assigned before them, and `_DtDetalle`
' and the total fields must be filled before the email is built.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES


Partial Public Class TPrefacProforma
    Inherits TManagerTable


#Region "Propiedades"

#End Region

#Region "Busqueda de información"


    ''' <summary>
    ''' Selects a single Articulo_Id from Pv_Prefactura_Web for the company, branch, user and client
    ''' in `_Cols`. On success the result table is renamed after its source and added to `_Data`. A
    ''' True result does not mean a row was found: with no matching rows the added table is empty.
    ''' Query failures and exceptions are logged, stored in `_MsgError` and returned as False.
    ''' </summary>
    Public Function PrefacProformaWeb_UltimoArticulo() As Boolean
        Try

            Dim xQry As New TQuery(_Transaccion.Conexion)

            ' Top = 1 together with the descending Fecha_Actualizacion order keeps only the most
            ' recently updated article.
            xQry.Top = 1
            xQry.Selected(New TField("A", "Articulo_Id"))
            xQry.From(New TFrom("Pv_Prefactura_Web", "A", True))
            xQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            xQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            xQry.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            xQry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            xQry.OrdenBy("A", "Fecha_Actualizacion", TipoOrden.Descendente)

            ' The table is renamed before being added so callers can find it in `_Data` by the
            ' source table name.
            If xQry.Open Then
                Me.Clear()
                xQry.Data.TableName = "Pv_Prefactura_Web"
                _Data.Tables.Add(xQry.Data)
                Return True
            Else
                Call Save_Msg(Me, xQry.MSG_Error, "PrefacProformaWeb_UltimoArticulo")
                _MsgError = xQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in `_Data` into `_Cols`. The table must hold at
    ''' least one row, or `Rows.Item(0)` throws. Each column read must exist, and the
    ''' `CInt`/`CDate`/`CStr`/`CDbl` conversions throw on DBNull, so every column used for the
    ''' current Tipo has to be non-null.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim CurrRow As DataRow

        _Cols.Initialize()

        ' Only row 0 is read; any further rows in the table are ignored.
        CurrRow = _Data.Tables(0).Rows.Item(0)

        _Cols.Emp_Id = CInt(CurrRow.Item("Emp_Id"))
        _Cols.Suc_Id = CInt(CurrRow.Item("Suc_Id"))
        _Cols.Proforma_Id = CInt(CurrRow.Item("Proforma_Id"))
        _Cols.Cliente_Id = CInt(CurrRow.Item("Cliente_Id"))
        _Cols.Usuario_Id = CInt(CurrRow.Item("Usuario_Id"))
        _Cols.Vendedor_Id = CInt(CurrRow.Item("Vendedor_Id"))
        _Cols.Fecha = CDate(CurrRow.Item("PrefacProf_Fecha"))
        _Cols.Fecha_Vencimiento = CDate(CurrRow.Item("PrefacProf_Fecha_Vencimiento"))
        _Cols.Observacion = CStr(CurrRow.Item("PrefacProf_Observacion"))
        _Cols.NotaEncabezado = CStr(CurrRow.Item("PrefacProf_Nota_Encabezado"))
        _Cols.NotaPie = CStr(CurrRow.Item("PrefacProf_Nota_Pie"))
        _Cols.Articulos = CDbl(CurrRow.Item("PrefacProf_Articulos"))
        _Cols.Costo = CDbl(CurrRow.Item("PrefacProf_Costo"))
        _Cols.Exento = CDbl(CurrRow.Item("PrefacProf_Exento"))
        _Cols.Gravado = CDbl(CurrRow.Item("PrefacProf_Gravado"))
        _Cols.Subtotal = CDbl(CurrRow.Item("PrefacProf_Subtotal"))
        _Cols.Descuento = CDbl(CurrRow.Item("PrefacProf_Descuento"))
        _Cols.Gasto = CDbl(CurrRow.Item("PrefacProf_Gasto"))
        _Cols.Impuesto = CDbl(CurrRow.Item("PrefacProf_Impuesto"))
        _Cols.Total = CDbl(CurrRow.Item("PrefacProf_Total"))
        _Cols.Costo_Bonificacion = CDbl(CurrRow.Item("PrefacProf_Costo_Bonificacion"))

        ' Only prefacturas carry an id, discount percentage, state, services and the in-use fields
        ' (En_Uso, Usuario_Usa, Fecha_Uso). Any other Tipo reads just the client name, from
        ' Proforma_Cliente instead of Prefactura_Cliente.
        If (_Cols.Tipo = tipoFactura.Prefactura) Then
            _Cols.Prefactura_Id = CType(CurrRow.Item("PrefacProf_Id"), Long)
            _Cols.Porc_Descuento = CDbl(CurrRow.Item("PrefacProf_Porc_Descuento"))
            _Cols.Estado = CStr(CurrRow.Item("PrefacProf_Estado"))
            _Cols.Servicios = CDbl(CurrRow.Item("PrefacProf_Servicios"))
            _Cols.Cliente = CStr(CurrRow.Item("Prefactura_Cliente"))
            _Cols.En_Uso = CBool(CurrRow.Item("En_Uso"))
            _Cols.Usuario_Usa = CInt(CurrRow.Item("Usuario_Usa"))
            _Cols.Fecha_Uso = CDate(CurrRow.Item("Fecha_Uso"))
        Else
            _Cols.Cliente = CStr(CurrRow.Item("Proforma_Cliente"))
        End If

        _Cols.Cliente_Ruta = CInt(CurrRow.Item("PrefacProf_Cliente_Ruta"))
        _Cols.Taller_Id = CInt(CurrRow.Item("Taller_Id"))
        _Cols.Reparacion_Id = CInt(CurrRow.Item("Reparacion_Id"))
        _Cols.Identificacion_Id = CStr(CurrRow.Item("Identificacion_Id"))
        _Cols.Exonera_Tipo = CStr(CurrRow.Item("PrefacProf_Exonera_Tipo"))
        _Cols.Exonera_NumDoc = CStr(CurrRow.Item("PrefacProf_Exonera_NumDoc"))
        _Cols.Exonera_Nombre = CStr(CurrRow.Item("PrefacProf_Exonera_Nombre"))
        _Cols.Exonera_Fecha = CDate(CurrRow.Item("PrefacProf_Exonera_Fecha"))
        _Cols.Exonera_Porcentaje = CDbl(CurrRow.Item("PrefacProf_Exonera_Porcentaje"))

        CurrRow = Nothing

    End Sub

    ''' <summary>
    ''' Returns MAX(id)+1 within the company and branch in `_Cols`. The table and column names are
    ''' derived from the enum name of Tipo. For example, with Tipo = Prefactura it queries
    ''' MAX(Prefactura_Id) in PV_Prefactura_Encabezado; a maximum of 41 yields 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim NextVal As Object
        Dim xSQL As New TQuery(_Transaccion.Conexion)

        xSQL.Selected(New TMax(New TField("A", _Cols.Tipo.ToString & "_Id"), "Maximo"))
        ' Building the table name from `Tipo.ToString` means each Tipo value needs a matching
        ' `PV_<name>_Encabezado` table with a `<name>_Id` column.
        xSQL.From(New TFrom("PV_" & _Cols.Tipo.ToString & "_Encabezado", "A", True))
        xSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        xSQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        If xSQL.Open Then
            ' MAX over no rows comes back as NULL, so the first document of a company and branch
            ' gets id 1.
            If IsDBNull(xSQL.Data.Rows(0).Item("Maximo")) Then
                NextVal = 1
            Else
                NextVal = xSQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises an error instead of yielding a number.
            _MsgError = xSQL.MSG_Error
            Call Save_Msg(Me, _MsgError, "GetNext_Identity")
            Throw New Exception(_MsgError)
        End If

        Return CType(NextVal, Long)

    End Function

    ''' <summary>
    ''' Returns a linked proforma header to state "AP" and clears its Prefactura_Id to 0, keyed by
    ''' company, branch and Proforma_Id. It undoes what Actualizar_Proforma_Encabezado writes.
    ''' Exceptions set `_MsgError` and return False without logging.
    ''' </summary>
    Private Function Restaurar_Proforma_Encabezado() As Boolean

        Try
            ' A Proforma_Id of zero or less means no proforma is linked, so the method reports
            ' success without touching the database.
            If _Cols.Proforma_Id > 0 Then


                Dim xTrans As New TUpdate(_Transaccion.Conexion)

                xTrans.Table = "PV_Proforma_Encabezado"
                xTrans.SetValue("Proforma_Estado", New TValue("AP"))
                xTrans.SetValue("Prefactura_Id", New TValue(0))
                xTrans.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                xTrans.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                xTrans.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proforma_Id))

                If xTrans.Execute Then
                    Return True
                Else
                    _MsgError = xTrans.MSG_Error
                    Save_Msg(Me, _MsgError, "Aplicar_Proforma")
                    Return False
                End If

            Else
                Return True
            End If

        Catch ex As Exception

            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Marks the linked proforma header as "UT" and stores the current Prefactura_Id on it. The
    ''' same `Proforma_Id &gt; 0` guard applies, so a prefactura without a proforma returns True at
    ''' once.
    ''' </summary>
    Private Function Actualizar_Proforma_Encabezado() As Boolean

        Try
            If _Cols.Proforma_Id > 0 Then


                Dim xTrans As New TUpdate(_Transaccion.Conexion)

                xTrans.Table = "PV_Proforma_Encabezado"
                xTrans.SetValue("Proforma_Estado", New TValue("UT"))
                ' The value written is whatever `_Cols.Prefactura_Id` holds now. If it has not
                ' been assigned yet, the proforma is linked to the wrong id.
                xTrans.SetValue("Prefactura_Id", New TValue(_Cols.Prefactura_Id))
                xTrans.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                xTrans.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                xTrans.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proforma_Id))

                If xTrans.Execute Then
                    Return True
                Else
                    _MsgError = xTrans.MSG_Error
                    Save_Msg(Me, _MsgError, "Aplicar_Proforma")
                    Return False
                End If

            Else
                Return True
            End If

        Catch ex As Exception

            _MsgError = ex.Message
            Return False

        End Try

    End Function

#End Region

#Region "Manejo de EMails de notificacion"

    ''' <summary>
    ''' Sends `pBody` as an HTML email from the branch address `_SucEmail` to the billing-manager
    ''' address in the branch parameters, using `_TituloHtml` as the subject. The general parameters
    ''' configure the email sender. On a send failure the sender's message goes to `_MsgError` and
    ''' False is returned.
    ''' </summary>
    Private Function Enviar_Email(ByVal pBody As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean

        Dim xGRL As New TParametrosGeneral(_Transaccion.Conexion)
        Dim xSUC As New TParametrosSucursal(_Transaccion.Conexion)

        xGRL.Load()
        ' `pEmp_Id` and `pSuc_Id` choose which branch's parameter row supplies the recipient; they
        ' can differ from the ids in `_Cols`.
        xSUC.Load(pEmp_Id, pSuc_Id)

        Dim xEmail As New WELVAVEX.Comunicacion.TEmail(xGRL.Param)
        Dim xCol As TRegEmail

        xCol = xEmail.Col

        With xCol
            .From = _SucEmail
            ._To = xSUC.Param.Email_Encargado_Facturacion
            .Format = EmailFormat.HTML
            .Body = pBody
            .Subject = _TituloHtml
        End With

        If Not xEmail.Send Then
            _MsgError = xEmail.MsgError
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Renders the email body from EsquemaEmail template rows of type `_Esquema_Email_Prefactura`,
    ''' ordered by section and then position. Each row's Html fragment is filled in and appended
    ''' followed by vbCr. Rows whose section matches none of the Case values add nothing. A failed
    ''' query or an exception logs the error, sets `_MsgError` and returns an empty string.
    ''' </summary>
    Private Function Construir_HTML(ByVal pTabla As DataTable) As String

        Try
            Dim result As String = ""
            Dim result1 As String = ""
            Dim xEtiqueta As String = ""
            Dim xqry As New TQuery(_Transaccion.Conexion)

            xqry.Selected(New TField("A", "Email_Seccion", "Seccion"))
            xqry.Selected(New TField("A", "Email_Posicion", "Posicion"))
            xqry.Selected(New TField("A", "Email_Html", "Html"))
            xqry.Selected(New TField("A", "Email_Etiquetas", "Etiquetas"))
            xqry.From(New TFrom("EsquemaEmail", "A", True))
            xqry.Where(New TField("A", "Email_Tipo"), OperadoresFiltros.Igual, New TValue(_Esquema_Email_Prefactura))
            xqry.OrdenBy("A", "Email_Seccion", TipoOrden.Ascendente)
            xqry.OrdenBy("A", "Email_Posicion", TipoOrden.Ascendente)

            If xqry.Open Then
                If xqry.RowCount > 0 Then
                    ' Header and footer fragments are emitted once per template row. A detail
                    ' fragment is repeated once per row of `pTabla`, so an empty table drops the
                    ' detail section entirely.
                    For Each Fila As DataRow In xqry.Data.Rows

                        result1 = CType(Fila.Item("Html"), String)

                        Dim xSeccion As Integer = CType(Fila.Item("Seccion"), Integer)
                        Dim xPosicion As Integer = CType(Fila.Item("Posicion"), Integer)

                        Select Case xSeccion
                            Case TSeccion_Email.Encabezado

                                If Fila.Item("Etiquetas") <> "" Then
                                    ' Etiquetas is a pipe-separated list of tags, for example
                                    ' `[TITULO]|[CLIENTE]`. The tag name is matched without regard
                                    ' to case, but `Replace` uses the tag text exactly as written
                                    ' in Etiquetas. Tags not listed in the Case go unreplaced.
                                    For Each xValor As String In Fila.Item("Etiquetas").ToString.Split("|")
                                        xEtiqueta = xValor
                                        Select Case xEtiqueta.ToUpper
                                            Case "[TITULO]" : result1 = result1.Replace(xEtiqueta, _TituloHtml)
                                            Case "[EMPRESA]" : result1 = result1.Replace(xEtiqueta, _EmpresaNombre)
                                            Case "[SUCURSAL]" : result1 = result1.Replace(xEtiqueta, _SucursalActual)
                                            Case "[NUMERO]" : result1 = result1.Replace(xEtiqueta, CStr(_DocumentoActual))
                                            Case "[CLIENTE]" : result1 = result1.Replace(xEtiqueta, _ClienteActual)
                                            Case "[TELEFONO]" : result1 = result1.Replace(xEtiqueta, _ClienteTelefono)
                                            Case "[EMAIL]" : result1 = result1.Replace(xEtiqueta, _ClienteEmail)
                                            ' The date is the time of rendering, formatted
                                            ' day/month/year, not a date taken from the document.
                                            Case "[FECHA]" : result1 = result1.Replace(xEtiqueta, Format(Now, "dd/MM/yyyy"))
                                            Case "[NUM_LINEAS]" : result1 = result1.Replace(xEtiqueta, CStr(_Cant_Lineas))
                                        End Select
                                    Next
                                End If

                                result = result & result1 & vbCr

                            ' `result2` is reset to the template before each row, so each line
                            ' starts from a clean copy. The placeholders here are fixed text with
                            ' this exact casing and do not come from Etiquetas.
                            Case TSeccion_Email.Detalle
                                Dim xDtRow As DataRow
                                Dim result2 As String = result1
                                Dim xNLinea As Integer = 1
                                For Each xDtRow In pTabla.Rows
                                    result2 = result1
                                    ' The item text combines the code and the name, for example
                                    ' "A100 - Tornillo".
                                    result2 = result2.Replace("[Articulo]", xDtRow("Articulo") & " - " & xDtRow("Articulo_Nombre"))
                                    result2 = result2.Replace("[Cantidad]", Format(CDbl(xDtRow.Item("Cantidad")), "###,##0.00"))
                                    result2 = result2.Replace("[PrecioUnitario]", Format(CDbl(xDtRow.Item("PrecioUnitario")), "###,###,###,##0.00"))
                                    result2 = result2.Replace("[Descuento]", Format(CDbl(xDtRow.Item("Descuento")), "###,###,###,##0.00"))
                                    result2 = result2.Replace("[Gasto]", Format(CDbl(xDtRow.Item("Gasto")), "###,###,###,##0.00"))
                                    result2 = result2.Replace("[Impuesto]", Format(CDbl(xDtRow.Item("Impuesto")), "###,###,###,##0.00"))
                                    ' The line total is recomputed as PrecioUnitario × Cantidad
                                    ' and the PrecioTotal column is not read. For example, 2 ×
                                    ' 1500.5 gives 3001, shown as "3,001.00". Because the detail
                                    ' table's columns default to String, the `CDbl` calls and this
                                    ' late-bound product parse the stored text.
                                    result2 = result2.Replace("[PrecioTotal]", Format(CDbl(xDtRow.Item("PrecioUnitario") * xDtRow.Item("Cantidad")), "###,###,###,##0.00"))
                                    xNLinea = xNLinea + 1
                                    result = result & result2 & vbCr
                                Next

                            Case TSeccion_Email.Pie
                                ' Footer tags are processed whenever Etiquetas is not
                                ' empty, including a lone tag with no separator.
                                If Fila.Item("Etiquetas").ToString <> "" Then
                                    For Each xValor As String In Fila.Item("Etiquetas").ToString.Split("|")
                                        xEtiqueta = xValor
                                        Select Case xEtiqueta.ToUpper
                                            ' The footer takes its subtotal from `_CBTotal` and
                                            ' its total from `_CNTotal`; these fields have to hold
                                            ' the document totals before rendering. With
                                            ' "###,##0.00", 1234.5 prints as "1,234.50".
                                            Case "[SUBTOTAL]" : result1 = result1.Replace(xEtiqueta, Format(_CBTotal, "###,##0.00"))
                                            Case "[DESCTOTAL]" : result1 = result1.Replace(xEtiqueta, Format(_DescTotal, "###,##0.00"))
                                            Case "[GASTO]" : result1 = result1.Replace(xEtiqueta, Format(_GastoTotal, "###,##0.00"))
                                            Case "[IMPUESTOTOTAL]" : result1 = result1.Replace(xEtiqueta, Format(_ImpuestoTotal, "###,##0.00"))
                                            Case "[TOTAL]" : result1 = result1.Replace(xEtiqueta, Format(_CNTotal, "###,##0.00"))
                                        End Select
                                    Next
                                End If
                                result = result & result1 & vbCr
                        End Select
                    Next
                End If
                ' A successful query with no template rows returns an empty string, the same
                ' result as a failure.
                Construir_HTML = result

            Else
                Call Save_Msg(Me, xqry.MSG_Error, "Enviar_Email")
                _MsgError = xqry.MSG_Error
                Construir_HTML = ""
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Construir_HTML = ""
        End Try

    End Function

    ''' <summary>
    ''' Renders from the `_DtDetalle` field rather than a parameter, so that field must be filled
    ''' with rows shaped like ConstruirTablaDetalle's table. Any exception is turned into False with
    ''' `_MsgError` set.
    ''' </summary>
    Private Function Construir_EMail(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean
        Try
            Dim xContenidoHtml As String
            xContenidoHtml = Construir_HTML(_DtDetalle)
            ' An empty HTML body from a failed build is still sent.
            Return Enviar_Email(xContenidoHtml, pEmp_Id, pSuc_Id)
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty "Detalle" table whose column names match the detail placeholders
    ''' Construir_HTML reads. No DataType is set, so every column holds strings. PrecioTotal is
    ''' present, but the renderer computes its own line total.
    ''' </summary>
    Private Function ConstruirTablaDetalle() As DataTable

        Dim xTable As DataTable
        Dim xCol As DataColumn


        xTable = New DataTable("Detalle")
        xCol = New DataColumn

        'Primera Columna
        With xCol
            .ColumnName = "Articulo"
        End With
        xTable.Columns.Add(xCol)

        'Segunda Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "Articulo_Nombre"
        End With
        xTable.Columns.Add(xCol)

        'Tercera Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "Cantidad"
        End With
        xTable.Columns.Add(xCol)

        'Cuarta Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "PrecioUnitario"
        End With
        xTable.Columns.Add(xCol)

        'Quinta Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "Descuento"
        End With
        xTable.Columns.Add(xCol)

        'Sexta Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "Gasto"
        End With
        xTable.Columns.Add(xCol)

        'Setima Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "Impuesto"
        End With
        xTable.Columns.Add(xCol)

        'Octava Columna
        xCol = New DataColumn
        With xCol
            .ColumnName = "PrecioTotal"
        End With
        xTable.Columns.Add(xCol)

        Return xTable

    End Function


#End Region

#Region "Reparacion"

    ''' <summary>
    ''' Stores the current Prefactura_Id on the Taller_Reparacion row identified by company,
    ''' workshop and repair id. Unlike the proforma updates, there is no guard for zero ids and no
    ''' branch filter. Failures set `_MsgError` and return False without logging.
    ''' </summary>
    Private Function Actualizar_Reparacion() As Boolean

        Try

            Dim xTrans As New TUpdate(_Transaccion.Conexion)

            xTrans.Table = "Taller_Reparacion"
            ' As with the proforma link, `_Cols.Prefactura_Id` must already hold the final id when
            ' this runs.
            xTrans.SetValue("Prefactura_Id", New TValue(_Cols.Prefactura_Id))
            xTrans.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            xTrans.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            xTrans.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))

            If xTrans.Execute Then
                Return True
            Else
                _MsgError = xTrans.MSG_Error
                Return False
            End If

        Catch ex As Exception

            _MsgError = ex.Message
            Return False

        End Try

    End Function

#End Region


End Class
