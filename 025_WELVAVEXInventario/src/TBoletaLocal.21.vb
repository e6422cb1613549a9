' Builds detail lines for a local boleta and supplies the lookups and checks around them. A
' catalog row in _Data becomes an "NP" line, with supplier discounts and purchase taxes attached.
' A scanned item that is not in the catalog becomes an "ND" line with zero amounts. New header and
' detail ids are taken from the current maximum ids. Other helpers load company currency settings,
' run the recalculation procedure, read the CEDI order produced for an order request, and turn
' boleta and order states into error text. All of them share the header _Cols, the line under
' construction _ColsDetalle, the result set _Data and the open _Transaccion connection.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Partial Public Class TBoletaLocal
    Inherits TManagerTable


#Region "Properties"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills _ColsDetalle from the first row of the first table in _Data, so that table must hold
    ''' at least one row. Store, branch and warehouse ids come from that row. The boleta and detail
    ''' ids come from queries keyed on the header _Cols. Every quantity starts at one.
    ''' </summary>
    Private Sub LlenarArticuloEnCatalogo()

        _ColsDetalle.Initialize()

        With _Data.Tables(0).Rows(0)
            _ColsDetalle.Emp_Id = .Item("Emp_Id")
            _ColsDetalle.Suc_Id = .Item("Suc_Id")
            _ColsDetalle.Bodega_Id = .Item("Bodega_Id")
            _ColsDetalle.Boleta_Id = GetNext_Identity()
            ' ObtieneProximoRegistro filters on _Cols.Boleta_Id, the header's boleta, not on the
            ' Boleta_Id assigned on the line above.
            _ColsDetalle.Detalle_Id = ObtieneProximoRegistro()
            _ColsDetalle.Art_Nombre = .Item("Articulo_Nombre")
            _ColsDetalle.Tipo_Linea = "NP"
            _ColsDetalle.Articulo_Id = .Item("Articulo_Id")
            _ColsDetalle.Fecha = Now
            _ColsDetalle.Transito = False
            _ColsDetalle.Bulto = 1
            _ColsDetalle.Cantidad_Pedida = 1
            _ColsDetalle.Cantidad_Entrada = 1
            _ColsDetalle.Cantidad_Facturada = 1

            _ColsDetalle.Cantidad_Scaneo = 1
            _ColsDetalle.Bonificacion = 0

            _ColsDetalle.Costo_Bruto = .Item("Costo")
            _ColsDetalle.Porc_ProntoPago = .Item("ProntoPago")
            ' Prompt-payment amount is a percentage of cost. With Costo 200 and ProntoPago 5, the
            ' amount is 200 * 5 / 100 = 10.
            _ColsDetalle.ProntoPago = (.Item("Costo") * .Item("ProntoPago")) / 100

            _ColsDetalle.Porc_Descuento = 0
            ' Porc_Descuento is always zero here, so Descuento is always 0. With the numbers above
            ' it is (200 - 10) * 0 / 100 = 0. The tax step therefore works on the full
            ' Costo_Bruto.
            _ColsDetalle.Descuento = ((_ColsDetalle.Costo_Bruto - _ColsDetalle.ProntoPago) * _ColsDetalle.Porc_Descuento) / 100

            _ColsDetalle.Costo_Neto = 0
            ' Porc_Impuesto and Impuesto must start at zero because Llenar_Impuestos_En_Catalogo
            ' adds each tax row onto them.
            _ColsDetalle.Porc_Impuesto = 0
            _ColsDetalle.Impuesto = 0
            _ColsDetalle.SubTotal_Bruto = 0
            _ColsDetalle.SubTotal_Neto = 0
            _ColsDetalle.Gasto = 0
            _ColsDetalle.Total = 0
            _ColsDetalle.Monto_Bonificacion = .Item("MontoBono")
            _ColsDetalle.Costo_Promedio_Inv = 0
            _ColsDetalle.Ultimo_Costo_Inv = 0
            _ColsDetalle.Factor_Unidades = .Item("Factor")
            _ColsDetalle.Pedido_Especial = 0
            _ColsDetalle.Impuesto_Bonifica = 0

            _ColsDetalle.Articulo_Aplica_Lote = .Item("Articulo_Aplica_Lote")
            _ColsDetalle.Articulo_Vence = .Item("Articulo_Vence")
            _ColsDetalle.Articulo_Dias_Vence = .Item("Articulo_Dias_Vence")
            _ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")
            _ColsDetalle.Articulo_Codigo_Principal = .Item("Articulo_Codigo_Principal")

            ' Discounts must be loaded before taxes, because the tax amount is computed from
            ' Costo_Bruto minus Descuento. Neither Boolean result is checked here. A failure is
            ' only recorded through Save_Msg inside each helper.
            Llenar_Descuentos_En_Catalogo()
            Llenar_Impuestos_En_Catalogo()

        End With

    End Sub
    ''' <summary>
    ''' Loads the supplier's discount definitions for this article and cost through
    ''' Lista_AXP_X_Fechas. The keys are the header's provider and agency plus the line's store,
    ''' article and gross cost. On failure it logs the error and returns False, leaving Descuentos
    ''' untouched. When no definitions exist it also leaves Descuentos as it was and returns True.
    ''' </summary>
    Private Function Llenar_Descuentos_En_Catalogo() As Boolean

        Dim _tDesc_X_Prov As New TProvDefDescuento(_Transaccion.Conexion)

        If Not _tDesc_X_Prov.Lista_AXP_X_Fechas(_ColsDetalle.Emp_Id, _Cols.Prov_Id, _Cols.Agencia_Id, _ColsDetalle.Articulo_Id, _ColsDetalle.Costo_Bruto) Then
            Save_Msg(Me, _tDesc_X_Prov.MSG_Error, "Llenar_Descuentos_En_Catalogo")
            Return False
        End If

        If _tDesc_X_Prov.Data.Tables(0).Rows.Count > 0 Then
            Dim pDataRow As DataRow

            _tDesc_X_Prov.Data.Tables(0).TableName = "Descuentos"
            For Each pDataRow In _tDesc_X_Prov.Data.Tables(0).Rows
                ' Each definition is kept with its percentage and amount set to zero, so the line
                ' carries the discount rows without any applied value.
                pDataRow("Detalle_Porcentaje") = 0
                pDataRow("Detalle_Monto") = 0
            Next

            If _ColsDetalle.Descuentos Is Nothing Then _ColsDetalle.Descuentos = New DataSet()
            _ColsDetalle.Descuentos.Tables.Clear()
            ' The table is cleared and then re-added as a Copy because a DataTable can belong to
            ' only one DataSet at a time.
            _ColsDetalle.Descuentos.Tables.Add(_tDesc_X_Prov.Data.Tables(0).Copy)

        End If

        Return True

    End Function
    ''' <summary>
    ''' Lists the purchase taxes that apply to the article at the header's branch. The query pairs
    ''' Impuesto_Article rows with a nonzero tax id against the branch's Impuesto_Sucursal rows for
    ''' the same tax and company, where Impuesto_Aplica_Compra is 1. It returns one row per tax. The
    ''' rows are stored in _ColsDetalle.Impuestos and summed into the line's tax percentage and
    ''' amount.
    ''' </summary>
    Private Function Llenar_Impuestos_En_Catalogo() As Boolean

        Dim _SQL As New TQuery(_Transaccion.Conexion)
        ' Per-tax amount is (Costo_Bruto - Descuento) / 100 * branch percentage. For a cost of
        ' 200, no discount and 13 percent, that is 2 * 13 = 26.
        Dim _Impuesto_Monto As New TExpOperation(New TValue((_ColsDetalle.Costo_Bruto - _ColsDetalle.Descuento) / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Monto")

        ' The key columns are constant zeros cast to Int, so they are integer-typed in the result.
        ' Only Articulo_Id carries the line's real value.
        _SQL.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Int, "Emp_Id"))
        _SQL.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Int, "Suc_Id"))
        _SQL.Selected(New TCast(New TValue(0, "Orden_Id"), TypeField.Int, "Orden_Id"))
        _SQL.Selected(New TValue(_ColsDetalle.Articulo_Id, "Articulo_Id"))
        _SQL.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Int, "Detalle_Id"))
        _SQL.Selected(New TIsNull(New TField("B", "Impuesto_Id", "Id"), New TValue(0), "Id"))
        _SQL.Selected(New TCast(New TValue(_ColsDetalle.Costo_Bruto - _ColsDetalle.Descuento, "Detalle_CostoConDesc"), TypeField.Float, "Detalle_CostoConDesc"))
        ' IsNull turns a missing percentage into 0, so the summation below never meets DBNull in
        ' this column.
        _SQL.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje", "Detalle_Impuesto_Porc"), New TValue(0), "Detalle_Impuesto_Porc"))
        _SQL.Selected(New TCast(_Impuesto_Monto, TypeField.Float, "Detalle_Impuesto_Monto"))
        _SQL.Selected(New TCast(New TValue(0), TypeField.Float, "Detalle_Impuesto_Monto_Bonifica"))

        ' Two FROM sources joined by the equality conditions in the Where calls form an inner
        ' join. An article tax with no matching purchase tax at the branch produces no row.
        _SQL.From(New TFrom("Impuesto_Articulo", "A"))
        _SQL.From(New TFrom("Impuesto_Sucursal", "B"))

        _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _SQL.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
        _SQL.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Articulo_Id))
        _SQL.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        _SQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        '-- Aumente esta validacion para que solo cargue los impuestos de compra en las establecidas --
        _SQL.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
        _SQL.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))
        '-- Fin de la validacion --

        If Not _SQL.Open() Then
            ' When the query fails, the method returns False and leaves Impuestos, Porc_Impuesto
            ' and Impuesto as they were.
            Save_Msg(Me, _SQL.MSG_Error, "Scanea")
            Return False
        End If

        If _SQL.RowCount > 0 Then

            _SQL.Data.TableName = "Impuestos"
            If _ColsDetalle.Impuestos Is Nothing Then _ColsDetalle.Impuestos = New DataSet()

            _ColsDetalle.Impuestos.Tables.Clear()
            _ColsDetalle.Impuestos.Tables.Add(_SQL.Data.Copy)

        Else
            ' When no tax applies, Impuestos still gets a table named "Impuestos", with no columns
            ' or rows, so readers can always find that table by name.
            _ColsDetalle.Impuestos = New DataSet()
            _ColsDetalle.Impuestos.Tables.Add(New DataTable("Impuestos"))
        End If

        'Sumando los impuestos totales 
        For Each _Row As DataRow In _SQL.Data.Rows()
            ' The values are added onto the line's current totals. Taxes of 13 and 2 percent give
            ' Porc_Impuesto 15, and with the example cost they give Impuesto 26 + 4 = 30.
            _ColsDetalle.Porc_Impuesto += _Row.Item("Detalle_Impuesto_Porc")
            _ColsDetalle.Impuesto += _Row.Item("Detalle_Impuesto_Monto")
        Next
        '----------------------------------------

        Return True

    End Function
    ''' <summary>
    ''' Builds an "ND" line for an item with no catalog match. Ids and costs are zero, the name and
    ''' article id are empty, and quantities are one. The boleta and detail ids are still drawn from
    ''' the same queries as catalog lines. Fields not set here, such as Factor_Unidades and the
    ''' discount and tax sets, keep whatever Initialize gave them.
    ''' </summary>
    Private Sub LlenarArticulosNoEncontrados()

        _ColsDetalle.Initialize()

        _ColsDetalle.Emp_Id = 0
        _ColsDetalle.Suc_Id = 0
        _ColsDetalle.Bodega_Id = 0

        _ColsDetalle.Boleta_Id = GetNext_Identity()
        _ColsDetalle.Detalle_Id = ObtieneProximoRegistro()

        _ColsDetalle.Art_Nombre = ""
        _ColsDetalle.Tipo_Linea = "ND"
        _ColsDetalle.Articulo_Id = ""
        _ColsDetalle.Fecha = Now
        _ColsDetalle.Transito = False

        _ColsDetalle.Bulto = 1
        _ColsDetalle.Cantidad_Pedida = 1
        _ColsDetalle.Cantidad_Entrada = 1
        _ColsDetalle.Cantidad_Facturada = 1
        _ColsDetalle.Cantidad_Scaneo = 1

        _ColsDetalle.Bonificacion = 0

        _ColsDetalle.Costo_Bruto = 0
        _ColsDetalle.Porc_ProntoPago = 0
        _ColsDetalle.ProntoPago = 0

        _ColsDetalle.Porc_Descuento = 0
        _ColsDetalle.Descuento = 0

        _ColsDetalle.Costo_Neto = 0

        _ColsDetalle.Porc_Impuesto = 0
        _ColsDetalle.Impuesto = 0

        _ColsDetalle.SubTotal_Bruto = 0
        _ColsDetalle.SubTotal_Neto = 0

        _ColsDetalle.Gasto = 0
        _ColsDetalle.Total = 0

        _ColsDetalle.Monto_Bonificacion = 0
        _ColsDetalle.Costo_Promedio_Inv = 0
        _ColsDetalle.Ultimo_Costo_Inv = 0
        _ColsDetalle.Pedido_Especial = 0

        _ColsDetalle.Impuesto_Bonifica = 0
        _ColsDetalle.Articulo_Aplica_Lote = False

    End Sub
    ''' <summary>
    ''' Returns one more than the highest Boleta_Id for the header's store, branch and warehouse,
    ''' checking both the live and the history header tables. The larger result wins, so an id
    ''' already moved to history is not issued again. For example, a live maximum of 40 gives 41, a
    ''' history maximum of 57 gives 58, and 58 is returned. If the first query fails, an exception
    ''' is thrown. If only the history query fails, that side counts as 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _Next_Boleta_Id As Long = 1
        Dim _Next_Boleta_Id_Hist As Long = 1
        Dim _SQL As New TQuery(_Transaccion.Conexion)

        _SQL.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
        _SQL.From(New TFrom("Boleta_Local_Encabezado", "A"))
        _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _SQL.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

        ' Empty tables give 1.
        If _SQL.Open Then
            If Not IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                _Next_Boleta_Id = _SQL.Data.Rows(0).Item("Maximo") + 1
            End If

            ' The query object is reset before reuse, otherwise the live-table select, source and
            ' filters would still be attached.
            _SQL.Clear()
            _SQL.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
            _SQL.From(New TFrom("Boleta_Local_Encabezado_Hist", "A"))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _SQL.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

            If _SQL.Open Then
                If Not IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                    _Next_Boleta_Id_Hist = _SQL.Data.Rows(0).Item("Maximo") + 1
                End If
            End If


            ' When both candidates are equal, the history value is returned, which is the same
            ' number.
            If _Next_Boleta_Id > _Next_Boleta_Id_Hist Then
                GetNext_Identity = _Next_Boleta_Id
            Else
                GetNext_Identity = _Next_Boleta_Id_Hist
            End If

        Else
            Throw New Exception(_SQL.MSG_Error)
        End If

    End Function
    ''' <summary>
    ''' Returns the next Detalle_id inside the header's boleta: the highest existing id plus one. A
    ''' maximum of 7 gives 8. No rows, or a failed query, give 1 without raising an error.
    ''' </summary>
    Private Function ObtieneProximoRegistro() As Long

        Dim _SQL As New TQuery(_Transaccion.Conexion)

        _SQL.Selected(New TMax(New TField("A", "Detalle_id"), "Maximo"))
        _SQL.From(New TFrom("Boleta_Local_Detalle", "A"))
        _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _SQL.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        _SQL.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

        If _SQL.Open Then
            If IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                ObtieneProximoRegistro = 1
            Else
                ObtieneProximoRegistro = _SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ObtieneProximoRegistro = 1
        End If

    End Function
    ''' <summary>
    ''' Loads company parameters into _ParamEmpresa only when Load succeeds, otherwise the previous
    ''' value stays. Then asks a new exchange-rate object for the differential of the company's
    ''' dollar currency at the current time, and the result stays on _Moneda_Tipo_Cambio.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean

        'Cargar tipo de cambio y moneda de trabajo
        '--------------------------------------------------------------------------------------------------
        Dim _ParamEmp As New TParametrosEmpresa(_Transaccion.Conexion)

        If _ParamEmp.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = _ParamEmp.Param
        End If

        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
        '--------------------------------------------------------------------------------------------------
    End Function
    ''' <summary>
    ''' Runs the Inv_Gen_Boleta_Local_CEDI procedure with seven positional parameters, so the order
    ''' of the Param calls must match the procedure's parameter order. On failure it logs the error,
    ''' copies it to _MsgError and returns False.
    ''' </summary>
    Private Function RecalculaBoleta(pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pPedido_Id As Integer) As Boolean

        Try

            Dim tSQL As New TStoreProcedure(_Transaccion.Conexion)

            tSQL.SpName = "Inv_Gen_Boleta_Local_CEDI"
            tSQL.Param(New TValue(pEmp_Id))
            tSQL.Param(New TValue(pSuc_Id))
            tSQL.Param(New TValue(pProv_Id))
            tSQL.Param(New TValue(pBodega_Id))
            tSQL.Param(New TValue(pBoleta_Id))
            tSQL.Param(New TValue(pOrden_Id))
            tSQL.Param(New TValue(pPedido_Id))

            If Not tSQL.Execute() Then
                Save_Msg(Me, tSQL.MSG_Error, "RecalculaBoleta")
                _MsgError = tSQL.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
        End Try

    End Function
    ''' <summary>
    ''' Reads Orden_Id and Pedido_Id from Boleta_Local_Factura_CEDI for the given store, branch and
    ''' order request. The result is added to _Data as a table named "Orden_Generada" for callers to
    ''' read by name. Query failures and exceptions both set _MsgError and return False.
    ''' </summary>
    Private Function DevolverOrdenCEDIGenerada(pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As Boolean

        Try

            Dim tSQL As New TQuery(_Transaccion.Conexion)

            tSQL.Selected(New TField("A", "Orden_Id"))
            tSQL.Selected(New TField("A", "Pedido_Id"))

            tSQL.From(New TFrom("Boleta_Local_Factura_CEDI", "A"))
            tSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            tSQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            tSQL.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))

            If tSQL.Open Then
                tSQL.Data.TableName = "Orden_Generada"
                _Data.Tables.Add(tSQL.Data)
                Return True
            Else
                Save_Msg(Me, tSQL.MSG_Error, "DevolverOrdenCEDIGenerada")
                _MsgError = tSQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns an empty string when the boleta still exists and its state is not "AP", "PD" or
    ''' "AN". Otherwise it returns a message naming the boleta. Exceptions are used only to route
    ''' each case to that message. Any other exception raised inside also comes back as text rather
    ''' than propagating.
    ''' </summary>
    Private Function ValidaEstadoBoleta() As String

        Try

            Dim _Estado As String = ""

            If ListBoleta(_Estado) Then
                If _Estado = "AP" Then
                    Throw New System.Exception("La Boleta Local " & _Cols.Boleta_Id & " ya fue aplicada por otro usuario.")
                ElseIf _Estado = "PD" Then
                    Throw New System.Exception("La Boleta Local " & _Cols.Boleta_Id & " fue pendiente de distribucion por otro usuario.")
                ElseIf _Estado = "AN" Then
                    Throw New System.Exception("La Boleta Local " & _Cols.Boleta_Id & " fue anulada por otro usuario.")
                End If
            Else
                ' A False result from ListBoleta is reported as the boleta having been deleted,
                ' whatever the actual cause of the failure.
                Throw New System.Exception("La Boleta Local " & _Cols.Boleta_Id & " fue eliminada por otro usuario.")
            End If

            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Copies the header keys onto a TOrdenLocal and asks for the order's state. Only "AN" blocks,
    ''' giving a message, and every other state returns an empty string. Exceptions from the lookup
    ''' are also returned as message text.
    ''' </summary>
    Private Function ValidaEstadoOrden() As String

        Try

            ' Verifica que Orden no este anulada o anule la boleta
            Dim _OrdenLocal = New TOrdenLocal(_Transaccion.Conexion)

            _OrdenLocal.Col.Emp_Id = _Cols.Emp_Id
            _OrdenLocal.Col.Suc_Id = _Cols.Suc_Id
            _OrdenLocal.Col.Orden_Id = _Cols.Orden_Id
            _OrdenLocal.Col.Bodega_Id = _Cols.Bodega_Id

            Dim _Estado_Orden As String = _OrdenLocal.ValidaEstado_Orden()

            If _Estado_Orden = "AN" Then
                Throw New System.Exception("La Orden Local " & _Cols.Orden_Id & " esta anulada, por lo que no se puede aplicar la Boleta Local.")
            End If

            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
#End Region

End Class
