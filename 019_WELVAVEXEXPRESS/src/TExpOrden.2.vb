' Validates an express e-commerce order and writes it to the order, suborder, history, detail and
' committed-queue tables over the connection of `_Transaccion`. `Valida_Datos` checks the order
' held in `_Cols` and stores the billing warehouse in `_Bodega_Id`. `Insertar_Encabezado` and
' `Insertar_Detalle` write rows from the `_Encabezado` and `_Detalle` tables. `Contador_Orden_Sig`
' reads a consecutive value from a stored procedure. Every method catches its own errors, sets
' `_MsgError` and returns False (or -1) instead of raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TExpOrden
    Inherits TManagerTable

    ''' <summary>
    ''' Each check throws, and the single Catch turns the first failure into `_MsgError` and False,
    ''' so later checks are skipped. It also sets `_Bodega_Id`, which stays 0 when validation stops
    ''' before that step.
    ''' </summary>
    Private Function Valida_Datos() As Boolean
        Try

            ' This must come first because the EX check below reads members of `Ubicacion` and
            ' would fail on Nothing.
            If IsNothing(_Cols.Ubicacion) Then
                Throw New Exception("No hay ubicación")
            End If

            ' Only delivery type "EX" demands a complete location. Any empty text or zero id among
            ' the listed fields rejects it, and other delivery types skip this check.
            If _Cols.Orden_Tipo_Entrega = "EX" AndAlso (_Cols.Ubicacion.ID = "" Or _Cols.Ubicacion.Nombre = "" Or
                _Cols.Ubicacion.Nivel1_Id = 0 Or _Cols.Ubicacion.Nivel1_Nombre = "" Or
                _Cols.Ubicacion.Nivel2_Id = 0 Or _Cols.Ubicacion.Nivel2_Nombre = "" Or
                _Cols.Ubicacion.Nivel3_Id = 0 Or _Cols.Ubicacion.Nivel3_Nombre = "" Or
                _Cols.Ubicacion.Nivel4_Id = 0 Or _Cols.Ubicacion.Nivel4_Nombre = "" Or
                _Cols.Ubicacion.Referencia = "" Or _Cols.Ubicacion.Ubicacion_Senas = "" Or
                _Cols.Ubicacion.Color_Id = 0 Or _Cols.Ubicacion.Color_Nombre = "") Then
                Throw New Exception("Faltan datos que definir en la ubicación")
            End If

            ' An order with no detail lines is rejected before any database lookup.
            If _Cols.DetalleOrden.Count = 0 Then
                Throw New Exception("No hay detalles")
            End If

            ' The card is checked for every delivery type; a zero card id or an empty card number
            ' is enough to reject.
            If _Cols.Pago_Tarjeta_Id = 0 Or _Cols.Pago_NumTarjeta = "" Then
                Throw New Exception("Faltan datos que definir en la tarjeta")
            End If

            ' The query object is built here but first used for the monitoring lookup, after the
            ' branch and call center checks.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Sucursal As New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)
            Sucursal.Col.Emp_Id = _Cols.Emp_Id
            Sucursal.Col.Suc_Id = _Cols.Suc_Id
            ' `ListKey` looks the record up by the key columns just assigned; False stops
            ' validation with the message below.
            If Not Sucursal.ListKey Then
                Throw New Exception("La sucursal no existe")
            End If

            Dim CC As New WELVAVEX.EXPRESS.TCallCenter(_Transaccion.Conexion)
            CC.Col.Emp_id = _Cols.Emp_Id
            CC.Col.CC_id = _Cols.CallCenter_Id
            If Not CC.ListKey Then
                Throw New Exception("El CallCenter no existe")
            End If

            ' La sucursal debe de tener control de monitoreo
            Query.Clear()
            Query.Selected(New TField("A", "Monitoreo"))
            Query.From(New TFrom("Exp_Control_Monitoreo", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Opening the query can fail, in which case its own error is reported. A successful
            ' open with zero rows means the branch has no monitoring control. Only the existence
            ' of a row is checked, not the Monitoreo value.
            If Query.Open Then
                If Query.RowCount <= 0 Then
                    Throw New Exception("No se ha definido control de monitoreo en la sucursal " & _Cols.Suc_Id.ToString)
                End If
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            ' Obtener la bodega de facturación
            _Bodega_Id = 0
            ' `_Bodega_Id` is cleared just before this lookup so a value from an earlier call
            ' cannot let this order pass. The parameter's value comes back in `MSG_Error` and is
            ' converted with `CInt`, so a non-numeric value throws and becomes a validation
            ' failure.
            Dim ParamSuc As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            If ParamSuc.ObtieneParametroSucursal(_Cols.Emp_Id, _Cols.Suc_Id, "Bodega_Facturacion") Then
                _Bodega_Id = CInt(ParamSuc.MSG_Error)
            End If
            If _Bodega_Id = 0 Then
                Throw New Exception("No se ha definido la bodega de facturación")
            End If

            Dim Cola_Comprometido As Double = 0
            Dim Cola_Existencia As Double = 0

            ' Each line is checked on its own against the billing warehouse of the order's branch.
            ' Lines repeating an article are each compared with the full available amount.
            For Each fila As TRegExpOrdenDetalle In _Cols.DetalleOrden

                Dim ArtXBod As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                ArtXBod.Col.Emp_Id = _Cols.Emp_Id
                ArtXBod.Col.Suc_Id = _Cols.Suc_Id
                ArtXBod.Col.Bodega_Id = _Bodega_Id
                ArtXBod.Col.Articulo_Id = fila.Articulo_Id
                If Not ArtXBod.ListKey() Then
                    Throw New Exception("El artículo " & fila.Articulo_Id & " no existe en la sucursal/bodega")
                End If

                ' Consultar lo que hay en la cola de comprometido para ese artículo
                Cola_Comprometido = Consultar_Cola_Comprometido(_Cols.Emp_Id, _Cols.Suc_Id, _Bodega_Id, fila.Articulo_Id)
                ' Consultar lo que hay en la cola de existencia para ese artículo
                Cola_Existencia = Consultar_Cola_Existencia(_Cols.Emp_Id, _Cols.Suc_Id, _Bodega_Id, fila.Articulo_Id)

                ' Available = (Existencia - Comprometido) + queued existence - queued committed.
                ' For example, 10 in stock, 4 committed, 2 queued in and 3 queued committed gives
                ' 6 + 2 - 3 = 5. A quantity of 6 is rejected, while 5 passes.
                If (ArtXBod.Col.Existencia - ArtXBod.Col.Comprometido) + Cola_Existencia - Cola_Comprometido < fila.Cantidad Then
                    Throw New Exception("El artículo " & fila.Articulo_Id & " no tiene suficiente disponible")
                End If

            Next


            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns the first row's Valor column from the stored procedure, called with company, call
    ''' center and key. Any failure, including an empty result whose `Rows(0)` throws, is logged
    ''' through `Save_Msg`, copied to `_MsgError` and returned as -1, so callers must test for -1.
    ''' </summary>
    Private Function Contador_Orden_Sig(ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pLlave As String) As Integer
        Dim SQLStoreProcedure As TStoreProcedure

        Try

            SQLStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)
            SQLStoreProcedure.ResultData = True
            SQLStoreProcedure.SpName = "Exp_Contador_CallCenter_Control"
            SQLStoreProcedure.Param(New TValue(pEmpresa), TTipoParamSP.INPUT)
            SQLStoreProcedure.Param(New TValue(pCallCenter), TTipoParamSP.INPUT)
            SQLStoreProcedure.Param(New TValue(pLlave), TTipoParamSP.INPUT)

            If Not SQLStoreProcedure.Execute Then
                Throw New Exception(SQLStoreProcedure.MSG_Error)
            End If

            ' Naming the table only labels the DataTable; the returned value is read by column
            ' name below.
            SQLStoreProcedure.Data.TableName = "Consecutivo"

            Return CInt(SQLStoreProcedure.Data.Rows(0)("Valor"))

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Uses only the first row of `_Encabezado`; an empty table throws and is reported with the
    ''' "Encabezado " prefix. Three inserts run in order: order header, one suborder header, then
    ''' history. A failure in a later one does not undo the earlier inserts within this method.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim Row As DataRow = _Encabezado.Rows(0)

            ' Orden
            Insert.Table = "Exp_Orden_Encabezado_Par"
            Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
            Insert.Into("CC_Id", New TValue(Row("CC_Id")))
            Insert.Into("Orden_Id", New TValue(Row("Orden_Id")))
            Insert.Into("Ubicacion_Id", New TValue(Row("Ubicacion_Id")))
            Insert.Into("Cliente_Id", New TValue(Row("Cliente_Id")))
            Insert.Into("Zona_Id", New TValue(Row("Zona_Id")))
            Insert.Into("Estatus_Id", New TValue(Row("Estatus_Id")))
            Insert.Into("Orden_Inicio_Registro", New TValue(Row("Fecha_Inicio")))
            Insert.Into("Orden_Fin_Registro", New TValue(Row("Fecha_Fin")))
            Insert.Into("Orden_Fec_Activar", New TValue(Row("Fecha_Activar")))
            ' The date columns for later stages (dispatch, invoice, route, deletion, completion,
            ' postponement, modification) are written as 1900-01-01 instead of being read from the
            ' row.
            Insert.Into("Orden_Fec_Despacho", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Factura", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Ruta", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Borrado", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Terminada", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Pospuesto", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Fec_Modificado", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Usuario_Registro", New TValue(Row("Usuario_Registro")))
            Insert.Into("Orden_Total", New TValue(Row("Total")))
            Insert.Into("Orden_Num_SubOrdenes", New TValue(Row("Num_SubOrdenes")))
            Insert.Into("Orden_Suc_Factura", New TValue(Row("Suc_Factura")))
            Insert.Into("Orden_Observaciones", New TValue(Row("Observaciones")))
            ' The delivery consecutive is written as -1, and further down `Orden_Ecommerce` is
            ' always True for orders inserted here.
            Insert.Into("Consecutivo_Reparto", New TValue(-1))
            Insert.Into("Orden_TipoDoc", New TValue(Row("TipoDoc")))
            Insert.Into("Orden_Cliente", New TValue(Row("Cliente_Nombre")))
            Insert.Into("Orden_Fec_Ruta_Prom", New TValue(CDate("1900-01-01")))
            Insert.Into("Orden_Ubicacion_Nombre", New TValue(Row("Ubicacion_Nombre")))
            Insert.Into("Orden_Nivel1_Nombre", New TValue(Row("Nivel1_Nombre")))
            Insert.Into("Orden_Nivel2_Nombre", New TValue(Row("Nivel2_Nombre")))
            Insert.Into("Orden_Nivel3_Nombre", New TValue(Row("Nivel3_Nombre")))
            Insert.Into("Orden_Nivel4_Nombre", New TValue(Row("Nivel4_Nombre")))
            Insert.Into("Orden_Ubicacion_Referencia", New TValue(Row("Referencia")))
            Insert.Into("Orden_Ubicacion_Direccion", New TValue(Row("Direccion")))
            Insert.Into("Orden_Ubicacion_Localidad", New TValue(Row("Localidad")))
            Insert.Into("Orden_Ubicacion_Num_Localidad", New TValue(Row("Num_Localidad")))
            Insert.Into("Orden_Color_Nombre", New TValue(Row("Color_Nombre")))
            Insert.Into("Orden_Ubicacion_Lado", New TValue(Row("Ubicacion_Lado")))
            Insert.Into("Identificacion_Id", New TValue(Row("Identificacion_Id")))
            Insert.Into("SubDoc_Id", New TValue(Row("SubDoc_Id")))
            Insert.Into("Orden_Ecommerce", New TValue(True))
            Insert.Into("Eco_Venta_Id", New TValue(Row("Eco_Venta_Id")))
            Insert.Into("Orden_Tipo_Entrega", New TValue(Row("Orden_Tipo_Entrega")))
            Insert.Into("Suc_Id_eCommerce", New TValue(Row("Suc_Id_eCommerce")))
            Insert.Into("Venta_Tarjeta_Valida", New TValue(Row("Venta_Tarjeta_Valida")))

            If Not Insert.Execute Then
                Throw New Exception(Insert.MSG_Error)
            End If

            ' Subordenes

            Insert.Clear()
            ' The single suborder takes its branch from `Suc_Factura` and starts with a total of
            ' 0, whatever the order total is.
            Insert.Table = "Exp_SubOrden_Encabezado_Par"
            Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
            Insert.Into("Suc_Id", New TValue(Row("Suc_Factura")))
            Insert.Into("Orden_Id", New TValue(Row("Orden_Id")))
            Insert.Into("CC_Id", New TValue(Row("CC_Id")))
            Insert.Into("SubOrden_Total", New TValue(0))
            Insert.Into("Estatus_Id", New TValue(Row("Estatus_Id")))
            Insert.Into("SubOrden_Fec_Activar", New TValue(Row("Fecha_Activar")))
            Insert.Into("SubOrden_Fec_Despacho", New TValue(CDate("1900-01-01")))

            If Not Insert.Execute Then
                Throw New Exception(Insert.MSG_Error)
            End If

            ' Orden Histórico

            Insert.Clear()
            ' The history row records `Fecha_Activar` as the entry date.
            Insert.Table = "Exp_Orden_Historico"
            Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
            Insert.Into("CC_Id", New TValue(Row("CC_Id")))
            Insert.Into("Orden_Id", New TValue(Row("Orden_Id")))
            Insert.Into("Ubicacion_Id", New TValue(Row("Ubicacion_Id")))
            Insert.Into("Cliente_Id", New TValue(Row("Cliente_Id")))
            Insert.Into("Fecha_Ingreso", New TValue(Row("Fecha_Activar")))

            If Not Insert.Execute Then
                Throw New Exception(Insert.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Inserts one detail row per row of `_Detalle`, in table order, reusing one `TInsert` that is
    ''' cleared each time. A failure partway leaves the rows already inserted and returns False with
    ''' the "Detalle " prefix.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim Row As DataRow

            Dim Param As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            Dim TipoProceso As String = String.Empty
            Dim Bodega_Facturacion_Id As Integer = 0

            For Each Row In _Detalle.Rows

                Insert.Clear()
                Insert.Table = "Exp_SubOrden_Detalle_Par"
                Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                Insert.Into("Orden_Id", New TValue(Row("Orden_Id")))
                Insert.Into("CC_Id", New TValue(Row("CC_Id")))
                Insert.Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                ' The ordered amount comes from `Cant_Pedida`, while `Cantidad` fills both the
                ' to-invoice and the branch-ordered columns. `Precio_Unitario` is written as both
                ' the unit and the original price.
                Insert.Into("Detalle_Pedido", New TValue(Row("Cant_Pedida")))
                Insert.Into("Detalle_Facturar", New TValue(Row("Cantidad")))
                Insert.Into("Detalle_Precio_Unit", New TValue(Row("Precio_Unitario")))
                Insert.Into("Detalle_Precio_Original", New TValue(Row("Precio_Unitario")))
                Insert.Into("Detalle_Pedido_Sucursal", New TValue(Row("Cantidad")))

                If Not Insert.Execute Then
                    Throw New Exception(Insert.MSG_Error)
                End If

                ' Para aplicar el comprometido de las órdenes express

                If _AplicaComprometidoExpress = True Then

                    ' The row's branch is compared with its billing branch. An equal pair is
                    ' queued as "EXF", a differing pair as "EXA", for example branch 3 billed at
                    ' branch 3 gives "EXF".
                    If Row("Suc_Id") = Row("Suc_Factura") Then
                        TipoProceso = "EXF"
                    Else
                        TipoProceso = "EXA"
                    End If

                    Bodega_Facturacion_Id = 0
                    ' The billing warehouse is looked up again for each row using that row's own
                    ' `Suc_Id`, rather than reusing `_Bodega_Id` from validation.
                    If Param.ObtieneParametroSucursal(CInt(Row("Emp_Id")), CInt(Row("Suc_Id")), "Bodega_Facturacion") Then
                        Bodega_Facturacion_Id = CInt(Param.MSG_Error)
                    End If
                    If Bodega_Facturacion_Id = 0 Then
                        Throw New Exception("No se ha definido la bodega de facturación")
                    End If

                    Insert.Clear()
                    Insert.Table = "Inv_Cola_Comprometido"
                    Insert.Into("Emp_id", New TValue(Row("Emp_Id")))
                    Insert.Into("Suc_id", New TValue(Row("Suc_Id")))
                    Insert.Into("Bodega_id", New TValue(Bodega_Facturacion_Id))
                    Insert.Into("Articulo_id", New TValue(Row("Articulo_id")))
                    ' The queue entry is stamped with the current local time. Its document id is
                    ' the order id, so all lines of one order share it.
                    Insert.Into("Cola_Fecha", New TValue(Now))
                    Insert.Into("Cola_Cantidad", New TValue(Row("Cantidad")))
                    Insert.Into("Documento_Tipo", New TValue(TipoProceso))
                    Insert.Into("Documento_id", New TValue(Row("Orden_Id")))

                    ' Errors here carry the "Comprometido " prefix inside the outer "Detalle "
                    ' prefix.
                    If Not Insert.Execute Then
                        Throw New Exception("Comprometido " & Insert.MSG_Error)
                    End If

                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try

    End Function

End Class
