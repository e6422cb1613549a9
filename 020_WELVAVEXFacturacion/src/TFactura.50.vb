' Copies every row of one order, selected by Emp_Id, CC_Id and Orden_Id, from five source tables
' whose names end in _Par into the matching Exp_ tables. The five groups are the order header,
' payments, services, sub-order headers and sub-order details. Each function builds a TInsert on
' the connection of the shared _Transaccion field, pairs each target column with a same-named
' source field, filters the source by the three keys and executes it. Any failure becomes a False
' result, with the reason left in the shared _MsgError field behind a tag naming the group. None
' of these functions calls another or commits, so order and rollback across them rest with whoever
' holds _Transaccion.
Option Explicit On
Option Strict On
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports System.Drawing
Imports QRCoder
Imports NReco.PdfGenerator
Imports Neodynamic.WinControls.BarcodeProfessional

Partial Public Class TFactura : Inherits TManagerTable

#Region "Metodos para Express"
    ''' <summary>
    ''' Copies the order's header rows into Exp_Orden_Encabezado and returns True once Execute
    ''' reports success. No row count is checked, so a source with no row for these keys still gives
    ''' True.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Encabezado(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As Boolean
        Try
            ' Every statement here is created on the same _Transaccion.Conexion, so all five
            ' copies go through the one connection object that the class shares.
            Dim _Sql As New TInsert(_Transaccion.Conexion)
            _Sql.Table = "Exp_Orden_Encabezado"
            ' Into takes the destination column first and the source field second. Here the two
            ' names always match, so adding a column means the source table needs the same column
            ' and this list needs a new pair.
            _Sql.Into("Emp_Id", New TField("Emp_Id"))
            _Sql.Into("CC_Id", New TField("CC_Id"))
            _Sql.Into("Orden_Id", New TField("Orden_Id"))
            _Sql.Into("Ubicacion_Id", New TField("Ubicacion_Id"))
            _Sql.Into("Cliente_Id", New TField("Cliente_Id"))
            _Sql.Into("Zona_Id", New TField("Zona_Id"))
            _Sql.Into("Repartidor_Id", New TField("Repartidor_Id"))
            _Sql.Into("Estatus_Id", New TField("Estatus_Id"))
            _Sql.Into("Orden_Inicio_Registro", New TField("Orden_Inicio_Registro"))
            _Sql.Into("Orden_Fin_Registro", New TField("Orden_Fin_Registro"))
            _Sql.Into("Orden_Fec_Activar", New TField("Orden_Fec_Activar"))
            _Sql.Into("Orden_Fec_Factura", New TField("Orden_Fec_Factura"))
            _Sql.Into("Orden_Fec_Despacho", New TField("Orden_Fec_Despacho"))
            _Sql.Into("Orden_Fec_Modificado", New TField("Orden_Fec_Modificado"))
            _Sql.Into("Orden_Fec_Ruta", New TField("Orden_Fec_Ruta"))
            _Sql.Into("Orden_Fec_Ruta_Prom", New TField("Orden_Fec_Ruta_Prom"))
            _Sql.Into("Orden_Fec_Borrado", New TField("Orden_Fec_Borrado"))
            _Sql.Into("Orden_Fec_Terminada", New TField("Orden_Fec_Terminada"))
            _Sql.Into("Orden_Fec_Pospuesto", New TField("Orden_Fec_Pospuesto"))
            _Sql.Into("Orden_Usuario_Registro", New TField("Orden_Usuario_Registro"))
            _Sql.Into("Orden_Usuario_Borrado", New TField("Orden_Usuario_Borrado"))
            _Sql.Into("Orden_Usuario_Modificado", New TField("Orden_Usuario_Modificado"))
            _Sql.Into("Orden_Total", New TField("Orden_Total"))
            _Sql.Into("Orden_Num_SubOrdenes", New TField("Orden_Num_SubOrdenes"))
            _Sql.Into("Orden_Suc_Factura", New TField("Orden_Suc_Factura"))
            _Sql.Into("Orden_Req_Factura", New TField("Orden_Req_Factura"))
            _Sql.Into("MonederoTarj_id", New TField("MonederoTarj_id"))
            _Sql.Into("Orden_Observaciones", New TField("Orden_Observaciones"))
            _Sql.Into("Consecutivo_Reparto", New TField("Consecutivo_Reparto"))
            _Sql.Into("CF_Id", New TField("CF_Id"))
            _Sql.Into("CF_Tarjeta_Id", New TField("CF_Tarjeta_Id"))
            _Sql.Into("Orden_Redondeo", New TField("Orden_Redondeo"))
            _Sql.Into("Orden_Cambio_Efectivo", New TField("Orden_Cambio_Efectivo"))
            _Sql.Into("Orden_Descuento_Total", New TField("Orden_Descuento_Total"))
            _Sql.Into("Orden_Descuento_Exento", New TField("Orden_Descuento_Exento"))
            _Sql.Into("Orden_Descuento_Gravado", New TField("Orden_Descuento_Gravado"))
            _Sql.Into("Orden_Porc_Desc_Global", New TField("Orden_Porc_Desc_Global"))
            _Sql.Into("Orden_TipoDoc", New TField("Orden_TipoDoc"))
            _Sql.Into("Orden_Cliente", New TField("Orden_Cliente"))
            _Sql.Into("Orden_Nota_Encabezado", New TField("Orden_Nota_Encabezado"))
            _Sql.Into("Orden_Nota_Pie", New TField("Orden_Nota_Pie"))
            _Sql.Into("Orden_Ubicacion_Nombre", New TField("Orden_Ubicacion_Nombre"))
            _Sql.Into("Orden_Nivel1_Nombre", New TField("Orden_Nivel1_Nombre"))
            _Sql.Into("Orden_Nivel2_Nombre", New TField("Orden_Nivel2_Nombre"))
            _Sql.Into("Orden_Nivel3_Nombre", New TField("Orden_Nivel3_Nombre"))
            _Sql.Into("Orden_Nivel4_Nombre", New TField("Orden_Nivel4_Nombre"))
            _Sql.Into("Orden_Ubicacion_Referencia", New TField("Orden_Ubicacion_Referencia"))
            _Sql.Into("Orden_Ubicacion_Direccion", New TField("Orden_Ubicacion_Direccion"))
            _Sql.Into("Orden_Ubicacion_Localidad", New TField("Orden_Ubicacion_Localidad"))
            _Sql.Into("Orden_Ubicacion_Num_Localidad", New TField("Orden_Ubicacion_Num_Localidad"))
            _Sql.Into("Orden_Color_Nombre", New TField("Orden_Color_Nombre"))
            _Sql.Into("Orden_Ubicacion_Lado", New TField("Orden_Ubicacion_Lado"))
            _Sql.Into("Orden_Ecommerce", New TField("Orden_Ecommerce"))
            _Sql.Into("Orden_Fec_Imprime", New TField("Orden_Fec_Imprime"))
            _Sql.Into("Orden_Clase", New TField("Orden_Clase"))
            _Sql.Into("Orden_Tipo_Entrega", New TField("Orden_Tipo_Entrega"))
            _Sql.Into("Aseguradora_Solicitud_Id", New TField("Aseguradora_Solicitud_Id"))
            _Sql.Into("SubDoc_Id", New TField("SubDoc_Id"))
            _Sql.Into("Marca_Comercial_Id", New TField("Marca_Comercial_Id"))
            _Sql.Into("Orden_Venta_Extraordinaria", New TField("Orden_Venta_Extraordinaria"))
            _Sql.Into("Orden_Exonera_Tipo", New TField("Orden_Exonera_Tipo"))
            _Sql.Into("Orden_Exonera_NumDoc", New TField("Orden_Exonera_NumDoc"))
            _Sql.Into("Orden_Exonera_Nombre", New TField("Orden_Exonera_Nombre"))
            _Sql.Into("Orden_Exonera_Fecha", New TField("Orden_Exonera_Fecha"))
            _Sql.Into("Orden_Exonera_Porcentaje", New TField("Orden_Exonera_Porcentaje"))
            _Sql.Into("Orden_Exonera_Registro_Doc", New TField("Orden_Exonera_Registro_Doc"))
            _Sql.Into("Identificacion_Id", New TField("Identificacion_Id"))
            _Sql.Into("Identificacion_Correo", New TField("Identificacion_Correo"))
            _Sql.Into("Orden_Fec_Anula", New TField("Orden_Fec_Anula"))
            _Sql.Into("Orden_Usuario_Anula", New TField("Orden_Usuario_Anula"))
            _Sql.Into("Orden_Servicio", New TField("Orden_Servicio"))
            _Sql.Into("Orden_Latitud", New TField("Orden_Latitud"))
            _Sql.Into("Orden_Longitud", New TField("Orden_Longitud"))
            _Sql.Into("Orden_Ubicacion_Email", New TField("Orden_Ubicacion_Email"))
            _Sql.Into("Orden_Ubicacion_Telefono", New TField("Orden_Ubicacion_Telefono"))
            _Sql.Into("Vendedor_Id", New TField("Vendedor_Id"))
            _Sql.Into("Orden_Usuario_Factura", New TField("Orden_Usuario_Factura"))
            ' Names the table the listed fields are read from. With From set, the insert takes its
            ' values from the selected source rows rather than from literal values.
            _Sql.From(New TFrom("Exp_Orden_Encabezado_Par", True))

            ' The three filters together pick out one order. Rows with the same Orden_Id under a
            ' different Emp_Id or CC_Id are left out.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Sql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            ' A False from Execute is rethrown so that the single Catch below handles both this
            ' case and any exception raised while building or running the statement.
            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' For example, a database error text E becomes "Express-Enc E", which tells the caller
            ' that the header copy was the one that failed. Any earlier _MsgError text is
            ' overwritten.
            _MsgError = "Express-Enc " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the order's payment rows into Exp_Orden_Pago. The filter uses only the order keys, so
    ''' an order with several payments has all of them copied in one statement.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Pago(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)
            _Sql.Table = "Exp_Orden_Pago"
            _Sql.Into("Emp_Id", New TField("Emp_Id"))
            _Sql.Into("CC_Id", New TField("CC_Id"))
            _Sql.Into("Orden_Id", New TField("Orden_Id"))
            _Sql.Into("Tipo_Id", New TField("Tipo_Id"))
            _Sql.Into("Pago_Id", New TField("Pago_Id"))
            _Sql.Into("Suc_Id", New TField("Suc_Id"))
            _Sql.Into("Pago_Fecha", New TField("Pago_Fecha"))
            _Sql.Into("Pago_Numero", New TField("Pago_Numero"))
            _Sql.Into("Pago_Descripcion", New TField("Pago_Descripcion"))
            _Sql.Into("Pago_Aprovacion", New TField("Pago_Aprovacion"))
            _Sql.Into("Banco_Id", New TField("Banco_Id"))
            _Sql.Into("MonederoTarj_Id", New TField("MonederoTarj_Id"))
            _Sql.Into("Moneda_Id", New TField("Moneda_Id"))
            _Sql.Into("Tarjeta_id", New TField("Tarjeta_id"))
            _Sql.Into("Pago_Total", New TField("Pago_Total"))
            _Sql.Into("Pago_Total_Moneda", New TField("Pago_Total_Moneda"))
            _Sql.Into("Pago_Total_Tipo_Cambio", New TField("Pago_Total_Tipo_Cambio"))
            _Sql.Into("Pago_Suc_Ref", New TField("Pago_Suc_Ref"))
            _Sql.Into("Pago_Caj_Ref", New TField("Pago_Caj_Ref"))
            _Sql.Into("Pago_Fac_Ref", New TField("Pago_Fac_Ref"))
            _Sql.Into("Pago_Fecha_Vencimiento", New TField("Pago_Fecha_Vencimiento"))
            _Sql.Into("Pago_Cupon_Automatico", New TField("Pago_Cupon_Automatico"))
            ' The source is the payment table ending in _Par. Its fields must carry the same names
            ' as the Exp_Orden_Pago columns listed above.
            _Sql.From(New TFrom("Exp_Orden_Pago_Par", True))

            ' These are the same three keys as the header copy, so the payments inserted belong to
            ' the same order the header copy handled.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Sql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            ' Failure handling follows the header copy: a False from Execute is turned into an
            ' exception and caught below.
            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' The "Express-Pago " prefix separates a payment failure from the other four copies,
            ' which all write to the same _MsgError field.
            _MsgError = "Express-Pago " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the order's service charge rows, with their amount, tax and total, into
    ''' Exp_Orden_Servicio. It uses the same three-key filter.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Servicio(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)
            _Sql.Table = "Exp_Orden_Servicio"
            _Sql.Into("Emp_Id", New TField("Emp_Id"))
            _Sql.Into("CC_Id", New TField("CC_Id"))
            _Sql.Into("Orden_Id", New TField("Orden_Id"))
            _Sql.Into("Servicio_id", New TField("Servicio_id"))
            _Sql.Into("Servicio_Monto", New TField("Servicio_Monto"))
            _Sql.Into("Servicio_Impuesto", New TField("Servicio_Impuesto"))
            _Sql.Into("Servicio_Total", New TField("Servicio_Total"))
            ' The source is the service table ending in _Par. The four service columns and three
            ' keys above are read from it by name.
            _Sql.From(New TFrom("Exp_Orden_Servicio_Par", True))
            ' Each row of the source that matches all three keys is copied. An order with no
            ' service rows inserts nothing and still returns True.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Sql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            ' A False from Execute is raised as an exception carrying MSG_Error, so the Catch
            ' records the database's text.
            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' The "Express-Servicio " tag lets a caller that reads _MsgError after a False tell a
            ' service failure from the other copies.
            _MsgError = "Express-Servicio " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the order's sub-order header rows into Exp_Suborden_Encabezado. Each row carries a
    ''' Suc_Id, so an order split across several Suc_Id values yields one inserted row per matching
    ''' source row.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_SubOrdenEncabezado(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)
            _Sql.Table = "Exp_Suborden_Encabezado"
            _Sql.Into("Emp_Id", New TField("Emp_Id"))
            _Sql.Into("CC_Id", New TField("CC_Id"))
            _Sql.Into("Orden_Id", New TField("Orden_Id"))
            _Sql.Into("Suc_Id", New TField("Suc_Id"))
            _Sql.Into("Suborden_Total", New TField("Suborden_Total"))
            _Sql.Into("Estatus_Id", New TField("Estatus_Id"))
            _Sql.Into("Suborden_Fec_Activar", New TField("Suborden_Fec_Activar"))
            _Sql.Into("Suborden_Fec_Despacho", New TField("Suborden_Fec_Despacho"))
            _Sql.Into("Suborden_Mov_Bodega", New TField("Suborden_Mov_Bodega"))
            _Sql.Into("Suborden_Mov_Id", New TField("Suborden_Mov_Id"))
            _Sql.Into("Suborden_Fec_Imprime", New TField("Suborden_Fec_Imprime"))
            ' The source is the sub-order header table ending in _Par. Only the eleven columns
            ' listed above are carried across.
            _Sql.From(New TFrom("Exp_Suborden_Encabezado_Par", True))

            ' The filter stops at Orden_Id and does not include Suc_Id, so every sub-order of the
            ' order is copied together.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Sql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            ' Execute's failure text is kept by rethrowing it as the exception message.
            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' The "Express-SubOrdenEnc " prefix marks a failure in the sub-order header copy.
            _MsgError = "Express-SubOrdenEnc " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the order's line items into Exp_Suborden_Detalle. Each row is tied to a Suc_Id and an
    ''' Articulo_Id and carries the quantities and prices for that item.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_SubOrdenDetalle(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)
            _Sql.Table = "Exp_Suborden_Detalle"
            _Sql.Into("Emp_Id", New TField("Emp_Id"))
            _Sql.Into("CC_Id", New TField("CC_Id"))
            _Sql.Into("Orden_Id", New TField("Orden_Id"))
            _Sql.Into("Suc_Id", New TField("Suc_Id"))
            _Sql.Into("Articulo_Id", New TField("Articulo_Id"))
            _Sql.Into("Detalle_Pedido", New TField("Detalle_Pedido"))
            _Sql.Into("Detalle_Facturar", New TField("Detalle_Facturar"))
            _Sql.Into("Detalle_Precio_Unit", New TField("Detalle_Precio_Unit"))
            _Sql.Into("Detalle_Precio_Original", New TField("Detalle_Precio_Original"))
            _Sql.Into("PV_Alerta_Id", New TField("PV_Alerta_Id"))
            _Sql.Into("Detalle_Interfaz_Autorizacion", New TField("Detalle_Interfaz_Autorizacion"))
            ' The source is the sub-order detail table ending in _Par. Both price fields and the
            ' authorization field are copied unchanged.
            _Sql.From(New TFrom("Exp_Suborden_Detalle_Par", True))

            ' Filtering by the order keys alone brings every item of every sub-order of the order
            ' in one statement, matching how the sub-order headers are copied.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Sql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            _Sql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            ' As in the other copies, a False from Execute becomes an exception so the one Catch
            ' sets _MsgError and returns False.
            If Not _Sql.Execute() Then
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' The "Express-SubOrdenDet " prefix identifies the detail copy as the one that failed.
            _MsgError = "Express-SubOrdenDet " & ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
