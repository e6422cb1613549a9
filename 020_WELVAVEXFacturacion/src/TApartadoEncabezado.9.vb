' Builds and applies inventory transfer movements between the register's invoice warehouse and its
' layaway warehouse. Two builders each return a "Movimientos" DataSet holding one header row and
' numbered detail rows. Crear_Tablas_Movimiento reads the loaded _Data tables and moves goods from
' the invoice warehouse to the layaway warehouse. Crear_Tablas_Movimiento_Anulacion reads
' _RegFactura and moves them back. Generar_Movimiento_Inventario_Anulacion first loads _RegCaja
' and the layaway document, then hands the reverse DataSet to TMovimiento.Aplicar_Recibir, so
' _RegCaja must be set before either builder runs.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros

Partial Public Class TApartadoEncabezado
    Inherits TManagerTable

#Region " Generar Movimientos "

    ''' <summary>
    ''' Detail schema shared by both builders; they fill every column except Articulo_Nombre and
    ''' Detalle_Cantidad_Rec, which stay DBNull.
    ''' </summary>
    Private Function GenerarTablaDetalle() As DataTable
        Dim lTabla = New DataTable("Detalle")
        lTabla.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Mov_Id", System.Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Detalle_Fecha", System.Type.GetType("System.DateTime")))
        lTabla.Columns.Add(New DataColumn("Detalle_Bulto", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad_Rec", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Unitario", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Precio_Unitario", System.Type.GetType("System.Double")))
        ' This column is typed String, so the numeric cost products assigned to it are stored as
        ' their text conversion.
        lTabla.Columns.Add(New DataColumn("Detalle_SubTotal", System.Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", System.Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Estado", System.Type.GetType("System.String")))
        Return lTabla
    End Function

    ''' <summary>
    ''' Builds the forward movement from row 0 of _Data "Encabezado" and every row of _Data
    ''' "Detalle"; header Mov_Subtotal and Mov_Total take the source cost, and Mov_Precio_Total
    ''' takes the source subtotal.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento() As DataSet

        Dim Data = New DataSet("Movimientos")

        Dim dtEncabezado As DataTable = GenerarTablaEncabezado()
        Dim dtDetalle As DataTable = GenerarTablaDetalle()

        ' Declaración de variables
        Dim drEncabezado_Fila As DataRow = Nothing
        Dim drEncabezado As DataRow = Nothing
        Dim drDetalle_Fila As DataRow = Nothing
        Dim drDetalle As DataRow = Nothing

        ' Asiganación de valores a las variables
        drEncabezado = _Data.Tables("Encabezado").Rows(0)
        drEncabezado_Fila = dtEncabezado.NewRow

        drEncabezado_Fila("Emp_Id") = drEncabezado("Emp_Id")
        drEncabezado_Fila("Suc_Id") = drEncabezado("Suc_Id")
        drEncabezado_Fila("Bodega_Id") = _RegCaja.Bodega_Factura
        drEncabezado_Fila("Mov_Id") = 0
        drEncabezado_Fila("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Aptado
        drEncabezado_Fila("Usuario_Id") = drEncabezado("Usuario_Id")
        drEncabezado_Fila("Suc_Destino") = drEncabezado("Suc_Id")
        drEncabezado_Fila("Bodega_Destino") = _RegCaja.Bodega_Apartado
        drEncabezado_Fila("Mov_Tipo_Ajuste") = TTipoAjusteMov.Ajuste_Despacho_Recibido
        drEncabezado_Fila("Mov_Fecha") = drEncabezado("Fecha")
        drEncabezado_Fila("Mov_Fecha_Aplicado") = Now
        ' The four events this movement does not record get 1900-01-01, while applied and received
        ' are stamped with Now, consistent with state "RE" below.
        drEncabezado_Fila("Mov_Fecha_Anulado") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Despachado") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Impreso") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Recibido") = Now
        drEncabezado_Fila("Mov_Subtotal") = drEncabezado("Costo")
        drEncabezado_Fila("Mov_Total") = drEncabezado("Costo")
        drEncabezado_Fila("Mov_Precio_Total") = drEncabezado("Subtotal")
        drEncabezado_Fila("Mov_Comentario") = "Generado a partir de Apartado"
        drEncabezado_Fila("Mov_Estado") = "RE"
        drEncabezado_Fila("Mov_Utilizado") = 0
        drEncabezado_Fila("Mov_Interbodega") = 1
        drEncabezado_Fila("Mov_Aplicar_Consignacion") = 0
        drEncabezado_Fila("Mov_Usuario_Aplica") = drEncabezado("Usuario_Id")
        drEncabezado_Fila("Mov_Usuario_Anula") = 0
        drEncabezado_Fila("Mov_Usuario_Recibe") = drEncabezado("Usuario_Id")

        dtEncabezado.Rows.Add(drEncabezado_Fila)

        ' Detalle_Id numbers lines from 1 in source order, so three source rows become 1, 2 and 3.
        Dim Linea As Integer = 0
        For Each drDetalle In _Data.Tables("Detalle").Rows
            Linea = Linea + 1
            drDetalle_Fila = dtDetalle.NewRow

            drDetalle_Fila("Emp_Id") = drEncabezado("Emp_Id")
            drDetalle_Fila("Suc_Id") = drEncabezado("Suc_Id")
            drDetalle_Fila("Bodega_Id") = _RegCaja.Bodega_Factura
            drDetalle_Fila("Mov_Id") = 0
            drDetalle_Fila("Detalle_Id") = Linea
            drDetalle_Fila("Articulo_Id") = drDetalle("Articulo_Id")
            drDetalle_Fila("Detalle_Fecha") = drEncabezado("Fecha")
            drDetalle_Fila("Detalle_Bulto") = 0
            drDetalle_Fila("Detalle_Cantidad") = drDetalle("Cantidad")
            drDetalle_Fila("Detalle_Cantidad_Consignacion") = 0
            ' The whole quantity is recorded as firm, with consignment quantity 0.
            drDetalle_Fila("Detalle_Cantidad_Firme") = drDetalle("Cantidad")
            drDetalle_Fila("Detalle_Costo_Bruto_Unitario") = drDetalle("Costo_Unitario")
            drDetalle_Fila("Detalle_Costo_Unitario") = drDetalle("Costo_Unitario")
            drDetalle_Fila("Detalle_Precio_Unitario") = drDetalle("Precio_Unitario")
            ' Line subtotal is at cost, not price: Cantidad 2 and Costo_Unitario 15.5 give 31,
            ' stored as text.
            drDetalle_Fila("Detalle_SubTotal") = drDetalle("Cantidad") * drDetalle("Costo_Unitario")
            drDetalle_Fila("Detalle_Costo_Unitario_Ant") = 0
            drDetalle_Fila("Detalle_Costo_Bruto_Anterior") = 0
            drDetalle_Fila("Detalle_Estado") = "RE"

            dtDetalle.Rows.Add(drDetalle_Fila)
        Next

        Data.Tables.Add(dtEncabezado)
        Data.Tables.Add(dtDetalle)

        Return Data
    End Function

    ''' <summary>
    ''' Builds the reverse movement, from the layaway warehouse to the invoice warehouse, using
    ''' _RegFactura's detail lines and the caller's user id; the header totals are accumulated
    ''' inside the loop rather than copied from a source header.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento_Anulacion(pUsuario_id As Int64) As DataSet

        Dim Data = New DataSet("Movimientos")

        Dim dtEncabezado As DataTable = GenerarTablaEncabezado()
        Dim dtDetalle As DataTable = GenerarTablaDetalle()

        ' Declaración de variables
        Dim drEncabezado_Fila As DataRow = Nothing
        Dim drDetalle_Fila As DataRow = Nothing
        Dim drDetalle As DataRow = Nothing

        ' One article-per-branch lookup object is reused for every line to fetch the current cost.
        Dim Art As New TArticuloXSucursal(_Transaccion.Conexion)

        ' Asiganación de valores a las variables
        drEncabezado_Fila = dtEncabezado.NewRow

        drEncabezado_Fila("Emp_Id") = RegFactura.Emp_Id
        drEncabezado_Fila("Suc_Id") = RegFactura.Suc_Id
        drEncabezado_Fila("Bodega_Id") = _RegCaja.Bodega_Apartado
        drEncabezado_Fila("Mov_Id") = 0
        drEncabezado_Fila("Tipo_Id") = TTipoMovInv.Bodega_Traslado
        drEncabezado_Fila("Usuario_Id") = pUsuario_id
        drEncabezado_Fila("Suc_Destino") = RegFactura.Suc_Id
        drEncabezado_Fila("Bodega_Destino") = _RegCaja.Bodega_Factura
        drEncabezado_Fila("Mov_Tipo_Ajuste") = TTipoAjusteMov.Ajuste_Despacho_Recibido
        drEncabezado_Fila("Mov_Fecha") = Now
        drEncabezado_Fila("Mov_Fecha_Aplicado") = Now
        drEncabezado_Fila("Mov_Fecha_Anulado") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Despachado") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Impreso") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        drEncabezado_Fila("Mov_Fecha_Recibido") = Now
        ' Totals start at 0 because Mov_Precio_Total is accumulated in the loop and Mov_Subtotal
        ' and Mov_Total are set after it.
        drEncabezado_Fila("Mov_Subtotal") = 0
        drEncabezado_Fila("Mov_Total") = 0
        drEncabezado_Fila("Mov_Precio_Total") = 0
        drEncabezado_Fila("Mov_Comentario") = "Generado a partir de Anulacion de Apartado"
        drEncabezado_Fila("Mov_Estado") = "RE"
        drEncabezado_Fila("Mov_Utilizado") = 0
        drEncabezado_Fila("Mov_Interbodega") = 1
        drEncabezado_Fila("Mov_Aplicar_Consignacion") = 0
        drEncabezado_Fila("Mov_Usuario_Aplica") = pUsuario_id
        drEncabezado_Fila("Mov_Usuario_Anula") = 0
        drEncabezado_Fila("Mov_Usuario_Recibe") = pUsuario_id

        Dim Linea As Integer = 0
        ' Both sums start at 0 and split the net sale amount by whether the line carried tax.
        Dim MontoGrabado, MontoExcento As Double

        For Each drDetalle In _RegFactura.Detalle.Tables("Detalle").Rows()

            ' The lookup keys must be set before ListKey is called below, so every line queries
            ' its own article.
            Art.Col.Emp_Id = RegFactura.Emp_Id
            Art.Col.Suc_Id = RegFactura.Suc_Id
            Art.Col.Articulo_Id = drDetalle("Articulo_Id")

            Linea = Linea + 1
            drDetalle_Fila = dtDetalle.NewRow

            drDetalle_Fila("Emp_Id") = RegFactura.Emp_Id
            drDetalle_Fila("Suc_Id") = RegFactura.Suc_Id
            drDetalle_Fila("Bodega_Id") = _RegCaja.Bodega_Apartado
            drDetalle_Fila("Mov_Id") = 0
            drDetalle_Fila("Detalle_Id") = Linea
            drDetalle_Fila("Articulo_Id") = drDetalle("Articulo_Id")
            drDetalle_Fila("Detalle_Fecha") = Now
            drDetalle_Fila("Detalle_Bulto") = 0
            drDetalle_Fila("Detalle_Cantidad") = drDetalle("Detalle_Cantidad")
            drDetalle_Fila("Detalle_Cantidad_Consignacion") = 0
            drDetalle_Fila("Detalle_Cantidad_Firme") = drDetalle("Detalle_Cantidad")
            drDetalle_Fila("Detalle_Costo_Bruto_Unitario") = drDetalle("Detalle_Costo_Unitario")

            ' Net line amount is (price − discount) × quantity. For example, price 100, discount
            ' 10 and quantity 3 give 270, which goes to MontoGrabado if the tax amount is positive
            ' and to MontoExcento otherwise.
            If drDetalle("Detalle_Impuesto_Monto") > 0 Then
                MontoGrabado += (drDetalle("Detalle_Precio_Unitario") - drDetalle("Detalle_Descuento_Monto")) * drDetalle("Detalle_Cantidad")
            Else
                MontoExcento += (drDetalle("Detalle_Precio_Unitario") - drDetalle("Detalle_Descuento_Monto")) * drDetalle("Detalle_Cantidad")
            End If

            ' Gross price with no discount: the same line adds 100 × 3 = 300 here.
            drEncabezado_Fila("Mov_Precio_Total") += drDetalle("Detalle_Precio_Unitario") * drDetalle("Detalle_Cantidad")

            ' If the article is found for this branch, its Costo_Actual becomes the line cost.
            ' Otherwise the invoice line cost is used. Detalle_Costo_Bruto_Unitario keeps the
            ' invoice cost either way.
            If Art.ListKey = True Then
                drDetalle_Fila("Detalle_Costo_Unitario") = Art.Col.Costo_Actual
            Else
                drDetalle_Fila("Detalle_Costo_Unitario") = drDetalle("Detalle_Costo_Unitario")
            End If

            drDetalle_Fila("Detalle_Precio_Unitario") = drDetalle("Detalle_Precio_Unitario")
            ' The subtotal uses the cost chosen above, so quantity 3 at a current cost of 40 gives
            ' 120.
            drDetalle_Fila("Detalle_SubTotal") = drDetalle("Detalle_Cantidad") * drDetalle_Fila("Detalle_Costo_Unitario")
            drDetalle_Fila("Detalle_Costo_Unitario_Ant") = 0
            drDetalle_Fila("Detalle_Costo_Bruto_Anterior") = 0
            drDetalle_Fila("Detalle_Estado") = "RE"

            dtDetalle.Rows.Add(drDetalle_Fila)
        Next

        ' Subtotal and total both equal the discount-net sales amount. One taxed line of 270 and
        ' one exempt line of 50 give 320, while the detail subtotals stay at cost.
        drEncabezado_Fila("Mov_Subtotal") = (MontoExcento) + (MontoGrabado)
        drEncabezado_Fila("Mov_Total") = (MontoExcento) + (MontoGrabado)

        ' The header row joins its table only now, after all totals have been written into it.
        dtEncabezado.Rows.Add(drEncabezado_Fila)
        Data.Tables.Add(dtEncabezado)
        Data.Tables.Add(dtDetalle)

        Return Data
    End Function

    ''' <summary>
    ''' Returns True without moving stock when both warehouses are the same. Returns False with
    ''' _MsgError set when the header is missing or an exception occurs. Otherwise it returns the
    ''' result of applying and receiving the reverse movement.
    ''' </summary>
    Protected Function Generar_Movimiento_Inventario_Anulacion(pUsuario_id As Long,
                                                               pTipoDocumento As Integer) As Boolean

        Try
            '---------------------------------------------------------------
            ' Llenar la informacion de la caja a la cual le emitirá la
            ' factura
            '---------------------------------------------------------------
            Dim ColCaja As New TCaja(_Transaccion.Conexion)

            ColCaja.Col.Emp_Id = _Cols.Emp_Id
            ColCaja.Col.Suc_Id = _Cols.Suc_Id
            ColCaja.Col.Caja_Id = _Cols.Caja_Id
            ' If the register is not found, _RegCaja keeps whatever it held before this call.
            If ColCaja.ListKey Then
                _RegCaja = ColCaja.Col
            End If

            ' When invoice and layaway share a warehouse there is nothing to transfer, and the
            ' call counts as success.
            If _RegCaja.Bodega_Factura = _RegCaja.Bodega_Apartado Then Return True


            '---------------------------------------------------------------
            ' Llenar la informacion del encabezado del apartado a anular
            '---------------------------------------------------------------
            Dim Ok As Boolean = False
            ' Only the header query decides Ok; the result of Consulta_Detalle is ignored.
            If Consulta_Encabezado("Apartado_Encabezado", pTipoDocumento) Then
                Consulta_Detalle("Apartado_Detalle", pTipoDocumento)
                Ok = True
            End If

            ' Sino existen registros de factura no hay nada que aplicar
            If Not Ok Then
                _MsgError = "No hay detalle"
                Return False
            End If

            ' The movement object works on the same connection as this table's transaction.
            Dim ColMov As New Inventario.TMovimiento(_Transaccion.Conexion, True)

            Dim Data As DataSet = Crear_Tablas_Movimiento_Anulacion(pUsuario_id)

            ' The generated DataSet must be assigned before Aplicar_Recibir, which works from
            ' ColMov.Data.
            ColMov.Data = Data

            ' The result of applying and receiving the reverse movement is returned directly.
            Return ColMov.Aplicar_Recibir(True)

        Catch ex As Exception
            ' Exceptions are not rethrown; the message is prefixed with the method name so callers
            ' can tell where it failed.
            _MsgError = "Generar_Movimiento_Inventario_Anulacion " & ex.Message
            Return False
        End Try

    End Function

#End Region


End Class
