' Two private routines turn a control row received from the third-party SELTAVEX interface into an
' inventory document: an adjustment movement that is inserted and then applied, or a physical
' count that is inserted and then applied. Both follow the same path. They check the interface log
' by the control row's Referencia2, add a one-row delivery request to pInterfaz.Cols, and call
' List_Entrega_SELTAVEX. They then check the returned CEFA_SELTAVEX_ENV_ENTREGA rows against the
' control row's Cantidad_Lineas and Cantidad_Items and build one detail per returned line. Errors
' are written back to the control row or delivery line before being thrown, and the Catch turns
' them into False. On success the control row is removed and an "EX" log entry is written with the
' new document's id.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.PlanLealtad
Imports System.Net.Mail
Imports System.Xml.Xpath
Imports WELVAVEX.ControlBussness.TActionControlInterfaz
Imports WELVAVEX.InterfazCedi
Partial Public Class TInterfazCedi
    Inherits TControlBusiness
#Region "Ajuste Bonificacion SELTAVEX"
    ''' <summary>
    ''' Returns True in three cases: the movement was inserted and applied; at least one line had no
    ''' article, so nothing was written and the control row was marked; or List_Entrega_SELTAVEX
    ''' produced no CEFA_SELTAVEX_ENV_ENTREGA table. Returns False when the log lookup succeeds or
    ''' any step throws.
    ''' </summary>
    Private Function Proceso_Recepcion_Ajuste_Bonificacion_SELTAVEX(ByVal pInterfazMasiva As TCediInterfazMasiva, ByVal pInterfaz As TCediInterfaz, ByVal pDrControl As System.Data.DataRow) As Boolean
        Try
            Dim cantError As Integer = 0
            Dim Conteo_Entrada As New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)
            Dim mEmpresa As Integer = pInterfazMasiva.ColsAjuste.Emp_Id
            Dim mSucursal As Integer = pInterfazMasiva.ColsAjuste.Suc_Id
            Dim mBodega As Integer = pInterfazMasiva.ColsAjuste.Bodega_Id
            Dim Bitacora As New TBitacoraInterfaz(_Transaccion.Conexion)

            ' The same filter is reused at the end, with Id set to the new movement id, to write
            ' the success entry into the interface log.
            Dim filtroBitacora As New WELVAVEX.AccesoTablas.ParamFilter
            filtroBitacora.Empresa = mEmpresa
            filtroBitacora.Sucursal = mSucursal
            filtroBitacora.Bodega = mBodega
            filtroBitacora.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Sucursales
            filtroBitacora.Estado = "1"
            filtroBitacora.Filtrar_x_Tipo = True
            filtroBitacora.Nombre = "MIN"
            filtroBitacora.Filtro = "Documento_Referencia"
            filtroBitacora.Referencia = pDrControl.Item("Referencia2")

            ' When Bitacora.List returns True for this reference, the control row is removed, its
            ' result is ignored, and False is returned without setting _MsgError.
            If Bitacora.List(filtroBitacora) Then
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "")
                Return False
            End If

            pInterfazMasiva.ColsTipoMovimiento.Emp_Id = mEmpresa
            ' Referencia3 carries the movement type id. A non-numeric value makes CInt throw, and
            ' the Catch turns that into False.
            pInterfazMasiva.ColsTipoMovimiento.Tipo_Id = CInt(pDrControl.Item("Referencia3"))
            If Not pInterfazMasiva.Obtener_Tipo_Movimiento() Then
                _MsgError = pInterfazMasiva.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            If IsNothing(pInterfazMasiva.ColsTipoMovimiento) Then
                _MsgError = "Hubo un error al obtener el tipo de movimiento para la empresa: " & mEmpresa.ToString
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' Only movement types classified as Suma are accepted, so every other type is rejected
            ' before any delivery data is read.
            If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento <> Tipo_Mov_Clasificacion.Suma Then
                _MsgError = "Hubo un error, el tipo de movimiento no es el aceptado, movimiento: " & pInterfazMasiva.ColsTipoMovimiento.Tipo_Id.ToString
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' This single-row table is the request that List_Entrega_SELTAVEX reads from
            ' pInterfaz.Cols.
            Dim colEntrega As System.Data.DataTable = pInterfaz.GenerarTablaEntrega()
            Dim drEntrega As System.Data.DataRow = colEntrega.NewRow
            drEntrega("Numero_Entrega") = pDrControl("Referencia2")
            drEntrega("ID_Farmacia") = 0
            ' For adjustments the request carries the movement type in Numero_Solicitud and the
            ' order type "AB". The physical count path sends "TF" and leaves Numero_Solicitud
            ' unset.
            drEntrega("Numero_Solicitud") = pDrControl("Referencia3")
            drEntrega("Tipo_Pedido") = "AB"
            colEntrega.Rows.Add(drEntrega)

            pInterfaz.Cols.Tables.Add(colEntrega)

            If Not pInterfaz.List_Entrega_SELTAVEX Then
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' If the listing did not produce this table, the whole block is skipped and the method
            ' returns True with the control row left in place.
            If pInterfaz.Data.Tables.Contains("CEFA_SELTAVEX_ENV_ENTREGA") Then
                ' The number of returned lines must equal Cantidad_Lineas exactly. For example, 5
                ' returned rows against a control value of 4 stops processing.
                If Not pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Count = CInt(pDrControl("Cantidad_Lineas")) Then
                    _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                ' Only the first returned row's Cantidad_Items is compared, and it may not exceed
                ' the control row's value. For example, 8 against 10 passes and 12 against 10
                ' fails.
                If Not pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0)("Cantidad_Items") <= pDrControl("Cantidad_Items") Then
                    _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                Dim MovimientoDetalle As System.Data.DataTable = GenerarTablaMovimientoDetalle()
                Dim totalCosto As Double = 0
                Dim totalPrecio As Double = 0
                ' Each returned line becomes one movement detail row. A line whose article cannot
                ' be found is marked on the delivery row, counted in cantError and skipped, so the
                ' remaining lines are still checked.
                For Each dr As System.Data.DataRow In pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows
                    Dim mFiltro As New WELVAVEX.AccesoTablas.ParamFilter
                    mFiltro.Empresa = mEmpresa
                    mFiltro.Sucursal = mSucursal
                    mFiltro.Articulo = dr("ID_Producto")
                    mFiltro.Bodega = mBodega
                    Dim regArticulo As WELVAVEX.AccesoTablas.TRegAXBXS = Nothing
                    regArticulo = Articulo_ListKey(mFiltro)
                    If IsNothing(regArticulo) Then
                        _MsgError = "Hubo un error al obtener el artículo: " & dr("ID_Producto").ToString
                        pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr)
                        cantError += 1
                        Continue For
                    End If

                    Dim mDetalle As System.Data.DataRow
                    mDetalle = MovimientoDetalle.NewRow
                    ' Format turns 1 into the text "1.00", which is converted back to a Double, so
                    ' every line is costed at 1 per unit whatever the article's real cost.
                    Dim mCosto As Double = Format(1, "###,##0.00")
                    mDetalle("Emp_Id") = mEmpresa
                    mDetalle("Suc_Id") = mSucursal
                    mDetalle("Bodega_Id") = mBodega
                    mDetalle("Mov_Id") = 0
                    mDetalle("Detalle_Id") = 0
                    mDetalle("Articulo_Id") = dr("ID_Producto")
                    mDetalle("Articulo_Nombre") = regArticulo.Articulo_Nombre
                    mDetalle("Articulo_Codigo_Principal") = regArticulo.Codigo_Principal
                    mDetalle("Articulo_Decimales") = regArticulo.Articulo_Decimales
                    mDetalle("Detalle_Fecha") = Now
                    mDetalle("Detalle_Bulto") = 0
                    mDetalle("Detalle_Cantidad") = dr("Cantidad_Entregada")
                    mDetalle("Detalle_Cantidad_Rec") = dr("Cantidad_Entregada")
                    mDetalle("Detalle_Cantidad_Consignacion") = 0
                    mDetalle("Detalle_Cantidad_Firme") = dr("Cantidad_Entregada")
                    mDetalle("Detalle_Costo_Bruto_Unitario") = mCosto
                    mDetalle("Detalle_Costo_Unitario") = mCosto
                    mDetalle("Detalle_Precio_Unitario") = regArticulo.Precio
                    ' The subtotal keeps the sign of the delivered quantity. With mCosto 1 and a
                    ' quantity of -3, the subtotal is -3.
                    mDetalle("Detalle_SubTotal") = mCosto * dr("Cantidad_Entregada")
                    mDetalle("Detalle_Costo_Unitario_Ant") = mCosto
                    mDetalle("Detalle_Costo_Bruto_Anterior") = 0.0
                    mDetalle("Detalle_Estado") = "GU"
                    mDetalle("Detalle_Exceso") = 0
                    mDetalle("Existencia_Actual") = regArticulo.Existencia

                    MovimientoDetalle.Rows.Add(mDetalle)


                    ' The price total uses the signed quantity times the article price, so 4 units
                    ' at 2.50 add 10. The cost total below uses the absolute quantity, so a line
                    ' of -3 adds +3.
                    totalPrecio += regArticulo.Precio * dr("Cantidad_Entregada")
                    totalCosto += mCosto * Math.Abs(dr("Cantidad_Entregada"))
                Next
                ' Rounds the cost total to two decimals by going through its text form and back to
                ' a Double.
                totalCosto = Format(totalCosto, "###,##0.00")
                Dim MovimientoEnc As System.Data.DataTable = GenerarTablaMovimientoEncabezado()
                Dim drMovEnc As System.Data.DataRow = MovimientoEnc.NewRow
                drMovEnc("Emp_Id") = mEmpresa
                drMovEnc("Suc_Id") = mSucursal
                drMovEnc("Bodega_Id") = mBodega
                drMovEnc("Mov_Id") = 0
                drMovEnc("Tipo_Id") = pInterfazMasiva.ColsTipoMovimiento.Tipo_Id
                drMovEnc("Usuario_Id") = 3
                drMovEnc("Suc_Destino") = 0
                drMovEnc("Bodega_Destino") = 0
                drMovEnc("Mov_Tipo_Ajuste") = 1
                drMovEnc("Mov_Subtotal") = totalCosto
                drMovEnc("Mov_Total") = totalCosto
                drMovEnc("Mov_Precio_Total") = totalPrecio
                drMovEnc("Mov_Comentario") = "Creado a partir de Interfaz Tercero"
                drMovEnc("Mov_Utilizado") = 0
                drMovEnc("Mov_Interbodega") = 0
                drMovEnc("Mov_Aplicar_Consignacion") = 0
                drMovEnc("Mov_Usuario_Aplica") = 3
                drMovEnc("Mov_Usuario_Anula") = 0
                drMovEnc("Mov_Usuario_Recibe") = 0
                drMovEnc("Mov_Estado") = "GU"
                drMovEnc("Mov_Fecha") = Now
                drMovEnc("Mov_Calc_Costo_Promedio") = True
                drMovEnc("Mov_Fecha_Aplicado") = Now
                ' 1900-01-01 fills the dates of events that have not happened yet: annulled,
                ' dispatched, printed, entered and received.
                drMovEnc("Mov_Fecha_Anulado") = CDate("1900-01-01")
                drMovEnc("Mov_Fecha_Despachado") = CDate("1900-01-01")
                drMovEnc("Mov_Fecha_Impreso") = CDate("1900-01-01")
                drMovEnc("Mov_Fecha_Ingreso") = CDate("1900-01-01")
                drMovEnc("Mov_Fecha_Recibido") = CDate("1900-01-01")
                drMovEnc("Mov_Origen") = String.Empty


                MovimientoEnc.Rows.Clear()
                MovimientoEnc.Rows.Add(drMovEnc)

                Dim DsVenta As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
                DsVenta.Col.Calc_Costo_Promedio = True
                ' The header table is added before the detail table, and this DataSet becomes the
                ' movement's data for Insert and Aplicar.
                Dim tbl As Object = New DataSet
                tbl.Tables.Add(MovimientoEnc)
                tbl.Tables.Add(MovimientoDetalle)

                DsVenta.Data = tbl

                ' Nothing is inserted unless every line resolved its article. Otherwise the
                ' control row is marked "Detalle con errores" and kept, and the method still
                ' returns True.
                If cantError = 0 Then
                    If Not DsVenta.Insert Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(DsVenta.MSG_Error, pDrControl)
                        Throw New Exception(DsVenta.MSG_Error)
                    Else
                        ' The header is switched to "AP", and AcceptChanges commits that value so
                        ' the row's state is Unchanged when Aplicar runs.
                        drMovEnc("Mov_Estado") = "AP"
                        drMovEnc.AcceptChanges()
                        If Not DsVenta.Aplicar() Then
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(DsVenta.MSG_Error, pDrControl)
                            Throw New Exception(DsVenta.MSG_Error)
                        End If
                    End If

                    ' The control row is removed only after both Insert and Aplicar have
                    ' succeeded, so a failure in either leaves it for another run.
                    If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                        Throw New Exception(pInterfaz.MSG_Error)
                    End If

                    ' Col.Mov_Id is read after Insert and becomes the log entry's Id.
                    filtroBitacora.Id = DsVenta.Col.Mov_Id
                    Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el ajuste desde interfaz tercero de manera exitosa.", "EX", filtroBitacora)
                Else
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", pDrControl)
                End If
                cantError = 0
            End If

            Return True
        Catch ex As Exception
            ' Every thrown error ends here. Its message is saved through Save_Msg and stored in
            ' _MsgError, and False is returned. The control row already carries the error text
            ' written before the throw.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Toma Fisica SELTAVEX"
    ''' <summary>
    ''' Builds a physical count: one header followed by one detail per delivery line, then applies
    ''' it. Returns True when the count is applied, and also when some lines had no article; in that
    ''' case the other lines are inserted but nothing is applied. Returns False when the log lookup
    ''' succeeds, the header insert fails, or any step throws.
    ''' </summary>
    Private Function Proceso_Recepcion_TomaFisica_SELTAVEX(ByVal pInterfazMasiva As TCediInterfazMasiva, ByVal pInterfaz As TCediInterfaz, ByVal pDrControl As System.Data.DataRow) As Boolean
        Try
            ' taConteo holds the count header in Col and the current detail line in ColDetalle.
            ' Both are filled and then inserted through this one object.
            Dim taConteo As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
            Dim cantError As Integer = 0
            Dim mEmpresa As Integer = pInterfazMasiva.ColsAjuste.Emp_Id
            Dim mSucursal As Integer = pInterfazMasiva.ColsAjuste.Suc_Id
            Dim mBodega As Integer = pInterfazMasiva.ColsAjuste.Bodega_Id
            Dim Bitacora As New TBitacoraInterfaz(_Transaccion.Conexion)

            Dim filtroBitacora As New WELVAVEX.AccesoTablas.ParamFilter
            filtroBitacora.Empresa = mEmpresa
            filtroBitacora.Sucursal = mSucursal
            filtroBitacora.Bodega = mBodega
            filtroBitacora.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Sucursales
            filtroBitacora.Estado = "1"
            filtroBitacora.Filtrar_x_Tipo = True
            filtroBitacora.Nombre = "MIN"
            filtroBitacora.Filtro = "Documento_Referencia"
            filtroBitacora.Referencia = pDrControl.Item("Referencia2")

            If Bitacora.List(filtroBitacora) Then
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "")
                Return False
            End If

            Dim colEntrega As System.Data.DataTable = pInterfaz.GenerarTablaEntrega()
            Dim drEntrega As System.Data.DataRow = colEntrega.NewRow
            drEntrega("Numero_Entrega") = pDrControl("Referencia2")
            drEntrega("ID_Farmacia") = 0
            drEntrega("Tipo_Pedido") = "TF"
            colEntrega.Rows.Add(drEntrega)

            pInterfaz.Cols.Tables.Add(colEntrega)

            If Not pInterfaz.List_Entrega_SELTAVEX Then
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            If pInterfaz.Data.Tables.Contains("CEFA_SELTAVEX_ENV_ENTREGA") Then
                If Not pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Count = CInt(pDrControl("Cantidad_Lineas")) Then
                    _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                If Not pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0)("Cantidad_Items") <= pDrControl("Cantidad_Items") Then
                    _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If

                Dim artArticulo As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

                ' The header must be inserted before the loop, because each detail line takes its
                ' Conteo_id from taConteo.Col.
                Dim regConteo As WELVAVEX.AccesoTablas.TRegConteoProducto = taConteo.Col
                regConteo.Emp_id = mEmpresa
                regConteo.Suc_id = mSucursal
                regConteo.Bodega_id = mBodega
                regConteo.Tipo = 0
                regConteo.Conteo_id = 0
                regConteo.Fecha_Inicio = Now
                regConteo.Fecha = Now
                regConteo.Estado = "GU"
                ' Fecha_Aplica receives the 1900-01-01 placeholder and Usuario_Aplica 0 because
                ' the count has not been applied yet.
                regConteo.Fecha_Aplica = "1900-01-01"
                regConteo.Usuario_Aplica = 0
                regConteo.Tipo_TF = 1

                ' A failed header insert returns False directly, without throwing. Save_Msg is
                ' therefore not called and _MsgError is not set by this method.
                If Not taConteo.Insert Then
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(taConteo.MSG_Error, pDrControl)
                    Return False
                End If

                For Each dr As System.Data.DataRow In pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows
                    Dim mFiltro As New WELVAVEX.AccesoTablas.ParamFilter
                    mFiltro.Empresa = mEmpresa
                    mFiltro.Sucursal = mSucursal
                    mFiltro.Articulo = dr("ID_Producto")
                    mFiltro.Bodega = mBodega
                    Dim regArticulo As WELVAVEX.AccesoTablas.TRegAXBXS = Nothing
                    regArticulo = Articulo_ListKey(mFiltro)
                    ' A missing article skips its line and the control row is marked "Detalle con
                    ' errores". The count is then not applied and the control row is kept for a
                    ' later run.
                    If IsNothing(regArticulo) Then
                        _MsgError = "Hubo un error al obtener el artículo: " & dr("ID_Producto").ToString
                        pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr)
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", pDrControl)
                        cantError += 1
                        Continue For
                    End If

                    ' Unlike the adjustment, each detail line is inserted right away. The
                    ' delivered quantity becomes the counted stock, start and final stock are 0,
                    ' and the cost comes from the article.
                    Dim regDetalle As WELVAVEX.AccesoTablas.TRegConteoProductoDetalle = taConteo.ColDetalle
                    regDetalle.Emp_id = mEmpresa
                    regDetalle.Suc_id = mSucursal
                    regDetalle.Bodega_id = mBodega
                    regDetalle.Tipo = 0
                    regDetalle.Conteo_id = taConteo.Col.Conteo_id
                    regDetalle.Articulo_id = dr("ID_Producto")
                    regDetalle.Existencia_Inicio = 0
                    regDetalle.Existencia_Conteo = dr("Cantidad_Entregada")
                    regDetalle.Existencia_Final = 0
                    regDetalle.Costo_Actual = regArticulo.Costo_Actual
                    regDetalle.Estado = "GU"
                    regDetalle.Mov_id = 0

                    ' A failed detail insert throws after marking the control row. Lines inserted
                    ' before it are not undone here.
                    If Not taConteo.InsertDetalle Then
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(taConteo.MSG_Error, pDrControl)
                        Throw New Exception(taConteo.MSG_Error)
                    End If

                Next
                ' The early return skips Aplicar, the control row removal and the log entry. The
                ' header and the lines already inserted stay as they are, in state "GU".
                If cantError > 0 Then
                    Return True
                End If
            End If


            ' The count is applied only after every line has been inserted without an article
            ' error.
            If Not taConteo.Aplicar() Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(taConteo.MSG_Error, pDrControl)
                Throw New Exception(taConteo.MSG_Error)
            End If

            ' The control row is removed only after Aplicar succeeds. A failed removal is written
            ' to the control row and thrown.
            If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If
            ' The log entry's Id is the count header's Conteo_id, which Insert filled in.
            filtroBitacora.Id = taConteo.Col.Conteo_id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la toma física desde interfaz tercero de manera exitosa.", "EX", filtroBitacora)

            Return True
        Catch ex As Exception
            ' As in the adjustment path, the message is saved through Save_Msg and copied to
            ' _MsgError, and False is returned.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


End Class
