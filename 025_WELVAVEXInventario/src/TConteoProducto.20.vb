' Private helpers of a partial class that manages inventory count records. They parse a filter XML
' into ByRef outputs, read an article's cost, read the count header's state, refresh final stock
' and cost on saved detail lines, and insert, delete or read the count's lot rows. The database
' helpers run on _Transaccion.Conexion and filter by the _Cols keys (Emp_id, Suc_id, Bodega_id,
' Tipo, Conteo_id), so those must be set before any call. Most helpers catch errors, log them with
' Save_Msg and report failure through their return value (False, "" or Nothing) rather than
' throwing. Lot rows are written from the "DataMatrix" table in _Data and read back under the same
' column names that the insert reads.
Imports WELVAVEX.AccesoTablas.TAccesos
Imports WELVAVEX.AccesoTablas.TEnumeradores
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports System.Math
Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region " Funciones Privadas "

    ''' <summary>
    ''' Fills the ByRef outputs from the first attribute of each child of the document's second
    ''' top-level node, matched by node name. Outputs whose node is absent keep the caller's value,
    ''' and unknown node names are ignored. Attribute text is converted implicitly, so a value like
    ''' "abc" for Bodega throws and the function returns False. Outputs assigned before the failing
    ''' node keep their new values.
    ''' </summary>
    Private Function DeterminaValores_XML(ByVal pXml As String,
                                          ByRef pEmp_id As Integer,
                                          ByRef pSucursal As String,
                                          ByRef pBod_id As Integer,
                                          ByRef pProv_id As Integer,
                                          ByRef pCategoria_id As Integer,
                                          ByRef pSubcategoria_id As Integer,
                                          ByRef pCasa_id As Integer,
                                          ByRef pArticulo_id As String,
                                          ByRef pExistencia_desde As Long,
                                          ByRef pExistencia_hasta As Long,
                                          ByRef pUbicaciones As String,
                                          ByRef pTipo_TF As Integer,
                                          ByRef pValida_Existencia As Boolean,
                                          Optional ByRef pEstadoArticulo As String = "0") As Boolean
        Try
            Dim xmlDoc As New System.Xml.XmlDocument()
            xmlDoc.LoadXml(pXml)

            ' ChildNodes(1) is the root element only when something, such as an XML declaration,
            ' precedes it. If the document has a single top-level node, the indexer returns
            ' Nothing and the loop throws, which ends in the Catch.
            For Each xmlNod1 As System.Xml.XmlNode In xmlDoc.ChildNodes(1)
                Dim xmlAtr As System.Xml.XmlNamedNodeMap = xmlNod1.Attributes
                Select Case xmlNod1.Name
                    Case "Empresa"
                        pEmp_id = xmlAtr.Item(0).Value
                    Case "Bodega"
                        pBod_id = xmlAtr.Item(0).Value
                    Case "Proveedor"
                        pProv_id = xmlAtr.Item(0).Value
                    Case "Categoria"
                        pCategoria_id = xmlAtr.Item(0).Value
                    Case "Subcategoria"
                        pSubcategoria_id = xmlAtr.Item(0).Value
                    Case "Casa"
                        pCasa_id = xmlAtr.Item(0).Value
                    Case "Artículo"
                        ' Repeated Artículo nodes build a comma-separated list: values "A1" then
                        ' "B2" give "A1,B2". A non-empty value passed in by the caller is kept as
                        ' the first entry.
                        If pArticulo_id = "" Then
                            pArticulo_id = CStr(xmlAtr.Item(0).Value)
                        Else
                            pArticulo_id = pArticulo_id & "," & CStr(xmlAtr.Item(0).Value)
                        End If
                    Case "Existencia_desde"
                        pExistencia_desde = xmlAtr.Item(0).Value
                    Case "Existencia_hasta"
                        pExistencia_hasta = xmlAtr.Item(0).Value
                    Case "Sucursales"
                        pSucursal = xmlAtr.Item(0).Value
                    Case "Ubicaciones"
                        pUbicaciones = xmlAtr.Item(0).Value
                    Case "Tipo_TF"
                        pTipo_TF = xmlAtr.Item(0).Value
                    Case "ValidaExistencia"
                        ' The attribute text must convert to Boolean, or the whole parse fails.
                        pValida_Existencia = xmlAtr.Item(0).Value
                    Case "EstadoArticulo"
                        pEstadoArticulo = xmlAtr.Item(0).Value
                End Select
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the article's row in TAXBXS by the four key columns and returns its Costo_Actual. A
    ''' missing row also yields 0, so a result of 0 does not tell an absent row from a zero cost.
    ''' There is no Try here, so database errors reach the caller.
    ''' </summary>
    Private Function Determina_Costo_Actual(ByVal pEmp_Id As Integer,
                                     ByVal pSuc_Id As Integer,
                                     ByVal pBodega_Id As Integer,
                                     ByVal pArticulo_Id As String) As Double
        Dim vAxB_Costo As New TAXBXS(_Transaccion.Conexion)
        vAxB_Costo.Col.Emp_Id = pEmp_Id
        vAxB_Costo.Col.Suc_Id = pSuc_Id
        vAxB_Costo.Col.Bodega_Id = pBodega_Id
        vAxB_Costo.Col.Articulo_Id = pArticulo_Id
        If vAxB_Costo.ListKey Then
            Return vAxB_Costo.Col.Costo_Actual
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the Conteo_Estado of the header matching all five _Cols keys. Returns "" when the
    ''' query fails, finds no row or throws, so callers cannot tell those cases from an empty state.
    ''' </summary>
    Private Function ValidaEstado_Conteo() As String

        Try
            Dim sQuery As New TQuery(_Transaccion.Conexion)
            sQuery.Selected(New TField("A", "Conteo_Estado"))
            sQuery.From(New TFrom("INV_Conteo_Encabezado", "A", True))
            sQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sQuery.Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            sQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            sQuery.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))

            If sQuery.Open Then
                If sQuery.RowCount > 0 Then
                    ' Only the first matching row is read. A database null makes CStr throw, which
                    ' is logged and turned into "".
                    Return CStr(sQuery.Data.Rows(0).Item("Conteo_Estado"))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' A single UPDATE with FROM over three tables. For the current count's detail lines in state
    ''' "GU", it copies firm stock from Articulo_X_Bodega into Detalle_Existencia_Final and current
    ''' cost from Articulo_X_Sucursal into Detalle_Costo_Actual. Lines with no matching bodega or
    ''' sucursal row fail the join conditions and are left unchanged.
    ''' </summary>
    Private Function Actualizar_ExistenciaFinal() As Boolean
        Try

            Dim sUpdate As New TUpdate(_Transaccion.Conexion)
            sUpdate.Table = "INV_Conteo_Detalle"
            sUpdate.SetValue("Detalle_Existencia_Final", New TField("A", "AxB_Existencia_Firme"))
            sUpdate.SetValue("Detalle_Costo_Actual", New TField("S", "AxS_Costo_Actual"))
            sUpdate.From(New TFrom("INV_Conteo_Detalle", "C", True))
            sUpdate.From(New TFrom("Articulo_X_Bodega", "A", True))
            sUpdate.From(New TFrom("Articulo_X_Sucursal", "S", True))
            sUpdate.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sUpdate.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sUpdate.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            sUpdate.Where(New TField("C", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            sUpdate.Where(New TField("C", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            sUpdate.Where(New TField("C", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))
            ' Joins each detail line to its bodega stock row on company, sucursal, bodega and
            ' article.
            sUpdate.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            sUpdate.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
            sUpdate.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("C", "Bodega_id"))
            sUpdate.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

            ' The sucursal cost row is matched without Bodega_id, so each article takes one cost
            ' per sucursal, whatever its bodega.
            sUpdate.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            sUpdate.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            sUpdate.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("S", "Articulo_id"))

            ' Turns a failed execution into an exception, so it follows the same logging path as
            ' other errors.
            If sUpdate.Execute = False Then Throw New Exception(sUpdate.MSG_Error)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_ExistenciaFinal")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one Inv_Conteo_Detalle_Lote row per DataMatrix row, keyed to the current count. A
    ''' missing or empty DataMatrix is not an error and returns True. The first failed insert stops
    ''' the loop, and rows already inserted stay on the transaction's connection.
    ''' </summary>
    Private Function Insertar_Conteo_Detalle_Lote(ByVal pUsuarioId As Integer) As Boolean
        Try
            If _Data.Tables.Contains("DataMatrix") AndAlso _Data.Tables("DataMatrix").Rows.Count > 0 Then
                Dim sInsert As New TInsert(_Transaccion.Conexion)
                For Each Fila As Data.DataRow In _Data.Tables("DataMatrix").Rows
                    ' One TInsert is reused for every row, so Clear is needed to drop the previous
                    ' row's columns before they are added again.
                    sInsert.Clear()
                    sInsert.Table = "Inv_Conteo_Detalle_Lote"
                    sInsert.Into("Emp_Id", New TValue(_Cols.Emp_id))
                    sInsert.Into("Suc_id", New TValue(_Cols.Suc_id))
                    sInsert.Into("Bodega_id", New TValue(_Cols.Bodega_id))
                    sInsert.Into("Conteo_Tipo", New TValue(_Cols.Tipo))
                    sInsert.Into("Conteo_id", New TValue(_Cols.Conteo_id))
                    sInsert.Into("Articulo_id", New TValue(Fila("Articulo_id")))
                    sInsert.Into("Lote_Numero", New TValue(Fila("Lote")))
                    sInsert.Into("Lote_Cantidad", New TValue(Fila("Cantidad")))
                    sInsert.Into("Lote_Vence", New TValue(Fila("Vence")))
                    ' Parses the text with the current culture, then converts the short date
                    ' string back to Date, dropping any time part. A null or unparseable value
                    ' throws and the function returns False.
                    Dim _Fecha As Date = CDate(Date.Parse(Fila("Fecha_Vencimiento").ToString).ToShortDateString)
                    sInsert.Into("Lote_Fecha_Vencimiento", New TValue(_Fecha))
                    sInsert.Into("Usuario_Id", New TValue(pUsuarioId))
                    ' Stamps each row with the local time at the moment it is inserted, so rows in
                    ' one batch can differ slightly.
                    sInsert.Into("Fecha_Actualizacion", New TValue(Now))
                    If sInsert.Execute = False Then
                        Throw New Exception("Insertar_Conteo_Detalle_Lote " & sInsert.MSG_Error & " " & sInsert.SQL)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the current count's lot rows. An empty pArticulo_Id, the default, removes every lot
    ''' of the count, while a non-empty one limits the delete to that article.
    ''' </summary>
    Private Function Eliminar_Conteo_Detalle_Lote(Optional ByVal pArticulo_Id As String = "") As Boolean
        Try
            Dim sDelete As New TDelete(_Transaccion.Conexion)
            sDelete.Table = "Inv_Conteo_Detalle_Lote"
            sDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sDelete.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            sDelete.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            sDelete.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            If pArticulo_Id <> "" Then
                sDelete.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End If
            If sDelete.Execute = False Then
                Throw New Exception("Eliminar_Conteo_Detalle_Lote " & sDelete.MSG_Error & " " & sDelete.SQL)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reads the current count's lot rows, aliasing the columns to Lote, Cantidad, Vence and
    ''' Fecha_Vencimiento, which are the names Insertar_Conteo_Detalle_Lote reads from DataMatrix.
    ''' Returns Nothing on failure and logs the error, but unlike the other helpers it leaves
    ''' _MsgError unset.
    ''' </summary>
    Private Function Consultar_Conteo_Detalle_Lote() As Data.DataTable
        Try
            Dim sQuery As New TQuery(_Transaccion.Conexion)
            sQuery.Selected(New TField("A", "Articulo_id"))
            sQuery.Selected(New TField("A", "Lote_Numero", "Lote"))
            sQuery.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            sQuery.Selected(New TField("A", "Lote_Vence", "Vence"))
            sQuery.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            sQuery.From(New TFrom("Inv_Conteo_Detalle_Lote", "A", True))
            sQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            sQuery.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            sQuery.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            sQuery.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            If sQuery.Open Then
                ' Callers receive the result under the table name "ConteoDetalleLote".
                sQuery.Data.TableName = "ConteoDetalleLote"
                Return sQuery.Data
            Else
                Save_Msg(Me, sQuery.MSG_Error, "Consultar_Conteo_Detalle_Lote")
                Return Nothing
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Consultar_Conteo_Detalle_Lote")
            Return Nothing
        End Try
    End Function


#End Region


End Class
