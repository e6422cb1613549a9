' Adds three picking queries to the order header table manager. Each builds a TQuery from TFrom
' and TJoin pieces on the shared _Transaccion connection, opens it and turns the outcome into a
' return value. The first reads its keys from the loaded _Cols (company, call center, order,
' optional invoicing branch) and returns one anonymous object per article row. The other two take
' their keys as arguments and only test whether matching rows exist. When rows are found they set
' _Eof to False and call Clear; when none are found they set _Eof to True; on failure they log
' through Save_Msg, copy the text into _MsgError and return Nothing or False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ' Esta funcion solo se usa en Picking, por lo que por ahora esta en este archivo, está función puede ser removida a otro archivo
    Public Function Picking_Obtener_Productos_Orden() As List(Of Object)
        ' Stays Nothing unless the query returns rows, so callers get Nothing both for an order
        ' with no rows and for a failed query; _MsgError tells which.
        Dim _Detalle As List(Of Object) = Nothing
        Dim suborden As TJoin
        Dim join_categorias As TJoin
        Dim detalle As TJoin
        Dim sucursal As TJoin
        Dim articulo As TJoin
        Dim artXBod As TJoin
        Dim mov_inv As TJoin
        Dim articulo_img As TJoin
        Dim zona As TJoin
        Try
            ' Suborder rows E hang from the order header OE by company, call center and order, and
            ' every later join except zone and category starts from E or from the detail.
            suborden = New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "E", True)
            suborden.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            suborden.Where(New TField("OE", "CC_ID"), OperadoresFiltros.Igual, New TField("E", "CC_ID"))
            suborden.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))
            ' Refers to alias A, which is only defined by the article join, so it is handed to
            ' q.From after that join even though it is built here.
            join_categorias = New TJoin(TTipoJoin.Left, "Categoria_Articulo", "CA", True)
            join_categorias.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CA", "Emp_Id"))
            join_categorias.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("CA", "Categoria_Id"))

            ' Also matching on Suc_Id keeps each suborder to the detail lines of its own branch.
            detalle = New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "D", True)
            detalle.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            detalle.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TField("D", "CC_ID"))
            detalle.Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            detalle.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            sucursal = New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            sucursal.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            sucursal.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            articulo = New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            articulo.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            articulo.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' From here on the joins are inner. A detail row is dropped when its article has no
            ' Articulo_X_Bodega record, its suborder has no matching inventory movement, its
            ' article has no main image or its order has no zone row.
            artXBod = New TJoin(TTipoJoin.Inner, "Articulo_X_Bodega", "AxB", True)
            artXBod.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            artXBod.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            artXBod.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Links the suborder to its own inventory movement through Suborden_Mov_Bodega and
            ' Suborden_Mov_Id.
            mov_inv = New TJoin(TTipoJoin.Inner, "Mov_Inventario_Encabezado", "M", True)
            mov_inv.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            mov_inv.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("M", "Suc_Id"))
            mov_inv.Where(New TField("E", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TField("M", "Bodega_Id"))
            mov_inv.Where(New TField("E", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TField("M", "Mov_Id"))

            articulo_img = New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "AI", True)
            articulo_img.Where(New TField("AI", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            articulo_img.Where(New TField("AI", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_id"))
            ' Keeps only images flagged as main, so an article normally contributes one image row;
            ' the IsDBNull check later only covers a null path on that row.
            articulo_img.Where(New TField("AI", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            zona = New TJoin(TTipoJoin.Inner, "Exp_Zona", "Z", True)
            zona.Where(New TField("Z", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            zona.Where(New TField("Z", "CC_id"), OperadoresFiltros.Igual, New TField("OE", "CC_id"))
            zona.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TField("OE", "Zona_Id"))

            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Articulo_Id"))
            q.Selected(New TField("E", "Suc_Id"))
            q.Selected(New TField("AI", "Imagen_Path"))
            q.Selected(New TField("A", "Articulo_Nombre"))
            q.Selected(New TField("E", "Suborden_Mov_Id"))
            q.Selected(New TField("CA", "Categoria_Nombre", "Categoria"))
            q.Selected(New TField("D", "Detalle_Facturar"))
            q.Selected(New TField("D", "Detalle_Pedido_Sucursal"))
            q.Selected(New TField("D", "Detalle_Cantidad_Picking"))
            q.Selected(New TField("D", "Detalle_Pedido"))
            q.Selected(New TField("D", "Estatus_Picking"))
            ' Raw SQL expressions with an empty alias, taken as written. A stored position of '0'
            ' is returned as 'Sin ubicación'; any other value, such as 'R3', passes through
            ' unchanged.
            q.Selected(New TField("", "IIF(AxB.AxB_Posicion_A1 = '0','Sin ubicación', AxB.AxB_Posicion_A1)", "Posicion_A1"))
            q.Selected(New TField("", "IIF(AxB.AxB_Posicion_A2 = '0','Sin ubicación', AxB.AxB_Posicion_A2)", "Posicion_A2"))
            q.Selected(New TField("", "IIF(AxB.AxB_Posicion_A3 = '0','Sin ubicación', AxB.AxB_Posicion_A3)", "Posicion_A3"))
            q.Selected(New TField("", "AxB.AxB_Existencia", "Existencia"))
            q.From(New TFrom("Exp_Orden_Encabezado_Par", "OE", True))
            q.From(suborden)
            q.From(detalle)
            q.From(sucursal)
            q.From(articulo)
            q.From(artXBod)
            q.From(join_categorias)
            q.From(mov_inv)
            q.From(articulo_img)
            q.From(zona)
            ' Filtering on the suborder columns in WHERE means orders without a suborder produce
            ' no rows, despite the left join.
            q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))

            ' A Suc_Factura of zero or less skips this filter and returns the lines of every
            ' branch of the order.
            If _Cols.Suc_Factura > 0 Then
                q.Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Factura))
            End If


            q.Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TConjunto(CStr(_Cols.Orden_Id)))
            ' Stock and shelf positions come only from the warehouse stored as parameter
            ' 'Bodega_Facturacion' for the branch of each row, so each article yields one stock row
            ' for that warehouse.
            q.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TField(String.Concat("(select Convert(Smallint,Isnull(Parametro_Valor,0)) Bodega_Id from dbo.Parametro_Sucursal With(Nolock)",
                                                                                                               " where emp_id= ", _Cols.Emp_Id.ToString(), " And suc_id = E.Suc_Id",
                                                                                                               " And parametro_nombre = 'Bodega_Facturacion')")))

            ' Sorting by branch, then article, groups the output by branch for the picking screen.
            q.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            q.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
            If q.Open() Then
                If q.RowCount > 0 Then
                    _Detalle = New List(Of Object)

                    For Each reg As DataRow In q.Data.Rows
                        _Detalle.Add(New With _
                        {
                         .id = reg("Articulo_Id"),
                         .sucursal = reg("Suc_Id"),
                         .categoria = reg("Categoria"),
                         .posicionA1 = reg("Posicion_A1"),
                         .posicionA2 = reg("Posicion_A2"),
                         .posicionA3 = reg("Posicion_A3"),
                         .imagen = IIf(IsDBNull(reg("Imagen_Path")), "", reg("Imagen_Path")),
                         .nombre = reg("Articulo_Nombre"),
                         .auditado = Convert.ToInt32(reg("Detalle_Cantidad_Picking")),
                         .solicitado = Convert.ToInt32(reg("Detalle_Pedido_Sucursal")),
                         .existencia = Convert.ToInt32(reg("Existencia")),
                         .estadoAuditoria = reg("Estatus_Picking"),
                         .todo = (Convert.ToInt32(reg("Detalle_Cantidad_Picking")) = Convert.ToInt32(reg("Detalle_Pedido_Sucursal"))),
                         .seleccionPreparar = Convert.ToInt32(reg("Detalle_Cantidad_Picking")),
                         .traslado = reg("Suborden_Mov_Id")
                        })
                    Next
                    ' Clear runs only after every row has been copied into _Detalle, so the list
                    ' does not depend on the manager's state afterwards.
                    _Eof = False
                    Me.Clear()
                Else
                    _Eof = True
                    ' An empty result is reported with a message and Nothing, the same return as a
                    ' failure.
                    _MsgError = "No hay datos"
                    _Detalle = Nothing
                End If
            Else
                ' Query failures are logged under this method's name and do not change _Eof.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Picking_Obtener_Productos_Orden")
                _MsgError = q.MSG_Error
                _Detalle = Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Picking_Obtener_Productos_Orden")
            _MsgError = ex.Message
            _Detalle = Nothing
        End Try

        Return _Detalle
    End Function

    ''' <summary>
    ''' Returns True only when the query opens and finds no detail line of the order in status 'PE';
    ''' pending lines or any failure give False. For example, 2 pending lines out of 10 give False.
    ''' An order id that matches nothing also gives True.
    ''' </summary>
    Public Function Picking_Orden_Esta_Auditada(ByVal ordenId As Integer, ByVal empresaId As Integer, ByVal callCenterId As Integer) As Boolean
        Dim _IsAuditada As Boolean = False
        Try
            Dim suborden As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "SO", True)
            suborden.Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("SO", "Emp_Id"))
            suborden.Where(New TField("O", "CC_ID"), OperadoresFiltros.Igual, New TField("SO", "CC_ID"))
            suborden.Where(New TField("O", "Orden_Id"), OperadoresFiltros.Igual, New TField("SO", "Orden_Id"))

            Dim Detalle As New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "D", True)
            Detalle.Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            ' Detail lines are matched through the suborder's branch, so each branch's lines are
            ' checked against its own suborder.
            Detalle.Where(New TField("SO", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            Detalle.Where(New TField("O", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            Detalle.Where(New TField("O", "CC_ID"), OperadoresFiltros.Igual, New TField("D", "CC_ID"))

            Dim q As New TQuery(_Transaccion.Conexion)
            ' Only the row count matters, so Distinct over D.* just collapses detail rows repeated
            ' by the joins.
            q.Distinct = True
            q.Selected(New TField("D", "*"))
            q.From(New TFrom("Exp_Orden_Encabezado_Par", "O", True))
            q.From(suborden)
            q.From(Detalle)
            q.Where(New TField("O", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            q.Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            q.Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            ' 'PE' is the only status treated as pending; any other value counts as audited.
            q.Where(New TField("D", "Estatus_Picking"), OperadoresFiltros.Igual, New TValue("PE"))

            If q.Open() Then
                If q.RowCount > 0 Then ' Hay productos pendientes de auditar
                    _Eof = False
                    Me.Clear()
                    _IsAuditada = False
                Else
                    _Eof = True
                    _IsAuditada = True
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Picking_Orden_Esta_Auditada")
                _MsgError = q.MSG_Error
                ' Failure returns False, the same value as pending lines, so callers must check
                ' _MsgError to tell them apart.
                _IsAuditada = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Picking_Orden_Esta_Auditada")
            _MsgError = ex.Message
            _IsAuditada = False
        End Try
        Return _IsAuditada
    End Function

    ''' <summary>
    ''' The Object parameters are passed straight into TValue without conversion. Returns True when
    ''' at least one inventory movement of the order, for that company and branch, is in state 'RE'.
    ''' </summary>
    Public Function Picking_Traslado_Fue_Aplicado(ByVal empresaId As Object, ByVal sucursalId As Object, ByVal ordenId As Object) As Boolean
        Dim _TrasladoAplicado As Boolean = False
        Try
            ' Because the suborder join is a left join and no WHERE condition refers to SO, it
            ' does not restrict which movements count. It can only repeat rows, which leaves the
            ' RowCount > 0 test unchanged.
            Dim t_suborden As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "SO", True)
            t_suborden.Where(New TField("I", "Mov_Id"), OperadoresFiltros.Igual, New TField("SO", "Suborden_Mov_Id"))
            t_suborden.Where(New TField("I", "Bodega_Id"), OperadoresFiltros.Igual, New TField("SO", "Suborden_Mov_Bodega"))
            t_suborden.Where(New TField("I", "Suc_Id"), OperadoresFiltros.Igual, New TField("SO", "Suc_Id"))

            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("I", "*"))
            q.From(New TFrom("Mov_Inventario_Encabezado", "I", True))
            q.From(t_suborden)
            q.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            q.Where(New TField("I", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
            q.Where(New TField("I", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            ' Only movements in state 'RE' count as applied; every other state leaves the result
            ' False.
            q.Where(New TField("I", "Mov_Estado"), OperadoresFiltros.Igual, New TValue("RE"))
            If q.Open() Then
                If q.RowCount > 0 Then ' El traslado fue aplicado
                    _Eof = False
                    Me.Clear()
                    _TrasladoAplicado = True
                Else
                    _Eof = True
                    _TrasladoAplicado = False
                End If
            Else
                ' A query failure is logged and reported as not applied, leaving _Eof untouched.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Picking_Traslado_Fue_Aplicado")
                _MsgError = q.MSG_Error
                _TrasladoAplicado = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Picking_Traslado_Fue_Aplicado")
            _MsgError = ex.Message
            _TrasladoAplicado = False
        End Try
        Return _TrasladoAplicado
    End Function
End Class
