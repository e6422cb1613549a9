' Saves a layaway ("Apartado") and its related records through the connection of the shared
' `_Transaccion`, reading its input from the `_Data` dataset and the `_Cols` header values. It
' inserts the Apartado row, inserts a receipt when one is supplied, moves the detail articles from
' the cash register's layaway warehouse to its invoice warehouse, and marks the document's serial
' numbers as returned. Every routine catches its own exceptions, then reports failure by returning
' False with a text in `_MsgError`. `Insertar_Movimiento_Inventario` also fills `_ParamSuc` and
' `_RegCaja` and builds its movement data through `Crear_Tablas_Movimiento`.
' `GenerarTablaEncabezado` defines the column layout of a movement header table.
#Region "Imports"

Imports System.Data
Imports WELVAVEX
Imports WELVAVEX.BaseDeDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FactElectronica
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.Facturacion.Clases
#End Region
Partial Public Class TApartadoEncabezado
    Inherits TManagerTable
#Region "Declaraciones privadas"
#End Region
#Region "Insertar_Apartado"
    ''' <summary>
    ''' Builds one INSERT from the first row of the "Apartado" table only. The date comes from
    ''' `_Cols.Fecha` rather than from the row, and `Row.Item("Vencimiento")` is stored as
    ''' `Apdo_Vencimiento`.
    ''' </summary>
    Protected Function Insertar_Apartado() As Boolean
        Dim Sql As TInsert
        Dim Row As DataRow
        Try
            Sql = New TInsert(_Transaccion.Conexion)
            ' If the "Apartado" table is missing or has no rows, this throws. The catch below
            ' turns that into False with a message prefixed "Apartado ".
            Row = _Data.Tables("Apartado").Rows(0)
            Sql.Table = "Apartado"
            Sql.Into("Emp_Id", New TValue(Row.Item("Emp_Id")))
            Sql.Into("TipoDoc_id", New TValue(Row.Item("TipoDoc_id")))
            Sql.Into("Suc_Id", New TValue(Row.Item("Suc_Id")))
            Sql.Into("Caja_Id", New TValue(Row.Item("Caja_Id")))
            Sql.Into("Factura_Id", New TValue(Row.Item("Factura_Id")))
            Sql.Into("Cliente_Id", New TValue(Row.Item("Cliente_Id")))
            Sql.Into("Apdo_Fecha", New TValue(_Cols.Fecha))
            Sql.Into("Apdo_Vencimiento", New TValue(Row.Item("Vencimiento")))
            ' With `Sincroniza` set, balance and paid amount are derived from state and total
            ' instead of being read. For example, Total 500 with Estado "an" (compared
            ' case-insensitively) gives Saldo 0 and Cancelado 500, and any other state gives Saldo
            ' 500 and Cancelado 0. Without `Sincroniza`, the row's own Saldo and Cancelado are
            ' copied.
            If Sincroniza Then
                If Row.Item("Estado").ToString.ToUpper = "AN" Then
                    Sql.Into("Apdo_Saldo", New TValue(0))
                    Sql.Into("Apdo_Cancelado", New TValue(Row.Item("Total")))
                Else
                    Sql.Into("Apdo_Saldo", New TValue(Row.Item("Total")))
                    Sql.Into("Apdo_Cancelado", New TValue(0))
                End If
            Else
                Sql.Into("Apdo_Saldo", New TValue(Row.Item("Saldo")))
                Sql.Into("Apdo_Cancelado", New TValue(Row.Item("Cancelado")))
            End If
            Sql.Into("Apdo_Estado", New TValue(Row.Item("Estado")))
            Sql.Into("Apdo_Total", New TValue(Row.Item("Total")))
            If Sql.Execute Then
                Return True
            Else
                ' The generated SQL text is appended to the error so the failing statement can be
                ' seen.
                _MsgError = "Apartado " & Sql.MSG_Error & Sql.SQL
                Return False
            End If
        Catch ex As Exception
            _MsgError = "Apartado " & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Insertar_Recibo"
    ''' <summary>
    ''' A receipt is optional, so a dataset without a "Recibo" table counts as success. Otherwise
    ''' `_Recibo` receives the whole dataset, the cash operation values and the header date, so
    ''' receipt and layaway carry the same date.
    ''' </summary>
    Protected Function Insertar_Recibo() As Boolean
        Try
            If _Data.Tables.Contains("Recibo") Then
                _Recibo.Data = _Data
                _Recibo.OperacionCaja = _OperacionCaja.Col
                _Recibo.Col.Fecha = _Cols.Fecha
                If _Recibo.Insert() Then
                    Return True
                Else
                    _MsgError = "Recibo " & _Recibo.MSG_Error
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = "Recibo " & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Movimiento de inventario"
    Protected Function Insertar_Movimiento_Inventario() As Boolean
        Dim Bodega As TArticuloXBodega
        Try
            ' Loads the branch parameters for the header's company and branch on the same
            ' transaction connection.
            _ParamSuc = New TParametrosSucursal(_Transaccion.Conexion)
            _ParamSuc.Load(_Cols.Emp_Id, _Cols.Suc_Id)
            Dim RegCaja As New TCaja(_Transaccion.Conexion)
            RegCaja.Col.Emp_Id = _Cols.Emp_Id
            RegCaja.Col.Suc_Id = _Cols.Suc_Id
            RegCaja.Col.Caja_Id = _Cols.Caja_Id
            ' When `ListKey` returns False, `_RegCaja` is not reassigned, and the warehouse checks
            ' below use whatever value it already held.
            If RegCaja.ListKey Then
                _RegCaja = RegCaja.Col
            End If
            Bodega = New TArticuloXBodega(_Transaccion.Conexion)
            ' Every detail article must already exist in the register's layaway warehouse before
            ' anything moves. The first missing article throws, and the catch returns False with a
            ' message naming that article.
            For Each row As DataRow In _Data.Tables("Detalle").Rows
                If Not Bodega.ExisteArticulo(row("Emp_id"), row("Suc_Id"), _RegCaja.Bodega_Apartado, row("Articulo_Id")) Then
                    Throw New Exception("No se puede realizar el movimiento de traslado. El artículo " & row("Articulo_Id") & ", no existe en la bodega de apartados")
                End If
            Next
            ' A transfer is needed only when the invoice and layaway warehouses differ. When they
            ' are the same, there is nothing to move and the method succeeds.
            If _RegCaja.Bodega_Factura <> _RegCaja.Bodega_Apartado Then
                Dim Movimiento As New TMovimiento(_Transaccion.Conexion, True)
                Dim Ds As DataSet
                Ds = Crear_Tablas_Movimiento()
                Movimiento.Data = Ds
                ' The result of `Aplicar_Recibir` is returned as is, and none of its error text is
                ' copied into `_MsgError` here.
                Return Movimiento.Aplicar_Recibir(True)
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = "Recibo " & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Devolver Series"
    ''' <summary>
    ''' Uses a single UPDATE to flag the serial rows that match this document's company, document
    ''' type, branch, register and invoice as returned, stamping them with the current local time.
    ''' </summary>
    Private Function DevolverSeries() As Boolean
        Dim Sql As TUpdate
        Try
            Sql = New TUpdate(_Transaccion.Conexion)
            Sql.Clear()
            Sql.Table = "Apartado_Detalle_Serie"
            Sql.SetValue("Detalle_Devuelto", New TValue(True))
            Sql.SetValue("Detalle_Fecha_Dev", New TValue(Now))
            Sql.Where((New TField("Emp_Id")), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where((New TField("TipoDoc_id")), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Sql.Where((New TField("Suc_Id")), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where((New TField("Caja_Id")), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Sql.Where((New TField("Factura_Id")), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' The error is first logged through `Save_Msg`, then thrown so that the catch stores
            ' it in `_MsgError` and returns False.
            If Not Sql.Execute Then
                Save_Msg(Me, Sql.MSG_Error, "DevolverSeries")
                Throw New Exception(Sql.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns an empty table named "Encabezado" with the columns of a movement header, meaning
    ''' ids, users, dates, amounts, comment, state and flags. No rows are added, so the caller must
    ''' fill them.
    ''' </summary>
    Private Function GenerarTablaEncabezado() As DataTable
        Dim Tb As New DataTable("Encabezado")
        Tb.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("SubDoc_id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))
        Tb.Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
        Tb.Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))
        Tb.Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))
        Tb.Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))
        Tb.Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))
        Tb.Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
        Tb.Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
        Tb.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))
        Tb.Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
        Tb.Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))
        Return Tb
    End Function
End Class
