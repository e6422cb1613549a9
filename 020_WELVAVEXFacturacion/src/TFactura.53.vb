' Records a gift (regalía) issued with an invoice, by saving its detail rows and moving its
' articles by inventory transfer to a destination branch and warehouse set in the branch
' parameters. The methods share the partial class's state: the "Detalle" table in _Data, the
' header values in _Cols, the connection of _Transaccion, the current _Regalia_Id and _MsgError.
' Insertar_Regalia_Detalle writes one Regalia_Detalle row per article and, for express invoices, a
' negative entry in the commitment queue. Insertar_Traslado_Regalia checks the destination stock
' records, has Crear_Ds_Traslado build the movement DataSet, applies it and writes the new
' movement number onto the Regalia_Encabezado row. Both report failure by returning False with the
' reason in _MsgError.
Option Strict Off
Option Explicit On
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.CuentasXCobrar
Imports Ld.InterfazAPI
Imports Ld.ConvertirAFacturaElectronicaAPI.Facturar
Imports System.Security.Cryptography
Imports System.Math
Imports WELVAVEX.ConvertirAFacturaElectronica
Partial Public Class TFactura
    Inherits TManagerTable

#Region "Propiedades"
#End Region

#Region "Metodos"

    ''' <summary>
    ''' Checks every article before any movement is built, so one article missing from the
    ''' destination warehouse stops the whole transfer. Any exception from the check, the apply or
    ''' the header update is caught below and becomes False, with its message kept in _MsgError.
    ''' </summary>
    Private Function Insertar_Traslado_Regalia() As Boolean

        Try
            Dim DtRow As DataRow

            ' The branch parameters for the invoice's company and branch give the destination
            ' branch, the destination warehouse and the movement type used for gifts.
            Dim _Parametros_Sucursal As New TParametrosSucursal(_Transaccion.Conexion)
            _Parametros_Sucursal.Load(_Cols.Emp_Id, _Cols.Suc_Id)

            For Each DtRow In _Data.Tables("Detalle").Rows
                Dim _Detalle_Bodegas As New TArticuloXBodega(_Transaccion.Conexion)
                _Detalle_Bodegas.Col.Emp_Id = _Cols.Emp_Id
                _Detalle_Bodegas.Col.Suc_Id = _Parametros_Sucursal.Param.Regalia_Sucursal_Destino
                _Detalle_Bodegas.Col.Bodega_Id = _Parametros_Sucursal.Param.Regalia_Bodega_Destino
                _Detalle_Bodegas.Col.Articulo_Id = CType(DtRow("Articulo_Id"), String)
                ' ListKey looks up the article-in-warehouse record by the key set just above. A
                ' False result means the destination warehouse has no record for that article.
                If Not _Detalle_Bodegas.ListKey() Then
                    Throw New Exception("El artículo " & DtRow("Articulo_Id") & " no está en la bodega destino de regalías.")
                End If
            Next DtRow

            ' The movement uses the same connection as the invoice, so its writes run inside the
            ' invoice's transaction.
            Dim _Traslado As New TMovimiento(_Transaccion.Conexion, False)
            Dim _Ds_Traslado As DataSet = Crear_Ds_Traslado(_Parametros_Sucursal.Param)
            _Traslado.Data = _Ds_Traslado
            ' The DataSet carries Mov_Id 0, so the number written to the gift header is whatever
            ' _Traslado.Col.Mov_Id holds after Aplicar_Recibir has run.
            If _Traslado.Aplicar_Recibir(True) Then
                'Actualiza el espejo de la factura con el numero de movimiento de traslado
                Dim _sql_Upd_Regalia_Factura As New TUpdate(_Transaccion.Conexion)
                _sql_Upd_Regalia_Factura.Table = "Regalia_Encabezado"
                _sql_Upd_Regalia_Factura.SetValue("Mov_Id", New TValue(_Traslado.Col.Mov_Id))
                ' The update is keyed on company, branch, cash register and gift number, so it
                ' only changes the header row of the current gift.
                _sql_Upd_Regalia_Factura.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _sql_Upd_Regalia_Factura.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _sql_Upd_Regalia_Factura.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                _sql_Upd_Regalia_Factura.Where(New TField("Regalia_Id"), OperadoresFiltros.Igual, New TValue(_Regalia_Id))
                If Not _sql_Upd_Regalia_Factura.Execute Then
                    Throw New Exception(_sql_Upd_Regalia_Factura.MSG_Error)
                End If
            Else
                Throw New Exception(_Traslado.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            ' The prefix tells a transfer failure apart from a detail failure, which uses the
            ' prefix "Regalía Detalle".
            _MsgError = "Regalía Traslado " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the movement as a DataSet with an "Encabezado" table holding one header row and a
    ''' "Detalle" table holding one row per invoice detail row. The origin is the invoice's own
    ''' branch and warehouse, and the destination comes from the branch parameters. The whole
    ''' movement is marked as already received ("RE").
    ''' </summary>
    Private Function Crear_Ds_Traslado(ByVal pParametroSucursal As TRegParamSucursal) As DataSet

        Dim _Ds_Traslado As New DataSet
        Dim DtTbEncabezado As New DataTable("Encabezado")
        Dim DtTbDetalle As New DataTable("Detalle")
        Dim dRow_Encabezado As DataRow = Nothing
        Dim dRow_Detalle As DataRow = Nothing

        Dim _subtotal As Double = 0
        Dim _PrecioTotal As Double = 0
        Dim _Detalle_Id As Integer
        ' Column names and types make up the schema the movement reads, so a renamed or retyped
        ' column here changes what TMovimiento finds in its Data.
        With DtTbEncabezado
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))
            .Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Mov_Subtotal_Dolar", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Mov_Subtotal_Ant_Dolar", Type.GetType("System.Double")))
        End With


        With DtTbDetalle
            .Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
            .Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int16")))
            .Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
            .Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Firme", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_SubTotal", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
            .Columns.Add(New DataColumn("Detalle_Cantidad_Recibida", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Unitario_Dolar", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant_Dolar", Type.GetType("System.Double")))
            .Columns.Add(New DataColumn("Detalle_Tipo_Cambio", Type.GetType("System.Double")))
        End With

        ' Detail numbers restart at 1 for each movement. The Detalle_Id column is Int16, so it
        ' holds values up to 32767.
        _Detalle_Id = 0
        For Each dr As DataRow In _Data.Tables("Detalle").Rows
            _Detalle_Id += 1
            ' The cost total and the price total grow together. For example, Cantidad 3 with
            ' Costo_Unitario 2.5 and Precio_Unitario 4 adds 7.5 to _subtotal and 12 to
            ' _PrecioTotal. Because Option Strict is Off, the Object values are multiplied
            ' late-bound.
            _subtotal += dr("Cantidad") * dr("Costo_Unitario")
            _PrecioTotal += dr("Cantidad") * dr("Precio_Unitario")

            dRow_Detalle = DtTbDetalle.NewRow
            dRow_Detalle("Emp_Id") = _Cols.Emp_Id
            dRow_Detalle("Suc_Id") = _Cols.Suc_Id
            dRow_Detalle("Bodega_Id") = _Cols.Bodega_Id
            ' Mov_Id stays 0 here, because the real number only exists after the movement is
            ' applied.
            dRow_Detalle("Mov_Id") = 0
            dRow_Detalle("Detalle_Id") = _Detalle_Id
            dRow_Detalle("Articulo_Id") = dr("Articulo_Id")
            dRow_Detalle("Detalle_Fecha") = _Cols.Fecha
            dRow_Detalle("Detalle_Bulto") = 0
            dRow_Detalle("Detalle_Cantidad") = dr("Cantidad")
            dRow_Detalle("Detalle_Cantidad_Consignacion") = 0
            ' The whole quantity counts as firm stock with nothing on consignment, and the
            ' received quantity equals the sent quantity because the transfer is recorded as
            ' received at once.
            dRow_Detalle("Detalle_Cantidad_Firme") = dr("Cantidad")
            dRow_Detalle("Detalle_Costo_Bruto_Unitario") = dr("Costo_Unitario")
            dRow_Detalle("Detalle_Costo_Unitario") = dr("Costo_Unitario")
            dRow_Detalle("Detalle_Precio_Unitario") = dr("Precio_Unitario")
            ' The line subtotal uses cost, not price, which matches the header's Mov_Subtotal.
            dRow_Detalle("Detalle_SubTotal") = dr("Cantidad") * dr("Costo_Unitario")
            dRow_Detalle("Detalle_Costo_Unitario_Ant") = 0
            dRow_Detalle("Detalle_Costo_Bruto_Anterior") = 0
            dRow_Detalle("Detalle_Estado") = "RE"
            dRow_Detalle("Detalle_Cantidad_Recibida") = dr("Cantidad")
            dRow_Detalle("Detalle_Costo_Unitario_Dolar") = 0
            dRow_Detalle("Detalle_Costo_Unitario_Ant_Dolar") = 0
            dRow_Detalle("Detalle_Tipo_Cambio") = 0

            DtTbDetalle.Rows.Add(dRow_Detalle)
        Next dr

        dRow_Encabezado = DtTbEncabezado.NewRow
        dRow_Encabezado("Emp_Id") = _Cols.Emp_Id
        dRow_Encabezado("Suc_Id") = _Cols.Suc_Id
        dRow_Encabezado("Bodega_Id") = _Cols.Bodega_Id
        dRow_Encabezado("Mov_Id") = 0
        ' The movement type comes from the gift setting in the branch parameters, not from the
        ' invoice.
        dRow_Encabezado("Tipo_Id") = pParametroSucursal.Mov_Inv_Regalia
        dRow_Encabezado("Usuario_Id") = _Cols.Usuario_Id
        dRow_Encabezado("Suc_Destino") = pParametroSucursal.Regalia_Sucursal_Destino
        dRow_Encabezado("Bodega_Destino") = pParametroSucursal.Regalia_Bodega_Destino
        ' The adjustment type marks the movement as a transfer between warehouses, while
        ' Suc_Destino and Bodega_Destino above name where the goods go.
        dRow_Encabezado("Mov_Tipo_Ajuste") = TTipoAjusteMov.Traslado
        dRow_Encabezado("Mov_Fecha") = _Cols.Fecha
        dRow_Encabezado("Mov_Fecha_Aplicado") = _Cols.Fecha
        ' The date 1900-01-01 fills the dates of steps that have not happened (annulled,
        ' dispatched, printed, entered). The applied and received dates take the invoice date.
        dRow_Encabezado("Mov_Fecha_Anulado") = New Date(1900, 1, 1)
        dRow_Encabezado("Mov_Fecha_Despachado") = New Date(1900, 1, 1)
        dRow_Encabezado("Mov_Fecha_Impreso") = New Date(1900, 1, 1)
        dRow_Encabezado("Mov_Fecha_Ingreso") = New Date(1900, 1, 1)
        dRow_Encabezado("Mov_Fecha_Recibido") = _Cols.Fecha
        dRow_Encabezado("Mov_Subtotal") = _subtotal
        ' The total equals the cost subtotal, because no tax or other amount is added to a
        ' transfer.
        dRow_Encabezado("Mov_Total") = _subtotal
        dRow_Encabezado("Mov_Precio_Total") = _PrecioTotal
        ' The comment carries the gift number, which links the movement back to its gift.
        dRow_Encabezado("Mov_Comentario") = "Traslado generado por Regalía #" & _Regalia_Id.ToString()
        dRow_Encabezado("Mov_Estado") = "RE"
        dRow_Encabezado("Mov_Utilizado") = 0
        dRow_Encabezado("Mov_Interbodega") = 0
        dRow_Encabezado("Mov_Aplicar_Consignacion") = 0
        ' The invoice user is recorded as both the user who applies and the user who receives the
        ' movement. No annulling user is set.
        dRow_Encabezado("Mov_Usuario_Aplica") = _Cols.Usuario_Id
        dRow_Encabezado("Mov_Usuario_Anula") = 0
        dRow_Encabezado("Mov_Usuario_Recibe") = _Cols.Usuario_Id
        dRow_Encabezado("Mov_Subtotal_Dolar") = 0
        dRow_Encabezado("Mov_Subtotal_Ant_Dolar") = 0

        DtTbEncabezado.Rows.Add(dRow_Encabezado)

        ' The table names "Encabezado" and "Detalle" are the names the movement's DataSet is read
        ' by.
        _Ds_Traslado.Tables.Add(DtTbEncabezado)
        _Ds_Traslado.Tables.Add(DtTbDetalle)

        Return _Ds_Traslado

    End Function

    ''' <summary>
    ''' Inserts one Regalia_Detalle row per invoice detail row, numbered 1 to n under the current
    ''' _Regalia_Id. For express or "PU" invoices it also adds a commitment queue entry. A failed
    ''' detail insert sets _MsgError with the SQL text and returns 0, which converts to False. A
    ''' failed commitment insert throws, and the catch turns it into False. Rows inserted earlier in
    ''' the loop are not removed by this method.
    ''' </summary>
    Private Function Insertar_Regalia_Detalle() As Boolean

        Try
            Dim _Row As DataRow
            Dim _Detalle_Id As Integer = 0

            Dim _sql_In_RegDet As New TInsert(_Transaccion.Conexion)
            Dim _Sql_Upd_Cola As New TUpdate(_Transaccion.Conexion)
            Dim _Col_Cola As New TColaInventario(_Transaccion.Conexion)
            For Each _Row In _Data.Tables("Detalle").Rows
                ' A single TInsert builds every statement, so Clear must run first to drop the
                ' table and values left from the previous row.
                _sql_In_RegDet.Clear()
                _Detalle_Id += 1
                'Inserta el detalle
                _sql_In_RegDet.Table = "Regalia_Detalle"
                ' Company, branch, register and warehouse are read from each detail row, not from
                ' _Cols, so every row must carry these columns.
                _sql_In_RegDet.Into("Emp_Id", New TValue(_Row("Emp_Id")))
                _sql_In_RegDet.Into("Suc_Id", New TValue(_Row("Suc_Id")))
                _sql_In_RegDet.Into("Caja_Id", New TValue(_Row("Caja_Id")))
                _sql_In_RegDet.Into("Regalia_Id", New TValue(_Regalia_Id))
                ' Detalle_Id counts rows in the order of the detail table, so reordering the table
                ' renumbers the gift's lines.
                _sql_In_RegDet.Into("Detalle_Id", New TValue(_Detalle_Id))
                _sql_In_RegDet.Into("Articulo_Id", New TValue(_Row("Articulo_Id")))
                _sql_In_RegDet.Into("Bodega_Id", New TValue(_Row("Bodega_Id")))
                _sql_In_RegDet.Into("Detalle_Fecha", New TValue(_Cols.Fecha))
                _sql_In_RegDet.Into("Detalle_Cantidad", New TValue(_Row("Cantidad")))
                _sql_In_RegDet.Into("Detalle_Articulo_Nombre", New TValue(_Row("Articulo_Nombre")))
                _sql_In_RegDet.Into("Detalle_Costo_Unitario", New TValue(_Row("Costo_Unitario")))
                _sql_In_RegDet.Into("Detalle_Precio_Unitario", New TValue(_Row("Precio_Unitario")))
                _sql_In_RegDet.Into("Detalle_Interfaz_Autorizacion", New TValue(_Row("Interfaz_Autorizacion")))
                _sql_In_RegDet.Into("Detalle_Impuesto_Porc", New TValue(_Row("Impuesto_Porc")))
                If Not _sql_In_RegDet.Execute() Then
                    _MsgError = "Regalía Detalle " & _sql_In_RegDet.MSG_Error & " " & _sql_In_RegDet.SQL
                    Return 0
                End If

                ' The queue entry is written only when express commitment is switched on and the
                ' invoice origin is "EX" or "PU". Any other case skips it.
                If _AplicaComprometidoExpress Then
                    If _Cols.Factura_Origen = "EX" Or _Cols.Factura_Origen = "PU" Then
                        '--------------------- Creación del comprometido еxpress
                        '-------------------- EL COMPROMETIDO SE RESTA А LA APARICION DE ENTRRA DE MERCADERIA
                        _sql_In_RegDet.Clear()
                        ' The same insert object is cleared again and pointed at the commitment
                        ' queue table for this second statement.
                        _sql_In_RegDet.Table = "Inv_Cola_Comprometido"
                        _sql_In_RegDet.Into("Emp_id", New TValue(_Row("Emp_Id")))
                        _sql_In_RegDet.Into("Suc_id", New TValue(_Row("Suc_Id")))
                        _sql_In_RegDet.Into("Bodega_id", New TValue(_Row("Bodega_Id")))
                        _sql_In_RegDet.Into("Articulo_id", New TValue(_Row("Articulo_id")))
                        ' The queue entry is stamped with the current clock time, while the detail
                        ' row uses the invoice date.
                        _sql_In_RegDet.Into("Cola_Fecha", New TValue(Now))
                        ' The quantity is stored negated. For example, Cantidad 5 becomes
                        ' Cola_Cantidad -5.
                        _sql_In_RegDet.Into("Cola_Cantidad", New TValue(_Row("Cantidad") * -1)) 'Cantidad comprometida Express, disminuye la apariciön de entrega de mercaderia
                        _sql_In_RegDet.Into("Documento_Tipo", New TValue("EXF")) 'EXF comprometido creado por una factura express
                        _sql_In_RegDet.Into("Documento_id", New TValue(_Regalia_Id)) 'Numero de la factura Express
                        If Not _sql_In_RegDet.Execute() Then
                            ' Throwing here, instead of returning as the detail insert does, sends
                            ' the message through the catch. The final text becomes "Regalía
                            ' Detalle Comprometido …".
                            Throw New Exception("Comprometido " & _sql_In_RegDet.MSG_Error & " " & _sql_In_RegDet.SQL)
                        End If
                    End If
                End If
            Next _Row
            ' The method reaches True only after every detail row, and any commitment entry it
            ' needs, has been inserted.
            Return True
        Catch ex As Exception
            _MsgError = "Regalía Detalle " & ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
