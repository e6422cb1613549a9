' Part of TBoletaExterior that reads the external receipt tables through _Transaccion.Conexion,
' always filtering by the keys held in _Cols (Emp_Id, Suc_Id, Bodega_Id and, where the query needs
' one, Boleta_Id), so those keys must be set before any method here runs. It hands out the next
' receipt number and the next detail line number, loads the company parameters and the exchange
' differential, and reads a receipt's status from the live or the _Hist header table. It also
' loads the detail lines, with article and lot data, into the shared _Data dataset as the table
' "Detalle". Failures are logged through Save_Msg and their text is kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros


Partial Public Class TBoletaExterior
    Inherits TManagerTable


    ''' <summary>
    ''' Returns the next Boleta_Id for the company, branch and warehouse: one above the larger
    ''' maximum of the live and _Hist header tables, so a number already moved to history is not
    ''' handed out again. Example: live max 7 and history max 12 give _Consecutivo 8 and _Data 13,
    ''' so 13 is returned; with both tables empty both stay 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Consecutivo As Long = 1, _Data As Long = 1
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
        _Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        If _Query.Open() Then
            ' A NULL Maximo means no header row exists for these keys, so the default 1 is kept.
            If Not IsDBNull(_Query.Data.Rows(0)("Maximo")) Then _Consecutivo = _Query.Data.Rows(0)("Maximo") + 1
            ' The same query object is reused, so after Clear the select, source and all three
            ' filters must be added again.
            _Query.Clear()

            _Query.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
            _Query.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            ' If the history query does not open, _Data stays 1 and the live result decides.
            If _Query.Open() Then
                If Not IsDBNull(_Query.Data.Rows(0)("Maximo")) Then _Data = _Query.Data.Rows(0)("Maximo") + 1
            End If

            ' On a tie _Data is returned, which is the same number.
            If _Consecutivo > _Data Then Return _Consecutivo
            Return _Data
        End If

        ' Reached only when the live-header query fails to open; history is not consulted in that
        ' case.
        Return 1
    End Function

    ''' <summary>
    ''' Next Detalle_id within the current receipt, taken from the live detail table only. Example:
    ''' existing lines up to 4 give 5; a receipt with no lines, or a query that fails to open, gives
    ''' 1.
    ''' </summary>
    Private Function ObtieneProximoRegistro() As Long
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Detalle_id"), "Maximo"))
        _Query.From(New TFrom("Boleta_Exterior_Detalle", "A", True))
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        _Query.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
        If _Query.Open() Then
            If IsDBNull(_Query.Data.Rows(0)("Maximo")) Then Return 1
            Return _Query.Data.Rows(0)("Maximo") + 1
        End If
        Return 1
    End Function

    ''' <summary>
    ''' The return value only reports whether the company parameters loaded. _ParamEmpresa is
    ''' replaced only on success, while the exchange object is rebuilt and asked for the
    ''' differential at Now on every call, reading the dollar currency from whatever _ParamEmpresa
    ''' holds at that point.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        'Carga Parametros Empresa
        Dim objParEmp As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
        Dim _Cargado As Boolean = objParEmp.Load(_Cols.Emp_Id)
        If _Cargado Then _ParamEmpresa = objParEmp.Param
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
        Return _Cargado
    End Function

    ''' <summary>
    ''' Returns Boleta_Estado from the live header for the four keys. An empty string covers three
    ''' cases: no row, a query that did not open, or an exception. Only the exception case also sets
    ''' _MsgError.
    ''' </summary>
    Private Function ValidaEstado_Boleta() As String
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Boleta_Estado"))
            _Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    Return _Query.Data.Rows(0)("Boleta_Estado")
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            ' The exception is logged and kept in _MsgError, then swallowed so the caller only
            ' sees the empty status.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same lookup against the _Hist header, so a caller can tell whether a receipt that is missing
    ''' from the live table has been moved to history.
    ''' </summary>
    Private Function ValidaEstado_BoletaHist() As String
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Boleta_Estado"))
            _Query.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    Return _Query.Data.Rows(0)("Boleta_Estado")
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
    ''' Builds one query over either the live or the history detail table, chosen by pEsHist, and
    ''' adds its result to _Data as "Detalle". It returns True on success; on failure it logs the
    ''' error, sets _MsgError and returns False.
    ''' </summary>
    Private Function Llenar_Boleta_Exterior_Detalle(pEsHist As Boolean) As Boolean
        Try
            ' Inner join on company and article only, so any detail line whose article has no
            ' Articulo_Info row is left out of the result.
            Dim join As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' The lot table is matched by receipt and article, not by Detalle_Id, so a line
            ' appears once for each lot row of the same article. Being a left join, a line with
            ' no lot row is kept with the default lot values.
            Dim join1 As New TJoin(TTipoJoin.Left, "Boleta_Exterior_Detalle_Lote", "C", True)
            join1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join1.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            join1.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            join1.Where(New TField("C", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            join1.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' The history lot table uses the same alias C as the live one, so the lot columns in
            ' the select list work with either source.
            Dim join1Hist As New TJoin(TTipoJoin.Left, "Boleta_Exterior_Detalle_Lote_Hist", "C", True)
            join1Hist.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join1Hist.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            join1Hist.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            join1Hist.Where(New TField("C", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
            join1Hist.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Suc_Id"))
            _Query.Selected(New TField("A", "Bodega_Id"))
            _Query.Selected(New TField("A", "Boleta_Id"))
            _Query.Selected(New TField("A", "Detalle_Id"))
            _Query.Selected(New TField("A", "Articulo_Id"))
            _Query.Selected(New TField("B", "Articulo_Nombre"))
            _Query.Selected(New TField("A", "Detalle_Fecha"))
            _Query.Selected(New TField("A", "Detalle_Transito"))
            _Query.Selected(New TField("A", "Detalle_Bulto"))
            _Query.Selected(New TField("A", "Detalle_Cantidad"))
            _Query.Selected(New TField("A", "Detalle_Cantidad_Calculo"))
            _Query.Selected(New TField("A", "Detalle_Bonificacion"))
            _Query.Selected(New TField("A", "Detalle_Costo_Bruto"))
            _Query.Selected(New TField("A", "Detalle_Porc_Descuento"))
            _Query.Selected(New TField("A", "Detalle_Descuento"))
            _Query.Selected(New TField("A", "Detalle_Costo_Neto"))
            _Query.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            _Query.Selected(New TField("A", "Detalle_Impuesto"))
            _Query.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            _Query.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            _Query.Selected(New TField("A", "Detalle_Total"))
            _Query.Selected(New TField("A", "Detalle_Costo_Promedio_Inv"))
            _Query.Selected(New TField("A", "Detalle_Costo_Neto_Dolar"))
            _Query.Selected(New TField("A", "Detalle_Ultimo_Costo_Inv_Dolar"))
            _Query.Selected(New TField("A", "Detalle_Tipo_Cambio"))
            _Query.Selected(New TField("A", "Detalle_Factor_Unidades"))
            _Query.Selected(New TField("A", "Detalle_Pedido_Esp"))
            _Query.Selected(New TField("B", "Articulo_Decimales"))
            ' Articles with a NULL lot flag come back as 0.
            _Query.Selected(New TIsNull(New TField("B", "Articulo_Aplica_Lote"), New TValue(0), "Articulo_Aplica_Lote"))
            ' Both branches select the same lot columns with the same defaults ("", False,
            ' 1900-01-01), so "Detalle" has the same schema for live and history data; only the
            ' detail and lot tables change.
            If Not pEsHist Then
                _Query.Selected(New TIsNull(New TField("C", "Lote_Numero"), New TValue(""), "Lote_Numero"))
                _Query.Selected(New TIsNull(New TField("C", "Lote_Vence"), New TValue(False), "Lote_Vence"))
                _Query.Selected(New TIsNull(New TField("C", "Lote_Fecha_Vencimiento"), New TValue(CDate("1900-01-01")), "Lote_Fecha_Vencimiento"))
                _Query.From(New TFrom("Boleta_Exterior_Detalle", "A", True))
                _Query.From(join1)
            Else
                _Query.Selected(New TIsNull(New TField("C", "Lote_Numero"), New TValue(""), "Lote_Numero"))
                _Query.Selected(New TIsNull(New TField("C", "Lote_Vence"), New TValue(False), "Lote_Vence"))
                _Query.Selected(New TIsNull(New TField("C", "Lote_Fecha_Vencimiento"), New TValue(CDate("1900-01-01")), "Lote_Fecha_Vencimiento"))
                _Query.From(New TFrom("Boleta_Exterior_Detalle_Hist", "A", True))
                _Query.From(join1Hist)
            End If
            ' The article join is added after the lot join, and both refer to alias A of the
            ' chosen detail table.
            _Query.From(join)
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Query.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If _Query.Open() Then
                ' Consumers find the table by this name. DataSet.Tables.Add throws if _Data
                ' already holds a "Detalle" table, so a second call on the same dataset ends in
                ' the Catch and returns False.
                _Query.Data.TableName = "Detalle"
                _Data.Tables.Add(_Query.Data)
                Return True
            Else
                ' The query's own error text is logged under this method's name and copied to
                ' _MsgError.
                Save_Msg(Me, _Query.MSG_Error, "Llenar_Boleta_Exterior_Detalle")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
