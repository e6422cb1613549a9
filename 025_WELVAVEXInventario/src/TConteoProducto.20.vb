Imports WELVAVEX.AccesoTablas.TAccesos
Imports WELVAVEX.AccesoTablas.TEnumeradores
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports System.Math
Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region " Funciones Privadas "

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

            ' Only the second top-level node is scanned, so the filter elements must sit under a
            ' root that follows one leading node, such as the XML declaration. If there is no
            ' second node, the loop throws and the function returns False.
            For Each xmlNod1 As System.Xml.XmlNode In xmlDoc.ChildNodes(1)
                ' Each element is read by its first attribute only, whatever that attribute is
                ' called.
                Dim xmlAtr As System.Xml.XmlNamedNodeMap = xmlNod1.Attributes
                Select Case xmlNod1.Name
                    Case "Empresa"
                        ' Values are converted implicitly. Text that does not convert throws, and
                        ' the function returns False. Parameters assigned before that point keep
                        ' their new values. Elements that are absent leave the caller's values
                        ' unchanged.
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
                        ' Repeated Artículo elements build a comma list. For example, "A1" then
                        ' "B2" gives "A1,B2". A non-empty value passed in is appended to, not
                        ' replaced.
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
    ''' A missing stock record returns 0, which cannot be told apart from a real zero cost.
    ''' Exceptions are not caught here and reach the caller.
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
    ''' An empty string means any of three cases: no header row, a failed query or an exception.
    ''' Callers cannot tell them apart.
    ''' </summary>
    Private Function ValidaEstado_Conteo() As String

        Try
            Dim _with1 As New TQuery(_Transaccion.Conexion)
            _with1.Selected(New TField("A", "Conteo_Estado"))
            _with1.From(New TFrom("INV_Conteo_Encabezado", "A", True))
            _with1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _with1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _with1.Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            _with1.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _with1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))

            If _with1.Open Then
                If _with1.RowCount > 0 Then
                    Return CStr(_with1.Data.Rows(0).Item("Conteo_Estado"))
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
    ''' Sets final stock from warehouse firm stock and cost from the branch record, for saved ("GU")
    ''' lines only. A line with no matching warehouse or branch row fails the join conditions and is
    ''' left unchanged.
    ''' </summary>
    Private Function Actualizar_ExistenciaFinal() As Boolean
        Try

            Dim _with1 As New TUpdate(_Transaccion.Conexion)
            _with1.Table = "INV_Conteo_Detalle"
            _with1.SetValue("Detalle_Existencia_Final", New TField("A", "AxB_Existencia_Firme"))
            _with1.SetValue("Detalle_Costo_Actual", New TField("S", "AxS_Costo_Actual"))
            _with1.From(New TFrom("INV_Conteo_Detalle", "C", True))
            ' Warehouse stock is matched on company, branch, warehouse and article.
            _with1.From(New TFrom("Articulo_X_Bodega", "A", True))
            _with1.From(New TFrom("Articulo_X_Sucursal", "S", True))
            _with1.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _with1.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _with1.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _with1.Where(New TField("C", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            _with1.Where(New TField("C", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            _with1.Where(New TField("C", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))
            _with1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            _with1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
            _with1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("C", "Bodega_id"))
            _with1.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

            ' Branch stock has no warehouse column, so it is matched through the warehouse row on
            ' company, branch and article.
            _with1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            _with1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            _with1.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("S", "Articulo_id"))

            If _with1.Execute = False Then Throw New Exception(_with1.MSG_Error)

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_ExistenciaFinal")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' If DataMatrix is missing or empty, nothing is written and the result is still True.
    ''' </summary>
    Private Function Insertar_Conteo_Detalle_Lote(ByVal pUsuarioId As Integer) As Boolean
        Try
            If _Data.Tables.Contains("DataMatrix") AndAlso _Data.Tables("DataMatrix").Rows.Count > 0 Then
                Dim _with1 As New TInsert(_Transaccion.Conexion)
                For Each _with3 As Data.DataRow In _Data.Tables("DataMatrix").Rows
                    ' One insert object is reused, so it is cleared for each row to stop the
                    ' previous row's columns carrying over.
                    _with1.Clear()
                    _with1.Table = "Inv_Conteo_Detalle_Lote"
                    _with1.Into("Emp_Id", New TValue(_Cols.Emp_id))
                    _with1.Into("Suc_id", New TValue(_Cols.Suc_id))
                    _with1.Into("Bodega_id", New TValue(_Cols.Bodega_id))
                    _with1.Into("Conteo_Tipo", New TValue(_Cols.Tipo))
                    _with1.Into("Conteo_id", New TValue(_Cols.Conteo_id))
                    _with1.Into("Articulo_id", New TValue(_with3("Articulo_id")))
                    _with1.Into("Lote_Numero", New TValue(_with3("Lote")))
                    _with1.Into("Lote_Cantidad", New TValue(_with3("Cantidad")))
                    _with1.Into("Lote_Vence", New TValue(_with3("Vence")))
                    ' Parsing and reformatting drops the time part and keeps only the date. Both
                    ' steps use the current culture. A null or empty value makes Date.Parse throw,
                    ' which stops the whole batch.
                    Dim _Fecha As Date = CDate(Date.Parse(_with3("Fecha_Vencimiento").ToString).ToShortDateString)
                    _with1.Into("Lote_Fecha_Vencimiento", New TValue(_Fecha))
                    _with1.Into("Usuario_Id", New TValue(pUsuarioId))
                    _with1.Into("Fecha_Actualizacion", New TValue(Now))
                    ' Stops at the first failed row. Rows before it have already been executed.
                    If _with1.Execute = False Then
                        Throw New Exception("Insertar_Conteo_Detalle_Lote " & _with1.MSG_Error & " " & _with1.SQL)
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
    ''' An empty article id deletes every lot row of the count. Otherwise only that article's rows
    ''' are deleted.
    ''' </summary>
    Private Function Eliminar_Conteo_Detalle_Lote(Optional ByVal pArticulo_Id As String = "") As Boolean
        Try
            Dim _with1 As New TDelete(_Transaccion.Conexion)
            _with1.Table = "Inv_Conteo_Detalle_Lote"
            _with1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _with1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _with1.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _with1.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            _with1.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            If pArticulo_Id <> "" Then
                _with1.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End If
            If _with1.Execute = False Then
                Throw New Exception("Eliminar_Conteo_Detalle_Lote " & _with1.MSG_Error & " " & _with1.SQL)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Private Function Consultar_Conteo_Detalle_Lote() As Data.DataTable
        Try
            Dim _with1 As New TQuery(_Transaccion.Conexion)
            _with1.Selected(New TField("A", "Articulo_id"))
            ' These aliases match the DataMatrix column names read by
            ' Insertar_Conteo_Detalle_Lote, so a result can be written back in the same shape.
            _with1.Selected(New TField("A", "Lote_Numero", "Lote"))
            _with1.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            _with1.Selected(New TField("A", "Lote_Vence", "Vence"))
            _with1.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            _with1.From(New TFrom("Inv_Conteo_Detalle_Lote", "A", True))
            _with1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _with1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _with1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _with1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            _with1.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            If _with1.Open Then
                _with1.Data.TableName = "ConteoDetalleLote"
                Return _with1.Data
            Else
                ' Failure is only logged, and _MsgError is left unchanged. The caller receives
                ' Nothing in both error paths.
                Save_Msg(Me, _with1.MSG_Error, "Consultar_Conteo_Detalle_Lote")
                Return Nothing
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Consultar_Conteo_Detalle_Lote")
            Return Nothing
        End Try
    End Function


#End Region


End Class
