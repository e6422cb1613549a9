' Manages header rows of inventory product counts in INV_Conteo_Encabezado, building insert,
' update, select and delete statements from the key and values held in _Cols. Insert assigns a
' fresh Conteo_id before writing. Modify and Remove first re-read the header's state through
' ListConteo and stop with an error when the row is missing or marked "AP". Remove deletes lot
' details, then details, then the header inside one transaction. ListKey, List and
' ObtenerPresentacionArticulo load their results into the shared Data set, and every method
' reports failure by returning False with the text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the five-part header key (Emp_id, Suc_id, Bodega_id, Tipo, Conteo_id) that every key
    ''' query here filters on, together with the values Insert and Modify write; ListKey reads
    ''' Tipo_TF and Estado from it after Record_Load.
    ''' </summary>
    Private _Cols As New TRegConteoProducto
    Private _ColsDetalle As New TRegConteoProductoDetalle
    Private _Moneda_Tipo_Cambio As TMonedaCambio
    Private _ParamEmpresa As TRegParamEmpresa

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Assigning a new record changes the key that later ListKey, ListConteo, Modify and Remove
    ''' calls use, so set it before calling them.
    ''' </summary>
    Public Property Col() As TRegConteoProducto
        Get
            Return _Cols
        End Get
        Set(value As TRegConteoProducto)
            _Cols = value
        End Set
    End Property

    Public Property ColDetalle() As TRegConteoProductoDetalle
        Get
            Return _ColsDetalle
        End Get
        Set(value As TRegConteoProductoDetalle)
            _ColsDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the caller's current connection without opening a transaction of its own, unlike
    ''' Remove. Mov_Id_Entrada and Mov_Id_Salida are not set here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' Any Conteo_id the caller supplied is overwritten here, so the caller must read the
            ' assigned id back from Col after a successful insert. If the identity value does not
            ' fit in an Integer, CInt throws and the Catch returns False.
            _Cols.Conteo_id = CInt(GetNext_Identity())

            _Insert.Table = "INV_Conteo_Encabezado"
            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Suc_id", New TValue(_Cols.Suc_id))
            _Insert.Into("Bodega_id", New TValue(_Cols.Bodega_id))

            _Insert.Into("Conteo_Tipo", New TValue(_Cols.Tipo))
            _Insert.Into("Conteo_id", New TValue(_Cols.Conteo_id))
            _Insert.Into("Conteo_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Insert.Into("Conteo_Fecha", New TValue(_Cols.Fecha))
            _Insert.Into("Conteo_Estado", New TValue(_Cols.Estado))
            _Insert.Into("Conteo_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            _Insert.Into("Conteo_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            _Insert.Into("Conteo_Tipo_TF", New TValue(_Cols.Tipo_TF))

            ' On failure the statement's own error text is both logged and copied into _MsgError
            ' so the caller can show it.
            If _Insert.Execute() Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks the stored state before updating. If ListConteo finds the row with state "AP", the
    ''' update is refused as already applied. If ListConteo returns False, the count is reported as
    ''' deleted by another user. That happens when no row matches, but also when the query fails or
    ''' the stored state is null.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim vConteoId As Integer = _Cols.Conteo_id
            Dim vConteoEstado As String = String.Empty

            If ListConteo(vConteoEstado) Then
                If vConteoEstado = "AP" Then
                    Throw New Exception("El Conteo de Productos " & _Cols.Conteo_id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El Conteo de Productos " & vConteoId & " fue eliminado por otro usuario.")
            End If

            ' Only the dates, state and applying user are changed. The five key columns and
            ' Conteo_Tipo_TF stay as stored, because the Where clauses match on the same key
            ' ListConteo just checked.
            Dim _Update As New TUpdate(_Transaccion.Conexion)

            _Update.Table = "INV_Conteo_Encabezado"
            _Update.SetValue("Conteo_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Update.SetValue("Conteo_Fecha", New TValue(_Cols.Fecha))
            _Update.SetValue("Conteo_Estado", New TValue(_Cols.Estado))
            _Update.SetValue("Conteo_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            _Update.SetValue("Conteo_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            _Update.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            _Update.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            _Update.Where(New TField("Bodega_id"), , New TValue(_Cols.Bodega_id))
            _Update.Where(New TField("Conteo_Tipo"), , New TValue(_Cols.Tipo))
            _Update.Where(New TField("Conteo_id"), , New TValue(_Cols.Conteo_id))

            If _Update.Execute() Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every failing step throws, so control always reaches the single Catch, which rolls back and
    ''' returns False. The helper methods report through _MsgError, which is rethrown as the
    ''' exception text and then copied back into _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' The transaction starts before the state check, so a count found applied or missing
            ' is also rolled back rather than left half-handled.
            _Transaccion.BeginTransaction()
            Dim vConteoId As Integer = _Cols.Conteo_id
            Dim vConteoEstado As String = String.Empty

            If ListConteo(vConteoEstado) Then
                If vConteoEstado = "AP" Then
                    Throw New Exception("El Conteo de Productos " & _Cols.Conteo_id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El Conteo de Productos " & vConteoId & " fue eliminado por otro usuario.")
            End If
            ' Rows are removed children first (lot detail, then detail, then header), so the
            ' header row goes last.
            If Not Eliminar_Conteo_Detalle_Lote("") Then
                Throw New Exception(_MsgError)
            End If
            If Not Eliminar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Eliminar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads a single header by the full key from _Cols and then hands off to a detail loader,
    ''' whose result becomes ListKey's result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            'Prepara Consulta.
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_id"))
            Cmd.Selected(New TField("A", "Suc_id"))
            Cmd.Selected(New TField("A", "Bodega_id"))

            Cmd.Selected(New TField("A", "Conteo_Tipo"))
            Cmd.Selected(New TField("A", "Conteo_id"))
            Cmd.Selected(New TField("A", "Conteo_Fecha_Inicio"))
            Cmd.Selected(New TField("A", "Conteo_Fecha"))
            Cmd.Selected(New TField("A", "Conteo_Estado"))
            Cmd.Selected(New TField("A", "Conteo_Fecha_Aplica"))
            Cmd.Selected(New TField("A", "Conteo_Usuario_Aplica"))
            Cmd.Selected(New TField("A", "Mov_Id_Entrada"))
            Cmd.Selected(New TField("A", "Mov_Id_Salida"))
            Cmd.Selected(New TField("A", "Conteo_Tipo_TF"))
            Cmd.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            Cmd.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            Cmd.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
            Cmd.Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
            Cmd.Where(New TField("A", "Conteo_Tipo"), , New TValue(_Cols.Tipo))
            Cmd.Where(New TField("A", "Conteo_id"), , New TValue(_Cols.Conteo_id))

            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    Data.Tables.Add(Cmd.Data)

                    Record_Load()
                    ' Chooses the detail loader from the loaded record. For example, Tipo_TF
                    ' Fisico_Distribuido with Estado "GU" goes to Determinar_Detalle_Distribuido,
                    ' while the same type in any other state, or any other type, goes to
                    ' Determinar_Detalle.
                    If _Cols.Tipo_TF = TFTipo.Fisico_Distribuido And _Cols.Estado = "GU" Then
                        Return Determinar_Detalle_Distribuido()

                    Else

                        Return Determinar_Detalle()

                    End If

                Else
                    ' With no match, Col.Initialize resets the record, so the caller must set the
                    ' key again before retrying.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Col.Initialize()
                    Return False
                End If
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "ListKey")
                _MsgError = Cmd.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lightweight state check used by Modify and Remove. It never touches Data or _Eof, so it can
    ''' run without disturbing data already loaded. It returns True only when a row is found, and
    ''' passes Conteo_Estado back through pConteo_Estado.
    ''' </summary>
    Public Function ListConteo(ByRef pConteo_Estado As String) As Boolean
        Try
            'Prepara Consulta.
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_id"))
            Cmd.Selected(New TField("A", "Suc_id"))
            Cmd.Selected(New TField("A", "Bodega_id"))
            Cmd.Selected(New TField("A", "Conteo_Tipo"))
            Cmd.Selected(New TField("A", "Conteo_id"))
            Cmd.Selected(New TField("A", "Conteo_Fecha_Inicio"))
            Cmd.Selected(New TField("A", "Conteo_Fecha"))
            Cmd.Selected(New TField("A", "Conteo_Estado"))
            Cmd.Selected(New TField("A", "Conteo_Fecha_Aplica"))
            Cmd.Selected(New TField("A", "Conteo_Usuario_Aplica"))
            Cmd.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            Cmd.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            Cmd.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
            Cmd.Where(New TField("A", "Bodega_id"), , New TValue(_Cols.Bodega_id))
            Cmd.Where(New TField("A", "Conteo_Tipo"), , New TValue(_Cols.Tipo))
            Cmd.Where(New TField("A", "Conteo_id"), , New TValue(_Cols.Conteo_id))

            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    ' A null Conteo_Estado makes CStr throw, so the Catch returns False and the
                    ' caller treats the count as missing.
                    pConteo_Estado = CStr(Cmd.Data.Rows(0)("Conteo_Estado"))

                    Return True
                Else

                    Return False
                End If
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "ListKey")
                _MsgError = Cmd.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Joins Bodega (B) to the count headers (A) on company, branch and warehouse. It filters the
    ''' warehouse by Param's company, branch and warehouse, and the headers by Param's count type
    ''' and state. ID and Fecha are aliases for the grid columns.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Bodega_id"))
            Cmd.Selected(New TField("B", "Bodega_Nombre"))
            Cmd.Selected(New TField("A", "Conteo_id", "ID"))
            Cmd.Selected(New TField("A", "Conteo_Fecha", "Fecha"))
            Cmd.From(New TFrom("Bodega", "B", True))
            Cmd.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            Cmd.Where(New TField("B", "Emp_id"), , New TValue(Param.Empresa))
            Cmd.Where(New TField("B", "Suc_id"), , New TValue(Param.Sucursal))
            Cmd.Where(New TField("B", "Bodega_id"), , New TValue(Param.Bodega))

            Cmd.Where(New TField("A", "Emp_id"), , New TField("B", "Emp_id"))
            Cmd.Where(New TField("A", "Suc_id"), , New TField("B", "Suc_id"))
            Cmd.Where(New TField("A", "Bodega_id"), , New TField("B", "Bodega_id"))

            Cmd.Where(New TField("A", "Conteo_Tipo"), , New TValue(Param.TipoConteo))
            Cmd.Where(New TField("A", "Conteo_Estado"), , New TValue(Param.Estado))


            If Cmd.Open Then
                ' Returns True even when nothing matches; callers tell an empty result apart
                ' through _Eof, not through the return value.
                _Eof = Cmd.RowCount <= 0

                Clear()
                Data.Tables.Add(Cmd.Data)

                _MsgError = ""

                ' Resets the record so a later key operation does not reuse the key of a count
                ' loaded earlier.
                Col.Initialize()

                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                _MsgError = Cmd.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the presentation types configured for pArticulo_Id within the company in _Cols.Emp_id,
    ''' joining Tipo_Presentacion to Articulo_Tipo_Presentacion on company and presentation id.
    ''' </summary>
    Public Function ObtenerPresentacionArticulo(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Tipo_Presentacion_Id"))
            Cmd.Selected(New TField("A", "Tipo_Presentacion_Nombre"))
            Cmd.Selected(New TField("B", "Tipo_Cantidad_Equivalencia"))
            Cmd.From(New TFrom("Tipo_Presentacion", "A", True))
            Cmd.From(New TFrom("Articulo_Tipo_Presentacion", "B", True))

            Cmd.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))

            Cmd.Where(New TField("A", "Tipo_Presentacion_Id"), , New TField("B", "Tipo_Presentacion_Id"))

            Cmd.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            Cmd.Where(New TField("B", "Articulo_id"), , New TValue(pArticulo_Id))
            ' Descending order puts the largest equivalence first. For example, an article with
            ' presentations of equivalence 12 and 1 yields the 12 row as row 0.
            Cmd.OrdenBy("B", "Tipo_Cantidad_Equivalencia", TipoOrden.Descendente)
            If Cmd.Open Then
                _Eof = Cmd.RowCount <= 0

                ' Uses the same Clear and Data.Tables.Add steps as ListKey and List, so its result
                ' occupies the shared Data set those methods also fill.
                Clear()
                Data.Tables.Add(Cmd.Data)

                _MsgError = ""

                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "ObtenerPresentacionArticulo")
                _MsgError = Cmd.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
