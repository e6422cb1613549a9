' Splits one e-commerce sale into one order per invoicing branch and writes the matching headers,
' payments, delivery service charges, sub-orders, detail lines, tax lines, warehouse movements and
' delivery location. The line data comes from Generar_Distribucion_Pedido_Facturadora, and the
' per-branch order numbers are kept in a dictionary keyed by invoicing branch. That dictionary
' links the headers to the sub-orders, details, taxes and movements built after them. Rows are
' staged in the class's DataTables first and then persisted by the Insertar_* methods in a fixed
' order. Any failure surfaces as False with the reason in _MsgError.
Imports System.Linq
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos.TAccesodeDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.TablasComunes
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Partial Public Class TExpOrden
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when every staged table has been inserted. A failed validation or insert
    ''' is turned into an exception and caught at the end, so callers see False plus _MsgError. When
    ''' Insertar_Detalle_Pedido_Eco returns False, the method returns False directly and does not
    ''' pass through the Catch.
    ''' </summary>
    Private Function Generar_Distribucion_Pedido() As Boolean
        Try
            ' Primero obtiene articulos
            If Not Valida_Datos_Pedido() Then
                ' _MsgError is the message set by Valida_Datos_Pedido; rethrowing it lets the
                ' single Catch block report it unchanged.
                Throw New Exception(_MsgError)
            End If

            ' Se generaba el detalle del pedido desde la utileria
            If Insertar_Detalle_Pedido_Eco(_Cols.Eco_Venta_Id) Then

                ' The chain id stays 0 unless delivery type is "PU". In that case it is read from
                ' the invoicing branch stored on the order, and it is passed to the distribution
                ' query that follows.
                Dim Suc_CadIn As Integer = 0

                If _Cols.Orden_Tipo_Entrega = "PU" Then
                    Dim oSucursal As New TSucursal(_Transaccion.Conexion)
                    oSucursal.Col.Emp_Id = _Cols.Emp_Id
                    oSucursal.Col.Suc_Id = _Cols.Orden_Suc_Factura
                    If oSucursal.ListKey Then
                        Suc_CadIn = oSucursal.Col.Cadena_Id
                    Else
                        ' A missing invoicing branch stops the whole distribution rather than
                        ' continuing with chain 0.
                        Throw New Exception(oSucursal.MSG_Error)
                    End If
                End If


                ' obtiene detalle
                Dim dTable As DataTable = Generar_Distribucion_Pedido_Facturadora(Suc_CadIn)

                ' Creo tablas temporales     
                Dim suborden As DataTable = New DataTable
                ' Local sub-order header table: one row per distinct supplying/invoicing branch
                ' pair. It is filled below and consumed by the warehouse movement loop and the
                ' final sub-order insert.
                suborden.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("CC_ID", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("Suborden_Total", Type.GetType("System.Double")))
                suborden.Columns.Add(New DataColumn("Estatus_Id", Type.GetType("System.String")))
                suborden.Columns.Add(New DataColumn("Suborden_Fec_Activar", Type.GetType("System.DateTime")))
                suborden.Columns.Add(New DataColumn("Suborden_Fec_Despacho", Type.GetType("System.DateTime")))
                suborden.Columns.Add(New DataColumn("Suborden_Mov_Bodega", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("Suborden_Mov_Id", Type.GetType("System.Int32")))
                suborden.Columns.Add(New DataColumn("Suborden_Fec_Imprime", Type.GetType("System.DateTime")))

                ' Structures are rebuilt and four staging tables emptied so rows from an earlier
                ' call on the same instance are not inserted again.
                Crear_Estructuras_Tablas()
                _Encabezado.Rows.Clear()
                _Detalle.Rows.Clear()
                _Impuesto.Rows.Clear()
                _Pago.Rows.Clear()

                _AplicaComprometidoExpress = False
                Dim oParEmp As New TParametrosEmpresa(_Transaccion.Conexion)
                ' The flag is stored on the instance; within this method it is only set, from the
                ' company parameter being exactly "SI".
                _AplicaComprometidoExpress = IIf(oParEmp.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)

                ' Se obtiene la moneda del pais.
                Dim Moneda_Id As Integer = 0
                ' If no base currency is found, payments are written with Moneda_Id 0.
                Dim oMoneda As New TMoneda(_Transaccion.Conexion)
                oMoneda.Col.Emp_Id = _Cols.Emp_Id
                If oMoneda.ListBase Then
                    Moneda_Id = oMoneda.Col.Moneda_Id
                End If

                ' Se Agrega Numero para Ubicacion de Recolectores
                _Cols.Ubicacion.ID = "EC" & StrDup(13 - _Cols.Ubicacion.ID.ToString.Length, "0") & _Cols.Ubicacion.ID
                ' Ubicacion.ID has just been left-padded to 13 characters and prefixed with "EC",
                ' e.g. 456 becomes "EC0000000000456". An ID longer than 13 characters gives StrDup
                ' a negative count, which raises an error caught below.
                Dim Encabezado As DataRow = Nothing

                ' Distinct pairs of supplying branch and invoicing branch taken from the
                ' distribution rows; this sequence decides how many sub-order headers are created.
                Dim Sucursales As IEnumerable = (From row In dTable
                                                 Select New With {.Suc_Id = row.Field(Of Integer)("Suc_id"), .Suc_Factura = row.Field(Of Integer)("Suc_Factura")}).Distinct()

                ' Groups the pairs by invoicing branch and counts the supplying branches in each.
                ' Example: pairs (5,5), (7,5), (9,9) give branch 5 with Cantidad 2 and branch 9
                ' with Cantidad 1. Each group becomes one order.
                Dim lista As Object = From row In Sucursales
                                      Group By Elemento = New With {.Suc_id = row.Suc_Factura} Into GrupoElemento = Group
                                      Select Elemento.Suc_id, Cantidad = GrupoElemento.Count()

                ' Recorre Sucursales

                Dim oSucParams As New TParametrosSucursal(_Transaccion.Conexion)
                ' Shipping is taken from the sale once and is added only to the first order
                ' generated; Prec_Envio is zeroed at the end of the first pass.
                Dim Prec_Envio As Decimal = _Cols.Monto_Envio
                Dim Total_Genera As Decimal = 0

                ' Arreglo para control de rangos
                Dim Rangos_Generados As New Dictionary(Of Integer, Integer)

                ' One pass per invoicing branch: reserve an order number, stage its header,
                ' payment and service rows, and remember the number in Rangos_Generados.
                For Each t As Object In lista


                    ' If no pair has this invoicing branch, a pair in which the branch supplies
                    ' itself is put in front of Sucursales, so it still gets a sub-order header
                    ' later.
                    If (From ele In Sucursales Where ele.Suc_Factura = t.Suc_Id).Count() = 0 Then
                        ' generar union de sucursales de surtido sin stock
                        Dim Sucursal_Sin_Stock As New List(Of Object) From {New With {.Suc_Id = t.Suc_Id, .Suc_Factura = t.Suc_Id}}
                        Dim Sucursal_Union As IEnumerable = From item In Sucursal_Sin_Stock Select item
                        Sucursales = (New IEnumerable(Of Object)() {Sucursal_Union, Sucursales}).SelectMany(Function(s) s)
                    End If

                    'Obtiene Numero de Pedido
                    _Encabezado.Rows.Clear()
                    _Orden_Id = 0
                    ' The counter is per company and call center; a result of 0 or less means no
                    ' number was reserved.
                    _Orden_Id = Contador_Orden_Sig(_Cols.Emp_Id, _Cols.CallCenter_Id, "ORDEN")
                    ' Obtiene Numero de orden
                    If _Orden_Id <= 0 Then
                        ' A primary key violation from the counter is reported as a retry message,
                        ' separate from other counter failures.
                        If _MsgError.Contains("Violation of PRIMARY KEY constraint") Then
                            Throw New Exception("Reintentar generar orden")
                        Else
                            Throw New Exception("No se pudo obtener el consecutivo de la orden")
                        End If
                    End If

                    'Almacena Total
                    Total_Genera = Prec_Envio + (From pedido In dTable Where pedido.Field(Of Integer)("Suc_Factura") = t.Suc_Id).Sum(Function(pedido) pedido.Field(Of Decimal)("Precio_Unitario") * pedido.Field(Of Decimal)("Cantidad"))


                    ' Total_Genera is shipping plus price times quantity over this branch's rows.
                    ' Example: shipping 50 with items 2 x 100 gives 250 on the first order; a
                    ' second branch with 1 x 30 gives 30 because shipping is then 0.
                    Encabezado = _Encabezado.NewRow()
                    Encabezado("Emp_Id") = _Cols.Emp_Id
                    Encabezado("CC_Id") = _Cols.CallCenter_Id
                    Encabezado("Orden_Id") = _Orden_Id
                    Encabezado("Ubicacion_Id") = _Cols.Ubicacion.ID

                    ' traer el cliente default
                    If oSucParams.ObtieneParametroSucursal(_Cols.Emp_Id, t.Suc_Id, "Cliente_Default") Then
                        ' When the branch parameter is found, its value is returned through
                        ' MSG_Error and used as the customer; otherwise the customer is 0.
                        Encabezado("Cliente_Id") = oSucParams.MSG_Error
                    Else
                        Encabezado("Cliente_Id") = 0
                    End If

                    Encabezado("Zona_Id") = _Cols.Ubicacion.Zona_Id
                    Encabezado("Estatus_Id") = "O"
                    Encabezado("Fecha_Inicio") = Now()
                    Encabezado("Fecha_Fin") = Now()
                    Encabezado("Fecha_Activar") = Now()
                    Encabezado("Usuario_Registro") = "logical"
                    Encabezado("Total") = Total_Genera
                    ' Number of sub-orders is the count of supplying branches grouped under this
                    ' invoicing branch.
                    Encabezado("Num_SubOrdenes") = t.Cantidad

                    Encabezado("Suc_Factura") = t.Suc_Id

                    Encabezado("Observaciones") = _Cols.Observacion
                    Encabezado("TipoDoc") = 0
                    Encabezado("Cliente_Nombre") = _Cols.Cliente_Nombre
                    ' An empty location name falls back to the customer name.
                    Encabezado("Ubicacion_Nombre") = If(String.IsNullOrEmpty(_Cols.Ubicacion.Nombre), _Cols.Cliente_Nombre, _Cols.Ubicacion.Nombre)
                    Encabezado("Nivel1_Nombre") = _Cols.Ubicacion.Nivel1_Nombre
                    Encabezado("Nivel2_Nombre") = _Cols.Ubicacion.Nivel2_Nombre
                    Encabezado("Nivel3_Nombre") = _Cols.Ubicacion.Nivel3_Nombre
                    Encabezado("Nivel4_Nombre") = _Cols.Ubicacion.Nivel4_Nombre
                    Encabezado("Referencia") = _Cols.Ubicacion.Referencia
                    Encabezado("Direccion") = _Cols.Ubicacion.Ubicacion_Senas
                    Encabezado("Localidad") = _Cols.Ubicacion.Localidad
                    Encabezado("Num_Localidad") = _Cols.Ubicacion.NumLocalidad
                    Encabezado("Color_Nombre") = _Cols.Ubicacion.Color_Nombre
                    Encabezado("Ubicacion_Lado") = _Cols.Ubicacion.Lado
                    Encabezado("Identificacion_Id") = If(String.IsNullOrEmpty(_Cols.Identificacion_Id), String.Empty, _Cols.Identificacion_Id)

                    Encabezado("SubDoc_Id") = _Cols.SubDocumento_Id
                    ' Datos de la orden
                    Encabezado("Eco_Venta_Id") = _Cols.Eco_Venta_Id
                    Encabezado("Orden_Tipo_Entrega") = _Cols.Orden_Tipo_Entrega
                    Encabezado("Suc_Id_eCommerce") = _Cols.Suc_Id
                    Encabezado("Venta_Tarjeta_Valida") = _Cols.Venta_Tarjeta_Valida
                    _Encabezado.Rows.Add(Encabezado)

                    ' Se inserta encabezado.
                    If Not Insertar_Orden_Encabezado() Then
                        ' The header is inserted at once, inside the loop, while all other staged
                        ' rows are inserted after every loop finishes.
                        Throw New Exception(_MsgError)
                    End If

                    ' Almacenar Numero de Orden y Sucursal de Factura para Relacionar con Cabeceras de Sub Ordenes
                    Rangos_Generados.Add(t.Suc_Id, _Orden_Id)

                    '' Generamos Pago
                    Dim Pago As DataRow = _Pago.NewRow
                    ' Before this, the invoicing branch was mapped to its order number.
                    ' Dictionary.Add would throw on a repeated branch, but the grouping yields
                    ' each invoicing branch once. One payment row per order follows, with Pago_Id
                    ' fixed at 1 and an exchange rate of 1, so local and currency totals are
                    ' equal.
                    Pago("Emp_Id") = _Cols.Emp_Id
                    Pago("CC_Id") = _Cols.CallCenter_Id
                    Pago("Orden_Id") = _Orden_Id
                    Pago("Tipo_Id") = _Cols.Pago_Tipo_Id
                    Pago("Pago_Id") = 1
                    Pago("Suc_Id") = t.Suc_Id
                    Pago("Fecha") = Now()
                    Pago("Numero") = _Cols.Pago_NumTarjeta
                    Pago("Descripcion") = _Cols.Ubicacion.Nombre
                    Pago("Aprobacion") = ""
                    Pago("Moneda_Id") = Moneda_Id
                    Pago("Tarjeta_Id") = _Cols.Pago_Tarjeta_Id
                    Pago("Total") = Total_Genera
                    Pago("Total_Moneda") = Total_Genera
                    Pago("Total_TC") = 1
                    _Pago.Rows.Add(Pago)


                    ' agrega Servicio y Distribucion del servicio
                    ' Servicio.
                    Dim Servicio_Id As Integer = 0
                    Dim Impuesto_Porcentaje As Double = 0.0
                    Dim Servicio_Monto As Decimal = 0
                    ' Only the first service row returned is used. With none, the id, percentage
                    ' and net amount all stay 0.
                    Dim dtServicio As DataTable = Determina_Impuestos_Servicio(_Cols.Emp_Id, _Cols.CallCenter_Id)
                    If Not IsNothing(dtServicio) Then
                        If dtServicio.Rows.Count > 0 Then
                            Servicio_Id = dtServicio.Rows(0)("Servicio_Id")
                            Impuesto_Porcentaje = dtServicio.Rows(0)("Impuesto_Porcentaje")
                            ' Removes tax from the gross shipping. Example: 113 at 13% gives 113 /
                            ' 1.13 = 100 net and 13 tax. Later orders have Prec_Envio 0, so their
                            ' service rows are all zero.
                            Servicio_Monto = CDbl(Prec_Envio) / ((Impuesto_Porcentaje / 100) + 1)
                        End If
                    End If

                    Dim Servicio As DataRow = _Servicio.NewRow
                    Servicio("Emp_Id") = _Cols.Emp_Id
                    Servicio("CC_Id") = _Cols.CallCenter_Id
                    Servicio("Orden_Id") = _Orden_Id
                    Servicio("Servicio_Id") = Servicio_Id
                    Servicio("Monto") = Servicio_Monto
                    ' Tax is the gross minus the net. With no service row, the net is 0 and the
                    ' whole shipping amount is recorded as tax.
                    Servicio("Impuesto") = Prec_Envio - Servicio_Monto
                    Servicio("Total") = Prec_Envio
                    _Servicio.Rows.Add(Servicio)

                    Dim Servicio_Impuesto As DataRow = _Servicio_Impuesto.NewRow
                    Servicio_Impuesto("Emp_Id") = _Cols.Emp_Id
                    Servicio_Impuesto("CC_Id") = _Cols.CallCenter_Id
                    Servicio_Impuesto("Orden_Id") = _Orden_Id
                    Servicio_Impuesto("Servicio_Id") = Servicio_Id
                    Servicio_Impuesto("Impuesto_Id") = 0
                    Servicio_Impuesto("Porc") = Impuesto_Porcentaje
                    Servicio_Impuesto("Monto") = Prec_Envio - Servicio_Monto
                    _Servicio_Impuesto.Rows.Add(Servicio_Impuesto)

                    ' Clearing shipping here keeps it from being charged to any later invoicing
                    ' branch.
                    Prec_Envio = 0


                Next

                ' Inserta Encabezado 
                For Each t As Object In Sucursales
                    _Orden_Id = 0
                    ' TryGetValue leaves 0 when the invoicing branch has no generated order.
                    Rangos_Generados.TryGetValue(t.Suc_Factura, _Orden_Id)


                    ' Genera encabezados de sub ordenes
                    Dim suborden_enc As DataRow = suborden.NewRow
                    suborden_enc("Emp_Id") = _Cols.Emp_Id
                    suborden_enc("Suc_Id") = t.Suc_Id
                    suborden_enc("Orden_Id") = _Orden_Id
                    suborden_enc("CC_ID") = _Cols.CallCenter_Id
                    suborden_enc("Suborden_Total") = 0
                    suborden_enc("Estatus_Id") = "O"
                    suborden_enc("Suborden_Fec_Activar") = Now()
                    ' Dispatch and print dates start at the fixed 1900-01-01 value; movement
                    ' fields start at 0 and are filled if a warehouse movement matches this
                    ' supplying branch.
                    suborden_enc("Suborden_Fec_Despacho") = CDate("1900-01-01")
                    suborden_enc("Suborden_Mov_Bodega") = 0
                    suborden_enc("Suborden_Mov_Id") = 0
                    suborden_enc("Suborden_Fec_Imprime") = CDate("1900-01-01")
                    suborden.Rows.Add(suborden_enc)

                Next

                ' Agregamos Detalle
                For Each Row As DataRow In dTable.Rows
                    Dim Detalle As DataRow
                    Dim Orden_Sucursal As Integer = 0
                    ' The order number comes from the row's invoicing branch, so detail and tax
                    ' rows join the header created for that branch.
                    Rangos_Generados.TryGetValue(Row("Suc_Factura"), Orden_Sucursal)


                    ' Obtiene Impuntos asociados al Articulo.
                    Dim Impuestos As DataTable
                    Dim Impuesto_Porcentaje As Double = 0.0
                    ' Taxes are looked up per article and invoicing branch, and their percentages
                    ' are summed into one combined rate. With no tax table the rate stays 0 and
                    ' the price is kept as is.
                    Impuestos = Determina_Impuestos(_Cols.Emp_Id, Row("Suc_Factura"), Row("Articulo_Id"))
                    If Not IsNothing(Impuestos) Then
                        ' Pasaar dtImpuestos y calcular el costo_unitario
                        Impuesto_Porcentaje = Impuestos.Compute("Sum(Impuesto_Porcentaje)", "")
                        ' Se buscan los artículos incluidos en el envio agrupado por pedidos 
                        '(si en la columna suborden indica con la cantidad suficiente para pagar el envío, se genera una suborden exclusiva para envio)
                        ' Pero solo ingresa una suborden por cada sucursal, para que solo cobre un envio por sucursal
                        If Not _Impuesto.AsEnumerable().Any(Function(row2) row2.Field(Of Integer)("Suc_Id") = Row("Suc_Factura")) Then

                            ' Tax rows are staged only for the first article seen per invoicing
                            ' branch, because of the Any check on _Impuesto. Their quantity is the
                            ' total units of that branch's rows with Envio_Inc above 0.
                            Dim Cantidad_Inc_Env = CInt((From pedido In dTable
                                                     Where _
                                                             pedido.Field(Of Integer)("Suc_Factura") = Row("Suc_Factura") _
                                                             AndAlso _
                                                             pedido.Field(Of Decimal)("Envio_Inc") > 0).Sum(Function(pedido) pedido.Field(Of Decimal)("Cantidad")))


                            For Each r As DataRow In Impuestos.Rows
                                Dim Impuesto As DataRow
                                Impuesto = _Impuesto.NewRow
                                Impuesto("Emp_Id") = _Cols.Emp_Id
                                Impuesto("Suc_Id") = Row("Suc_Factura")
                                Impuesto("Orden_Id") = Orden_Sucursal
                                Impuesto("CC_Id") = _Cols.CallCenter_Id
                                Impuesto("Articulo_Id") = Row("Articulo_Id")
                                Impuesto("Impuesto_Id") = r("Impuesto_Id")
                                Impuesto("Impuesto_Porc") = r("Impuesto_Porcentaje")
                                Impuesto("Cantidad") = Cantidad_Inc_Env
                                ' Net unit price uses the combined rate, not the single tax's
                                ' rate. Example: 113 with taxes of 10% and 3% gives 113 / 1.13 =
                                ' 100.
                                Impuesto("Impuesto_Precio") = Row("Precio_Unitario") / ((Impuesto_Porcentaje / 100) + 1)
                                Impuesto("Impuesto_Porc_Original") = r("Impuesto_Porcentaje")
                                _Impuesto.Rows.Add(Impuesto)
                            Next
                        End If
                    End If

                    ' Total quantity of the same article invoiced by the same branch across all
                    ' supplying branches. Example: 3 units from branch 5 and 2 from branch 7, both
                    ' invoiced by 5, give two detail rows with Cant_Pedida 5 and Cantidad 3 and 2.
                    Dim total_cant_pedido As Double = dTable.Compute("Sum(Cantidad)", "Articulo_Id = '" & Row("Articulo_Id") & "' AND Suc_Factura = " & Row("Suc_Factura"))

                    Detalle = _Detalle.NewRow
                    Detalle("Emp_Id") = _Cols.Emp_Id
                    Detalle("Suc_Id") = Row("Suc_Id")
                    Detalle("Orden_Id") = Orden_Sucursal
                    Detalle("CC_Id") = _Cols.CallCenter_Id
                    Detalle("Articulo_Id") = Row("Articulo_Id")
                    Detalle("Cant_Pedida") = total_cant_pedido
                    Detalle("Cantidad") = Row("Cantidad")
                    ' Detail price is stored net of the combined tax rate worked out above for
                    ' this row.
                    Detalle("Precio_Unitario") = Row("Precio_Unitario") / ((Impuesto_Porcentaje / 100) + 1)
                    Detalle("Suc_Factura") = Row("Suc_Factura")
                    _Detalle.Rows.Add(Detalle)

                Next

                '' Genera Ubicacion y marca registro con orden.
                Dim Reg_Ubicacion As DataRow
                Reg_Ubicacion = _ExpUbicacion.NewRow
                Reg_Ubicacion("Emp_Id") = _Cols.Emp_Id
                Reg_Ubicacion("Ubicacion_Id") = _Cols.Ubicacion.ID
                Reg_Ubicacion("Nombre") = _Cols.Ubicacion.Nombre
                ' Locality and side are reduced to their first letter in upper case.
                Reg_Ubicacion("Localidad") = Mid(_Cols.Ubicacion.Localidad.ToUpper, 1, 1)
                Reg_Ubicacion("Num_Localidad") = _Cols.Ubicacion.NumLocalidad
                Reg_Ubicacion("Nivel1_Id") = _Cols.Ubicacion.Nivel1_Id
                Reg_Ubicacion("Nivel2_Id") = _Cols.Ubicacion.Nivel2_Id
                Reg_Ubicacion("Nivel3_Id") = _Cols.Ubicacion.Nivel3_Id
                Reg_Ubicacion("Nivel4_Id") = _Cols.Ubicacion.Nivel4_Id
                Reg_Ubicacion("Barrio") = _Cols.Ubicacion.Referencia
                Reg_Ubicacion("Color_Id") = _Cols.Ubicacion.Color_Id
                Reg_Ubicacion("Lado") = Mid(_Cols.Ubicacion.Lado.ToUpper, 1, 1)
                Reg_Ubicacion("Senas") = _Cols.Ubicacion.Ubicacion_Senas
                Reg_Ubicacion("CC_Id") = _Cols.CallCenter_Id
                Reg_Ubicacion("Zona_Id") = _Cols.Ubicacion.Zona_Id
                Reg_Ubicacion("Observaciones") = _Cols.Ubicacion.Ubicacion_Observaciones
                Reg_Ubicacion("Fec_Ultima_Orden") = Now()
                _ExpUbicacion.Rows.Add(Reg_Ubicacion)


                'Generar Bodegas
                Dim nvo_suborden As Integer = 0
                ' ds is a reusable container: it is cleared for each movement header, then given
                ' that header and its matching details before TMovimiento inserts it.
                Dim ds As DataSet = Crear_Estructura_Tablas_Movimientos()
                Dim omov As New TMovimiento(_Transaccion.Conexion, False)
                ' Movement headers and details are built from the distribution rows together with
                ' the branch-to-order map.
                Dim dts As DataSet = Retorna_Lista_Movimientos(_Cols.Emp_Id, _Cols.CallCenter_Id, dTable, Rangos_Generados)

                For Each rowE As DataRow In dts.Tables("Encabezado").Rows

                    ds.Tables("Encabezado").Rows.Clear()
                    ds.Tables("Detalle").Rows.Clear()

                    nvo_suborden = 0

                    Dim bod_temp As Integer = rowE("Suc_Id")
                    Dim bodega_id_temp As Integer = rowE("Bodega_Id")
                    Dim Suc_Destino As Integer = 0
                    ' The header's destination branch is translated into its order number through
                    ' Rangos_Generados, giving 0 if not found; detail rows are then matched on
                    ' supplying branch, this value and warehouse.
                    Rangos_Generados.TryGetValue(rowE("Suc_Destino"), Suc_Destino)

                    Dim DetallesFiltrados As DataRow() = (From u In dts.Tables("Detalle")
                                                      Where u("Suc_Id") = bod_temp _
                                                        AndAlso u("Suc_Destino") = Suc_Destino _
                                                        AndAlso u("Bodega_Id") = bodega_id_temp
                                                      Select u).ToArray()

                    If IsNothing(DetallesFiltrados) Then
                        Throw New Exception("Lista Temporal Detalle esta vacia")
                    End If

                    ds.Tables("Encabezado").ImportRow(rowE)
                    For Each rowD As DataRow In DetallesFiltrados
                        ds.Tables("Detalle").ImportRow(rowD)
                    Next


                    omov.Data = ds
                    If omov.Insert() Then
                        ' The new movement id is converted back to an Integer and stored on the
                        ' sub-order of the same supplying branch.
                        nvo_suborden = omov.Col.Mov_Id.ToString()
                    Else
                        Throw New Exception(omov.MSG_Error)
                    End If

                    ' Inserta detalle sub orden en la correspondiente a la series
                    Dim dr As DataRow = (From r In suborden
                                         Where r("Suc_Id") = bod_temp
                                         Select r).FirstOrDefault()


                    ' The sub-order row is matched only by supplying branch. It is inserted with
                    ' the warehouse and movement id, then removed so that it is not inserted again
                    ' below and so that a later movement for the same branch takes the next
                    ' remaining row.
                    If Not IsNothing(dr) Then
                        dr("Suborden_Mov_Bodega") = bodega_id_temp
                        dr("Suborden_Mov_Id") = nvo_suborden
                        If Not Insertar_Suborden_Encabezado(dr) Then
                            Throw New Exception(_MsgError)
                        Else
                            suborden.Rows.Remove(dr)
                        End If

                    End If

                Next

                ' Inserta suborden - Tipos de encabezados (normales y por envio incluido
                For Each r As DataRow In suborden.Rows
                    ' Sub-orders no movement was matched to are inserted here with warehouse and
                    ' movement id still 0.
                    If Not Insertar_Suborden_Encabezado(r) Then
                        Throw New Exception(_MsgError)
                    End If
                Next

                ' Staged detail, tax, payment, service and location rows are persisted in this
                ' order; the first failure ends the method through the Catch.
                If Not Insertar_Detalle() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Detalle_Impuesto() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Forma_Pago() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Insertar_Servicio() Then
                    Throw New Exception(_MsgError)
                End If

                ' Se inserta ubicacion.
                If Not Insertar_Ubicacion() Then
                    Throw New Exception(_MsgError)
                End If

            Else
                ' The e-commerce detail could not be inserted, so nothing else is staged or
                ' written.
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Every thrown failure ends here: its message replaces _MsgError and the method
            ' reports False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
