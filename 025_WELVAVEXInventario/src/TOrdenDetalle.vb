' Fills one purchase-order detail line from catalog data when an article is scanned; the class
' does no table writes of its own. Scanea reads the keys already set on Col (company, article,
' provider, agency, branch, warehouse) and checks them through a chain of lookups: article, volume
' unit, article-provider, article-provider-agency and article-warehouse. After each check it
' copies names, costs, packing factor, discounts and stock figures into Col, then attaches bonus,
' discount and tax tables as DataSets. Every lookup is built on the connection of the inherited
' _Transaccion. When a step fails, Col.MsgError is set and False is returned, but the fields
' earlier steps copied stay on Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad.Biblioteca
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

Public Class TOrdenDetalle
	Inherits TManagerTable
    ''' <summary>
    ''' Holds both the input keys Scanea reads and every value it writes back, so callers set the
    ''' keys here before the scan and read the results here afterwards.
    ''' </summary>
    Private _Cols As New TRegOrdenDetalle
    Public Property Col As TRegOrdenDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegOrdenDetalle)
            ' Replacing the record swaps the whole instance; Scanea always works on whichever
            ' instance is current.
            _Cols = Value
        End Set
    End Property


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Insert, Modify, Remove, ListKey and List all return False, so this class only supports
    ''' scanning and cannot be used for table writes.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function


    Public Overrides Function Modify() As Boolean
        Return False
    End Function


    Public Overrides Function Remove() As Boolean
        Return False
    End Function


    Public Overrides Function ListKey() As Boolean
        Return False
    End Function


    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when every lookup succeeds; pInterfazTercero = True skips the provider
    ''' Disponible check and the warehouse Activo check but keeps all existence checks.
    ''' </summary>
    Public Function Scanea(Optional ByVal pInterfazTercero As Boolean = False) As Boolean
        ' Cleared first so an error from an earlier scan on the same Col is never reported for
        ' this one.
        _Cols.MsgError = ""
        Try
            Dim vArticulo As New Catalogos.TArticulo(Me._Transaccion.Conexion)
            vArticulo.Col.Emp_Id = _Cols.Emp_id
            vArticulo.Col.Articulo_Id = _Cols.Art_id
            vArticulo.Agencia_Id = _Cols.Agencia
            vArticulo.Proveedor = _Cols.Prov_id
            If Not vArticulo.ArticuloEnBD() Then
                ' The catalog's own message is preferred; the generic text is used only when the
                ' catalog gave none.
                If vArticulo.MSG_Error <> "" Then
                    _Cols.MsgError = vArticulo.MSG_Error
                Else
                    _Cols.MsgError = "Artículo no existe"
                End If
                Return False
            End If
            ' Agencia = -1 selects the plain ListKey lookup; any other value uses
            ' ListKey_Orden_Local, whose failure is reported as the article not belonging to the
            ' agency.
            If _Cols.Agencia = -1 Then
                If Not vArticulo.ListKey Then
                    _Cols.MsgError = "Artículo no existe"
                    Return False
                End If
            Else
                If Not vArticulo.ListKey_Orden_Local() Then
                    _Cols.MsgError = "Artículo no pertenece a la agencia"
                    Return False
                End If
            End If
            ' Any non-empty Codigo_Padre rejects the article before any of its data is copied.
            If vArticulo.Col.Codigo_Padre <> "" Then
                _Cols.MsgError = "Artículo es suelto"
                Return False
            End If
            _Cols.Art_id_Padre = vArticulo.Col.Codigo_Padre
            _Cols.Codigo_Principal = vArticulo.Col.Codigo_Principal
            _Cols.Nombre = vArticulo.Col.Nombre
            ' Art_id is overwritten with the value the catalog returned, and every later lookup
            ' and the tax query use that value.
            _Cols.Art_id = vArticulo.Col.Articulo_Id

            _Cols.AxPA_Imp_Espe = vArticulo.Col.AxPA_Imp_Espe
            _Cols.AxPA_Monto_Est = vArticulo.Col.AxPA_Monto_Est
            _Cols.AxPA_Monto_Bonificacion = vArticulo.Col.AxPA_Monto_Bonificacion

            _Cols.Costo_Bruto = vArticulo.Col.AxPA_Costo
            ' Both fields start from the same catalog cost; Costo_Bruto is the base for the
            ' discount, the tax amounts and the discount-by-date lookup below.
            _Cols.Costo_Bruto_Original = vArticulo.Col.AxPA_Costo

            _Cols.Articulo_Decimales = vArticulo.Col.Decimales
            _Cols.Articulo_Cubicaje_Empaque = vArticulo.Col.Cubicaje_Empaque
            _Cols.Articulo_Cubicaje_Producto = vArticulo.Col.Cubicaje_Producto
            _Cols.Nauca = vArticulo.Col.Nauca_Id
            Dim vUnidad As New Catalogos.TUnidad(Me._Transaccion.Conexion)
            vUnidad.Col.Emp_Id = vArticulo.Col.Emp_Id
            vUnidad.Col.Unidad_Id = vArticulo.Col.Unidad_Id_Volumen
            ' The unit is loaded only for Unidad_Id_Volumen > 0; for 0 or a negative id no lookup
            ' runs, and Unidad_Volumen and Unidad_Simbolo take whatever an unloaded TUnidad.Col
            ' holds.
            If vArticulo.Col.Unidad_Id_Volumen > 0 Then
                If Not vUnidad.ListKey() Then
                    _Cols.MsgError = "Artículo sin unidad de volumen de cubicaje"
                    Return False
                End If
            End If
            _Cols.Unidad_id = vArticulo.Col.Unidad_Id_Volumen
            _Cols.Unidad_Volumen = vUnidad.Col.Nombre
            _Cols.Unidad_Simbolo = vUnidad.Col.Simbolo

            Dim vArticuloProveedor As New TArticuloXProveedor(Me._Transaccion.Conexion)
            vArticuloProveedor.Col.Emp_Id = _Cols.Emp_id
            vArticuloProveedor.Col.Articulo_Id = _Cols.Art_id
            vArticuloProveedor.Col.Prov_Id = _Cols.Prov_id
            If Not vArticuloProveedor.ListKey Then
                _Cols.MsgError = "Artículo no pertenece al proveedor"
                Return False
            End If
            ' The record must exist for the provider either way; only its Disponible flag is
            ' ignored for the third-party interface.
            If (Not pInterfazTercero AndAlso Not vArticuloProveedor.Col.Disponible) Then
                _Cols.MsgError = "Artículo no disponible"
                Return False
            End If

            Dim vArticuloProveedorAgencia As New Catalogos.TArticuloXProveedorAgencia(Me._Transaccion.Conexion)
            vArticuloProveedorAgencia.Col.Emp_Id = _Cols.Emp_id
            vArticuloProveedorAgencia.Col.Articulo_Id = _Cols.Art_id
            vArticuloProveedorAgencia.Col.Prov_Id = _Cols.Prov_id
            vArticuloProveedorAgencia.Col.Agencia_Id = _Cols.Agencia
            If Not vArticuloProveedorAgencia.ListKey Then
                _Cols.MsgError = "Artículo no pertenece al proveedor / Agencia"
                Return False
            End If
            ' Packing factor, commercial and financial discounts and the part code all come from
            ' the provider-agency record, not from the article itself.
            _Cols.CantidadXEmpaque = vArticuloProveedorAgencia.Col.Factor_Empaque
            'obtiene los descuentos de la compra
            _Cols.Porc_Descuento = vArticuloProveedorAgencia.Col.Desc_Comercial
            _Cols.Porc_ProntoPago = vArticuloProveedorAgencia.Col.Desc_Financiero
            _Cols.Codigo_Parte = vArticuloProveedorAgencia.Col.Parte

            Dim vArticuloBodega As New Catalogos.TArticuloXCompra(Me._Transaccion.Conexion)
            vArticuloBodega.Col.Emp_Id = _Cols.Emp_id
            vArticuloBodega.Col.Suc_Id = _Cols.Suc_id
            vArticuloBodega.Col.Bodega_Id = _Cols.Bod_id
            vArticuloBodega.Col.Articulo_Id = _Cols.Art_id
            vArticuloBodega.Col.Activo = False
            If Not vArticuloBodega.ListKey Then
                ' The lookup's own message goes only to the log; the caller sees a fixed text in
                ' MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vArticuloBodega.MSG_Error, "Scanea")
                _Cols.MsgError = "El artículo no está asociado a la bodega de recepción de mercadería"
                Return False
            Else
                If Not pInterfazTercero Then
                    If Not vArticuloBodega.Col.Activo Then
                        _Cols.MsgError = "El artículo no está activo para compras"
                        Return False
                    End If
                End If

                ' Stock, rotation limits, transit, daily average and last-purchase data are taken
                ' from the receiving warehouse record.
                _Cols.Existencia = vArticuloBodega.Col.Existencia_Total
                _Cols.Maximo = vArticuloBodega.Col.Rotacion_Maximo
                _Cols.Minimo = vArticuloBodega.Col.Rotacion_Minimo
                _Cols.Transito = vArticuloBodega.Col.Transito
                _Cols.PVD = vArticuloBodega.Col.Promedio_Diario

                _Cols.Fecha_Ult_Compra = vArticuloBodega.Col.Fecha_Ult_Compra
                _Cols.Cantidad_Ult_Compra = vArticuloBodega.Col.Cantidad_Ult_Compra
            End If

            'verificar si es bonificacion
            Dim vArticuloEsBono As New TArticuloBonificacion(Me._Transaccion.Conexion)
            ' Finds active bonus definitions for this company, provider and article.
            Dim vParam As New ParamFilter
            vParam.Empresa = _Cols.Emp_id
            vParam.Proveedor = _Cols.Prov_id
            vParam.Articulo = _Cols.Art_id
            vParam.TipoFiltro = TParam.Activo
            If Not vArticuloEsBono.List(vParam) Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vArticuloEsBono.MSG_Error, "Scanea")
                _Cols.MsgError = vArticuloEsBono.MSG_Error
                Return False
            End If
            ' Detalle is replaced only when bonus rows exist; with none, a Detalle left on the
            ' same Col by a previous scan is kept unchanged.
            If vArticuloEsBono.Data.Tables(0).Rows.Count > 0 Then
                vArticuloEsBono.Data.Tables(0).TableName = "BONO"
                If _Cols.Detalle Is Nothing Then
                    _Cols.Detalle = New DataSet
                End If
                _Cols.Detalle.Tables.Clear()
                ' A copy is added because a DataTable that already belongs to one DataSet cannot
                ' be added to another.
                _Cols.Detalle.Tables.Add(vArticuloEsBono.Data.Tables(0).Copy())
            End If

            Dim vDescuentos As New TProvDefDescuento(Me._Transaccion.Conexion)
            ' The current cost is passed along with company, provider, agency and article.
            If Not vDescuentos.Lista_AXP_X_Fechas(_Cols.Emp_id, _Cols.Prov_id, _Cols.Agencia, _Cols.Art_id, _Cols.Costo_Bruto) Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vDescuentos.MSG_Error, "Scanea")
                _Cols.MsgError = vDescuentos.MSG_Error
                Return False
            End If
            ' As with bonuses, Descuentos is replaced only when rows come back, otherwise any
            ' earlier value stays.
            If vDescuentos.Data.Tables(0).Rows.Count > 0 Then
                vDescuentos.Data.Tables(0).TableName = "Descuentos"
                If _Cols.Descuentos Is Nothing Then
                    _Cols.Descuentos = New DataSet
                End If
                _Cols.Descuentos.Tables.Clear()
                _Cols.Descuentos.Tables.Add(vDescuentos.Data.Tables(0).Copy)
            End If

            Dim vQuery As New TQuery(Me._Transaccion.Conexion)
            ' Example: Costo_Bruto 100 and Porc_Descuento 10 give vDescuetoMonto 10 and
            ' vCostoConDescuento 90.
            Dim vDescuetoMonto As Double = _Cols.Costo_Bruto * _Cols.Porc_Descuento / 100
            Dim vCostoConDescuento As Double = _Cols.Costo_Bruto - vDescuetoMonto
            ' Each tax row's amount is (discounted cost / 100) × Impuesto_Porcentaje, e.g. 90 /
            ' 100 × 13 = 11.7; the bonus variant below uses the undiscounted cost, 100 / 100 × 13
            ' = 13.
            Dim vvImpuestoMonto As New TExpOperation(New TValue((_Cols.Costo_Bruto - vDescuetoMonto) / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Impuesto_Monto")
            Dim vvImpuestoMontoBon As New TExpOperation(New TValue(_Cols.Costo_Bruto / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Impuesto_Monto_Bonifica")

            ' Emp_Id, Suc_Id, Orden_Id and Detalle_Id are selected as the constant 0; only
            ' Articulo_Id carries a real key in each tax row.
            vQuery.Selected(New TValue(0, "Emp_Id"))
            vQuery.Selected(New TValue(0, "Suc_Id"))
            vQuery.Selected(New TValue(0, "Orden_Id"))
            vQuery.Selected(New TValue(_Cols.Art_id, "Articulo_Id"))
            vQuery.Selected(New TValue(0, "Detalle_Id"))
            vQuery.Selected(New TIsNull(New TField("B", "Impuesto_Id", "Id"), New TValue(0), "Id"))
            vQuery.Selected(New TCast(New TValue(vCostoConDescuento), TypeField.Money, "Detalle_CostoConDesc"))
            vQuery.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje"), New TValue(0), "Detalle_Impuesto_Porc"))
            vQuery.Selected(vvImpuestoMonto)
            vQuery.Selected(vvImpuestoMontoBon)
            ' Joins the article's tax links (A) to the branch's tax settings (B) through the Where
            ' conditions, giving one row for each nonzero tax that applies to purchases at this
            ' branch.
            vQuery.From(New TFrom("Impuesto_Articulo", "A", True))
            vQuery.From(New TFrom("Impuesto_Sucursal", "B", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            vQuery.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
            vQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Art_id))
            vQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            vQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            vQuery.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
            vQuery.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1)) 'Esto corresponde al Impuesto_Aplica_Compra 
            If Not vQuery.Open() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "Scanea")
                _Cols.MsgError = vQuery.MSG_Error
                Return False
            End If
            ' With no rows, a new DataSet holding an empty "Impuestos" table is built, so
            ' Impuestos is never Nothing after a successful scan.
            If vQuery.RowCount > 0 Then
                vQuery.Data.TableName = "Impuestos"
                If _Cols.Impuestos Is Nothing Then
                    _Cols.Impuestos = New DataSet
                End If
                _Cols.Impuestos.Tables.Clear()
                _Cols.Impuestos.Tables.Add(vQuery.Data.Copy)
            Else
                _Cols.Impuestos = New DataSet
                _Cols.Impuestos.Tables.Add(New DataTable("Impuestos"))
            End If

            'para totalizar el porcentaje del los impuestos
            Dim _IndRow As DataRow
            ' This starts from 0 and adds each tax percentage. Taxes
            ' of 13 and 2 add 15. The value is never DBNull because the query wraps it in IsNull
            ' with 0.
            _Cols.Porc_Impuesto = 0
            For Each _IndRow In vQuery.Data.Rows
                _Cols.Porc_Impuesto += _IndRow.Item("Detalle_Impuesto_Porc")
            Next

            ' Runs last, and cannot fail the scan: on a query error or no match it gives "".
            _Cols.Equivalente_Id = Obtener_Equivalente(_Cols.Emp_id, _Cols.Art_id)

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _Cols.MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Record_Load does nothing and GetNext_Identity always returns 1.
    ''' </summary>
    Protected Overrides Sub Record_Load()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Returns the equivalent with the most recent Articulo_Fec_Actualizacion, or "" when there is
    ''' none or when the query fails (the failure is logged).
    ''' </summary>
    Private Function Obtener_Equivalente(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        With New TQuery(Me._Transaccion.Conexion)
            .Top = 1
            .Selected(New TField("A", "Equivalente_Id"))
            .From(New TFrom("Articulo_Equivalente", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            .OrdenBy("A", "Articulo_Fec_Actualizacion", TipoOrden.Descendente)

            If Not .Open Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Obtener_Equivalente")
                Return ""
            End If
            If .Data.Rows.Count > 0 Then
                ' The column value comes back as Object and is converted to String on return.
                Return .Data.Rows(0).Item("Equivalente_Id")
            Else
                Return ""
            End If
        End With
    End Function


End Class
