' Deletes an express order after undoing its stock commitments, reads an order's delivery data
' together with its location, loads one order row into the column record, and lists the orders
' tied to an eCommerce sale. All members work through the state the class inherits: queries run on
' _Transaccion.Conexion, keys come from _Cols, and failures are reported by returning False or
' Nothing with the text left in _MsgError. _Cols must hold Emp_Id, CC_Id and Orden_Id before
' Eliminar_Orden_Completo runs, because the order lookup and the final delete both read them.
' Record_Load expects _Data to already hold at least one row in its first table.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Deletes the order keyed by _Cols once its status allows it. It first changes the suborders'
    ''' status through Modifica_Estatus_Orden. When the company commits stock, it also writes
    ''' negative entries to the committed-stock queue, releasing the quantities the order held.
    ''' Every error, including the ones thrown explicitly below, becomes False with its message in
    ''' _MsgError, so callers must check the result rather than catch.
    ''' </summary>
    Public Function Eliminar_Orden_Completo() As Boolean
        Try
            Dim lManejaExistencia As Boolean = False

            ' A missing or unreadable company parameter is treated the same as any value other
            ' than "SI": no committed-stock entries are written, but the deletion still goes
            ' ahead.
            Try
                Dim lParamEmpr As Welvavex.Parametros.TParametrosEmpresa = New WELVAVEX.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                lManejaExistencia = (lParamEmpr.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI")
            Catch ex As Exception
                lManejaExistencia = False
            End Try

            ' ListaPorOrden supplies the order record used for status, call center and billing
            ' branch; the final delete uses the keys in _Cols instead.
            Dim lRegOrden As TRegExp_Orden_Encabezado_Par = ListaPorOrden()

            If IsNothing(lRegOrden) Then
                Throw New Exception(String.Format("No se encontró la orden con número {0}.", _Cols.Orden_Id))
            Else
                If lRegOrden.Estatus_id = "D" OrElse lRegOrden.Estatus_id = "E" OrElse lRegOrden.Estatus_id = "O" OrElse lRegOrden.Estatus_id = "I" Then

                    Dim lParamSuc As Welvavex.Parametros.TParametrosSucursal = New WELVAVEX.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                    ' lBodega is overwritten from the branch parameter before each use, so a value
                    ' from a previous branch is never written.
                    Dim lBodega As Integer = 0

                    Dim lSubordenEnc As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)

                    lSubordenEnc.Col.Emp_Id = _Cols.Emp_Id
                    lSubordenEnc.Col.CC_ID = lRegOrden.CC_ID
                    lSubordenEnc.Col.Orden_Id = lRegOrden.Orden_Id

                    ' When no suborders are found, the status change and stock reversal are
                    ' skipped entirely and control goes straight to Borrar_Orden.
                    Dim lListaSubord As List(Of TRegExp_Suborden_Encabezado_Par) = lSubordenEnc.ListaPorOrden()
                    If Not IsNothing(lListaSubord) Then
                        ' If the suborders' status cannot be changed, the deletion stops with that
                        ' object's own message.
                        If lSubordenEnc.Modifica_Estatus_Orden() Then

                            Dim lSubordDet As New TExp_Suborden_Detalle_Par(_Transaccion.Conexion)
                            lSubordDet.Col.Emp_Id = _Cols.Emp_Id
                            lSubordDet.Col.CC_Id = lRegOrden.CC_ID
                            lSubordDet.Col.Orden_Id = lRegOrden.Orden_Id

                            Dim lListaDetSub As List(Of TRegExp_Suborden_Detalle_Par) = New List(Of TRegExp_Suborden_Detalle_Par)
                            ' The detail list is both the source of the second reversal pass and a
                            ' worklist that the movement loop below trims. If it is empty, no
                            ' stock is released at all, but the order is still deleted.
                            lListaDetSub = lSubordDet.ListaPorOrden()

                            If Not IsNothing(lListaDetSub) AndAlso lListaDetSub.Count > 0 Then
                                For Each lRegSubord As TRegExp_Suborden_Encabezado_Par In lListaSubord

                                    ' Only two kinds of suborder are handled here: those served
                                    ' from a branch other than the billing branch and with an
                                    ' inventory movement already created. Suborders of the billing
                                    ' branch have their stock released only in the second pass.
                                    If lRegOrden.Suc_Factura <> lRegSubord.Suc_Id And lRegSubord.Mov_Id > 0 Then

                                        Dim lMov As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, False)
                                        lMov.Col.Emp_Id = lRegSubord.Emp_Id
                                        lMov.Col.Suc_Id = lRegSubord.Suc_Id
                                        lMov.Col.Bodega_Id = lRegSubord.Mov_Bodega
                                        lMov.Col.Mov_Id = lRegSubord.Mov_Id

                                        ' If the movement cannot be loaded by its key, the
                                        ' suborder is skipped without error and its detail lines
                                        ' stay in the list for the second pass.
                                        If lMov.ListKey Then
                                            ' Movements in AP or RE are kept, and their quantities
                                            ' are released from the billing branch's warehouse.
                                            ' Movements in any other state are removed instead,
                                            ' and their detail lines remain for the second pass.
                                            If lMov.Col.Estado = "AP" Or lMov.Col.Estado = "RE" Then

                                                If lManejaExistencia And lRegOrden.Estatus_id <> "E" Then

                                                    ' The warehouse id comes back in MSG_Error. If the
                                                    ' lookup fails, the deletion stops with an error.
                                                    If lParamSuc.ObtieneParametroSucursal(_Cols.Emp_Id, lRegOrden.Suc_Factura, "Bodega_Facturacion") Then
                                                        lBodega = CInt(lParamSuc.MSG_Error)
                                                    Else
                                                        Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", lRegOrden.Suc_Factura))
                                                    End If

                                                    Dim lColaComp As WELVAVEX.Inventario.TColaComprometido = New WELVAVEX.Inventario.TColaComprometido(_Transaccion.Conexion)

                                                    ' Each movement detail row yields one negative queue
                                                    ' entry under the billing branch; for example, a row
                                                    ' with Detalle_Cantidad 4 inserts Cantidad -4 with
                                                    ' document type EXA. The same lColaComp object is
                                                    ' reused, with all its columns reassigned before
                                                    ' each Insert.
                                                    For Each lDetMov As DataRow In lMov.Data.Tables("Detalle").Rows
                                                        With lColaComp.Col
                                                            .Emp_id = CInt(lDetMov("Emp_Id"))
                                                            .Suc_id = lRegOrden.Suc_Factura
                                                            .Articulo_id = CStr(lDetMov("Articulo_Id"))
                                                            .Fecha = Now()
                                                            .Cantidad = CDbl(lDetMov("Detalle_Cantidad") * -1)
                                                            .Bodega_id = lBodega
                                                            .Documento_Tipo = "EXA"
                                                            .Documento_Id = lRegOrden.Orden_Id
                                                        End With
                                                        lColaComp.Insert()

                                                        ' Lines already released through this movement are
                                                        ' dropped from the worklist so the second pass does
                                                        ' not release them again. A line is dropped only
                                                        ' when branch, call center, order, suborder and
                                                        ' article all match and Detalle_Facturar is above
                                                        ' zero.
                                                        lListaDetSub.RemoveAll(Function(x) x.Suc_Id = lDetMov("Suc_Id") And x.CC_Id = lDetMov("CC_Id") _
                                                                                       And x.Orden_Id = lDetMov("Orden_Id") And x.Subord_Id = lDetMov("Subord_Id") _
                                                                                       And x.Articulo_Id = lDetMov("Articulo_Id") And x.Detalle_Facturar > 0)
                                                    Next
                                                End If
                                            Else
                                                lMov.Remove()
                                            End If
                                        End If
                                    End If
                                Next

                                ' Second pass: every detail line still in the worklist is released
                                ' from its own branch's billing warehouse. This includes lines
                                ' with a Detalle_Facturar of zero, which insert a zero quantity.
                                If lManejaExistencia And lRegOrden.Estatus_id <> "E" Then
                                    Dim lColTmp As WELVAVEX.Inventario.TColaComprometido = New WELVAVEX.Inventario.TColaComprometido(_Transaccion.Conexion)

                                    For Each lDetSub As TRegExp_Suborden_Detalle_Par In lListaDetSub
                                        ' The warehouse is looked up for each detail line's own
                                        ' branch. If the lookup fails, the deletion stops with an
                                        ' error.
                                        If lParamSuc.ObtieneParametroSucursal(_Cols.Emp_Id, lDetSub.Suc_Id, "Bodega_Facturacion") Then
                                            lBodega = CInt(lParamSuc.MSG_Error)
                                        Else
                                            Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", lDetSub.Suc_Id))
                                        End If

                                        With lColTmp.Col
                                            .Emp_id = lDetSub.Emp_Id
                                            .Suc_id = lDetSub.Suc_Id
                                            .Articulo_id = lDetSub.Articulo_Id
                                            .Fecha = Now()
                                            ' The quantity released is the negated amount to
                                            ' invoice, e.g. Detalle_Facturar 3 becomes -3.
                                            .Cantidad = lDetSub.Detalle_Facturar * -1
                                            .Bodega_id = lBodega
                                            ' Lines of the billing branch are tagged EXF and lines
                                            ' of other branches EXA, the same EXA tag used for
                                            ' movements in the first pass.
                                            .Documento_Tipo = If(lDetSub.Suc_Id = lRegOrden.Suc_Factura, "EXF", "EXA")
                                            .Documento_Id = lRegOrden.Orden_Id
                                        End With
                                        lColTmp.Insert()
                                    Next
                                End If
                            End If
                        Else
                            Throw New Exception(lSubordenEnc.MSG_Error)
                        End If
                    End If

                    ' Borrar_Orden leaves its reason in _MsgError on failure. Rethrowing it makes
                    ' the outer handler return False with that text.
                    If Not Borrar_Orden(_Cols.Emp_Id, _Cols.CC_Id, _Cols.Orden_Id, _Cols.Usuario_Borrado) Then Throw New Exception(_MsgError)
                Else
                    Throw New Exception("No se puede eliminar está orden el estado en que se encuentra no lo permite")
                End If
            End If

            Return True
        Catch ex As Exception
            ' Whatever failed, whether a parameter lookup, the status change or the delete, its
            ' message is what the caller finds in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the order's header fields together with the phone, notes and coordinates of its
    ''' delivery location, for one order identified by company, call center and order id. Returns
    ''' Nothing when no row matches, when the query fails, or on an exception. _Eof is set only in
    ''' the no-row case, which lets callers tell an empty result from an error.
    ''' </summary>
    Public Function Informacion_Orden_Entrega_Repartidor(ByVal pEmpresa As Integer,
                                             ByVal pCallCenter As Integer,
                                             ByVal pOrden_Id As Long) As DataTable
        Try
            Dim lJoin As WELVAVEX.AccesoDatos.TJoin
            ' Because this is an inner join, an order whose Ubicacion_Id has no row in
            ' Exp_Ubicacion for the same company is not returned at all.
            lJoin = New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Exp_Ubicacion", "U", True)
            lJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TField("U", "Emp_Id"))
            lJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "Ubicacion_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TField("U", "Ubicacion_Id"))

            Dim lQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            lQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "CC_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Estatus_id"))

            lQuery.Selected(New AccesoDatos.TField("A", "Suc_Id_eCommerce"))
            lQuery.Selected(New AccesoDatos.TField("A", "Eco_Venta_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Ecommerce"))

            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Cliente"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Peso_Total"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Cubicaje_Total"))

            lQuery.Selected(New AccesoDatos.TField("A", "Tipo_Vehiculo_Descripcion"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Total"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Ubicacion_Direccion"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Ubicacion_Localidad"))
            lQuery.Selected(New AccesoDatos.TField("U", "Ubicacion_Telefono"))
            lQuery.Selected(New AccesoDatos.TField("U", "Ubicacion_Observaciones"))
            lQuery.Selected(New AccesoDatos.TField("U", "Latitud"))
            lQuery.Selected(New AccesoDatos.TField("U", "Longitud"))
            lQuery.Selected(New AccesoDatos.TField("U", "Ubicacion_Telefono"))

            lQuery.From(New AccesoDatos.TFrom("Exp_Orden_Encabezado_Par", "A", True))
            lQuery.From(lJoin)
            lQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmpresa))
            lQuery.Where(New AccesoDatos.TField("A", "CC_ID"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pCallCenter))
            lQuery.Where(New AccesoDatos.TField("A", "Orden_ID"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pOrden_Id))
            ' Open reports failure by returning False with the reason in MSG_Error. The reason is
            ' logged under this method's name and copied to _MsgError.
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    Return lQuery.Data
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return Nothing
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lQuery.MSG_Error, "Informacion_Orden_Entrega_Repartidor")
                _MsgError = lQuery.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Informacion_Orden_Entrega_Repartidor")
            _MsgError = ex.Message
            ' After the exception is handled, control falls through to the final Return Nothing.
            _Data = Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols, converting each column to its
    ''' field type. _Data must hold at least one row, and every column read without a Contains check
    ''' must be present. The CInt, CDate, CDbl, CBool and CStr conversions throw on DBNull, so the
    ''' query that fills _Data has to supply values for them.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Columnas para los registros.
        _Cols.Initialize()
        ' Transferir los datos de la Base de Datos hacia nuestro registro de columnas.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.CC_Id = CInt(.Item("CC_Id"))
            _Cols.Orden_Id = CInt(.Item("Orden_Id"))
            _Cols.Ubicacion_Id = CStr(.Item("Ubicacion_Id"))
            _Cols.Cliente_Id = CInt(.Item("Cliente_Id"))
            _Cols.Zona_Id = CInt(.Item("Zona_Id"))
            _Cols.Repartidor_Id = CInt(.Item("Repartidor_Id"))
            _Cols.Estatus_id = CStr(.Item("Estatus_id"))
            _Cols.Inicio_Registro = CDate(.Item("Orden_Inicio_Registro"))
            _Cols.Fin_Registro = CDate(.Item("Orden_Fin_Registro"))
            _Cols.Fec_Activar = CDate(.Item("Orden_Fec_Activar"))
            _Cols.Fec_Despacho = CDate(.Item("Orden_Fec_Despacho"))
            _Cols.Fec_Factura = CDate(.Item("Orden_Fec_Factura"))
            _Cols.Fec_Ruta = CDate(.Item("Orden_Fec_Ruta"))
            _Cols.Fec_Borrado = CDate(.Item("Orden_Fec_Borrado"))
            _Cols.Fec_Terminada = CDate(.Item("Orden_Fec_Terminada"))
            _Cols.Fec_Pospuesto = CDate(.Item("Orden_Fec_Pospuesto"))
            _Cols.Fec_Modificado = CDate(.Item("Orden_Fec_Modificado"))
            _Cols.Usuario_Registro = CStr(.Item("Orden_Usuario_Registro"))
            _Cols.Usuario_Borrado = CStr(.Item("Orden_Usuario_Borrado"))
            _Cols.Usuario_Modificado = CStr(.Item("Orden_Usuario_Modificado"))
            _Cols.Total = CDbl(.Item("Orden_Total"))
            _Cols.Num_SubOrdenes = CInt(.Item("Orden_Num_SubOrdenes"))
            _Cols.Suc_Factura = CInt(.Item("Orden_Suc_Factura"))
            _Cols.Req_Factura = CBool(.Item("Orden_Req_Factura"))
            _Cols.MonederoTarj_id = CStr(.Item("MonederoTarj_id"))
            _Cols.Observaciones = CStr(.Item("Orden_Observaciones"))
            _Cols.Reparto = CInt(.Item("Consecutivo_Reparto"))
            _Cols.Fec_Ruta_Prom = CDate(.Item("Orden_Fec_Ruta_Prom"))
            _Cols.CF_Id = CInt(.Item("CF_Id"))
            _Cols.CF_Tarjeta_Id = CStr(.Item("CF_Tarjeta_Id"))
            _Cols.Redondeo = CDbl(.Item("Orden_Redondeo"))
            _Cols.Cambio_Efectivo = CDbl(.Item("Orden_Cambio_Efectivo"))
            _Cols.Descuento_Total = CDbl(.Item("Orden_Descuento_Total"))
            _Cols.Descuento_Exento = CDbl(.Item("Orden_Descuento_Exento"))
            _Cols.Descuento_Gravado = CDbl(.Item("Orden_Descuento_Gravado"))
            _Cols.Porc_Desc_Global = CDbl(.Item("Orden_Porc_Desc_Global"))
            _Cols.TipoDoc = CInt(.Item("Orden_TipoDoc"))
            _Cols.Cliente = CStr(.Item("Orden_Cliente"))
            _Cols.Nota_Encabezado = CStr(.Item("Orden_Nota_Encabezado"))
            _Cols.Nota_Pie = CStr(.Item("Orden_Nota_Pie"))
            _Cols.Ubicacion_Nombre = CStr(.Item("Orden_Ubicacion_Nombre"))
            _Cols.Nivel1_Nombre = CStr(.Item("Orden_Nivel1_Nombre"))
            _Cols.Nivel2_Nombre = CStr(.Item("Orden_Nivel2_Nombre"))
            _Cols.Nivel3_Nombre = CStr(.Item("Orden_Nivel3_Nombre"))
            _Cols.Nivel4_Nombre = CStr(.Item("Orden_Nivel4_Nombre"))
            _Cols.Ubicacion_Referencia = CStr(.Item("Orden_Ubicacion_Referencia"))
            _Cols.Ubicacion_Direccion = CStr(.Item("Orden_Ubicacion_Direccion"))
            _Cols.Ubicacion_Localidad = CStr(.Item("Orden_Ubicacion_Localidad"))
            _Cols.Ubicacion_Num_Localidad = CStr(.Item("Orden_Ubicacion_Num_Localidad"))
            _Cols.Color_Nombre = CStr(.Item("Orden_Color_Nombre"))
            _Cols.Ubicacion_Lado = CStr(.Item("Orden_Ubicacion_Lado"))
            _Cols.Ecommerce = CBool(.Item("Orden_Ecommerce"))         ' Campo Ecommerce para saber el origen de la orden (Express o eCommerce)
            _Cols.Fec_Imprime = CDate(.Item("Orden_Fec_Imprime"))

            _Cols.Identificacion_Id = CStr(.Item("Identificacion_Id"))
            _Cols.Orden_SubDoc_Id = CInt(.Item("SubDoc_Id"))

            _Cols.Eco_Venta_Id = CLng(.Item("Eco_Venta_Id"))
            _Cols.Suc_Id_eCommerce = CInt(.Item("Suc_Id_eCommerce"))

            _Cols.Tipo_Entrega = CStr(.Item("Orden_Tipo_Entrega"))
            _Cols.Tarjeta_Valida = CBool(.Item("Venta_Tarjeta_Valida"))

            ' These three columns are read only when present, checked with Contains, and default
            ' to an empty string otherwise.
            _Cols.Repartidor_Nombre = If(_Data.Tables(0).Columns.Contains("Repartidor_Nombre"), CStr(.Item("Repartidor_Nombre")), "")
            _Cols.Suc_NombreFact = If(_Data.Tables(0).Columns.Contains("Suc_NombreFact"), CStr(.Item("Suc_NombreFact")), "")

            _Cols.EstatusNombre = If(_Data.Tables(0).Columns.Contains("Estatus_Nombre"), CStr(.Item("Estatus_Nombre")), "")
        End With
    End Sub

    ''' <summary>
    ''' Lists the orders of the current company (_Cols.Emp_Id) that belong to one eCommerce sale,
    ''' returning only the key, status and billing branch of each. Returns Nothing both when no
    ''' order matches (with _Eof set) and on failure, so callers must look at _Eof or _MsgError to
    ''' tell the two apart.
    ''' </summary>
    Private Function ListaPorEcoVenta(ByVal pEcoVentaId As Long) As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            Dim lQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            lQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "CC_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Estatus_id"))
            lQuery.Selected(New AccesoDatos.TField("A", "Orden_Suc_Factura"))

            lQuery.From(New AccesoDatos.TFrom("Exp_Orden_Encabezado_Par", "A", True))
            lQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            lQuery.Where(New AccesoDatos.TField("A", "Eco_Venta_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEcoVentaId))
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    Dim lLista As New List(Of TRegExp_Orden_Encabezado_Par)
                    For Each lRow As DataRow In lQuery.Data.Rows
                        ' Emp_Id is taken from _Cols rather than the row, since the filter above
                        ' makes them equal; Orden_Id is converted with CInt.
                        lLista.Add(New TRegExp_Orden_Encabezado_Par With {.Emp_Id = _Cols.Emp_Id, .CC_Id = CInt(lRow("CC_Id")),
                                                                          .Orden_Id = CInt(lRow("Orden_Id")), .Estatus_id = CStr(lRow("Estatus_id")),
                                                                          .Suc_Factura = CInt(lRow("Orden_Suc_Factura"))})
                    Next

                    ' After a successful read, _Eof is reset and Clear is called. The rows reach
                    ' the caller only through the returned list, not through Record_Load.
                    _Eof = False
                    Clear()

                    Return lLista
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return Nothing
                End If
            Else
                ' Errors here are logged under the label "ListKey", not under this method's name.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lQuery.MSG_Error, "ListKey")
                _MsgError = lQuery.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
