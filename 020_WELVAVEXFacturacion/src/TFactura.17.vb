' Turns an invoice made from a layaway into an inventory transfer between warehouses.
' Insertar_Movimiento_Inventario reloads the register row for the invoice's company, branch and
' register. Only when that register's invoice and layaway warehouses differ does it call
' Crear_Tablas_Movimiento. That method copies the invoice header and detail from _Data into a new
' movement header and detail pair, and the DataSet is then handed to TMovimiento to apply and
' receive. All of this work uses _Transaccion.Conexion.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.InterfazConta.TasientoNIIF
Imports WELVAVEX.InterfazConta.TasientoLDCOM
Imports WELVAVEX.InterfazConta

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Propiedades"
    ' Col, Detalle, Encabezado and RegCaja are declared once, in TFactura.vb.
#End Region

    ''' <summary>
    ''' Column names and types here must match the columns the detail loop in
    ''' Crear_Tablas_Movimiento writes, because assigning a DataRow column that does not exist
    ''' throws.
    ''' </summary>
    Private Function GenerarTablaDetalle() As DataTable
        Dim Detalle As New DataTable("Detalle")
        Detalle.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        Detalle.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        Detalle.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        Detalle.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        Detalle.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
        Detalle.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        Detalle.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
        Detalle.Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
        Detalle.Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Cantidad_Rec", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_SubTotal", Type.GetType("System.String")))
        Detalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", Type.GetType("System.Double")))
        Detalle.Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
        Return Detalle
    End Function

    ''' <summary>
    ''' Builds a one-row header table and one detail row per invoice line, with Mov_Id left at 0 on
    ''' both, for a movement from the layaway warehouse to the invoice warehouse within the same
    ''' branch.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento() As DataSet

        Dim Datos As New DataSet("Movimientos")
        Dim Enca As DataTable
        Dim Deta As DataTable
        Dim regE As DataRow = Nothing
        Dim regED As DataRow = Nothing
        Dim regD As DataRow = Nothing
        Dim MovidTipo As Integer = 0
        Enca = GenerarTablaEncabezado()
        Deta = GenerarTablaDetalle()

        Dim objSucursal As New TParametrosSucursal(_Transaccion.Conexion)
        ' The branch parameter's value comes back in MSG_Error. When the lookup fails, MovidTipo
        ' stays 0 and that type is written to the header.
        If objSucursal.ObtieneParametroSucursal(_Cols.Emp_Id, _Cols.Suc_Id, "Mov_Invent_Default_Aptado") Then MovidTipo = CInt(objSucursal.MSG_Error)


        ' Requires at least one Encabezado row, since Rows(0) throws on an empty table and the
        ' caller's Catch turns that into a False result.
        regE = _Data.Tables("Encabezado").Rows(0) 'Encabezado de la Factura
        ' regED is reused below for each detail row once this header row has been added.
        regED = Enca.NewRow

        regED("Emp_Id") = regE("Emp_Id")
        regED("Suc_Id") = regE("Suc_Id")
        regED("Bodega_Id") = _RegCaja.Bodega_Apartado
        regED("Mov_Id") = 0
        regED("Tipo_Id") = MovidTipo 'Default de apartados
        regED("Usuario_Id") = regE("Usuario_Id")
        regED("Suc_Destino") = regE("Suc_Id")
        regED("Bodega_Destino") = RegCaja.Bodega_Factura
        regED("Mov_Tipo_Ajuste") = 3
        regED("Mov_Fecha") = regE("Fecha")
        regED("Mov_Fecha_Aplicado") = Now
        ' Events that have not happened get the fixed 1900-01-01 date instead of a null, while
        ' application and receipt are stamped with the current time because the movement is
        ' received at once.
        regED("Mov_Fecha_Anulado") = CDate("1900-01-01")
        regED("Mov_Fecha_Despachado") = CDate("1900-01-01")
        regED("Mov_Fecha_Impreso") = CDate("1900-01-01")
        regED("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        regED("Mov_Fecha_Recibido") = Now
        ' The movement totals are at cost, while Mov_Precio_Total keeps the invoice subtotal at
        ' sale price.
        regED("Mov_Subtotal") = regE("Costo")
        regED("Mov_Total") = regE("Costo")
        regED("Mov_Precio_Total") = regE("Subtotal")
        regED("Mov_Comentario") = "Generado a partir de Apartado"
        regED("Mov_Estado") = "RE"
        regED("Mov_Utilizado") = 0
        regED("Mov_Interbodega") = 1
        regED("Mov_Aplicar_Consignacion") = 0
        regED("Mov_Usuario_Aplica") = regE("Usuario_Id")
        regED("Mov_Usuario_Anula") = 0
        regED("Mov_Usuario_Recibe") = regE("Usuario_Id")

        Enca.Rows.Add(regED)

        Dim lineaD As Integer = 0
        ' Detalle_Id counts 1, 2, 3 in the order of the invoice detail rows. An invoice with no
        ' detail rows yields a header with no lines.
        For Each regD In _Data.Tables("Detalle").Rows
            lineaD = lineaD + 1
            regED = Deta.NewRow
            regED("Emp_Id") = regE("Emp_Id")
            regED("Suc_Id") = regE("Suc_Id")
            regED("Bodega_Id") = _RegCaja.Bodega_Factura
            regED("Mov_Id") = 0
            regED("Detalle_Id") = lineaD
            regED("Articulo_Id") = regD("Articulo_Id")
            regED("Detalle_Fecha") = regE("Fecha")
            regED("Detalle_Bulto") = 0
            regED("Detalle_Cantidad") = regD("Cantidad")
            regED("Detalle_Cantidad_Consignacion") = 0
            regED("Detalle_Cantidad_Firme") = regD("Cantidad")
            regED("Detalle_Costo_Bruto_Unitario") = regD("Costo_Unitario")
            regED("Detalle_Costo_Unitario") = regD("Costo_Unitario")
            regED("Detalle_Precio_Unitario") = regD("Precio_Unitario")
            ' Line cost example: quantity 2 at unit cost 150 stores 300, converted to text because
            ' the column is typed String.
            regED("Detalle_SubTotal") = regD("Cantidad") * regD("Costo_Unitario")
            regED("Detalle_Costo_Unitario_Ant") = 0
            regED("Detalle_Costo_Bruto_Anterior") = 0
            regED("Detalle_Estado") = "RE"
            Deta.Rows.Add(regED)
        Next
        Datos.Tables.Add(Enca)
        Datos.Tables.Add(Deta)
        Return Datos
    End Function
    Protected Function Insertar_Movimiento_Inventario() As Boolean
        Try

            Dim caja As New TCaja(_Transaccion.Conexion)
            caja.Col.Emp_Id = _Cols.Emp_Id
            caja.Col.Suc_Id = _Cols.Suc_Id
            caja.Col.Caja_Id = _Cols.Caja_Id
            ' If the register lookup fails, _RegCaja keeps whatever it held before, and the
            ' warehouse comparison below uses that.
            If caja.ListKey Then _RegCaja = caja.Col

            ' When both warehouses are the same, no stock has to move, so the method succeeds
            ' without creating a movement.
            If _RegCaja.Bodega_Factura <> _RegCaja.Bodega_Apartado Then
                Dim objMovimiento As New TMovimiento(_Transaccion.Conexion, True)

                Dim Datos As DataSet = Crear_Tablas_Movimiento()
                objMovimiento.Data = Datos
                ' The result of applying and receiving the movement becomes this method's result.
                Return objMovimiento.Aplicar_Recibir(True)
            End If
            Return True

        Catch ex As Exception
            ' Any exception, including one raised while building the tables, is reported through
            ' _MsgError with a "Recibo " prefix and a False result instead of being rethrown.
            _MsgError = "Recibo " + ex.Message
            Return False
        End Try
    End Function


End Class
