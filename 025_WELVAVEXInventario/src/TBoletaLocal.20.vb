' Private data helpers of the receiving-slip manager. They delete the rows tied to the current
' slip, load its header from the fetched data, build a new detail line from a pending order line,
' and read back a saved line's discounts. The deletes and queries all run on
' `_Transaccion.Conexion` and take their key values from `_Cols` or `_ColsDetalle`, so those must
' be filled before a helper is called. On failure a helper returns False or Nothing and logs the
' message through `Save_Msg`. Most of them also copy that message into `_MsgError`.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

#Region "DECLARACIONES"
#End Region

#Region "METODOS PRIVADOS"

    ''' <summary>
    ''' Deletes the slip's rows in `Inv_Entrada_Diferencia`. Unlike the detail deletes, the filter
    ''' also uses `Orden_Id`, `Prov_Id` and `Agencia_Id`, seven key columns from `_Cols` in all.
    ''' </summary>
    Private Function Borrar_InvEntradaDiferencia() As Boolean
        Try
            Dim _Query As New TDelete(_Transaccion.Conexion)
            _Query.Table = "Inv_Entrada_Diferencia"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Query.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            _Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            _Query.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

            ' A False from `Execute` counts as failure. The query's message is stored in
            ' `_MsgError` so the caller can read why after getting False.
            If _Query.Execute Then
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Borrar_Facturas")
                _MsgError = _Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            ' Exceptions are caught and turned into a False result, so callers never see them
            ' thrown. They only see the message in `_MsgError`.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all detail lines of the slip. It filters only on company, branch, warehouse and slip
    ''' id from `_Cols`.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim _Query As New TDelete(_Transaccion.Conexion)
            _Query.Table = "Boleta_Local_Detalle"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If _Query.Execute Then
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Borrar_Detalle")
                _MsgError = _Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the slip's lot rows in `Boleta_Local_Detalle_Lote`, using the same four keys as
    ''' `Borrar_Detalle`.
    ''' </summary>
    Private Function Borrar_Detalle_Lote() As Boolean
        Try
            Dim _Query As New TDelete(_Transaccion.Conexion)
            _Query.Table = "Boleta_Local_Detalle_Lote"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If _Query.Execute Then
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Borrar_Detalle_Lote")
                _MsgError = _Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes detail lines for one article on this slip. If the article appears on more than one
    ''' line, every line with that `Articulo_Id` matches the filter.
    ''' </summary>
    Private Function Borrar_Detalle_Linea(ByVal Articulo_Id As String) As Boolean
        Try
            Dim _Query As New TDelete(_Transaccion.Conexion)
            _Query.Table = "Boleta_Local_Detalle"
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            _Query.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            _Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo_Id))

            If _Query.Execute Then
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Borrar_Detalle")
                _MsgError = _Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' `Initialize` runs first so that fields not set below do not keep values from an earlier
    ''' record. Only row 0 of table 0 is read, so the data must already hold at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Boleta_Id = .Item("Boleta_Id")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
            _Cols.Agencia_Id = .Item("Agencia_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")

            ' Database columns carry a `Boleta_` prefix that the `_Cols` properties drop, so a
            ' rename on either side must be matched here.
            _Cols.Fecha = .Item("Boleta_Fecha")
            _Cols.Subtotal = .Item("Boleta_Subtotal")
            _Cols.Descuento = .Item("Boleta_Descuento")
            _Cols.Impuesto = .Item("Boleta_Impuesto")
            _Cols.Total = .Item("Boleta_Total")
            _Cols.Monto_Bonificacion = .Item("Boleta_Bonificacion_Monto")
            _Cols.Estado = .Item("Boleta_Estado")
            _Cols.Fecha_Aplica = .Item("Boleta_Fecha_Aplica")
            _Cols.Usuario_Aplica = .Item("Boleta_Usuario_Aplica")
            _Cols.Fecha_Calculo = .Item("Boleta_Fecha_Calculo")
            _Cols.Usuario_Calculo = .Item("Boleta_Usuario_Calculo")
            _Cols.Prov_Distribuye = .Item("Prov_Distribuye")

        End With
    End Sub

    ''' <summary>
    ''' Builds `_ColsDetalle` from row 0 of `_Data`. That row is expected to be an order line joined
    ''' with its article's fields, such as `Articulo_Nombre`, `Articulo_Ultimo_costo` and
    ''' `Articulo_Aplica_Lote`.
    ''' </summary>
    Private Sub LlenarArticuloEnOrdenLocal()
        _ColsDetalle.Initialize()

        With _Data.Tables(0).Rows(0)

            _ColsDetalle.Emp_Id = .Item("Emp_Id")
            _ColsDetalle.Suc_Id = .Item("Suc_Id")
            _ColsDetalle.Bodega_Id = .Item("Bodega_Id")
            ' The slip id comes from `GetNext_Identity`, not from `_Cols.Boleta_Id`. The line id
            ' comes from `ObtieneProximoRegistro`.
            _ColsDetalle.Boleta_Id = GetNext_Identity()
            _ColsDetalle.Detalle_Id = ObtieneProximoRegistro()
            _ColsDetalle.Art_Nombre = .Item("Articulo_Nombre")
            ' Lines built here always get type "PE".
            _ColsDetalle.Tipo_Linea = "PE"

            _ColsDetalle.Articulo_Id = .Item("Articulo_Id")
            _ColsDetalle.Fecha = .Item("Detalle_Fecha")
            _ColsDetalle.Transito = .Item("Detalle_Transito")


            ' Bulk, entry, invoiced and scanned quantities start at 1, not at the pending
            ' quantity.
            _ColsDetalle.Bulto = 1
            ' Pending quantity is ordered minus received minus cancelled. For example, 10 ordered,
            ' 4 received and 1 cancelled gives 5.
            _ColsDetalle.Cantidad_Pedida = .Item("Detalle_Cantidad") - .Item("Detalle_Recibido") - .Item("Detalle_Cancelado")
            _ColsDetalle.Cantidad_Entrada = 1
            _ColsDetalle.Cantidad_Facturada = 1
            _ColsDetalle.Cantidad_Scaneo = 1
            _ColsDetalle.Bonificacion = .Item("Detalle_Bonifica")
            _ColsDetalle.Porc_ProntoPago = .Item("Detalle_Porc_ProntoPago")
            _ColsDetalle.ProntoPago = .Item("Detalle_ProntoPago")
            _ColsDetalle.Costo_Bruto = .Item("Detalle_Costo_Bruto")
            ' Gross cost, discount and tax are each written twice: once as the line's working
            ' value and once as the `_Orden` copy. The order's figure therefore stays available if
            ' the working value is changed.
            _ColsDetalle.Costo_Bruto_Orden = .Item("Detalle_Costo_Bruto")
            _ColsDetalle.Porc_Descuento = .Item("Detalle_Porc_Descuento")
            _ColsDetalle.Descuento = .Item("Detalle_Descuento")
            _ColsDetalle.Descuento_Orden = .Item("Detalle_Descuento")
            _ColsDetalle.Costo_Neto = .Item("Detalle_Costo_Neto")
            _ColsDetalle.Porc_Impuesto = .Item("Detalle_Porc_Impuesto")
            _ColsDetalle.Impuesto = .Item("Detalle_Impuesto")
            _ColsDetalle.Impuesto_Orden = .Item("Detalle_Impuesto")
            _ColsDetalle.SubTotal_Bruto = .Item("Detalle_SubTotal_Bruto")
            _ColsDetalle.SubTotal_Neto = .Item("Detalle_SubTotal_Neto")
            _ColsDetalle.Gasto = .Item("Detalle_Gasto")
            _ColsDetalle.Total = .Item("Detalle_Total")
            _ColsDetalle.Monto_Bonificacion = .Item("Detalle_Bonificacion_Monto")
            ' Average inventory cost starts at 0, while last cost is taken from the article.
            _ColsDetalle.Costo_Promedio_Inv = 0
            _ColsDetalle.Ultimo_Costo_Inv = .Item("Articulo_Ultimo_costo")
            _ColsDetalle.Factor_Unidades = .Item("Detalle_Factor_Unidades")
            _ColsDetalle.Pedido_Especial = .Item("Detalle_Pedido_Esp")
            _ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")
            _ColsDetalle.Bonifica_CalcIV = .Item("Detalle_Bonifica_CalcIV")
            _ColsDetalle.Impuesto_Bonifica = .Item("Detalle_Impuesto_Bonifica")
            _ColsDetalle.Articulo_Aplica_Lote = .Item("Articulo_Aplica_Lote")
            _ColsDetalle.Articulo_Vence = .Item("Articulo_Vence")
            _ColsDetalle.Articulo_Dias_Vence = .Item("Articulo_Dias_Vence")
            _ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")
            _ColsDetalle.Articulo_Codigo_Principal = .Item("Articulo_Codigo_Principal")

            ' These run after `Articulo_Id` is set because both look up the order's discounts or
            ' taxes by `_ColsDetalle.Articulo_Id`.
            LlenarDescuentos_Orden()
            LlenarImpuestos_Orden()
        End With

    End Sub

    ''' <summary>
    ''' Gets the order's discounts for the current article through `TOrdenLocal` and stores them in
    ''' `_ColsDetalle.Descuentos`.
    ''' </summary>
    Private Sub LlenarDescuentos_Orden()
        Dim _Fc As New TOrdenLocal(_Transaccion.Conexion)
        Dim _DsB As New DataSet

        ' A copy is added because a `DataTable` can belong to only one `DataSet`. Adding
        ' `_Data.Tables(0)` itself would raise an error and detach nothing.
        _DsB.Tables.Add(_Data.Tables(0).Copy)

        _DsB.Tables(0).TableName = "Detalle"
        _Fc.Data = _DsB
        _Fc.Col.Emp_Id = _Cols.Emp_Id
        _Fc.Col.Suc_Id = _Cols.Suc_Id
        _Fc.Col.Orden_Id = _Cols.Orden_Id

        ' On success, the "Detalle" table used as input is removed, leaving only the tables
        ' `LlenarDescuentosOrdenLocal` placed in the set. On failure, `Descuentos` becomes
        ' Nothing, so readers must check for Nothing.
        If _Fc.LlenarDescuentosOrdenLocal(_ColsDetalle.Articulo_Id) Then
            _ColsDetalle.Descuentos = _Fc.Data
            _ColsDetalle.Descuentos.Tables.Remove("Detalle")
        Else
            _ColsDetalle.Descuentos = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Same flow as `LlenarDescuentos_Orden`, but it fills `_ColsDetalle.Impuestos` through
    ''' `LlenarImpuestosOrdenLocal`.
    ''' </summary>
    Private Sub LlenarImpuestos_Orden()
        Dim _Orden As New TOrdenLocal(_Transaccion.Conexion)
        Dim _DsB As New DataSet

        _DsB.Tables.Add(_Data.Tables(0).Copy)

        _DsB.Tables(0).TableName = "Detalle"
        _Orden.Data = _DsB
        _Orden.Col.Emp_Id = _Cols.Emp_Id
        _Orden.Col.Suc_Id = _Cols.Suc_Id
        _Orden.Col.Orden_Id = _Cols.Orden_Id

        ' Keyed by the article just loaded into `_ColsDetalle`. A False result leaves `Impuestos`
        ' as Nothing, not as an empty set.
        If _Orden.LlenarImpuestosOrdenLocal(_ColsDetalle.Articulo_Id) Then
            _ColsDetalle.Impuestos = _Orden.Data
            _ColsDetalle.Impuestos.Tables.Remove("Detalle")
        Else
            _ColsDetalle.Impuestos = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads the discounts saved for one slip detail line, with each discount's name taken from
    ''' `prov_def_Descuentos`. Every filter value comes from `_ColsDetalle`, so the line's keys,
    ''' including `Detalle_Id`, must be set first.
    ''' </summary>
    Private Function LlenarDesc_Boleta() As DataSet
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Suc_Id"))
            _Query.Selected(New TField("A", "Bodega_Id"))
            _Query.Selected(New TField("A", "Boleta_Id"))
            _Query.Selected(New TField("A", "Detalle_Id"))
            _Query.Selected(New TField("A", "Articulo_Id"))
            ' Aliases `Id` and `Nombre` give the result fixed column names, independent of the
            ' source tables' names.
            _Query.Selected(New TField("A", "DefDesc_Id", "Id"))
            _Query.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Detalle_Porcentaje"))
            _Query.Selected(New TField("A", "Detalle_Monto"))

            _Query.From(New TFrom("Boleta_Local_Detalle_Desc", "A", True))
            _Query.From(New TFrom("prov_def_Descuentos", "B", True))

            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Emp_Id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Suc_Id))
            _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Bodega_Id))
            _Query.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Boleta_Id))
            _Query.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Detalle_Id))
            _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Articulo_Id))
            ' These two conditions join the tables: the description is matched on company and
            ' `DefDesc_Id` from the detail-discount row.
            _Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Query.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))

            If _Query.Open Then
                Dim _DsB As New DataSet
                ' The result table is renamed "Descuentos" and wrapped in a new `DataSet`, so
                ' callers find it by that name.
                _Query.Data.TableName = "Descuentos"
                _DsB.Tables.Add(_Query.Data)

                Return _DsB
            Else
                ' A failed `Open` returns Nothing. If the line has no discounts, `Open` can still
                ' succeed with a zero-row table, so callers can tell failure apart from an empty
                ' result.
                Save_Msg(Me, _Query.MSG_Error, "LlenarDesc_Boleta")
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


#End Region

End Class
