' Turns an interface delivery into local inventory records, all on the connection held by
' _Transaccion. Creacion_Conteo_SQL writes an already-applied entry count from the delivered
' lines. Creacion_Boleta_Local_X_Interfaz builds a local receiving slip for the same order,
' inserts it, then calculates and applies it. The slip path runs in a fixed order: it builds an
' empty slip DataSet, then ConsultarOrdenLocal validates the local order and stamps the provider
' into the header. Cargar_Detalle_Orden then fills the detail rows, discount rows and header
' totals, and only after that is the slip inserted. Failures surface as a False return, usually
' with the reason left in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.InterfazCedi

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

#Region "Métodos Privados"

    ''' <summary>
    ''' Creates one applied entry count from the delivery lines of type 'N' in
    ''' CEFA_SELTAVEX_ENV_ENTREGA, with Conteo_Tipo 0 and Conteo_id 1, numbered by the order id. It
    ''' is all-or-nothing: a rejected line is flagged on its own row, and it then makes the detail
    ''' count differ from the line count, so nothing is inserted. When pOrdenRegular is True, the
    ''' control row is removed only after a successful insert.
    ''' </summary>
    Private Function Creacion_Conteo_SQL(ByVal _InterfazMasiva As TCediInterfazMasiva,
                                         ByVal _Interfaz As TCediInterfaz,
                                         ByVal _DrControl As DataRow,
                                         ByVal pOrdenRegular As Boolean) As Boolean

        Creacion_Conteo_SQL = False
        Dim oConteo As WELVAVEX.Inventario.TConteoEntrada

        Try

            oConteo = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

            With oConteo.Col
                .Emp_id = _InterfazMasiva.ColsOrden.Emp_Id
                .Suc_id = _InterfazMasiva.ColsOrden.Suc_Id
                ' CInt throws for an order id beyond Integer range; the Catch turns that into a
                ' False result.
                .Conteo_Documento = CInt(_InterfazMasiva.ColsOrden.Orden_Id)
                .Conteo_Tipo = 0
                .Conteo_id = 1
                .Conteo_Fecha = Now
                ' The header is created already in state "AP", with its application date and user
                ' set now, so this method runs no separate apply step after the insert.
                .Conteo_Estado = "AP"
                .Conteo_Fecha_Aplica = Now
                .Conteo_Usuario_Aplica = _Interfaz.UsuarioDefault
                .Conteo_Usuario_Crea = _Interfaz.UsuarioDefault
            End With

            Dim DtConteoDetalle = oConteo.GenerarTablaDetalle

            Dim fleteDrs = _Interfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Select("Tipo_linea = 'N'")
            For Each linea As DataRow In fleteDrs

                ' Each delivery line must match an article in the interface order's Detalle table
                ' by product id.
                Dim _Filtro As String = "Articulo_Id = '" & linea("ID_Producto") & "'"

                Dim _Rows() As DataRow = _InterfazMasiva.Data.Tables("Detalle").Select(_Filtro)

                ' A line is rejected when its article is missing, or when the requested quantity
                ' exceeds the delivered one (for example 10 requested and 8 delivered). The first
                ' case is recorded on the delivery line and the second on the control.
                If _Rows.Length = 0 Then
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("El Artículo no existe en el detalle", linea)
                ElseIf CInt(linea("Cantidad_Solicitada")) > CInt(linea("Cantidad_Entregada")) Then
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("El Artículo no existe en el detalle", linea)
                Else
                    Dim DrNewConteoDetalle As DataRow = DtConteoDetalle.NewRow

                    DrNewConteoDetalle("Emp_id") = oConteo.Col.Emp_id
                    DrNewConteoDetalle("Suc_id") = oConteo.Col.Suc_id
                    DrNewConteoDetalle("Conteo_Tipo") = oConteo.Col.Conteo_Tipo
                    DrNewConteoDetalle("Conteo_Documento") = oConteo.Col.Conteo_Documento
                    DrNewConteoDetalle("Conteo_id") = oConteo.Col.Conteo_id
                    DrNewConteoDetalle("Articulo_id") = linea("ID_Producto")
                    ' The counted quantity comes from Sum_Cantidad_Entregada, not from the
                    ' Cantidad_Entregada used in the check above.
                    DrNewConteoDetalle("Detalle_Cantidad_Conteo") = linea("Sum_Cantidad_Entregada")
                    DrNewConteoDetalle("Detalle_Estado") = "AP"
                    ' A DBNull invoice becomes an empty string, and a DBNull cost becomes 0.
                    DrNewConteoDetalle("Detalle_Factura") = IIf(IsDBNull(linea("Factura")), String.Empty, linea("Factura"))
                    DrNewConteoDetalle("Detalle_Costo") = IIf(IsDBNull(linea("Costo")), 0, linea("Costo"))

                    DtConteoDetalle.Rows.Add(DrNewConteoDetalle)

                End If

            Next

            ' Only accepted lines become rows, so one rejected line makes the numbers differ (for
            ' example 5 lines but 4 rows), and the whole count is abandoned with this message.
            If Not DtConteoDetalle.Rows.Count = fleteDrs.Length Then
                _MsgError = "La cantidad de artículos difiere entre la orden de interfaz tercero y la orden de LDCOM"
                Throw New Exception(_MsgError)
            End If

            ' Zero rows can only reach here when there were no 'N' lines at all; in that case
            ' nothing is inserted and the method still returns True.
            If DtConteoDetalle.Rows.Count > 0 Then

                oConteo.Col.Detalle.Tables.Add(DtConteoDetalle)

                If Not oConteo.Insert Then
                    _Interfaz.Modify_Mensaja_Error_Control_SQL(oConteo.MSG_Error, _DrControl)
                    Throw New Exception(oConteo.MSG_Error)
                End If

                ' The control row is removed only after the insert succeeds, so a failed insert
                ' leaves it in place with the error written on it.
                If pOrdenRegular Then
                    If Not _Interfaz.Remove_Control_Entrega_SQL(_DrControl) Then
                        _Interfaz.Modify_Mensaja_Error_Control_SQL(_Interfaz.MSG_Error, _DrControl)
                        Throw New Exception(_Interfaz.MSG_Error)
                    End If
                End If

            End If

            Creacion_Conteo_SQL = True

        Catch ex As Exception
            _MsgError = ex.Message
            Creacion_Conteo_SQL = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a local receiving slip for the order and inserts it to obtain its id, then calculates
    ''' and applies it. The header starts in state "GU", with 1900-01-01 and user 0 as placeholders
    ''' in the apply and calculation fields; these are overwritten after the insert. Any exception
    ''' returns False with its message in _MsgError.
    ''' </summary>
    Private Function Creacion_Boleta_Local_X_Interfaz(ByVal _InterfazMasiva As TCediInterfazMasiva,
                                      ByVal _Interfaz As TCediInterfaz,
                                      ByVal _DrControl As DataRow) As Boolean

#Region "INICIALIZACION DE VARIABLES"

        Try

#Region "Crear encabezado"

            ' _Ds holds the header, detail, discount and tax tables. ConsultarOrdenLocal and
            ' Cargar_Detalle_Orden read them by the names Encabezado, Detalle and Descuentos.
            Dim _Ds As New DataSet

            'Encabezado
            Dim _DtEncabezado As DataTable = _InterfazMasiva.GenerarTablaEncabezado_BoletaLocal()

            'Encabezado
            Dim _NewDrEncabezado As DataRow
            _NewDrEncabezado = _DtEncabezado.NewRow()
            _NewDrEncabezado("Emp_Id") = _InterfazMasiva.ColsOrden.Emp_Id
            _NewDrEncabezado("Suc_Id") = _InterfazMasiva.ColsOrden.Suc_Id
            _NewDrEncabezado("Bodega_Id") = _InterfazMasiva.ColsOrden.Bodega_Id
            ' A placeholder of 0; the real id is read from oBoleta.Col after Insert.
            _NewDrEncabezado("Boleta_Id") = 0
            _NewDrEncabezado("Orden_Id") = _InterfazMasiva.ColsOrden.Orden_Id
            _NewDrEncabezado("Prov_Id") = _InterfazMasiva.ColsOrden.Prov_Id
            _NewDrEncabezado("Agencia_Id") = 1
            _NewDrEncabezado("Usuario_Id") = _Interfaz.UsuarioDefault
            _NewDrEncabezado("Boleta_Fecha") = Now
            _NewDrEncabezado("Boleta_Estado") = "GU"
            ' These date and user placeholders stay until the application block below replaces
            ' them.
            _NewDrEncabezado("Boleta_Fecha_Aplica") = CDate("1900-01-01") 'NEW_BOLETA_APLICACION
            _NewDrEncabezado("Boleta_Usuario_Aplica") = 0 'NEW_BOLETA_APLICACION
            _NewDrEncabezado("Boleta_Fecha_Calculo") = CDate("1900-01-01")
            _NewDrEncabezado("Boleta_Usuario_Calculo") = 0
            _NewDrEncabezado("Boleta_CEDI") = False
            _NewDrEncabezado("Pedido_Id") = 0

            _DtEncabezado.Rows.Add(_NewDrEncabezado)

#End Region

#Region "Crear Detalle"

            Dim _DtDetalle As DataTable = _InterfazMasiva.GenerarTablaDetalle_BoletaLocal               'New_BoletaLocal
            Dim _DtDetalleDescuentos As DataTable = _InterfazMasiva.GenerarTablaDetalleDescuento_BoletaLocal
            Dim _DtDetalleImpuestos As DataTable = _InterfazMasiva.GenerarTablaDetalleImpuesto_BoletaLocal

#End Region

            With _Ds

                .Tables.Add(_DtEncabezado)
                .Tables.Add(_DtDetalle)
                .Tables.Add(_DtDetalleDescuentos)
                .Tables.Add(_DtDetalleImpuestos)

                ' Marks the bare header row unchanged before the order data is loaded into it.
                .AcceptChanges()

            End With

#End Region

            Dim _DsResult As DataSet = Nothing

            ' The header table added to _Ds is the same DataTable object, so ConsultarOrdenLocal's
            ' writes of Prov_Id and Prov_Distribuye land in _NewDrEncabezado. The later read of
            ' Prov_Id therefore returns the local order's provider.
            If Not ConsultarOrdenLocal(_InterfazMasiva, _DsResult, _Ds) Then Throw New Exception(_MsgError)

            ' Adds the detail, tax and discount rows and writes the header totals; a False result
            ' throws with _MsgError.
            If Not Cargar_Detalle_Orden(_DsResult, _Ds) Then Throw New Exception(_MsgError)

            _Ds.AcceptChanges()

            _MsgError = String.Empty

            Dim oBoleta = New WELVAVEX.Inventario.TBoletaLocal(_Transaccion.Conexion)

            oBoleta.Data = _Ds

            If Not oBoleta.Insert Then Throw New Exception(oBoleta.MSG_Error)

            ' The id assigned by Insert goes to ColsBoletaLocal for the caller, and it is written
            ' back into the header row before calculating.
            Dim _Boleta_Id As Integer = CInt(oBoleta.Col.Boleta_Id)

            _InterfazMasiva.ColsBoletaLocal.Boleta_Id = _Boleta_Id

#Region "Aplicación de boleta"

            ' Replaces the placeholder apply and calculation values with the current time and the
            ' default user.
            oBoleta.Data.Tables("Encabezado").Rows(0)("Boleta_Fecha_Aplica") = Now                      'NEW_BOLETA_APLICACION
            oBoleta.Data.Tables("Encabezado").Rows(0)("Boleta_Usuario_Aplica") = _Interfaz.UsuarioDefault 'NEW_BOLETA_APLICACION
            oBoleta.Data.Tables("Encabezado").Rows(0)("Boleta_Fecha_Calculo") = Now
            oBoleta.Data.Tables("Encabezado").Rows(0)("Boleta_Usuario_Calculo") = _Interfaz.UsuarioDefault 'NEW_BOLETA_APLICACION
            oBoleta.Data.Tables("Encabezado").Rows(0)("Boleta_Id") = _Boleta_Id

            oBoleta.Data.AcceptChanges()

            With oBoleta
                .Col.Orden_Id = CLng(_NewDrEncabezado("Orden_Id"))
                .Col.Prov_Id = CInt(_NewDrEncabezado("Prov_Id"))
                .Col.Agencia_Id = CInt(_NewDrEncabezado("Agencia_Id"))
                .Col.Usuario_Calculo = CInt(_NewDrEncabezado("Boleta_Usuario_Calculo"))

                ' Calcular runs before Aplicar. A failure in either throws the slip's message, and
                ' the insert already made is not undone in this method.
                If Not .Calcular() Then Throw New Exception(oBoleta.MSG_Error)
                If Not .Aplicar(False) Then Throw New Exception(oBoleta.MSG_Error)

            End With

#End Region

            _MsgError = String.Empty

            Creacion_Boleta_Local_X_Interfaz = True

        Catch ex As Exception
            _MsgError = ex.Message
            Creacion_Boleta_Local_X_Interfaz = False
        End Try

    End Function

    ''' <summary>
    ''' Loads the local order's count data and accepts it only when every check holds: no Errores
    ''' rows, a non-empty Detalle, a non-zero Pendiente in the first Transito row, header state AP
    ''' or RE, and a provider that either does not distribute or has Orden_Contador 0. On success it
    ''' copies the provider into the slip header.
    ''' </summary>
    Private Function ConsultarOrdenLocal(ByVal pInterfazMasiva As TCediInterfazMasiva, ByRef pDsResult As DataSet, ByRef pDsBoleta As DataSet) As Boolean

        Dim oOrdenLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)

        oOrdenLocal.Col.Emp_Id = pInterfazMasiva.ColsOrden.Emp_Id
        oOrdenLocal.Col.Suc_Id = pInterfazMasiva.ColsOrden.Suc_Id
        oOrdenLocal.Col.Bodega_Id = pInterfazMasiva.ColsOrden.Bodega_Id
        oOrdenLocal.Col.Orden_Id = pInterfazMasiva.ColsOrden.Orden_Id

        ' When ListOrdenConteoInterfaz fails, the order's own error message is passed up through
        ' _MsgError.
        If oOrdenLocal.ListOrdenConteoInterfaz() Then
            pDsResult = oOrdenLocal.Data
        Else
            _MsgError = oOrdenLocal.MSG_Error
            Return False
        End If

        oOrdenLocal = Nothing

        If IsNothing(pDsResult) Then
            _MsgError = "Hubo un problema al obtener el conteo de la orden= " & pInterfazMasiva.ColsOrden.Orden_Id
            Return False
        ElseIf (pDsResult.Tables.Contains("Errores") AndAlso pDsResult.Tables("Errores").Rows.Count > 0) Then
            _MsgError = "No existe un conteo asociado a la orden = " & pInterfazMasiva.ColsOrden.Orden_Id
            Return False
        End If

        ' These two returns leave _MsgError unchanged, so the caller throws with whatever message
        ' it already held.
        If (IsNothing(pDsResult.Tables("Detalle"))) Then
            Return False
        ElseIf pDsResult.Tables("Detalle").Rows.Count <= 0 Then
            Return False
        End If

        If pDsResult.Tables.Contains("Transito") Then

            If pDsResult.Tables("Transito").Rows.Count > 0 Then

                ' A Pendiente of 0 means nothing is pending in transit. The empty Then branch lets
                ' any non-zero value continue to the header checks.
                If Not pDsResult.Tables("Transito").Rows(0)("Pendiente") = 0 Then

                Else
                    _MsgError = "No existen tránsitos pendientes para la orden " & pInterfazMasiva.ColsOrden.Orden_Id
                    Return False
                End If
            Else
                _MsgError = "No se logró determinar los tránsitos pendientes de la orden " & pInterfazMasiva.ColsOrden.Orden_Id & ", verifique."
                Return False
            End If
        Else
            _MsgError = "No se logró determinar los tránsitos pendientes de la orden " & pInterfazMasiva.ColsOrden.Orden_Id & ", verifique."
            Return False
        End If

        If Not IsNothing(pDsResult) Then
            If (pDsResult.DataSetName <> "Errores") Then
                If pDsResult.Tables("Encabezado").Rows.Count > 0 Then
                    With pDsResult.Tables("Encabezado").Rows(0)
                        If .Item("Orden_Estado") = "AP" Or .Item("Orden_Estado") = "RE" Then
                            ' For example, a distributing provider with Orden_Contador 2 is
                            ' rejected as already applied as pending distribution, while one with
                            ' Orden_Contador 0 passes.
                            If CBool(.Item("Prov_distribuye")) = False Or
                            (CBool(.Item("Prov_distribuye")) = True And .Item("Orden_Contador") = 0) Then
                                pDsBoleta.Tables("Encabezado").Rows(0)("Prov_Id") = .Item("Prov_Id")
                                ' Prov_Distribuye is read from the first table of the result, not
                                ' by name.
                                pDsBoleta.Tables("Encabezado").Rows(0)("Prov_Distribuye") = pDsResult.Tables(0).Rows(0)("Prov_distribuye")
                                Return True
                            Else
                                _MsgError = "La orden con el Código = " & pInterfazMasiva.ColsOrden.Orden_Id & " Ya fue aplicada como PENDIENTE DISTRIBUCION, no puede ser utilizada"
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    End With
                Else
                    Return False 'No esta encontrando encabezado 
                End If
            Else
                Return False
            End If
        Else
            _MsgError = "La orden con el Código = " & pInterfazMasiva.ColsOrden.Orden_Id & " Ya fue Recibida"
            Return False
        End If

    End Function

    ''' <summary>
    ''' For each detail row of the local order, looks up the article with TBoletaLocal.Scaneo and
    ''' adds a slip detail row with its taxes and discounts. It also accumulates the header totals.
    ''' Articles for which Scaneo returns False are skipped without any message.
    ''' </summary>
    Private Function Cargar_Detalle_Orden(ByVal pDsResult As DataSet, ByRef pDsBoleta As DataSet) As Boolean

        Try
            ' A single TBoletaLocal is reused for every article. Its Data, Col and Cols are
            ' replaced on each pass so that values from the previous article do not carry over.
            Dim oBoleta_Local = New WELVAVEX.Inventario.TBoletaLocal(_Transaccion.Conexion)
            Dim BSubtotal As Double = 0, BPorc_Descuento As Double = 0, Bimpuesto As Double = 0
            Dim Bgasto As Double = 0, BBonificacion_Monto As Double = 0
            For Each OBolDet As DataRow In pDsResult.Tables("Detalle").Rows

                oBoleta_Local.Data = New DataSet
                oBoleta_Local.Col = New TRegBoletaLocal
                oBoleta_Local.Cols = New TRegBoletaLocalDetalle
                Dim Bdet As TRegBoletaLocalDetalle = Nothing

                With oBoleta_Local.Col
                    .Emp_Id = pDsBoleta.Tables("Encabezado").Rows(0)("Emp_Id")
                    .Suc_Id = pDsBoleta.Tables("Encabezado").Rows(0)("Suc_Id")
                    .Orden_Id = pDsBoleta.Tables("Encabezado").Rows(0)("Orden_Id")
                    .Prov_Id = pDsBoleta.Tables("Encabezado").Rows(0)("Prov_Id")
                    .Agencia_Id = pDsBoleta.Tables("Encabezado").Rows(0)("Agencia_Id")
                    oBoleta_Local.Cols.Articulo_Id = CStr(OBolDet("Articulo_Id"))
                    If oBoleta_Local.Scaneo() Then
                        Bdet = oBoleta_Local.Cols
                    End If
                End With
                If Not IsNothing(Bdet) Then

                    Dim rowD As DataRow = pDsBoleta.Tables("Detalle").NewRow
                    rowD("Detalle_Num_Factura") = CDbl(OBolDet("Detalle_Factura"))
                    rowD("Detalle_Art_Nombre") = Bdet.Art_Nombre
                    rowD("Detalle_Tipo_Linea") = Bdet.Tipo_Linea
                    rowD("Articulo_Id") = Bdet.Articulo_Id
                    rowD("Detalle_Fecha") = Now
                    rowD("Detalle_Transito") = Bdet.Transito
                    rowD("Detalle_Bulto") = 1
                    ' The outstanding quantity is Detalle_Cantidad minus Recibido minus Cancelado,
                    ' for example 100 − 30 − 10 = 60. The entry quantity below gets the same
                    ' value, while the invoiced and scanned quantities take the counted quantity.
                    rowD("Detalle_Cantidad_Pedida") = CDbl(OBolDet("Detalle_Cantidad")) - CDbl(OBolDet("Detalle_Recibido")) - CDbl(OBolDet("Detalle_Cancelado"))
                    rowD("Detalle_Cantidad_Entrada") = CDbl(OBolDet("Detalle_Cantidad")) - CDbl(OBolDet("Detalle_Recibido")) - CDbl(OBolDet("Detalle_Cancelado"))
                    rowD("Detalle_Cantidad_Facturada") = CDbl(OBolDet("Cantidad_Recibida_Conteo"))
                    rowD("Detalle_Cantidad_Scaneo") = CDbl(OBolDet("Cantidad_Recibida_Conteo"))
                    rowD("Detalle_Bonificacion") = CDbl(OBolDet("Cantidad_Bonificada_Conteo"))
                    rowD("Detalle_Costo_Bruto") = CDbl(OBolDet("Detalle_Costo"))
                    rowD("Detalle_Costo_Neto") = Bdet.Costo_Neto
                    rowD("Detalle_Porc_Impuesto") = Bdet.Porc_Impuesto
                    rowD("Detalle_Porc_Pronto_Pago") = Bdet.Porc_ProntoPago
                    rowD("Detalle_Pronto_Pago") = Bdet.ProntoPago
                    rowD("Detalle_Impuesto") = Bdet.Impuesto
                    rowD("Detalle_Impuesto_Orden") = Bdet.Impuesto_Orden
                    rowD("Detalle_SubTotal_Bruto") = Bdet.SubTotal_Bruto
                    rowD("Detalle_SubTotal_Neto") = Bdet.SubTotal_Neto
                    rowD("Detalle_Gasto") = Bdet.Gasto
                    rowD("Detalle_Gasto_Externo") = Bdet.Gasto_Externo
                    rowD("Detalle_Total") = Bdet.Total
                    rowD("Detalle_Bonificacion_Monto") = OBolDet("Detalle_Bonificacion_Monto")
                    rowD("Detalle_Costo_Promedio_Inv") = Bdet.Costo_Promedio_Inv
                    rowD("Detalle_Ultimo_Costo_Inv") = Bdet.Ultimo_Costo_Inv
                    rowD("Detalle_Factor_Unidades") = Bdet.Factor_Unidades
                    rowD("Detalle_Pedido_Esp") = Bdet.Pedido_Especial
                    rowD("Detalle_Bonifica_CalcIV") = Bdet.Bonifica_CalcIV
                    rowD("Detalle_Bonifica_AfectaCosto") = False
                    rowD("Detalle_Costo_Bruto_Orden") = Bdet.Costo_Bruto_Orden
                    rowD("Detalle_Descuento_Orden") = Bdet.Descuento_Orden
                    rowD("Detalle_Impuesto_Orden") = Bdet.Impuesto_Orden

                    ' InsertAt 0 puts each new row first, so the slip detail ends up in reverse
                    ' order of the result. rowD is still updated below through its reference.
                    pDsBoleta.Tables("Detalle").Rows.InsertAt(rowD, 0)

                    ' The return value is ignored, so a failure there does not stop the slip.
                    Cargar_Impuestos_Orden(pDsResult, pDsBoleta, CStr(OBolDet("Articulo_Id")))

                    Dim Detalle_Porc_Descuento As Double = 0
                    Cargar_Descuentos_Orden(pDsResult, pDsBoleta, CStr(OBolDet("Articulo_Id")), Detalle_Porc_Descuento)

                    ' This counts discount rows of all articles loaded so far. When there are
                    ' none, the accumulated percentage is 0 in any case.
                    If pDsBoleta.Tables("Descuentos").Rows.Count > 0 Then
                        rowD("Detalle_Porc_Descuento") = Detalle_Porc_Descuento
                    Else
                        rowD("Detalle_Porc_Descuento") = 0
                    End If

                    ' Per-unit discount is Costo_Bruto × percentage / 100, trimmed to at most four
                    ' decimals by "0.####". For example, 12.5 at 15% gives 1.875. It uses the
                    ' scanned article's Costo_Bruto, while the subtotal uses the order cost.
                    rowD("Detalle_Descuento") = CDbl(Format(((Bdet.Costo_Bruto * rowD("Detalle_Porc_Descuento")) / 100), "0.####"))
                    BSubtotal = BSubtotal + (rowD("Detalle_Costo_Bruto") * rowD("Detalle_Cantidad_Scaneo"))
                    BPorc_Descuento += rowD("Detalle_Descuento") * rowD("Detalle_Cantidad_Scaneo")
                    ' When Bonifica_CalcIV is set, the bonus units are also taxed. For example, a
                    ' tax of 1.3 with 5 scanned and 1 bonus unit adds 7.8 instead of 6.5.
                    If rowD("Detalle_Bonifica_CalcIV") Then
                        Bimpuesto = Bimpuesto + (rowD("Detalle_Impuesto") * (rowD("Detalle_Cantidad_Scaneo") + rowD("Detalle_Bonificacion")))
                    Else
                        Bimpuesto = Bimpuesto + (rowD("Detalle_Impuesto") * rowD("Detalle_Cantidad_Scaneo"))
                    End If
                    Bgasto = Bgasto + (rowD("Detalle_Gasto") * rowD("Detalle_Cantidad_Scaneo"))
                    BBonificacion_Monto += rowD("Detalle_Bonificacion_Monto") * rowD("Detalle_Cantidad_Scaneo")

                End If
            Next
            With pDsBoleta.Tables("Encabezado").Rows(0)
                .Item("Boleta_Subtotal") = BSubtotal
                .Item("Boleta_Descuento") = BPorc_Descuento
                .Item("Boleta_Impuesto") = Bimpuesto
                .Item("Boleta_Gasto") = Bgasto
                .Item("Boleta_Gasto_Externo") = 0
                .Item("Boleta_Gasto_Externo_Prorrateo") = False
                ' Worked example: subtotal 50, discount 2.5, tax 7.8 and expense 0 give a total of
                ' 55.3. The bonus amount is not subtracted.
                .Item("Boleta_Total") = (BSubtotal - BPorc_Descuento + Bimpuesto + Bgasto)
                .Item("Boleta_Bonificacion_Monto") = BBonificacion_Monto
            End With
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies every discount row of one article from the local order into the slip's Descuentos
    ''' table, numbering Detalle_Id from 1 for each article. It adds to the ByRef percentage only
    ''' rows with a positive amount: 10% and 5% with amounts add 15, while a 3% row with amount 0 is
    ''' copied but not added.
    ''' </summary>
    Private Function Cargar_Descuentos_Orden(ByVal pDsResult As DataSet, ByRef pDsBoleta As DataSet, ByVal pArt_Id As String, ByRef Detalle_Porc_Descuento As Double) As Boolean

        Try

            Dim filterDsDesc As New DataView(pDsResult.Tables("Descuentos"))
            filterDsDesc.RowFilter = "Articulo_Id = '" & pArt_Id & "'"
            Dim contador As Integer = 1
            For Each desc As DataRow In filterDsDesc.ToTable().Copy().Rows
                If desc("Detalle_Monto") > 0 Then
                    Detalle_Porc_Descuento += desc("Detalle_Porcentaje")
                End If
                Dim rowDesc As DataRow = pDsBoleta.Tables("Descuentos").NewRow
                rowDesc("Detalle_Id") = contador
                rowDesc("Articulo_Id") = desc("Articulo_Id")
                rowDesc("Id") = desc("Id")
                rowDesc("Nombre") = desc("Nombre")
                rowDesc("Detalle_Porcentaje") = desc("Detalle_Porcentaje")
                rowDesc("Detalle_Monto") = desc("Detalle_Monto")
                pDsBoleta.Tables("Descuentos").Rows.Add(rowDesc)
                contador += 1
            Next

            Return True

        Catch ex As Exception
            ' On error the accumulated percentage is reset to 0 and False is returned without a
            ' message. Rows already appended to Descuentos remain.
            Detalle_Porc_Descuento = 0
            Return False
        End Try
    End Function

#End Region

End Class
