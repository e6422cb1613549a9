' Adds web operations for one inventory count, keyed by the instance's _Cols values (Emp_id,
' Suc_id, Bodega_id, Conteo_id, Tipo) and run on the connection of _Transaccion.
' Conteo_WebUpdateUbicacion stores a quantity for one article at one X/Y/Z position, then adds up
' that article's positions and writes the total to its row in INV_Conteo_Detalle. ListaXFechasWeb
' and ScaneaArticuloWeb are queries; on success they clear the instance, load the result into
' _Data and call _Cols.Initialize. Every failure is logged with Save_Msg, copied to _MsgError and
' returned as False instead of being thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.CatalogosNet
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Public Partial Class TConteoProducto
    Inherits TManagerTable


#Region "Web _ Viejas __"

    ''' <summary>
    ''' Writes the counted quantity for one article at one position, then sets the article's row in
    ''' INV_Conteo_Detalle to the sum over all of its positions. With pEfecto "Sumar" the quantity
    ''' already stored is added first: stored 5 plus pCantidad 3 gives 8. Any other pEfecto replaces
    ''' it, so the same call stores 3. Both tables are only updated, never inserted into, so the
    ''' position row and the summary row must already exist.
    ''' </summary>
    Public Function Conteo_WebUpdateUbicacion(ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pEfecto As String, ByVal pEquivalencia As Double, ByVal pTipoPresentacion As Integer, ByVal pPosicion_X_Id As String, ByVal pPosicion_Y_Id As String, ByVal pPosicion_Z_Id As String) As Boolean
        Try

            Dim _UpdateResumen As New TUpdate(_Transaccion.Conexion)
            Dim _UpdateUbicacion As New TUpdate(_Transaccion.Conexion)
            Dim _QueryResumen As New TQuery(_Transaccion.Conexion)
            Dim _QueryDetalle As New TQuery(_Transaccion.Conexion)

            ' Only this branch reads the current position value, which makes repeated scans of the
            ' same article at the same position add up.
            If pEfecto = "Sumar" Then

                _QueryResumen.Selected(New TField("Detalle_Existencia_Conteo"))
                _QueryResumen.From(New TFrom("INV_Conteo_Detalle_Posicion", True))
                _QueryResumen.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                _QueryResumen.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                _QueryResumen.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                _QueryResumen.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                _QueryResumen.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                _QueryResumen.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                _QueryResumen.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_X_Id))
                _QueryResumen.Where(New TField("Posicion_Y_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_Y_Id))
                _QueryResumen.Where(New TField("Posicion_Z_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_Z_Id))

                ' If no row matches, pCantidad stays as passed in. A failed read stops the method
                ' before anything is written.
                If _QueryResumen.Open Then
                    If _QueryResumen.RowCount > 0 Then
                        ' A DBNull in this column makes CDbl throw, which ends in the Catch block
                        ' and returns False.
                        pCantidad += CDbl(_QueryResumen.Data.Rows(0).Item("Detalle_Existencia_Conteo"))
                    End If
                Else
                    Save_Msg(Me, _QueryResumen.MSG_Error, "Conteo_WebUpdateUbicacion")
                    _MsgError = _QueryResumen.MSG_Error
                    Return False
                End If

            End If

            ' The position row is matched on company, branch, warehouse, count, X/Y/Z and article.
            _UpdateUbicacion.Table = "INV_Conteo_Detalle_Posicion"
            _UpdateUbicacion.SetValue("Detalle_Existencia_Conteo", New TValue(pCantidad))
            _UpdateUbicacion.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _UpdateUbicacion.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _UpdateUbicacion.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _UpdateUbicacion.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            _UpdateUbicacion.Where(New TField("Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_X_Id))
            _UpdateUbicacion.Where(New TField("Posicion_Y_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_Y_Id))
            _UpdateUbicacion.Where(New TField("Posicion_Z_Id"), OperadoresFiltros.Igual, New TValue(pPosicion_Z_Id))
            _UpdateUbicacion.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' The total is computed only after the position write succeeds, so it includes the
            ' value just stored.
            If _UpdateUbicacion.Execute Then

                _QueryResumen.Selected(New TSum(New TField("Detalle_Existencia_Conteo"), "Detalle_Existencia_Conteo"))
                _QueryDetalle.Selected(New TField("Detalle_Existencia_Conteo"))

                ' This query has no position filter, so it returns every position row for the
                ' article in this count. For example, positions holding 8 and 4 give a total of
                ' 12.
                _QueryDetalle.From(New TFrom("INV_Conteo_Detalle_Posicion", True))
                _QueryDetalle.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                _QueryDetalle.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                _QueryDetalle.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                _QueryDetalle.Where(New TField("Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                _QueryDetalle.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

                If _QueryDetalle.Open Then
                    Dim lCantidad As Double = 0
                    If _QueryDetalle.RowCount > 0 Then
                        For Each lrow As DataRow In _QueryDetalle.Data.Rows
                            ' A null quantity at a position counts as 0. If the article has no
                            ' rows, the total stays 0 and the summary is set to 0.
                            lCantidad += IIf(IsDBNull(lrow.Item("Detalle_Existencia_Conteo")) = True, 0, lrow.Item("Detalle_Existencia_Conteo"))
                        Next
                    End If

                    ' The summary row gets the new total along with the equivalence and
                    ' presentation type passed by the caller. All three values are overwritten
                    ' together.
                    _UpdateResumen.Table = "INV_Conteo_Detalle"
                    _UpdateResumen.SetValue("Detalle_Existencia_Conteo", New TValue(lCantidad))
                    _UpdateResumen.SetValue("Detalle_Equivalencia", New TValue(pEquivalencia))
                    _UpdateResumen.SetValue("Tipo_Presentacion_Id", New TValue(pTipoPresentacion))
                    _UpdateResumen.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    _UpdateResumen.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                    _UpdateResumen.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                    _UpdateResumen.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                    _UpdateResumen.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

                    If _UpdateResumen.Execute() Then
                        Return True
                    Else
                        Save_Msg(Me, _UpdateResumen.MSG_Error, "Conteo_WebUpdateUbicacion")
                        _MsgError = _UpdateResumen.MSG_Error
                        Return False
                    End If
                Else
                    Save_Msg(Me, _QueryDetalle.MSG_Error, "Conteo_WebUpdateUbicacion")
                    _MsgError = _QueryDetalle.MSG_Error
                    Return False
                End If

            Else
                Save_Msg(Me, _UpdateUbicacion.MSG_Error, "Conteo_WebUpdateUbicacion")
                _MsgError = _UpdateUbicacion.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the counts for the instance's company and branch whose date falls in an inclusive
    ''' range. The results can be narrowed by warehouse, state and kind of count, and are listed
    ''' with the newest first. Bodega is joined through the Where conditions, so each row also
    ''' carries the warehouse name.
    ''' </summary>
    Public Function ListaXFechasWeb(ByVal pTipo As String, ByVal pEstado As String, ByVal pBodega As Integer, ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("B", "Bodega_id"))
            _Query.Selected(New TField("B", "Bodega_Nombre"))
            _Query.Selected(New TField("A", "Conteo_id", "Id"))
            _Query.Selected(New TField("A", "Conteo_Fecha", "Fecha"))
            _Query.Selected(New TField("A", "Conteo_Tipo", "Conteo_Tipo"))
            _Query.Selected(New TField("A", "Conteo_Estado", "Conteo_Estado"))

            _Query.From(New TFrom("Bodega", "B", True))
            _Query.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            _Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Query.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            _Query.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))

            ' The count date is converted to year-month-day form before it is compared, and both
            ' ends of the range are included.
            _Query.Where(New TDateTOString(New TField("A", "Conteo_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
            _Query.Where(New TDateTOString(New TField("A", "Conteo_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))
            ' For an Integer, Nothing is 0, so pBodega = 0 leaves out the warehouse filter and
            ' lists every warehouse of the branch.
            If pBodega <> Nothing Then
                _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega))
            End If
            ' An empty pEstado matches every state. VB string comparison treats a Nothing string
            ' as empty, so Nothing also matches every state.
            If pEstado <> String.Empty Then
                _Query.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, New TValue(pEstado))
            End If

            ' The comparison ignores case, so "boletaje" also picks counts with Conteo_Tipo 1 and
            ' Conteo_Tipo_TF other than 2. "DISTRIBUIDA" selects by Conteo_Tipo_TF = 2 alone,
            ' whatever Conteo_Tipo is. Any other text gives Conteo_Tipo 0 with TF other than 2. A
            ' Nothing pTipo throws at ToUpper and returns False.
            If pTipo.ToUpper = "BOLETAJE" Then
                _Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(1))
                _Query.Where(New TField("A", "Conteo_Tipo_TF"), OperadoresFiltros.Diferente, New TValue(2))
            Else
                If pTipo.ToUpper = "DISTRIBUIDA" Then
                    _Query.Where(New TField("A", "Conteo_Tipo_TF"), OperadoresFiltros.Igual, New TValue(2))
                Else
                    _Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(0))
                    _Query.Where(New TField("A", "Conteo_Tipo_TF"), OperadoresFiltros.Diferente, New TValue(2)) 'Por si es un conteo posterior
                End If
            End If

            ' Counts on the same date are ordered by descending id, which keeps the order stable.
            _Query.OrdenBy("A", "Conteo_Fecha", TipoOrden.Descendente)
            _Query.OrdenBy("A", "Conteo_id", TipoOrden.Descendente)

            ' Existing data is cleared only after the query succeeds, so a failed query leaves the
            ' previously loaded rows in place.
            If _Query.Open Then
                _Eof = False
                Me.Clear()

                _Data.Tables.Add(_Query.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListaXFechas")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the article code that Obtener_Equivalente resolves for pArticulo_Id. Note that the
    ''' arguments are passed in the opposite order from this method's parameters.
    ''' </summary>
    Public Function ValidarArticuloEquivalente(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim lArticulo_Id As String
        lArticulo_Id = Obtener_Equivalente(pArticulo_Id, pEmp_Id)
        Return lArticulo_Id
    End Function
    ''' <summary>
    ''' Looks up a scanned code in the current count and loads the matching detail row. The row
    ''' includes the article's name, decimals and counted quantity, and its location A1–A3 for the
    ''' warehouse.
    ''' </summary>
    Public Function ScaneaArticuloWeb(ByVal pArticulo_Id As String) As Boolean
        Try
            ' A left join is used so an article with no Articulo_x_Bodega row is still returned.
            ' In that case its three location columns come back as "" through TIsNull.
            Dim _Join As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "E", True)
            _Join.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            _Join.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
            _Join.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' The scanned code is turned into its equivalent article before filtering, so an
            ' alternate code finds the detail row of the main article.
            pArticulo_Id = Obtener_Equivalente(pArticulo_Id, _Cols.Emp_id)
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Articulo_id"))
            _Query.Selected(New TField("B", "Articulo_Nombre"))
            _Query.Selected(New TField("A", "Detalle_Existencia_Conteo"))
            _Query.Selected(New TField("B", "Articulo_Decimales"))
            _Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A1", "PosicionA1"), New TValue(""), "PosicionA1"))
            _Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A2", "PosicionA2"), New TValue(""), "PosicionA2"))
            _Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A3", "PosicionA3"), New TValue(""), "PosicionA3"))

            _Query.From(New TFrom("INV_Conteo_Detalle", "A", True))
            _Query.From(_Join)
            _Query.From(New TFrom("Articulo_Info", "B", True))

            ' Articulo_Info is joined through plain Where conditions. An article with no info row
            ' for the company therefore returns no rows at all.
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Query.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            _Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            _Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' An empty result still returns True, because True means only that the query ran.
            ' Callers must check whether a row was loaded.
            If _Query.Open Then
                _Eof = False
                Me.Clear()

                _Data.Tables.Add(_Query.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "ScaneaArticuloWeb")
                _MsgError = _Query.MSG_Error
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
