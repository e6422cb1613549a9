' Validates a scanned article for a directed purchase and loads an existing directed purchase into
' memory. Scanea runs a chain of catalog, supplier, agency, warehouse, bonus, discount and tax
' lookups, filling the shared _Det record and stopping at the first failure with a message in
' _Det.MsgError. LlenarEncabezadoCompra reads the header selected by the keys in _Cols, places it
' in _Data as "Encabezado" and then calls LlenarDetalleCompraDirigida. The detail loader reads
' agency and supplier from that header row, so it must run after the header is loaded. It then
' calls the discount and tax loaders in that order.
Option Strict Off
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TCompraDirigida
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when every lookup and check passes. Any failure sets _Det.MsgError and
    ''' returns False at once, so later fields of _Det keep whatever they held before. Exceptions
    ''' are logged through Save_Msg and their message copied to _Det.MsgError.
    ''' </summary>
    Public Function Scanea() As Boolean
        ' Clears the previous message so a stale error does not survive a successful scan.
        _Det.MsgError = ""
        Try
            ' The entered id is replaced by the result of Obtener_Equivalente before any lookup,
            ' so every query below and the final _Det.Art_id use that value.
            _Det.Art_id = Obtener_Equivalente(_Det.Art_id, _Det.Emp_id)
            Dim m_entidad As New TArticulo(_Transaccion.Conexion)
            m_entidad.Col.Emp_Id = _Det.Emp_id
            m_entidad.Col.Articulo_Id = _Det.Art_id
            m_entidad.Agencia_Id = _Det.Agencia
            m_entidad.Proveedor = _Det.Prov_id
            ArticuloRotacion()
            ' When the article is not found, the entity's own error text is preferred and a
            ' generic message is used only if that text is empty.
            If Not m_entidad.ArticuloEnBD Then
                If m_entidad.MSG_Error <> "" Then
                    _Det.MsgError = m_entidad.MSG_Error
                Else
                    _Det.MsgError = "Articulo no Existe"
                End If
                Return False
            End If
            ' With Agencia equal to -1 the plain key lookup is used. Any other value uses
            ' ListKey_Orden_Local, with the agency and supplier set just above, and a failure is
            ' reported as the article not belonging to the agency.
            If _Det.Agencia = -1 Then
                If Not m_entidad.ListKey Then
                    _Det.MsgError = "Articulo no Existe"
                    Return False
                End If
            Else
                If Not m_entidad.ListKey_Orden_Local Then
                    _Det.MsgError = "Artículo no pertenece a la agencia"
                    Return False
                End If
            End If
            ' Only articles with an empty Codigo_Padre get past this check, so Art_id_Padre below
            ' is always stored as an empty string.
            If m_entidad.Col.Codigo_Padre <> "" Then
                _Det.MsgError = "Articulo es suelto"
                Return False
            End If
            _Det.Art_id_Padre = m_entidad.Col.Codigo_Padre
            _Det.Codigo_Principal = m_entidad.Col.Codigo_Principal
            _Det.Nombre = m_entidad.Col.Nombre
            ' Art_id is overwritten with the id the entity actually loaded.
            _Det.Art_id = m_entidad.Col.Articulo_Id
            _Det.Factor_Unitario = m_entidad.Col.Factor_Unitario
            _Det.AxPA_Imp_Espe = m_entidad.Col.AxPA_Imp_Espe
            _Det.AxPA_Monto_Est = m_entidad.Col.AxPA_Monto_Est
            _Det.AxPA_Monto_Bonificacion = m_entidad.Col.AxPA_Monto_Bonificacion
            ' Costo_Bruto comes from AxPA_Costo and feeds both the dated discount lookup and the
            ' tax amount calculation further down.
            _Det.Costo_Bruto = m_entidad.Col.AxPA_Costo
            _Det.Articulo_Decimales = m_entidad.Col.Decimales
            _Det.Articulo_Cubicaje_Empaque = m_entidad.Col.Cubicaje_Empaque
            _Det.Articulo_Cubicaje_Producto = m_entidad.Col.Cubicaje_Producto
            _Det.Nauca = m_entidad.Col.Nauca_Id


            Dim l_Unidades As New TUnidad(_Transaccion.Conexion)
            l_Unidades.Col.Emp_Id = m_entidad.Col.Emp_Id
            l_Unidades.Col.Unidad_Id = m_entidad.Col.Unidad_Id_Volumen
            ' The unit lookup is required only when Unidad_Id_Volumen is greater than 0. With 0 or
            ' less no lookup runs, and the name and symbol come from the freshly created TUnidad's
            ' Col as they stand.
            If m_entidad.Col.Unidad_Id_Volumen > 0 Then
                If Not l_Unidades.ListKey Then
                    _Det.MsgError = "Artículo sin unidad de volumen de cubicaje"
                    Return False
                End If
            End If
            _Det.Unidad_id = m_entidad.Col.Unidad_Id_Volumen
            _Det.Unidad_Volumen = l_Unidades.Col.Nombre
            _Det.Unidad_Simbolo = l_Unidades.Col.Simbolo

            Dim m_entidad1 As New TArticuloXProveedor(_Transaccion.Conexion)
            m_entidad1.Col.Emp_Id = _Det.Emp_id
            m_entidad1.Col.Articulo_Id = _Det.Art_id
            m_entidad1.Col.Prov_Id = _Det.Prov_id
            ' The article must be linked to the supplier and the link must be marked Disponible.
            ' Either miss ends the scan.
            If Not m_entidad1.ListKey Then
                _Det.MsgError = "Artículo no pertenece al proveedor"
                Return False
            End If
            If Not m_entidad1.Col.Disponible Then
                _Det.MsgError = "Artículo no disponible"
                Return False
            End If

            Dim m_entidad2 As New TArticuloXProveedorAgencia(_Transaccion.Conexion)
            m_entidad2.Col.Emp_Id = _Det.Emp_id
            m_entidad2.Col.Articulo_Id = _Det.Art_id
            m_entidad2.Col.Prov_Id = _Det.Prov_id
            m_entidad2.Col.Agencia_Id = _Det.Agencia
            ' The supplier-and-agency link is looked up with Agencia as given, including -1. It
            ' supplies the packing factor, the commercial and financial discount percentages and
            ' the part code.
            If Not m_entidad2.ListKey Then
                _Det.MsgError = "Artículo no pertenece al proveedor / Agencia"
                Return False
            End If
            _Det.CantidadXEmpaque = m_entidad2.Col.Factor_Empaque
            _Det.Porc_Descuento = m_entidad2.Col.Desc_Comercial
            _Det.Porc_ProntoPago = m_entidad2.Col.Desc_Financiero
            _Det.Codigo_Parte = m_entidad2.Col.Parte

            Dim m_entidad3 As New TArticuloXCompra(_Transaccion.Conexion)
            m_entidad3.Col.Emp_Id = _Det.Emp_id
            m_entidad3.Col.Suc_Id = _Det.Suc_id
            m_entidad3.Col.Bodega_Id = _Det.Bod_id
            m_entidad3.Col.Articulo_Id = _Det.Art_id
            ' Activo is preset to False before the lookup. Once the record is found, it is tested,
            ' so a found but inactive article is rejected with its own message.
            m_entidad3.Col.Activo = False
            If Not m_entidad3.ListKey Then
                Save_Msg(Me, m_entidad3.MSG_Error, "Scanea")
                _Det.MsgError = "El artículo no está asociado a la bodega de recepción de mercadería"
                Return False
            Else
                If Not m_entidad3.Col.Activo Then
                    _Det.MsgError = "El artículo no está activo para compras"
                    Return False
                End If
            End If
            ' Stock, transit, rotation limits and daily average come from the warehouse purchase
            ' record found above.
            _Det.Existencia = m_entidad3.Col.Existencia_Total
            _Det.Maximo = m_entidad3.Col.Rotacion_Maximo
            _Det.Minimo = m_entidad3.Col.Rotacion_Minimo
            _Det.Transito = m_entidad3.Col.Transito
            _Det.PVD = m_entidad3.Col.Promedio_Diario

            Dim l_bono As New TArticuloBonificacion(_Transaccion.Conexion)
            Dim lrpar As New ParamFilter
            lrpar.Empresa = _Det.Emp_id
            lrpar.Proveedor = _Det.Prov_id
            lrpar.Articulo = _Det.Art_id
            lrpar.TipoFiltro = TParam.None
            ' A failed bonus query ends the scan. A query that succeeds but returns no rows leaves
            ' _Det.Detalle exactly as it was.
            If Not l_bono.List(lrpar) Then
                Save_Msg(Me, l_bono.MSG_Error, "Scanea")
                _Det.MsgError = l_bono.MSG_Error

                Return False
            End If
            If l_bono.Data.Tables(0).Rows.Count > 0 Then
                l_bono.Data.Tables(0).TableName = "BONO"
                If _Det.Detalle Is Nothing Then
                    _Det.Detalle = New DataSet
                End If
                _Det.Detalle.Tables.Clear()
                ' A copy is added because a DataTable can belong to only one DataSet, and
                ' l_bono.Data still owns the original. Clearing first keeps a single "BONO" table
                ' in Detalle.
                _Det.Detalle.Tables.Add(l_bono.Data.Tables(0).Copy)
            End If

            Dim l_Descuentos As New TProvDefDescuento(_Transaccion.Conexion)
            ' Discounts valid by date are requested for company, supplier, agency, article and
            ' gross cost. The result follows the same clear-and-copy pattern as the bonus table,
            ' under the name "Descuentos".
            If Not l_Descuentos.Lista_AXP_X_Fechas(_Det.Emp_id, _Det.Prov_id, _Det.Agencia, _Det.Art_id, _Det.Costo_Bruto) Then
                Save_Msg(Me, l_Descuentos.MSG_Error, "Scanea")
                _Det.MsgError = l_Descuentos.MSG_Error

                Return False
            End If
            If l_Descuentos.Data.Tables(0).Rows.Count > 0 Then
                l_Descuentos.Data.Tables(0).TableName = "Descuentos"
                If _Det.Descuentos Is Nothing Then
                    _Det.Descuentos = New DataSet
                End If
                _Det.Descuentos.Tables.Clear()
                _Det.Descuentos.Tables.Add(l_Descuentos.Data.Tables(0).Copy)
            End If

            Dim _tabla As TQuery
            _tabla = New TQuery(_Transaccion.Conexion)

            ' Commercial discount amount. Example: a gross cost of 200 at 10 percent gives 20.
            Dim m_descuen As Double = _Det.Costo_Bruto * _Det.Porc_Descuento / 100

            ' The discounted cost divided by 100 is computed here. The query multiplies it by each
            ' row's B.Impuesto_Porcentaje. Example: (200 - 20) / 100 = 1.8, and at 13 percent that
            ' gives 23.4 as Detalle_Impuesto_Monto.
            Dim Det_Impuesto As New TExpOperation(New TValue((_Det.Costo_Bruto - m_descuen) / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Monto")


            ' Every key column except Articulo_Id is the constant 0 cast to text. Only the
            ' article, tax id, percentage and amount carry real values.
            _tabla.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Varchar, "Emp_Id"))
            _tabla.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Varchar, "Suc_Id"))
            _tabla.Selected(New TCast(New TValue(0, "CDirigida_Id"), TypeField.Varchar, "CDirigida_Id"))
            _tabla.Selected(New TValue(_Det.Art_id, "Articulo_Id"))
            _tabla.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Varchar, "Detalle_Id"))
            ' IsNull turns a missing tax id or percentage into 0, so the summing loop below never
            ' meets a null.
            _tabla.Selected(New TIsNull(New TField("B", "Impuesto_Id", "Id"), New TValue(0), "Id"))
            _tabla.Selected(New TCast(New TValue(0, "Detalle_CostoConDesc"), TypeField.Money, "Detalle_CostoConDesc"))
            _tabla.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje", "Detalle_Impuesto_Porc"), New TValue(0), "Detalle_Impuesto_Porc"))
            _tabla.Selected(New TCast(Det_Impuesto, TypeField.Money, "Detalle_Impuesto_Monto"))

            ' Article taxes (A) are joined to branch taxes (B).
            _tabla.From(New TFrom("Impuesto_Articulo", "A", True))
            _tabla.From(New TFrom("Impuesto_Sucursal", "B", True))

            ' The filters keep the article's nonzero taxes for this company and match them to the
            ' same tax in the receiving branch. Only taxes flagged Impuesto_Aplica_Compra = 1
            ' remain.
            _tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Det.Emp_id))
            _tabla.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
            _tabla.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Det.Art_id))
            _tabla.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _tabla.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Det.Suc_id))
            _tabla.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
            _tabla.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

            ' With rows, a copy of the result replaces the contents of Impuestos. With no rows,
            ' Impuestos becomes a new DataSet holding an empty "Impuestos" table, so callers
            ' always find that table. A failed open ends the scan.
            If _tabla.Open Then
                If _tabla.RowCount > 0 Then
                    _tabla.Data.TableName = "Impuestos"
                    If _Det.Impuestos Is Nothing Then
                        _Det.Impuestos = New DataSet
                    End If
                    _Det.Impuestos.Tables.Clear()
                    _Det.Impuestos.Tables.Add(_tabla.Data.Copy)
                Else
                    _Det.Impuestos = New DataSet
                    _Det.Impuestos.Tables.Add(New DataTable("Impuestos"))
                End If
            Else
                Save_Msg(Me, _tabla.MSG_Error, "Scanea")
                _Det.MsgError = _tabla.MSG_Error
                Return False
            End If

            ' Porc_Impuesto starts from 0 and takes the sum of all applicable tax
            ' percentages. Example: 13 and 2 give 15. No rows give 0.
            _Det.Porc_Impuesto = 0
            For Each fila As DataRow In _tabla.Data.Rows
                _Det.Porc_Impuesto += fila.Item("Detalle_Impuesto_Porc")
            Next
            Return True
        Catch ex As Exception
            ' Unlike the other error paths in this method, the log location here is the
            ' exception's Source, not "Scanea".
            Save_Msg(Me, ex.Message, ex.Source)
            _Det.MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the header whose Emp_Id, Suc_Id and CDirigida_Id match _Cols, joined to Proveedor to
    ''' obtain Prov_Nombre. On success it also triggers loading of the detail rows.
    ''' </summary>
    Public Function LlenarEncabezadoCompra() As Boolean
        Try
            Dim _tabla As TQuery
            _tabla = New TQuery(_Transaccion.Conexion)

            _tabla.Selected(New TField("A", "Emp_Id"))
            _tabla.Selected(New TField("A", "Suc_Id"))
            _tabla.Selected(New TField("A", "CDirigida_Id"))
            _tabla.Selected(New TField("A", "Bodega_Id"))
            _tabla.Selected(New TField("A", "Prov_Id"))
            _tabla.Selected(New TField("B", "Prov_Nombre"))
            _tabla.Selected(New TField("A", "Agencia_Id"))
            _tabla.Selected(New TField("A", "CDirigida_Descuento_Global"))
            _tabla.Selected(New TField("A", "CDirigida_Observacion"))
            _tabla.Selected(New TField("A", "CDirigida_Costo_Bruto"))
            _tabla.Selected(New TField("A", "CDirigida_Descuento"))
            _tabla.Selected(New TField("A", "CDirigida_Impuesto"))
            _tabla.Selected(New TField("A", "CDirigida_Gasto"))
            _tabla.Selected(New TField("A", "CDirigida_Bonificacion_Monto"))
            _tabla.Selected(New TField("A", "CDirigida_Estado"))
            _tabla.Selected(New TField("A", "CDirigida_Fecha_Crea"))
            _tabla.Selected(New TField("A", "CDirigida_Usuario_Crea"))
            _tabla.Selected(New TField("A", "CDirigida_Fecha_Aplica"))
            _tabla.Selected(New TField("A", "CDirigida_Usuario_Aplica"))
            _tabla.Selected(New TField("A", "CDirigida_Fecha_Anula"))
            _tabla.Selected(New TField("A", "CDirigida_Usuario_Anula"))
            _tabla.Selected(New TField("A", "CDirigida_Fecha_Entrada_Estimada"))

            _tabla.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            _tabla.From(New TFrom("Proveedor", "B", True))

            _tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _tabla.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _tabla.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
            _tabla.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _tabla.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            If _tabla.Open Then
                ' Clear runs only after rows are confirmed. A lookup that finds nothing leaves
                ' _Data untouched, but it still sets _Eof, the message and resets _Cols.
                If _tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _tabla.Data.TableName = "Encabezado"
                    ' The header table must already be in _Data before the detail loader runs,
                    ' because that loader reads its first row. True is returned whatever
                    ' LlenarDetalleCompraDirigida returns.
                    _Data.Tables.Add(_tabla.Data)
                    LlenarDetalleCompraDirigida()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Error paths here log under the label "ListKey".
                Save_Msg(Me, _tabla.MSG_Error, "ListKey")
                _MsgError = _tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires an "Encabezado" table with at least one row in _Data. Without one, the access in
    ''' the filters throws, the exception is caught and False is returned. Detail lines (A) are
    ''' joined to Articulo (B) and to the supplier-and-agency link (C) and ordered by Detalle_Id.
    ''' </summary>
    Public Function LlenarDetalleCompraDirigida() As Boolean
        Try
            Dim _tabla As TQuery
            _tabla = New TQuery(_Transaccion.Conexion)

            _tabla.Selected(New TField("A", "Emp_Id"))
            _tabla.Selected(New TField("A", "Suc_Id"))
            ' CDirigida_Id is exposed under the alias Orden_Id.
            _tabla.Selected(New TField("A", "CDirigida_Id", "Orden_Id"))
            _tabla.Selected(New TField("A", "Detalle_Id"))
            _tabla.Selected(New TField("A", "Articulo_Id"))
            _tabla.Selected(New TField("B", "Articulo_Codigo_Principal"))
            _tabla.Selected(New TField("B", "Articulo_Nombre"))
            _tabla.Selected(New TField("A", "Detalle_Existencia"))
            _tabla.Selected(New TField("A", "Detalle_Transito"))
            _tabla.Selected(New TField("A", "Detalle_Sugerido"))
            _tabla.Selected(New TField("A", "Detalle_Factor_Unitario"))
            _tabla.Selected(New TField("A", "Detalle_Factor_Empaque"))
            _tabla.Selected(New TField("A", "Detalle_Minimo"))
            _tabla.Selected(New TField("A", "Detalle_Maximo"))
            _tabla.Selected(New TField("A", "Detalle_Cantidad"))
            _tabla.Selected(New TField("A", "Detalle_Bonifica"))
            _tabla.Selected(New TField("A", "Detalle_Gasto"))
            _tabla.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            _tabla.Selected(New TField("A", "Detalle_Costo_Bruto"))
            _tabla.Selected(New TField("A", "Detalle_Porc_Descuento"))
            _tabla.Selected(New TField("A", "Detalle_Descuento"))
            _tabla.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            _tabla.Selected(New TField("A", "Detalle_Impuesto"))
            _tabla.Selected(New TField("B", "Articulo_Decimales"))
            _tabla.Selected(New TField("C", "AxPA_Parte", "Codigo_Parte"))
            _tabla.Selected(New TField("C", "AxPA_Costo"))
            ' Transit quantity, last purchase date and last purchase quantity are fixed constants
            ' here, not values read from the database.
            _tabla.Selected(New TValue("0", "Detalle_Cantidad_Transito"))
            _tabla.Selected(New TValue("1900/01/01", "Detalle_Fecha_Ultima_Compra"))
            _tabla.Selected(New TValue("0", "Detalle_Cantidad_Ultima_Compra"))

            _tabla.From(New TFrom("Articulo", "B", True))
            _tabla.From(New TFrom("Inv_Compra_Dirigida_Detalle", "A", True))
            _tabla.From(New TFrom("Articulo_X_Proveedor_Agencia", "C", True))

            _tabla.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _tabla.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            _tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _tabla.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _tabla.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
            _tabla.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _tabla.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' The link rows in C are limited to the agency and supplier stored in the first header
            ' row.
            _tabla.Where(New TField("C", "Agencia_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id")))
            _tabla.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id")))

            _tabla.OrdenBy("A", "Detalle_Id", TipoOrden.Ascendente)

            ' On success the table is stored as "Detalle", and then discounts and taxes are loaded
            ' in that order without checking their results. A failed open is logged but, unlike
            ' the catch block, leaves _MsgError unchanged.
            If _tabla.Open Then
                _tabla.Data.TableName = "Detalle"
                _Data.Tables.Add(_tabla.Data)
                LlenarDescuentosCompraDirigida()
                LlenarImpuestosCompraDirigida()
                Return True
            Else
                Save_Msg(Me, _tabla.MSG_Error, "LlenarDetalleCompraDirigida")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
