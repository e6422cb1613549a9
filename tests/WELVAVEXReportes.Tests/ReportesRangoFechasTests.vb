' Checks date-range boundaries of several reports, the original-or-copy answer of the report print
' log, and the joins of the observation report. Each test clears its company's rows with Borrar,
' writes fixture rows with Insertar, then calls Generar and reads a named table of Datos. The
' reprint test instead writes through TBitacoraEjecucion and relies on the first call leaving a
' log row that the second call finds.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Date ranges, report joins and the print log of 029. Each test has a company of its own (29878 on),
''' whose rows it deletes first, so a run again finds only its own data.
''' </summary>
Public Class ReportesRangoFechasTests
    Implements IClassFixture(Of RegistroOperacion)

    ''' <summary>
    ''' Returns a fresh TTransaction connection on each call, so each helper statement works
    ''' independently.
    ''' </summary>
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Arguments after the table name come in column/value pairs: even positions are names and odd
    ''' positions are values.
    ''' </summary>
    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    ''' <summary>
    ''' Clears the company's rows in every listed table before the fixture rows are inserted, so a
    ''' rerun does not meet leftover keys.
    ''' </summary>
    Private Shared Sub Borrar(pEmpresa As Integer, ParamArray pTablas() As String)
        For Each vTabla In pTablas
            Dim vDelete As New TDelete(Conexion())
            vDelete.Table = vTabla
            vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Assert.True(vDelete.Execute(), vDelete.MSG_Error)
        Next
    End Sub

    <Fact>
    Public Sub La_bitacora_general_lista_solo_las_validaciones_de_los_dias_pedidos()
        Const Emp = 29878
        ' Only the log table is cleared, because the rows use the company id both as Emp_Id and as
        ' Modulo_Id.
        Borrar(Emp, "Seg_Bitacora_Validacion_Opcion")
        ' Inside March 2029: the 15th and the last day at 18:00; outside: April 2029 and March 2028.
        For Each vFecha In {New Date(2029, 3, 15, 10, 30, 0), New Date(2029, 3, 31, 18, 0, 0), New Date(2029, 4, 20, 9, 0, 0), New Date(2028, 3, 25, 9, 0, 0)}
            ' Bitacora_Documento takes the day of the month (15, 31, 20, 25), so each of the four
            ' rows has a distinct document number.
            Insertar("Seg_Bitacora_Validacion_Opcion", "Emp_Id", Emp, "Suc_Id", 1, "Caja_Id", 1, "Modulo_Id", Emp, "Menu_Id", 1, "Opcion_Id", 1,
                "Usuario_Id", 1, "Bitacora_Fecha_Validacion", vFecha, "Bitacora_Descripcion", "Validada", "Bitacora_Comentario", "",
                "Bitacora_Tipo_Documento", "FAC", "Bitacora_Documento", vFecha.Day)
        Next

        ' Modulo_id is set to the company id to match the Modulo_Id written on the rows.
        Dim vReporte As New TRepSeg_BitacoraGeneral(New TParamRep With {.Empresa = Emp, .Modulo_id = Emp,
            .Fecha_Inicio = New Date(2029, 3, 1), .Fecha_Fin = New Date(2029, 3, 31)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        ' The expected array is in insertion order and is not sorted, so row order is checked too.
        ' The row at 18:00 on the last day must be present, which shows the end date covers that
        ' whole day.
        Assert.Equal({New Date(2029, 3, 15, 10, 30, 0), New Date(2029, 3, 31, 18, 0, 0)},
            vReporte.Datos.Tables("Seg_Bitacora").Rows.Cast(Of DataRow).Select(Function(f) CDate(f("Fecha"))).ToArray())
    End Sub

    <Fact>
    Public Sub Validar_la_reimpresion_responde_true_en_el_original_y_en_la_copia()
        ' No rows are cleared here. The document id comes from the clock's ticks modulo
        ' 1000000000, so it changes from one run to the next.
        Dim vBitacora As New TBitacoraEjecucion(Conexion())
        vBitacora.Col = New TRegBitacoraEjecucionReporte With {.Emp_Id = 29879, .Suc_Id = 1, .Report_ID = 29879,
            .Usuario_Id = 1, .Bodega_Id = 1, .Documento_Id = DateTime.Now.Ticks Mod 1000000000, .Documento_Tipo = "FAC"}

        ' The first call on a document succeeds and puts "** ORIGINAL **" in MSG_Error. MSG_Error
        ' therefore carries a status on success, not only errors.
        Assert.True(vBitacora.Valida_Reimpresion_Reporte(), vBitacora.MSG_Error)
        Assert.Equal("** ORIGINAL **", vBitacora.MSG_Error)
        ' The same Col a second time answers "** COPIA **", so the first call must have recorded
        ' the print.
        Assert.True(vBitacora.Valida_Reimpresion_Reporte(), vBitacora.MSG_Error)
        Assert.Equal("** COPIA **", vBitacora.MSG_Error)
    End Sub

    <Fact>
    Public Sub La_efectividad_por_articulo_suma_las_ordenes_de_un_rango_de_dos_meses()
        Const Emp = 29880
        Borrar(Emp, "Sucursal", "Proveedor", "Articulo_Info", "Orden_Local_Encabezado", "Orden_Local_Detalle")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Proveedor", "Emp_Id", Emp, "Prov_Id", 3, "Prov_Nombre", "Distribuidora")
        Insertar("Articulo_Info", "Emp_Id", Emp, "Articulo_Id", "EF1", "Articulo_Nombre", "Jabon", "Articulo_Codigo_Principal", "7401")
        ' 15 January to 5 February 2029: orders of 20 January and 3 February count, that of 10 February not.
        For Each vOrden In {({1, New Date(2029, 1, 20, 10, 0, 0), 1}), ({2, New Date(2029, 2, 3, 10, 0, 0), 2}), ({3, New Date(2029, 2, 10, 10, 0, 0), 4})}
            Insertar("Orden_Local_Encabezado", "Emp_Id", Emp, "Suc_Id", 1, "Orden_Id", vOrden(0), "Prov_Id", 3, "Orden_Estado", "AP", "Orden_Fecha_Crea", vOrden(1))
            ' Each order has one line for article EF1, and the cancelled quantity is 0 while the
            ' received quantity equals the ordered quantity of 1, 2 or 4.
            Insertar("Orden_Local_Detalle", "Emp_ID", Emp, "Suc_ID", 1, "Orden_Id", vOrden(0), "Detalle_ID", 1, "Articulo_Id", "EF1",
                "Detalle_Cantidad", vOrden(2), "Detalle_Cancelado", 0, "Detalle_Recibido", vOrden(2))
        Next

        Dim vReporte As New TRepCom_EfectividadxArticulo(New TParamRep With {.Empresa = Emp, .Sucursales = "1",
            .Fecha_Inicio = New Date(2029, 1, 15), .Fecha_Fin = New Date(2029, 2, 5)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("Efectividad").Rows.Cast(Of DataRow))
        ' The quantity 3 comes from 1 + 2, from the orders dated in January and in early February.
        ' Including the order from later in February would give 7.
        Assert.Equal(3.0, CDbl(vFila("Detalle_Cantidad")))
    End Sub

    <Fact>
    Public Sub Los_pedidos_especiales_incluyen_todo_el_ultimo_dia()
        Const Emp = 29881
        Borrar(Emp, "Sucursal", "INV_Pedidos_Esp_Encabezado", "INV_Pedidos_Esp_Detalle")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        ' March 2029: the 1st at 09:00 and the 31st at 14:00 count, 1 April at midnight not.
        For Each vPedido In {({1, New Date(2029, 3, 1, 9, 0, 0)}), ({2, New Date(2029, 3, 31, 14, 0, 0)}), ({3, New Date(2029, 4, 1)})}
            ' Each request gets its own article id, PE1 to PE3, so the result shows which requests
            ' were kept.
            Insertar("INV_Pedidos_Esp_Encabezado", "Emp_Id", Emp, "Suc_Id", 1, "Pedido_Id", vPedido(0), "Pedido_Estado", "GU", "Pedido_Fecha_Crea", vPedido(1))
            Insertar("INV_Pedidos_Esp_Detalle", "Emp_Id", Emp, "Suc_Id", 1, "Pedido_Id", vPedido(0), "Detalle_Id", 1, "Articulo_Id", "PE" & CStr(vPedido(0)),
                "Articulo_Nombre", "Pedido " & CStr(vPedido(0)), "Detalle_Cantidad", 1)
        Next

        Dim vReporte As New TRepCom_PedidoEspecial(New TParamRep With {.Empresa = Emp, .Sucursales = "1",
            .Fecha_Inicio = New Date(2029, 3, 1), .Fecha_Fin = New Date(2029, 3, 31)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        ' The ids are sorted before comparing. The request at midnight on the day after the range
        ' must not appear.
        Assert.Equal({"PE1", "PE2"}, vReporte.Datos.Tables("Retiro_Diversificado").Rows.Cast(Of DataRow).
            Select(Function(f) CStr(f("Articulo_Id"))).OrderBy(Function(a) a).ToArray())
    End Sub

    <Fact>
    Public Sub El_detalle_de_sugeridos_suma_los_sugeridos_de_un_rango_de_dos_meses()
        Const Emp = 29882
        Borrar(Emp, "Sucursal", "CentroCompras_Encabezado", "Sugerido_Encabezado", "Sugerido_Detalle")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("CentroCompras_Encabezado", "Emp_ID", Emp, "Cc_Id", 1, "CC_Nombre", "Compras")
        ' 15 January to 5 February 2029: suggestions of 20 January and 3 February count, that of 10 February not.
        For Each vSugerido In {({1, New Date(2029, 1, 20, 10, 0, 0), 1}), ({2, New Date(2029, 2, 3, 10, 0, 0), 2}), ({3, New Date(2029, 2, 10, 10, 0, 0), 4})}
            ' Every suggestion is type 1 while the filter passes TipoSugerido "0", and all rows
            ' are still returned, so "0" does not filter by type here.
            Insertar("Sugerido_Encabezado", "Emp_ID", Emp, "Sugerido_ID", vSugerido(0), "Sugerido_Tipo", 1, "Centro_Compras", 1, "Sugerido_Estado", "AP",
                "Sugerido_Fecha_Crea", vSugerido(1))
            Insertar("Sugerido_Detalle", "Emp_ID", Emp, "Sugerido_ID", vSugerido(0), "Linea_ID", 1, "Suc_ID", 1, "Articulo_ID", "SG1",
                "Cantidad", vSugerido(2), "Costo", 2.5)
        Next

        Dim vReporte As New TRepCom_SugeridoDetalle(New TParamRep With {.Empresa = Emp, .Centros_Compra = "1", .TipoSugerido = "0",
            .Fecha_Inicio = New Date(2029, 1, 15), .Fecha_Fin = New Date(2029, 2, 5)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        ' The sum runs over every row of SugeridoTipos, so the check does not depend on how the
        ' report splits rows. 1 + 2 = 3, and the 4 from the out-of-range suggestion is left out.
        Assert.Equal(3.0, vReporte.Datos.Tables("SugeridoTipos").Rows.Cast(Of DataRow).Sum(Function(f) CDbl(f("Cantidad"))))
    End Sub

    <Fact>
    Public Sub Las_observaciones_de_una_orden_dan_su_ubicacion_y_su_call_center()
        Const Emp = 29883
        Borrar(Emp, "Exp_Reclamo_Encabezado", "Exp_Reclamo_Detalle", "Exp_Tipo_Reclamo", "Exp_Orden_Encabezado", "Exp_Ubicacion", "Exp_CallCenter")
        Insertar("Exp_CallCenter", "Emp_id", Emp, "CC_id", 1, "CC_Nombre", "Central")
        Insertar("Exp_Ubicacion", "Emp_Id", Emp, "CC_Id", 1, "Ubicacion_Id", "U7", "Ubicacion_Nombre", "Casa de Ana")
        ' Order 7 points to location U7, and the claim header ties claim 1 to the same order and
        ' call centre.
        Insertar("Exp_Orden_Encabezado", "Emp_Id", Emp, "CC_Id", 1, "Orden_Id", 7, "Ubicacion_Id", "U7")
        Insertar("Exp_Tipo_Reclamo", "Emp_id", Emp, "Tipo_id", 1, "Tipo_Nombre", "Entrega tardia")
        Insertar("Exp_Reclamo_Encabezado", "Emp_Id", Emp, "Reclamo_Id", 1, "CC_Id", 1, "Orden_Id", 7)
        Insertar("Exp_Reclamo_Detalle", "Emp_Id", Emp, "Reclamo_Id", 1, "CC_Id", 1, "Tipo_Id", 1)

        ' The filter is by call centre and order only, with no dates.
        Dim vReporte As New TRepExp_Observacion(New TParamRep With {.Empresa = Emp, .CallCenter = 1, .Orden = 7})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("Observacion").Rows.Cast(Of DataRow))
        Assert.Equal("Casa de Ana", CStr(vFila("Ubicacion_Nombre")))
        ' The single row shows one claim detail. The location name is reached through the order's
        ' Ubicacion_Id, and the centre name comes from Exp_CallCenter.
        Assert.Equal("Central", CStr(vFila("CC_Nombre")))
    End Sub
End Class
