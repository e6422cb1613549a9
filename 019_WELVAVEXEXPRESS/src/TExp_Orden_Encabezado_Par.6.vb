' Lists, for a set of orders, the detail lines of their sub-orders, together with branch, article,
' main image, inventory movement and zone data, as records for display. One query is built from an
' order header table plus seven joins, filtered by the Emp_Id, CC_Id and Orden_Id values held in
' _Cols and sorted by branch then article. Each result row becomes one typed record. The outcome
' is also reported through _Eof and _MsgError, and failures are passed to Save_Msg. The optional
' suffix chooses which set of order and sub-order tables is read.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns one entry per sub-order detail row of the orders in _Cols.Orden_Id. It returns
    ''' Nothing when no rows match or on any failure, never an empty list, so callers must test for
    ''' Nothing and read _MsgError. pSufijo "" reads the non-paired tables (TExp_Orden_Encabezado).
    ''' </summary>
    Public Function Listar_Ordenes_A_Pantalla(Optional ByVal pSufijo As String = "_Par") As List(Of WELVAVEX.AccesoTablas.TRegExpOrdenes_A_Pantalla)

        ' Starting from Nothing means every path that does not build the list, including the
        ' Catch, returns Nothing unless it sets the result itself.
        Listar_Ordenes_A_Pantalla = Nothing


        Try

            Dim JoinSubordeEncabe As TJoin
            Dim JoinsubordenDeta As TJoin
            Dim JoinEmpresa As TJoin
            Dim JoinArticulo As TJoin
            Dim Joinmov As TJoin
            Dim JoinImagenes As TJoin
            Dim JoinZona As TJoin

            ' The sub-order header matches the order on Emp_Id, CC_ID and Orden_Id but not on
            ' branch, so one order row pairs with each of its sub-order headers. With the default
            ' suffix this reads Exp_Suborden_Encabezado_Par; with "" it reads
            ' Exp_Suborden_Encabezado.
            JoinSubordeEncabe = New TJoin(TTipoJoin.Full, "Exp_Suborden_Encabezado" & pSufijo, "E", True)

            JoinSubordeEncabe.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.igual, New TField("E", "Emp_Id"))
            JoinSubordeEncabe.Where(New TField("OE", "CC_ID"), OperadoresFiltros.igual, New TField("E", "CC_ID"))
            JoinSubordeEncabe.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.igual, New TField("E", "Orden_Id"))


            ' The detail join also matches Suc_Id, so each detail line stays with the sub-order
            ' header of its own branch rather than with every header of the order.
            JoinsubordenDeta = New TJoin(TTipoJoin.Full, "Exp_Suborden_Detalle" & pSufijo, "D", True)

            JoinsubordenDeta.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
            JoinsubordenDeta.Where(New TField("E", "CC_ID"), OperadoresFiltros.igual, New TField("D", "CC_ID"))
            JoinsubordenDeta.Where(New TField("E", "Orden_Id"), OperadoresFiltros.igual, New TField("D", "Orden_Id"))
            JoinsubordenDeta.Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("D", "Suc_Id"))

            ' Branch data comes from the sub-order header's Emp_Id and Suc_Id. Sucursal and the
            ' other lookup tables take no suffix, so both table sets share them.
            JoinEmpresa = New TJoin(TTipoJoin.Full, "Sucursal", "S", True)

            JoinEmpresa.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("S", "Emp_Id"))
            JoinEmpresa.Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("S", "Suc_Id"))

            ' The article is resolved from the detail line, not from the header.
            JoinArticulo = New TJoin(TTipoJoin.Full, "Articulo", "A", True)

            JoinArticulo.Where(New TField("D", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            JoinArticulo.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))

            ' This is a left join because a sub-order may not have an inventory movement yet. The
            ' movement is found through the header's warehouse and movement ids, and its missing
            ' Mov_Estado and Mov_Id are defaulted when the rows are copied.
            Joinmov = New TJoin(TTipoJoin.Left, "Mov_Inventario_Encabezado", "M", True)

            Joinmov.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("M", "Emp_Id"))
            Joinmov.Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("M", "Suc_Id"))
            Joinmov.Where(New TField("E", "Suborden_Mov_Bodega"), OperadoresFiltros.igual, New TField("M", "Bodega_Id"))
            Joinmov.Where(New TField("E", "Suborden_Mov_Id"), OperadoresFiltros.igual, New TField("M", "Mov_Id"))

            ' The Imagen_Principal = 1 test sits in the join condition, not in the Where. An
            ' article without a main image therefore still produces a row, with a null
            ' Imagen_Path, instead of being dropped.
            JoinImagenes = New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "AI", True)
            JoinImagenes.Where(New TField("AI", "Emp_Id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
            JoinImagenes.Where(New TField("AI", "Articulo_id"), OperadoresFiltros.igual, New TField("D", "Articulo_id"))
            JoinImagenes.Where(New TField("AI", "Imagen_Principal"), OperadoresFiltros.igual, New TValue(1))

            ' The zone hangs off the order header (OE), not the sub-order. A row whose zone is
            ' missing gets an empty Zona_Descripcion.
            JoinZona = New TJoin(TTipoJoin.Left, "Exp_Zona", "Z", True)
            JoinZona.Where(New TField("Z", "Emp_Id"), OperadoresFiltros.igual, New TField("OE", "Emp_Id"))
            JoinZona.Where(New TField("Z", "CC_id"), OperadoresFiltros.igual, New TField("OE", "CC_id"))
            JoinZona.Where(New TField("Z", "Zona_id"), OperadoresFiltros.igual, New TField("OE", "Zona_Id"))


            ' The query runs on the connection of the current _Transaccion, so it reads within
            ' that transaction's context.
            Dim ord As New TQuery(_Transaccion.Conexion)
            ord.Selected(New TField("AI", "Imagen_Path"))
            ord.Selected(New TField("S", "Suc_Id"))
            ord.Selected(New TField("S", "Suc_Nombre"))
            ord.Selected(New TField("OE", "Orden_Fin_Registro"))
            ord.Selected(New TField("OE", "Orden_Observaciones"))
            ord.Selected(New TField("OE", "Zona_Id"))
            ord.Selected(New TField("OE", "Orden_Suc_Factura"))
            ord.Selected(New TField("D", "Detalle_Facturar"))
            ord.Selected(New TField("A", "Articulo_Id"))
            ord.Selected(New TField("A", "Articulo_Nombre"))
            ord.Selected(New TField("E", "Estatus_Id"))
            ord.Selected(New TField("E", "Suborden_Mov_Bodega"))
            ord.Selected(New TField("E", "Suborden_Mov_Id"))
            ord.Selected(New TField("OE", "Orden_Nivel1_Nombre"))
            ord.Selected(New TField("OE", "Orden_Nivel2_Nombre"))
            ord.Selected(New TField("OE", "Orden_Nivel3_Nombre"))
            ord.Selected(New TField("OE", "Orden_Nivel4_Nombre"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Referencia"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Direccion"))
            ord.Selected(New TField("OE", "Ubicacion_Id"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Num_Localidad"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Nombre"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Lado"))
            ord.Selected(New TField("OE", "Orden_Color_Nombre"))
            ord.Selected(New TField("OE", "Orden_Ubicacion_Localidad"))
            ord.Selected(New TField("OE", "Orden_Tipo_Entrega"))

            ord.Selected(New TField("M", "Mov_Estado"))
            ord.Selected(New TField("M", "Mov_Id"))

            ord.Selected(New TField("D", "Detalle_Pedido"))
            ord.Selected(New TField("D", "Detalle_Cantidad_Picking"))
            ord.Selected(New TField("D", "Detalle_Pedido_Sucursal"))

            ord.Selected(New TField("Z", "Zona_Descripcion"))

            ' The base table must come first, with the joins added after it. Several join
            ' conditions refer to aliases added earlier (OE, E, D), so this order has to be kept
            ' if joins are reordered or added.
            ord.From(New TFrom("Exp_Orden_Encabezado" & pSufijo, "OE", True))
            ord.From(JoinSubordeEncabe)
            ord.From(JoinsubordenDeta)
            ord.From(JoinEmpresa)
            ord.From(JoinArticulo)
            ord.From(Joinmov)
            ord.From(JoinImagenes)
            ord.From(JoinZona)


            ' These filters are on E columns, so rows produced by the full joins without a
            ' matching sub-order header have null values here and fail the comparisons.
            ord.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            ord.Where(New TField("E", "CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_Id))
            ' Sub-order headers whose Suc_Id is 0 are left out of the listing.
            ord.Where(New TField("E", "Suc_ID"), OperadoresFiltros.diferente, New TValue(0))
            ' Orden_Id is turned into text and used as the set of an IN filter. Whatever list of
            ' ids that text holds decides which orders are read.
            ord.Where(New TField("E", "Orden_Id"), OperadoresFiltros.En, New TConjunto(CStr(_Cols.Orden_Id)))

            ' Rows come back grouped by branch, and within a branch by article, so callers can
            ' rely on this order when they display or group the records.
            ord.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            ord.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)

            ' Open returning False means the query failed. That case is kept apart from a query
            ' that succeeds but returns no rows.
            If ord.Open Then
                If ord.RowCount > 0 Then
                    'SET VALUES PROPERTIES

                    Listar_Ordenes_A_Pantalla = New List(Of WELVAVEX.AccesoTablas.TRegExpOrdenes_A_Pantalla)

                    ' Each DataRow produces exactly one record, so a detail line repeats once for
                    ' each main image its article has.
                    For Each ra As DataRow In ord.Data.Rows

                        ' Imagen_Path, Mov_Estado, Mov_Id and Zona_Descripcion come from left joins and fall back to
                        ' "" or 0 when there is no match. Any other DBNull column throws in its
                        ' conversion, and the Catch below then returns Nothing. Detalle_FacturarBk
                        ' starts out equal to Detalle_Facturar.
                        Listar_Ordenes_A_Pantalla.Add(New WELVAVEX.AccesoTablas.TRegExpOrdenes_A_Pantalla With {.Imagen_Path = IIf(IsDBNull(ra("Imagen_Path")), "", ra("Imagen_Path")), .Suc_Id = CShort(ra("Suc_Id")), .Suc_Nombre = CStr(ra("Suc_Nombre")), .Orden_Fin_Registro = CDate(ra("Orden_Fin_Registro")), .Orden_Observaciones = CStr(ra("Orden_Observaciones")), .Zona_Descripcion = IIf(IsDBNull(ra("Zona_Descripcion")), "", ra("Zona_Descripcion")),
                                                        .Sucursal_Factura = CShort(ra("Orden_Suc_Factura")), .Detalle_Facturar = CDec(ra("Detalle_Facturar")), .Articulo_Id = CStr(ra("Articulo_Id")), .Articulo_Nombre = CStr(ra("Articulo_Nombre")), .Estatus_Id = CStr(ra("Estatus_Id")), .Suborden_Mov_Bodega = CShort(ra("Suborden_Mov_Bodega")),
                                                        .Suborden_Mov_Id = CInt(ra("Suborden_Mov_Id")), .Nivel1_Nombre = CStr(ra("Orden_Nivel1_Nombre")), .Nivel2_Nombre = CStr(ra("Orden_Nivel2_Nombre")), .Nivel3_Nombre = CStr(ra("Orden_Nivel3_Nombre")), .Nivel4_Nombre = CStr(ra("Orden_Nivel4_Nombre")), .Ubicacion_Barrio = CStr(ra("Orden_Ubicacion_Referencia")), .Ubicacion_Senas = CStr(ra("Orden_Ubicacion_Direccion")),
                                                        .Ubicacion_Id = CStr(ra("Ubicacion_Id")), .Ubicacion_Num_Localidad = CStr(ra("Orden_Ubicacion_Num_Localidad")), .Ubicacion_Nombre = CStr(ra("Orden_Ubicacion_Nombre")), .Ubicacion_Lado = CStr(ra("Orden_Ubicacion_Lado")),
                                                        .Ubicacion_Color = CStr(ra("Orden_Color_Nombre")), .Localidad = CStr(ra("Orden_Ubicacion_Localidad")),
                                                        .Orden_Tipo_Entrega = CStr(ra("Orden_Tipo_Entrega")), .Mov_Estado = IIf(IsDBNull(ra("Mov_Estado")), "", ra("Mov_Estado")),
                                                        .Detalle_Pedido = CDec(ra("Detalle_Pedido")), .Detalle_Cantidad_Picking = CDec(ra("Detalle_Cantidad_Picking")), .Detalle_Pedido_Sucursal = CDec(ra("Detalle_Pedido_Sucursal")), .Mov_Id = IIf(IsDBNull(ra("Mov_Id")), 0, ra("Mov_Id")), .Detalle_FacturarBk = CDec(ra("Detalle_Facturar"))})

                    Next

                    ' Clear runs only on this success path, after every row has been copied. The
                    ' empty and failure paths do not call it.
                    _Eof = False
                    Clear()
                Else
                    ' For an empty result, _Eof is True and the message is "No hay datos". Callers
                    ' can tell this case from a failure because in the failure paths _Eof is left
                    ' untouched.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Listar_Ordenes_A_Pantalla = Nothing
                End If

            Else

                ' The query's own error text is logged under this method's name and copied into
                ' _MsgError for the caller.
                Save_Msg(Me, (ord.MSG_Error), "Listar_Ordenes_A_Pantalla")

                _MsgError = ord.MSG_Error
                Listar_Ordenes_A_Pantalla = Nothing

            End If

        Catch ex As Exception

            ' Any exception raised while building, opening or copying the rows, such as a DBNull
            ' conversion, ends here. It is logged, and the partly filled list is discarded.
            Save_Msg(Me, ex.Message, "Listar_Ordenes_A_Pantalla")

            _MsgError = ex.Message
            Listar_Ordenes_A_Pantalla = Nothing

        End Try


        ' Returns whatever the paths above left in the function variable: the filled list, or
        ' Nothing.
        Return Listar_Ordenes_A_Pantalla

    End Function

End Class
