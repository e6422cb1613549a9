' Manages a local purchase order (header, detail lines, discounts and taxes) on top of
' TManagerTable, sharing the transaction `_Transaccion`, the result set `_Data` and the error text
' `_MsgError`. ListKey reads the header for the keys in `_Cols` into the `Encabezado` table, then
' fills the detail and pending quantities. Modify depends on that table: it copies the keys from
' its first row and re-reads the order inside its own transaction, refusing to continue if the
' order is gone or already in state AP, AN or RE. Remove runs the same check but uses `_Cols` as
' it stands. Insert, Modify and Remove each run their steps in one transaction and roll back as
' soon as any step fails.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES.Metodos
Partial Public Class TOrdenLocal
    Inherits TManagerTable
    ''' <summary>
    ''' Key record that every query here filters on (Emp_Id, Suc_Id, Orden_Id, plus Bodega_Id and
    ''' Estado); Modify overwrites its keys from the loaded header row before checking the order.
    ''' </summary>
    Private _Cols As TRegOrdenLocal
    Private _ParamEmpresa As TRegParamEmpresa
    Private _Moneda_Tipo_Cambio As TMonedaCambio
    Private _SucursalActual As String
    Private _ProveedorActual As String
    Private _AgenciaActual As String
    Private _DocumentoActual As Integer
    Private _SucDireccion As String
    Private _SucTelefono As String
    Private _SucEmail As String
    Private _ProvAgenciaEmail As String
    Private _EmpresaNombre As String
    Private _CBTotal As Double
    Private _DescTotal As Double
    Private _ImpuestoTotal As Double
    Private _CNTotal As Double
    Private _DtDetalle As DataTable
    Private _TituloHtml As String
    Private _Observacion As String
    Private _Empresa_Direccion As String
    Private _Empresa_Email As String
    Private _Empresa_Slogan As String
    Private _PO As String
    Private _Contacto As String
    Private _Dir_Envio As String
    Private _Costo_Bruto As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Costo_Neto As Double
    Private _Gasto As Double
    Private _Monto_Bonificacion As Double
    Private _Orden_Estado As String
    ''' <summary>
    ''' Hands the connection to the base class and starts with an empty key record, so callers must
    ''' set `Col` keys before ListKey or Remove.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegOrdenLocal
    End Sub

    Public Property Col() As TRegOrdenLocal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegOrdenLocal)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a `Detalle` table with the current order's lines and appends it to `_Data`. Each line
    ''' is joined to article info, branch price and cost, its main image, and the sum of its
    ''' sales-tax percentages, which yields a tax-inclusive price. Returns False after logging if
    ''' the query fails or throws.
    ''' </summary>
    Public Function Detalle_Lista_Entrada_Inventario() As Boolean
        Try
            ' Inner join: a line whose article has no Articulo_x_Sucursal row for the same company
            ' and branch is dropped from the result.
            Dim v_Join0 As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            v_Join0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("AxS", "Emp_Id"))
            v_Join0.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TField("AxS", "Suc_Id"))
            v_Join0.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("AxS", "Articulo_id"))

            Dim v_Join As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "B", True)
            v_Join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            v_Join.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.igual, New TField("B", "Impuesto_Id"))
            v_Join.Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.igual, New TValue(1))

            ' Left join on the main image; IsNull below covers a line with no main image or a
            ' main image row whose path is null.
            Dim v_Join1 As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
            v_Join1.Where(New TField("I", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            v_Join1.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))
            v_Join1.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.igual, New TValue(1))

            ' Subquery giving one row per article with the summed percentage of its nonzero taxes
            ' for this branch; for example, taxes of 13 and 2 give Porcentaje 15.
            Dim v_Query1 As New TQuery(_Transaccion.Conexion)
            v_Query1.Selected(New TField("A", "Articulo_Id"))
            v_Query1.Selected(New TField("", "sum (b.Impuesto_Porcentaje)Porcentaje"))
            v_Query1.From(New TFrom("Impuesto_Articulo", "A", True))
            v_Query1.From(v_Join)
            v_Query1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            v_Query1.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.diferente, New TValue(0))
            v_Query1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            v_Query1.GroupBy("A", "Articulo_Id")

            ' Joined as inner, so a detail line appears only when its article produced a row in
            ' the tax subquery.
            Dim v_Join2 As New TJoin(TTipoJoin.Inner, v_Query1, "temp")
            v_Join2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("temp", "Articulo_id"))

            Dim v_Query As New TQuery(_Transaccion.Conexion)
            v_Query.Selected(New TField("A", "Emp_Id"))
            v_Query.Selected(New TField("A", "Suc_Id"))
            ' The order number is exposed under the column name Documento_Id rather than Orden_Id.
            v_Query.Selected(New TField("A", "Orden_Id", "Documento_Id"))
            v_Query.Selected(New TField("A", "Detalle_Id"))
            v_Query.Selected(New TField("A", "Articulo_Id"))
            v_Query.Selected(New TField("B", "Articulo_Codigo_Principal"))
            v_Query.Selected(New TField("B", "Articulo_Nombre"))
            v_Query.Selected(New TField("A", "Detalle_Cantidad"))
            v_Query.Selected(New TField("A", "Detalle_Estado"))
            v_Query.Selected(New TField("B", "Articulo_Decimales"))
            v_Query.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
            ' If the joined sum is null, 0 is used instead, so the price below falls back to the
            ' plain base price.
            v_Query.Selected(New TField("", " ISNULL( temp.Porcentaje,0) Porcentaje"))
            v_Query.Selected(New TField("AxS", " AxS_Precio1"))
            v_Query.Selected(New TField("", "isnull( AxS.AxS_Costo_Actual,0) AxS_Costo_Actual"))
            ' Price = round(AxS_Precio1 * (1 + Porcentaje/100), 2), with 0 used when the result is
            ' null; for a base of 100 and a percentage of 13 this gives 13 + 100 = 113.00.
            v_Query.Selected(New TField("", "round(isnull ( ((ISNULL( temp.Porcentaje,0)/100)* AxS. AxS_Precio1+AxS. AxS_Precio1),0),2) Precio "))
            v_Query.From(New TFrom("Orden_Local_Detalle", "A", True))
            v_Query.From(v_Join0)
            v_Query.From(v_Join2)
            v_Query.From(v_Join1)
            ' Articulo_Info is joined through the WHERE conditions on Emp_Id and Articulo_Id added
            ' below.
            v_Query.From(New TFrom("Articulo_Info", "B", True))
            v_Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            v_Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            v_Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
            v_Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            v_Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))

            ' The state filter applies only when Estado is set, and it keeps lines whose
            ' Detalle_Estado compares less than it; an empty Estado returns every line of the
            ' order.
            If _Cols.Estado <> "" Then
                v_Query.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Menor, New TValue(_Cols.Estado))
            End If
            If v_Query.Open Then
                ' Named before it is added, so callers look the table up in `_Data` as `Detalle`.
                v_Query.Data.TableName = "Detalle"
                _Data.Tables.Add(v_Query.Data)
                Return True
            Else
                Call Save_Msg(Me, v_Query.MSG_Error, "Detalle_Lista_Entrada_Inventario")
                Return False
            End If
        Catch objException As Exception
            Call Save_Msg(Me, objException.Message, objException.Source)
            _MsgError = objException.Message
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' Writes the header, detail, discounts and taxes, in that order, inside one transaction. Each
    ''' helper signals failure by returning False with its text in `_MsgError`. That text is thrown
    ''' again so the single catch logs it and rolls back every step already written.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Insertar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return (True)
        Catch objException As Exception
            Call Save_Msg(Me, objException.Message, objException.Source)
            _MsgError = objException.Message
            _Transaccion.RollBack()
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Edits the order held in `_Data`. A missing `Encabezado` table or row throws here, after
    ''' BeginTransaction, so the catch still rolls back.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Keys come from the loaded header row, not from `_Cols`, so Modify works on whatever
            ' order ListKey last loaded.
            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Bodega_Id = .Item("Bodega_Id")
                _Cols.Orden_Id = .Item("Orden_Id")
            End With
            ' The id is copied before ListOrden runs, so the deletion message shows the id read
            ' from the header even if ListOrden changes `_Cols`.
            Dim Orden As Integer = _Cols.Orden_Id
            ' This re-check runs inside the open transaction. A False from ListOrden is reported
            ' as deletion by another user; states AP, AN and RE block the edit, and any other
            ' state, including empty, lets it proceed.
            If ListOrden() Then
                Dim estado As String = ValidaEstado_Orden()
                If estado = "AP" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue aplicada por otro usuario.")
                ElseIf estado = "AN" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue anulada por otro usuario.")
                ElseIf estado = "RE" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue recibida por otro usuario.")
                End If
            Else
                Throw New Exception("La Orden de Compra " & Orden & " fue eliminada por otro usuario.")
            End If

            ' The four parts are updated in the same order as Insert; any False is thrown so
            ' everything rolls back together.
            If Not Modificar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return (True)
        Catch objException As Exception
            _Transaccion.RollBack()
            _MsgError = objException.Message
            Call Save_Msg(Me, objException.Message, "Modify")
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the order identified by the current `_Cols` keys after the same concurrency check as
    ''' Modify. Children go first (taxes, discounts, detail) and the header last, which reverses the
    ''' insert order.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Orden As Integer = _Cols.Orden_Id
            If ListOrden() Then
                Dim estado As String = ValidaEstado_Orden()
                If estado = "AP" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue aplicada por otro usuario.")
                ElseIf estado = "AN" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue anulada por otro usuario.")
                ElseIf estado = "RE" Then
                    Throw New Exception("La Orden de Compra " & _Cols.Orden_Id & " fue recibida por otro usuario.")
                End If
            Else
                Throw New Exception("La Orden de Compra " & Orden & " fue eliminada por otro usuario.")
            End If


            ' A failed child delete throws, so nothing removed so far in this call is committed.
            If Not Borrar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Borrar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If
            If Not Borrar_Detalle() Then
                Throw New Exception(_MsgError)
            End If
            ' The header delete matches on Emp_Id, Suc_Id and Orden_Id only; Bodega_Id is not part
            ' of the key here.
            Dim v_Delete_Encabezado As New TDelete(_Transaccion.Conexion)
            v_Delete_Encabezado.Table = "Orden_Local_Encabezado"
            v_Delete_Encabezado.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            v_Delete_Encabezado.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            v_Delete_Encabezado.Where(New TField("Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
            ' The commit happens only when the header delete succeeds. On failure the error is
            ' logged and rolled back directly and False is returned without going through the
            ' catch.
            If v_Delete_Encabezado.Execute Then
                _Transaccion.Commit()
                Return True
            Else
                Call Save_Msg(Me, v_Delete_Encabezado.MSG_Error, "Remove")
                _Transaccion.RollBack()
                _MsgError = v_Delete_Encabezado.MSG_Error
                Return False
            End If
        Catch objException As Exception
            Call Save_Msg(Me, objException.Message, objException.Source)
            _MsgError = objException.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the header for the `_Cols` keys, joined to its provider. Because the join requires
    ''' Proveedor_Activo = 1, an order whose provider is inactive or missing returns "No hay datos"
    ''' exactly like an order that does not exist.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim v_Query As New TQuery(_Transaccion.Conexion)
            v_Query.Selected(New TField("A", "Emp_Id"))
            v_Query.Selected(New TField("A", "Suc_Id"))
            v_Query.Selected(New TField("A", "Orden_Id"))
            v_Query.Selected(New TField("A", "Bodega_Id"))
            v_Query.Selected(New TField("A", "Prov_Id"))
            v_Query.Selected(New TField("B", "Prov_Nombre"))
            v_Query.Selected(New TField("A", "Agencia_Id"))
            v_Query.Selected(New TField("A", "Orden_Descuento_Global"))
            v_Query.Selected(New TField("A", "Orden_Observacion"))
            v_Query.Selected(New TField("A", "Orden_Costo_Bruto"))
            v_Query.Selected(New TField("A", "Orden_Descuento"))
            v_Query.Selected(New TField("A", "Orden_ProntoPago"))
            v_Query.Selected(New TField("A", "Orden_Impuesto"))
            v_Query.Selected(New TField("A", "Orden_Gasto"))
            v_Query.Selected(New TField("A", "Orden_Bonificacion_Monto"))
            v_Query.Selected(New TField("A", "Orden_Tipo_Transito"))
            v_Query.Selected(New TField("A", "Orden_Costo_Neto"))
            v_Query.Selected(New TField("A", "Orden_Estado"))
            v_Query.Selected(New TField("A", "Orden_Consignacion"))
            v_Query.Selected(New TField("A", "Orden_Fecha_Crea"))
            v_Query.Selected(New TField("A", "Orden_Usuario_Crea"))
            v_Query.Selected(New TField("A", "Orden_Fecha_Aplica"))
            v_Query.Selected(New TField("A", "Orden_Usuario_Aplica"))
            v_Query.Selected(New TField("A", "Orden_Fecha_Anula"))
            v_Query.Selected(New TField("A", "Orden_Usuario_Anula"))
            v_Query.Selected(New TField("A", "Prov_distribuye"))
            v_Query.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada"))
            v_Query.Selected(New TField("A", "Orden_Descuento_Financiero"))
            v_Query.Selected(New TField("A", "Orden_Dias_Descuento_Financiero"))
            v_Query.Selected(New TField("A", "Orden_Contador"))
            v_Query.Selected(New TField("A", "Orden_Estado_Interfaz"))
            v_Query.Selected(New TField("A", "Pedido_Id"))
            v_Query.From(New TFrom("Orden_Local_Encabezado", "A", True))
            v_Query.From(New TFrom("Proveedor", "B", True))
            v_Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            v_Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            v_Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
            v_Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            v_Query.Where(New TField("B", "Prov_Id"), OperadoresFiltros.igual, New TField("A", "Prov_Id"))
            v_Query.Where(New TField("B", "Proveedor_Activo"), OperadoresFiltros.igual, New TValue(1))
            ' A query error and an empty result are kept apart: only the empty case sets `_Eof`
            ' and resets `_Cols`.
            If v_Query.Open Then
                If v_Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new `Encabezado` table is added. Then come
                    ' Record_Load, the detail fill and the pending-quantity step, in that order.
                    Call Clear()
                    v_Query.Data.TableName = "Encabezado"
                    _Data.Tables.Add(v_Query.Data)
                    Call Record_Load()
                    Call LlenarDetalleOrdenLocal()
                    Call Devuelve_Cantidad_Pendiente()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On a miss the key record is reinitialized, so a caller must set the keys
                    ' again before retrying ListKey or calling Remove.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' On a failed query `_Eof` and `_Cols` are left unchanged, and the driver's
                ' message is both logged and returned through `_MsgError`.
                Call Save_Msg(Me, v_Query.MSG_Error, "ListKey")
                _MsgError = v_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
