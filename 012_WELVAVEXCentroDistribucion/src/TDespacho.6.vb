' Turns the loaded dispatch or prefactura lines in _Data into one or more invoices and offers two
' queries over a prefactura's per-article Impuestos rows. Facturar sets up the process, reads the
' coupon count and web-order status, and checks the electronic-invoice service when the branch
' uses it. It then loads the prefactura and the receptor and walks every row. Each row adds to the
' current header, and a header is handed to CreaFactura once it holds the configured number of
' lines or the rows run out. State is shared through class fields such as _Data, _Cols, _Caja,
' _Cliente, _PreFactura and _Factura.
#Region "Imports"
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.FacturacionElectronica.WCF_FE
Imports Newtonsoft.Json
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Catalogos
Imports System.ServiceModel
#End Region

Partial Public Class TDespacho
    Inherits TManagerTable

#Region "Properties"

    'WS de FE

#End Region

#Region "Functions-Public"

    ''' <summary>
    ''' Returns True only after every invoice is created and the queue entry is updated. Any
    ''' exception, including the deliberate ones thrown after a helper fails, is caught at the end,
    ''' logged with Save_Msg and copied to _MsgError, and then the method returns False.
    ''' </summary>
    Public Function Facturar(ByVal pCaja_id As Integer, ByVal pPreFactura_id As Long,
                              ByVal pTipoDoc As Integer, ByVal pSubDoc As Integer,
                              ByVal pUsuario_id As Integer, ByVal pFormaPago As DataSet,
                              ByVal pConsecutivo As Double, ByVal pNombreCliente As String,
                              ByVal pRedondeo As Double, ByVal pCambioEfec As Double,
                              ByVal pTienePermisoSuperarLimiteCredito As Boolean) As Boolean

        Try
            InicializarProcesoFact(pCaja_id, pTipoDoc, pSubDoc, pUsuario_id, pNombreCliente)

            Dim Detalle As DataRow
            Dim No_facturas As Integer
            Dim Num_fact_actual As Integer = 0
            Dim Fact_Encabezado As DataRow = Nothing
            Dim Art_Detalle As DataRow = Nothing
            Dim Porc_Des_PreFac As Double = 0
            Dim Entroencabezado As Boolean = False
            ' Starting Lineasrestantes equal to LineasxFactura is what makes the first row open a
            ' header. In cut mode both hold Cant_Lineas_Fact, and in non-cut mode both are reset
            ' to the row count below.
            Dim Lineasrestantes As Integer = _ParamEmpresa.Param.Cant_Lineas_Fact
            Dim LineasxFactura As Integer = 0
            Dim Query_Prefac_pedido As New TQuery(_Transaccion.Conexion)
            Dim NotaEncabezado As String = ""
            Dim NotaPie As String = ""
            'Variables para pedidos web
            Dim Estatus_id As Integer = 0
            Dim SubEstatus_id As Integer = 0
            Dim EstatusDevolucion_id As Integer = 0
            Dim Motivo_id As Integer = 0
            'DataTable
            Dim Impuestos As DataTable = Nothing
            Dim Servicio As DataTable = Nothing
            Dim Servicio_Impuesto As DataTable = Nothing

            Dim Cupones_Acumulados As Integer = 0

            ' The coupon count is read before anything else is validated. It is later given only
            ' to the first header built.
            If Not Prefacura_Cupones_Acumulados(pPreFactura_id, Cupones_Acumulados) Then
                Throw New Exception(_MsgError)
            End If

            'Validar si es pedido web
            Prefacura_Asociada_PedidoWeb(pPreFactura_id, Estatus_id, EstatusDevolucion_id, SubEstatus_id, Motivo_id)


            ' validar que el web servies este funcionandoF.E
            If _ParamSucursal.Param.Sucursal_Genera_FE Then
                ' Only branches that generate electronic invoices need a live connection and a
                ' successful Beat. Without one the whole call fails before any invoice is built.
                If Not WCFConexion() Then
                    Throw New Exception("No se pudo conectar con Factura Electrónica. " + _MsgError)
                Else
                    'Verifica si el webservice puede comunicarse con el server de la FE
                    Try
                        If Not _feClient.Beat() Then
                            Throw New Exception("No se ha podido tener validar la comunicación ")
                        End If
                    Catch wex As Exception
                        ' The wrong-URL case is reported with its own "Controlado:" message. Any
                        ' other Beat failure becomes a generic message, which the outer Catch
                        ' stores in _MsgError.
                        If wex.Message.Contains("incorrect address or SOAP action") Then
                            Throw New Exception("Controlado: La URL parametrizada para la interfaz de factura electrónica es incorrecta.")
                        Else
                            Throw New Exception("Error al hacer beat con WS F.E")
                        End If

                    End Try
                End If
            End If


            ' Prefactura orders load the prefactura by company, CEDI and id, and take its
            ' Impuestos, Servicio and Servicio_Impuesto tables. For other order types Impuestos
            ' stays Nothing here and is taken from _Factura for each line inside the loop.
            If _Cols.Tipo = Tipo_Pedido.Prefactura Then

                'Determina los servicios en servicios de la prefactura
                _PreFactura.Col.Emp_Id = _Cols.Emp_Id
                _PreFactura.Col.Suc_Id = _Cols.CEDI_Id
                _PreFactura.Col.Prefactura_Id = pPreFactura_id
                If Not _PreFactura.ListKey() Then
                    Throw New Exception("Error al cargar la prefactura")
                End If
                Impuestos = _PreFactura.Data.Tables("Impuestos")
                Servicio = _PreFactura.Data.Tables("Servicio")
                Servicio_Impuesto = _PreFactura.Data.Tables("Servicio_Impuesto")

                _Caja.Col.Vendedor_Id = _PreFactura.Col.Vendedor_Id
                _Cliente.Col.Cedula = _PreFactura.Col.Identificacion_Id

                NotaEncabezado = _PreFactura.Col.NotaEncabezado
                NotaPie = _PreFactura.Col.NotaPie
                Dim Observacion As String = _PreFactura.Col.Observacion

                ' A non-empty name passed by the caller overrides the client name stored on the
                ' prefactura.
                If pNombreCliente <> "" Then
                    _Cliente.Col.Nombre = pNombreCliente
                Else
                    _Cliente.Col.Nombre = _PreFactura.Col.Cliente
                End If

                Porc_Des_PreFac = _PreFactura.Col.Porc_Descuento
                'Carga los servicios de PL
                If Not Determina_Art_PreFactura_Servicios(Query_Prefac_pedido) Then
                    Throw New Exception("Error al cargar los servicios")
                End If
            Else
                ' Only prefacturas carry a header discount percentage; every other order type uses
                ' 0.
                Porc_Des_PreFac = 0
            End If

            If _ParamSucursal.Param.Sucursal_Genera_FE Then
                'Consulta el receptor en la FE
                _FEReceptor = JsonConvert.DeserializeObject(Of WELVAVEX.FacturacionElectronica.Receptor)(_feClient.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, _Cliente.Col.Cedula, False))
                If _FEReceptor.Id = 0 Then
                    _FEReceptor = JsonConvert.DeserializeObject(Of WELVAVEX.FacturacionElectronica.Receptor)(_feClient.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, _Cliente.Col.Cedula, True))
                End If

                ' The identification type is resolved only for a receptor that was found, meaning
                ' its Id is above 0. If no list item matches, _FETipoIdentificacion keeps whatever
                ' value it already had.
                If _FEReceptor.Id > 0 Then

                    'Recupera el tipo identificacion al que pertenece el receptor
                    Dim ListaTipoIdentificacion = _
                                JsonConvert.DeserializeObject(Of List(Of WELVAVEX.FacturacionElectronica.TipoIdentificacion))(_feClient.TipoIdentificacion_Lista())
                    If Not IsNothing(ListaTipoIdentificacion) Then
                        For Each item As WELVAVEX.FacturacionElectronica.TipoIdentificacion In ListaTipoIdentificacion
                            ' The loop does not stop at a match, so when several items share the
                            ' format id, the last one wins.
                            If item.Tipo_Formato_id = _FEReceptor.Identificacion_Formato Then
                                _FETipoIdentificacion = item
                            End If
                        Next
                    End If

                End If
            End If

            'SI no hay errores en consulta de pedidos / prefacturas
            If _Data.Tables(0).Rows.Count > 0 Then
                'Carga las cantidades en el _Data de TdespachoDetalle
                If Not _ParamEmpresa.Param.CEDI_Corte_Fact Then
                    ' Without cutting, everything goes on one invoice, so both counters equal the
                    ' row count. For example, 7 rows give one header opened at row 1 and closed
                    ' inside the loop at row 7.
                    No_facturas = 1
                    Lineasrestantes = _Data.Tables(0).Rows.Count
                    LineasxFactura = _Data.Tables(0).Rows.Count
                Else
                    ' With cutting, the invoice count is rounded up. For example, 25 rows at 10
                    ' lines per invoice gives Ceiling(2.5) = 3. Headers open at rows 1, 11 and 21,
                    ' invoices are created at rows 10 and 20, and the 5-line remainder is created
                    ' after the loop.
                    No_facturas = Math.Ceiling(_Data.Tables(0).Rows.Count / _ParamEmpresa.Param.Cant_Lineas_Fact)
                    LineasxFactura = _ParamEmpresa.Param.Cant_Lineas_Fact
                End If

                '/ en caso de numeros de facturas
                verificarNumerosFactura(No_facturas)

                Dim Contador As Integer = 0

                'Verifica si no se puesde facturar los servicios en los detalles
                For Each Detalle In _Data.Tables(0).Rows

                    ' A new header starts when the previous one has just been closed, or on the
                    ' first row. The caja invoice counter is advanced once per header.
                    If Lineasrestantes = LineasxFactura Then

                        _Caja.Col.Factura = _Caja.Col.Factura + 1

                        ' The IIf passes the accumulated coupons only while Num_fact_actual is
                        ' still 0, so they land on the first header alone.
                        Fact_Encabezado = Inicializar_Fact_Encabezado(pUsuario_id, Porc_Des_PreFac, pPreFactura_id, pRedondeo, pCambioEfec, NotaEncabezado, NotaPie, IIf(Num_fact_actual = 0, Cupones_Acumulados, 0))

                        Lineasrestantes = 0
                        Entroencabezado = True

                        Num_fact_actual += 1

                    End If

                    'Determinar si la factura tiene exoneracion
                    If Not IsNothing(Fact_Encabezado) Then
                        ' Once a header shows an exoneration type, both exoneration fields are
                        ' set. Nothing in this method clears them, so later headers in the same
                        ' call keep the flag.
                        If Fact_Encabezado("Factura_Exonera_Tipo").ToString.Trim <> "" Then
                            _FacturaExonerada = True
                            _PorcExoneracion = CDbl(Fact_Encabezado("Factura_Exonera_Porcentaje"))
                        End If
                    End If


                    'Obtiene los datos del articulo del detalle
                    If _Cols.Tipo <> Tipo_Pedido.Prefactura Then
                        ' Scanned orders price the line from the scan. Prefactura orders price it
                        ' from the prefactura detail against the current header.
                        Art_Detalle = Determina_Art_Scaneo(Detalle("Articulo_id"), Detalle("Cantidad"))
                        Impuestos = _Factura.Impuestos
                    Else
                        Art_Detalle = Determina_Art_PreFactura(Fact_Encabezado, Detalle("Articulo_id"), Detalle("Detalle_id"), Detalle("Cantidad"))
                    End If

                    'Control de Lotes 
                    If Not Determina_Lotes_Facturables(Detalle("Articulo_id")) Then
                        Throw New Exception("Error, Problemas al validar lotes " + _MsgError)
                    End If

                    If Fact_Encabezado Is Nothing Then
                        Throw New Exception("Error, Encabezado de documento es nothing " + _MsgError)
                    End If

                    If Art_Detalle Is Nothing Then
                        Throw New Exception("Error, Detalle de documento es nothing " + _MsgError)
                    End If

                    ' Every amount on Art_Detalle is per unit and is multiplied by the line
                    ' quantity. For example, price 100, discount 10, tax 11.7, gasto 0 and
                    ' quantity 2 add 200 to Subtotal, 20 to Descuento, 23.4 to Impuesto and 213.4
                    ' to Total.
                    Fact_Encabezado("Articulos") += 1
                    Fact_Encabezado("Costo") += Art_Detalle("Costo_Unitario") * Detalle("Cantidad")
                    Fact_Encabezado("Costo_Dolar") += Art_Detalle("Costo_Unitario_Dolar") * Detalle("Cantidad")

                    'Si el articulo es afecto
                    'Coloca el saldo como credito disponible
                    If Not IsNothing(Impuestos) Then
                        Dim r() As DataRow = Nothing
                        ' A line counts as gravado only when the Impuestos table has a row for its
                        ' Articulo_Id. If the table is missing or has no match, the amounts go to
                        ' the Exento fields instead. In the example above, a match adds 180 to
                        ' Gravado and 200 to Gravado_Bruto.
                        r = Impuestos.Select("Articulo_Id = '" & Art_Detalle("Articulo_Id") & "'")

                        If Not IsNothing(r) Then
                            If r.Length > 0 Then
                                Fact_Encabezado("Gravado") += (Art_Detalle("Precio_Unitario") - Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                                Fact_Encabezado("Gravado_Bruto") += (Art_Detalle("Precio_Unitario")) * Detalle("Cantidad")
                                Fact_Encabezado("Descuento_Gravado") += (Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                            Else
                                Fact_Encabezado("Exento_Bruto") += (Art_Detalle("Precio_Unitario")) * Detalle("Cantidad")
                                Fact_Encabezado("Exento") += (Art_Detalle("Precio_Unitario") - Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                                Fact_Encabezado("Descuento_Exento") += (Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                            End If
                        Else
                            Fact_Encabezado("Exento_Bruto") += (Art_Detalle("Precio_Unitario")) * Detalle("Cantidad")
                            Fact_Encabezado("Exento") += (Art_Detalle("Precio_Unitario") - Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                            Fact_Encabezado("Descuento_Exento") += (Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                        End If
                    Else
                        Fact_Encabezado("Exento_Bruto") += (Art_Detalle("Precio_Unitario")) * Detalle("Cantidad")
                        Fact_Encabezado("Exento") += (Art_Detalle("Precio_Unitario") - Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                        Fact_Encabezado("Descuento_Exento") += (Art_Detalle("Descuento_Monto")) * Detalle("Cantidad")
                    End If

                    Fact_Encabezado("Descuento") += Art_Detalle("Descuento_Monto") * Detalle("Cantidad")
                    Fact_Encabezado("Impuesto") += Art_Detalle("Impuesto_Monto") * Detalle("Cantidad")
                    Fact_Encabezado("Gasto") += Art_Detalle("Gasto_Monto") * Detalle("Cantidad")
                    Fact_Encabezado("Subtotal") += Art_Detalle("Precio_Unitario") * Detalle("Cantidad")
                    Fact_Encabezado("Total") += (Art_Detalle("Precio_Unitario") * Detalle("Cantidad")) + (Art_Detalle("Impuesto_Monto") * Detalle("Cantidad")) - (Art_Detalle("Descuento_Monto") * Detalle("Cantidad")) + (Art_Detalle("Gasto_Monto") * Detalle("Cantidad"))

                    ' Saldo is overwritten with the running Total after every line, so it ends up
                    ' equal to the header total.
                    Fact_Encabezado("Saldo") = Fact_Encabezado("Total")

                    Inserta_Fact_Act_Subpedido(Detalle("Articulo_id"), Detalle("SubPedido_id"))

                    If _Cols.Tipo = Tipo_Pedido.BoletaFactura Or _Cols.Tipo = Tipo_Pedido.Pedido Then
                        ' These calls pass the header's running totals so far, not the amounts of
                        ' this single line.
                        ActualizaBoletaFacturaCedi(Detalle("SubPedido_id"), Fact_Encabezado("Subtotal"), Fact_Encabezado("Descuento"), Fact_Encabezado("Impuesto"), Fact_Encabezado("Total"))
                    End If

                    Lineasrestantes += 1

                    ' The header is full, so it is closed. Contador counts the invoices closed
                    ' inside the loop, which lets the coupon and Patrocinador logic tell the first
                    ' invoice from the later ones.
                    If Lineasrestantes = LineasxFactura Then

                        Contador += 1
                        If _Cols.Tipo = Tipo_Pedido.Prefactura Then
                            ' Services are distributed using the total invoice count and the
                            ' current index. This runs before the credit check and CreaFactura, so
                            ' both see the header after distribution.
                            Distribuir_Servicios_Prefactura(Servicio, Servicio_Impuesto, No_facturas, Num_fact_actual, Fact_Encabezado)
                        End If


                        ' For document 4 without override permission, the available credit is
                        ' Credito_Limite minus Credito_Saldo. For example, a limit of 1000, a
                        ' saldo of 900 and a header total of 150 gives 100 < 150, so the call
                        ' fails with the fixed ERROR:CLIENTESINSALDO message.
                        If _Subdocumento.Col.Doc_Id = 4 And Not pTienePermisoSuperarLimiteCredito Then
                            If ((_Cliente.Col.Credito_Limite - _Cliente.Col.Credito_Saldo) < Fact_Encabezado("Total")) Then 'Si quiere dar credito, pero no tiene saldo le cancelo el documento
                                Throw New Exception("ERROR:CLIENTESINSALDO")
                            End If
                        End If

                        ' Coupons are attached only with the first invoice. Later invoices drop
                        ' the Patrocinador table so CreaFactura does not record it again.
                        If (Contador = 1) Then
                            Agregar_Prefactura_Cupones(pPreFactura_id, pTipoDoc)
                        Else
                            'Se eliminan del DataTable para evitar que se 
                            'dupliquen al crear la factura
                            If (_Factura.Data.Tables.Contains("Patrocinador")) Then
                                _Factura.Data.Tables.Remove(_Factura.Data.Tables("Patrocinador"))
                            End If
                        End If

                        ' The last argument is True only for the final invoice. Invoices closed
                        ' inside the loop pass an empty client name, while the remainder invoice
                        ' after the loop passes pNombreCliente.
                        If Not CreaFactura(pFormaPago, pPreFactura_id, "", No_facturas = Num_fact_actual) Then
                            Throw New Exception(_MsgError)
                        End If

                        ' The status log is written once, after the final invoice, and only for
                        ' prefacturas linked to a web order (Estatus_id > 0). It records the
                        ' current caja invoice number.
                        If No_facturas = Num_fact_actual AndAlso Estatus_id > 0 Then
                            If Not Insertar_Bitacora_Estatus(pPreFactura_id, Estatus_id, SubEstatus_id, EstatusDevolucion_id, Motivo_id, _Caja.Col.Caja_Id, _Caja.Col.Factura, pUsuario_id) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If

                        ' Clearing the flag tells the block after the loop that no header is left
                        ' open.
                        Entroencabezado = False

                    End If

                Next

                ' This block handles a header that was opened but never reached LineasxFactura
                ' lines. It is always the last invoice, which is why the status log below needs no
                ' invoice-count check.
                If Entroencabezado Then

                    If _Cols.Tipo = Tipo_Pedido.Prefactura Then
                        Distribuir_Servicios_Prefactura(Servicio, Servicio_Impuesto, No_facturas, Num_fact_actual, Fact_Encabezado)
                    End If

                    ' Contador = 0 means no invoice was closed in the loop, so this remainder is
                    ' the first invoice and receives the coupons.
                    If Contador = 0 Then
                        Agregar_Prefactura_Cupones(pPreFactura_id, pTipoDoc)
                    ElseIf (_Factura.Data.Tables.Contains("Patrocinador")) Then
                        _Factura.Data.Tables.Remove(_Factura.Data.Tables("Patrocinador"))
                    End If

                    If _Subdocumento.Col.Doc_Id = 4 And Not pTienePermisoSuperarLimiteCredito Then
                        If ((_Cliente.Col.Credito_Limite - _Cliente.Col.Credito_Saldo) < Fact_Encabezado("Total")) Then 'Si quiere dar credito, pero no tiene saldo le cancelo el documento
                            Throw New Exception("ERROR:CLIENTESINSALDO")
                        End If
                    End If

                    If Not CreaFactura(pFormaPago, pPreFactura_id, pNombreCliente, No_facturas = Num_fact_actual) Then
                        Throw New Exception(_MsgError)
                    End If

                    If Estatus_id > 0 Then
                        If Not Insertar_Bitacora_Estatus(pPreFactura_id, Estatus_id, SubEstatus_id, EstatusDevolucion_id, Motivo_id, _Caja.Col.Caja_Id, _Caja.Col.Factura, pUsuario_id) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                End If

                ' The queue entry is updated only after every invoice was created without error.
                CambiarEstadoCola(CDbl(pConsecutivo))
                Return True
            Else
                ' An empty _Data is treated as a failure to load articles, and nothing is
                ' invoiced.
                Throw New Exception("Error al cargar artículos")
            End If
        Catch ex As Exception
            ' Errors thrown inside helpers surface here with their message in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' 02092024: Retorna un dataTable con los impuestos de los articulos de la prefactura
    ''' </summary>
    ''' <param name="pEmp_Id"></param>
    ''' <param name="pSuc_Id"></param>
    ''' <param name="pPrefactura_Id"></param>
    ''' <returns></returns>
    Public Function Retorna_Impuestos_Prefactura(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Long) As DataTable
        ' Reads the Articulo_id, Impuesto_Id and Impuesto_Porc rows of one prefactura, filtered by
        ' company and branch. It returns Nothing both when the query fails and when it finds no
        ' rows, so callers cannot tell those cases apart.
        Dim Data As DataTable = Nothing
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TField("A", "Articulo_id"))
        Query.Selected(New TField("A", "Impuesto_Id"))
        Query.Selected(New TField("A", "Impuesto_Porc"))

        Query.From(New TFrom("Pv_Prefactura_Detalle_Impuestos", "A", True))

        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        Query.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))

        If Query.Open Then
            If Query.RowCount > 0 Then
                Data = Query.Data
            Else
                Data = Nothing
            End If
        Else
            Data = Nothing
        End If

        Return Data

    End Function
    ''' <summary>
    ''' 02092024: Retorna un dataset con los impuestos de la prefactura y sus articulos
    ''' </summary>
    ''' <param name="pEmp_Id"></param>
    ''' <param name="pSuc_Id"></param>
    ''' <param name="pPrefactura_Id"></param>
    ''' <returns></returns>
    Public Function Retorna_Impuesto_Articulos(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Long) As DataSet
        ' Joins each prefactura tax row to Impuesto on company and tax id to get its name. It also
        ' joins Pv_Prefactura_Detalle on company, branch, prefactura and article to get
        ' Detalle_Impuesto_Monto. Both joins are declared with TTipoJoin.Full.
        Dim Query As New TQuery(_Transaccion.Conexion)
        Dim Impuestos As New TJoin(TTipoJoin.Full, "Impuesto", "B", True)
        Dim PrefacturaDetalle As New TJoin(TTipoJoin.Full, "Pv_Prefactura_Detalle", "C", True)

        'Impuestos
        Impuestos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Impuestos.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))

        'PrefacturaDetalle
        PrefacturaDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        PrefacturaDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        PrefacturaDetalle.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TField("C", "Prefactura_Id"))
        PrefacturaDetalle.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

        Query.Selected(New TField("A", "Articulo_id"))
        Query.Selected(New TField("A", "Impuesto_Id"))
        Query.Selected(New TField("B", "Impuesto_Nombre"))
        Query.Selected(New TField("A", "Impuesto_Porc"))
        Query.Selected(New TField("C", "Detalle_Impuesto_Monto"))

        Query.From(New TFrom("Pv_Prefactura_Detalle_Impuestos", "A", True))
        Query.From(Impuestos)
        Query.From(PrefacturaDetalle)


        ' The filters apply to the tax rows' own company, branch and prefactura columns, alias A.
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        Query.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))

        If Query.Open Then
            If Query.RowCount > 0 Then
                Dim ds As New DataSet
                ' Copy gives a table that no other DataSet owns, which DataSet.Tables.Add
                ' requires. The result is a DataSet with that single table, or Nothing when the
                ' query fails or is empty.
                ds.Tables.Add(Query.Data.Copy())
                Return ds
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If


    End Function


#End Region

End Class
