' Prepares the invoicing of a distribution-center order and builds the header of each invoice.
' InicializarProcesoFact must run first. It creates the helper objects on the shared transaction
' connection and loads company and branch parameters and the cash register. It calls
' Determina_Art_Facturables to fill _Data with the order lines still to invoice. It resolves the
' subdocument and, except for the SV and other-country formats, checks that the register's
' numbering resolutions have enough numbers left. It then loads the client and the open register
' operation and creates the working tables. Inicializar_Fact_Encabezado reads that class state to
' start a new invoice.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros

Partial Public Class TDespacho
    Inherits TManagerTable

    ''' <summary>
    ''' Any failed load or check throws an exception, so callers get either fully loaded state or an
    ''' exception. It needs _Cols already holding Emp_Id, CEDI_Id, Suc_Id, Pedido_Id and Cliente_Id.
    ''' It must run before Inicializar_Fact_Encabezado, because it creates _Factura, _Caja,
    ''' _Subdocumento, _Cliente, _OperacionCaja and _CajaResolucion, which the header reads.
    ''' </summary>
    Private Sub InicializarProcesoFact(ByVal pCaja_id As Integer, ByVal pDoc_id As TTipoDoc, ByVal pSubDoc_id As Integer, ByVal pUsuario_id As Integer, ByVal pNombreCliente As String)
        ' Every helper shares _Transaccion.Conexion, so all reads made while preparing the
        ' invoices go through the same connection as the rest of the transaction.
        _ParamEmpresa = New TParametrosEmpresa(_Transaccion.Conexion)
        _ParamSucursal = New TParametrosSucursal(_Transaccion.Conexion)
        _Caja = New TCaja(_Transaccion.Conexion)
        _OperacionCaja = New TOperacionCaja(_Transaccion.Conexion)
        _Factura = New TFactura(_Transaccion.Conexion, True)
        _Cliente = New TCliente(_Transaccion.Conexion)
        _Subdocumento = New TSubDocumento(_Transaccion.Conexion)
        _PreFactura = New TPrefacProforma(_Transaccion.Conexion)
        _CajaResolucion = New TCajaResolucion(_Transaccion.Conexion)

        ' Each Load reports failure through its return value, and the object's MSG_Error text
        ' becomes the thrown exception's message.
        If Not _ParamEmpresa.Load(_Cols.Emp_Id) Then
            Throw New Exception(_ParamEmpresa.MSG_Error)
        End If

        ' Branch parameters are keyed by CEDI_Id rather than Suc_Id, so the distribution center
        ' acts as the branch for invoicing. The header later takes Bodega_Facturacion from them.
        If Not _ParamSucursal.Load(_Cols.Emp_Id, _Cols.CEDI_Id) Then
            Throw New Exception(_ParamSucursal.MSG_Error)
        End If

        ' The register is looked up with CEDI_Id in its Suc_Id column, and the header copies
        ' Emp_Id, Suc_Id, Caja_Id, Factura and Vendedor_Id from this loaded record.
        _Caja.Col.Emp_Id = _Cols.Emp_Id
        _Caja.Col.Suc_Id = _Cols.CEDI_Id
        _Caja.Col.Caja_Id = pCaja_id
        If Not _Caja.ListKey Then
            Throw New Exception(_Caja.MSG_Error)
        End If

        ' This call has to come before the resolution check, because Cant_Factura_Pedido below
        ' counts the rows it leaves in _Data.Tables(0). On failure it returns False with the
        ' reason already in _MsgError.
        If Not Determina_Art_Facturables() Then
            Throw New Exception(_MsgError)
        End If

        'Verificaciones previas para facturar
        If _ParamEmpresa.Param.Formato_Pais = TFormatoPais.PaisSV Or _ParamEmpresa.Param.Formato_Pais = TFormatoPais.PaisOtro Then '----------------------------------------------------------------------------------------------------------------------
            'Determina el subdocumento que se va a facturar SV o Otro Pais
            '----------------------------------------------------------------------------------------------------------------------
            _Subdocumento.Col.Emp_Id = _Cols.Emp_Id
            ' In the SV and other-country formats only the subdocument is resolved, through
            ' GetSubDocumento. No resolution is loaded and no numbering capacity is checked, and
            ' the header leaves the numbering fields blank.
            _Subdocumento.Col.Doc_Id = pDoc_id
            _Subdocumento.Col.SubDoc_Id = pSubDoc_id
            If Not _Subdocumento.GetSubDocumento Then
                Throw New Exception("Subdocumento no identificado")
            End If
        Else


            '----------------------------------------------------------------------------------------------------------------------
            'Determina y valida si el subdocumento seleccionado para facturar no supera la resolucion definida para la caja o sucursal 
            '----------------------------------------------------------------------------------------------------------------------
            _Subdocumento.Col.Emp_Id = _Cols.Emp_Id
            ' In the remaining formats the subdocument is loaded with ListKey, because its
            ' TipoConsecutivo is needed to pick the matching resolution and register consecutive.
            _Subdocumento.Col.Doc_Id = pDoc_id
            _Subdocumento.Col.SubDoc_Id = pSubDoc_id
            If Not _Subdocumento.ListKey Then
                Throw New Exception("Subdocumento no identificado")
            End If

            ' An active resolution is required for this register and consecutive type even when
            ' CEDI_Corte_Fact is off. Inicializar_Fact_Encabezado copies its series, range, dates
            ' and CAI parts into each header.
            _CajaResolucion.Col.Emp_Id = _Cols.Emp_Id
            _CajaResolucion.Col.Suc_Id = _Cols.CEDI_Id
            _CajaResolucion.Col.Caja_Id = pCaja_id
            _CajaResolucion.Col.SubDoc_Tipo_Consecutivo = _Subdocumento.Col.TipoConsecutivo
            If Not _CajaResolucion.ObtenerCajaResolucion_Activa() Then
                Throw New Exception("Caja Resolucion no identificado")
            Else
                ' The capacity check runs only when CEDI_Corte_Fact is set. Otherwise neither
                ' _Usa_Solo_Resolucion_Activa nor _Usa_Ambas_Resoluciones_AC_PE is set here.
                If _ParamEmpresa.Param.CEDI_Corte_Fact Then

                    ' This is the same consecutive query that Inicializar_Fact_Encabezado later
                    ' uses as the invoice number, so its Id is the number the next invoice would
                    ' take.
                    If _Caja.Obtener_Factura_Numero(_Subdocumento.Col.TipoConsecutivo) Then
                        Dim Ultima_Factura_Numero = CType(_Caja.Data.Tables.Item(0).Rows.Item(0)("Id"), Double)
                        ' Counts the numbers from that Id through Resolucion_Doc_Final, both ends
                        ' included. For example, Doc_Final 1000 and Id 998 give 1000 - 998 + 1 = 3
                        ' invoices still possible.
                        Dim Cant_Docs_Activos = CType(_CajaResolucion.Col.Resolucion_Doc_Final - Ultima_Factura_Numero + 1, Integer)
                        ' Each invoice holds at most Cant_Lineas_Fact lines, so the number of
                        ' invoices is rounded up. For example, 25 pending lines with 10 lines per
                        ' invoice gives Ceiling(2.5) = 3 invoices.
                        Dim Cant_Factura_Pedido = Math.Ceiling(_Data.Tables(0).Rows.Count / _ParamEmpresa.Param.Cant_Lineas_Fact)

                        '--------------------------------------------------------------------------------------------------------------------------------------------------------
                        ' Validar si la cantidad de facturas que se alcanzan a hacer con la resolucion activa estan de acuerdo con las Lineas definidas por factura
                        ' Caso contrario se debe de buscar una resolucion que no este activa para completar.
                        '--------------------------------------------------------------------------------------------------------------------------------------------------------

                        If Cant_Factura_Pedido > Cant_Docs_Activos Then
                            '-----------------------------------------------------------------------------------------------------------------------------------
                            '2.1 Si no existe caja pendiente con Resolucion error " No existe caja Pendiente para la facturacion del resto del pedido ....." 
                            '2.2 Si existe Resolucion pendiente, localizar la resolucion sin usar y tomar de ella junto con la activa la cantidad necesaria
                            '    para emitir todas las facturas.
                            '    Antes de proseguir, validar que la cantidad de resolucion sea la necesaria para facturar el resto, 
                            '    caso contrario poner la condicion de Ambas resoluciones, sino solo la resolucion Activa
                            '-----------------------------------------------------------------------------------------------------------------------------------
                            Dim Res_pendiente As Integer

                            ' When the active range is too short, at least one pending resolution
                            ' must exist. If none is found, the whole process stops before
                            ' anything is invoiced.
                            If Not _CajaResolucion.ObtenerCajaResolucion_Pendiente(False) Then
                                Throw New Exception("Caja Resolucion Pendiente no identificado o no existen resoluciones pendientes para completar la facturación del pedido")
                            Else

                                ' Res_pendiente starts at the Integer default of 0 and adds up the
                                ' sizes of all pending ranges returned.
                                For Each dRow As DataRow In _CajaResolucion.Data.Tables(0).Rows

                                    ' Each range counts both ends. For example, a pending range
                                    ' from 1001 to 1500 adds 1500 - 1001 + 1 = 500 numbers.
                                    Res_pendiente = Res_pendiente + (dRow("Resolucion_Doc_Final") - dRow("Resolucion_Doc_Inicio")) + 1

                                Next

                                ' For example, 3 active numbers plus 500 pending allow 503
                                ' invoices. An order needing more than that is rejected.
                                If Cant_Factura_Pedido > (Cant_Docs_Activos + Res_pendiente) Then
                                    Throw New Exception("La cantidad de resoluciones activas y pendientes para este tipo de documento, no alcanzan para facturar el pedido seleccionado")
                                Else
                                    If Cant_Factura_Pedido <= (Cant_Docs_Activos + Res_pendiente) Then
                                        ' Marks that the invoices will run past the active range
                                        ' into the pending ones.
                                        _Usa_Ambas_Resoluciones_AC_PE = True
                                    End If
                                    ' The keys are set again and the active resolution is
                                    ' reloaded, so _CajaResolucion leaves this branch on the
                                    ' active record that the header copies.
                                    _CajaResolucion.Col.Emp_Id = _Cols.Emp_Id
                                    _CajaResolucion.Col.Suc_Id = _Cols.CEDI_Id
                                    _CajaResolucion.Col.Caja_Id = pCaja_id
                                    _CajaResolucion.Col.SubDoc_Tipo_Consecutivo = _Subdocumento.Col.TipoConsecutivo
                                    If Not _CajaResolucion.ObtenerCajaResolucion_Activa() Then
                                        Throw New Exception("Caja Resolucion no identificado")
                                    End If
                                End If
                            End If
                        Else
                            If Cant_Factura_Pedido <= Cant_Docs_Activos Then
                                ' Marks that the active range alone covers the order. Neither flag
                                ' is cleared anywhere in this method.
                                _Usa_Solo_Resolucion_Activa = True
                            End If
                        End If
                    Else
                        Throw New Exception("No se ha podido obtener el consecutivo de la Caja para validar la facturacion")
                    End If
                End If
            End If
        End If


        ' The client comes from the order columns (_Cols.Cliente_Id), not from a parameter.
        _Cliente.Col.Emp_Id = _Cols.Emp_Id
        _Cliente.Col.Cliente_Id = _Cols.Cliente_Id
        If Not _Cliente.ListKey Then
            Throw New Exception("Cliente no identificado")
        End If

        ' A non-empty name replaces only the in-memory Nombre. The header's Cliente field and, in
        ' the resolution branch, Identificacion_Nombre then show this name instead of the catalog
        ' name.
        If pNombreCliente <> "" Then
            _Cliente.Col.Nombre = pNombreCliente
        End If

        '------------------------------------
        'Obtener Informacion de la Operacion
        '------------------------------------
        _OperacionCaja.Col.Emp_id = _Cols.Emp_Id
        _OperacionCaja.Col.Suc_id = _Cols.CEDI_Id
        _OperacionCaja.Col.Caja_id = pCaja_id
        _OperacionCaja.Col.Usuario_id = pUsuario_id
        ' The register must have an open operation for this user. The header later copies
        ' Operacion_id and Cierre_id from _OperacionCaja.Col.
        If Not _OperacionCaja.Abierta_operacion Then
            Throw New Exception("La caja no se encuentra abierta")
        End If

        '------------------------------------
        'Inicializar Tablas
        '------------------------------------
        _FacturaSub = New DataTable
        ' _FacturaSub starts empty, with one column per key and amount that the invoicing code
        ' records for each subpedido and invoice.
        _FacturaSub.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        _FacturaSub.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _FacturaSub.Columns.Add(New DataColumn("Pedido_Id", System.Type.GetType("System.Int32")))
        _FacturaSub.Columns.Add(New DataColumn("Subpedido_Id", System.Type.GetType("System.Int32")))
        _FacturaSub.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))
        _FacturaSub.Columns.Add(New DataColumn("Orden_Id", System.Type.GetType("System.Int64")))
        _FacturaSub.Columns.Add(New DataColumn("Estado", System.Type.GetType("System.String")))
        _FacturaSub.Columns.Add(New DataColumn("Subtotal", System.Type.GetType("System.Double")))
        _FacturaSub.Columns.Add(New DataColumn("Descuento", System.Type.GetType("System.Double")))
        _FacturaSub.Columns.Add(New DataColumn("Impuesto", System.Type.GetType("System.Double")))
        _FacturaSub.Columns.Add(New DataColumn("ProntoPago", System.Type.GetType("System.Double")))
        _FacturaSub.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Double")))

        _ArticuloFact = New DataTable
        ' _ArticuloFact relates each article of a subpedido to the invoice that contains it, keyed
        ' by Subpedido_Id and Factura_Id.
        _ArticuloFact.Columns.Add(New DataColumn("Subpedido_Id", System.Type.GetType("System.Int64")))
        _ArticuloFact.Columns.Add(New DataColumn("Articulo_id", System.Type.GetType("System.String")))
        _ArticuloFact.Columns.Add(New DataColumn("Factura_Id", System.Type.GetType("System.Int64")))

        ' Resets the invoice list and the error text, so nothing from an earlier run carries into
        ' this one.
        _FacturasGeneradas = New ArrayList
        _MsgError = ""

    End Sub

    ''' <summary>
    ''' Makes two queries: the order header's direct-invoice flag, then the dispatch detail lines
    ''' still to invoice. On success it replaces _Data with a single table of those lines. On any
    ''' failure, including a thrown exception, it stores the message in _MsgError and returns False.
    ''' </summary>
    Private Function Determina_Art_Facturables() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            '--------------------------------------------------------------------------------
            '1 Determina si es una factura en linea o solo es una factura, para esto se 
            '  debe de haber cargado el registro del pedido.
            '--------------------------------------------------------------------------------
            _Factura_Directo = False
            sql.Clear()
            sql.Selected(New TField("P", "Pedido_Factura_Directo"))
            sql.From(New TFrom("Pedido_Encabezado", "P", True))

            ' The order header is filtered by Suc_id, while the detail query below also filters by
            ' Cedi_id.
            sql.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("P", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("P", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            If sql.Open Then
                If sql.RowCount > 0 Then
                    ' If the order header is missing, the exception thrown below is caught at the
                    ' end of the function and returned as False with that message.
                    _Factura_Directo = CBool(sql.Data.Rows(0).Item("Pedido_Factura_Directo"))
                Else
                    Throw New Exception("No hay pedido para determinar si se factura directamente")
                End If
            Else
                Throw New Exception(sql.MSG_Error)
            End If

            sql.Clear()
            sql.Selected(New TField("D", "Articulo_id"))
            ' The flag decides which quantity becomes the Cantidad column. For example, a line
            ' with 5 ordered and 3 audited yields Cantidad 5 when invoicing directly, and
            ' otherwise 3.
            If _Factura_Directo Then
                sql.Selected(New TField("D", "Detalle_Cantidad_Pedida", "Cantidad"))
            Else
                sql.Selected(New TField("D", "Detalle_Cantidad_Auditada", "Cantidad"))
            End If
            sql.Selected(New TField("D", "SubPedido_id"))
            sql.Selected(New TField("D", "Detalle_id"))
            sql.From(New TFrom("Inv_Despacho_Detalle", "D", True))

            '--------------------------------------------------------------------------------------------------------------------------------
            ' Se excluyen las que ya fueron facturadas
            '--------------------------------------------------------------------------------------------------------------------------------
            sql.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("D", "Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            sql.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("D", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            ' SubPedido_id 0 marks lines not yet converted into a subpedido, and Factura_id 0
            ' keeps only lines that no invoice has claimed.
            sql.Where(New TField("D", "SubPedido_id"), OperadoresFiltros.Diferente, New TValue(0)) 'No traer los no covertidos
            sql.Where(New TField("D", "Factura_id"), OperadoresFiltros.Igual, New TValue(0))
            If Not _Factura_Directo Then
                ' Without direct invoicing, only lines in state AP with a positive audited
                ' quantity qualify. With direct invoicing, any line with a positive ordered
                ' quantity qualifies.
                sql.Where(New TField("D", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End If
            If _Factura_Directo Then
                sql.Where(New TField("D", "Detalle_Cantidad_Pedida"), OperadoresFiltros.Mayor, New TValue(0))
            Else
                sql.Where(New TField("D", "Detalle_Cantidad_Auditada"), OperadoresFiltros.Mayor, New TValue(0))
            End If
            ' Sorting by subpedido and then article keeps each subpedido's lines together in a
            ' fixed order for splitting them into invoices.
            sql.OrdenBy("D", "SubPedido_id", TipoOrden.Ascendente)
            sql.OrdenBy("D", "Articulo_id", TipoOrden.Ascendente)
            If sql.Open Then
                ' _Data is emptied and given the query's table as its only table, which
                ' InicializarProcesoFact then reads as _Data.Tables(0).
                _Data.Clear()
                _Data.Tables.Clear()
                _Data.Tables.Add(sql.Data)
                Return True
            Else
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a new invoice in _Factura. It empties every child table, builds one header row from
    ''' the state loaded by InicializarProcesoFact and the arguments, and appends the row to
    ''' Encabezado. It returns that same row so the caller can fill it in further. It throws if the
    ''' register consecutive cannot be read in the resolution branch.
    ''' </summary>
    Private Function Inicializar_Fact_Encabezado(ByVal pUsuario_id As Integer, ByVal pPorc_Descuento As Double, ByVal pPrefactura_id As Long, pRedondeo As Double, pCambioEfectivo As Double, ByVal pNota_Encabezado As String, ByVal pNota_Pie As String, Optional pCupones As Integer = 0) As DataRow

        Inicializar_Fact_Encabezado = Nothing

        ' All of _Factura's tables are cleared, so each call holds exactly one invoice and any
        ' lines, taxes or payments from the previous one are gone.
        _Factura.Encabezado.Rows.Clear()
        _Factura.Impuestos.Rows.Clear()
        _Factura.Descuento.Rows.Clear()
        _Factura.Promocion.Rows.Clear()
        _Factura.FormaPago.Rows.Clear()
        _Factura.Servicios.Rows.Clear()
        _Factura.Servicio_Impuesto.Rows.Clear()
        _Factura.Detalle.Rows.Clear()

        Inicializar_Fact_Encabezado = _Factura.Encabezado.NewRow
        Inicializar_Fact_Encabezado.Item("Emp_Id") = _Caja.Col.Emp_Id
        Inicializar_Fact_Encabezado.Item("TipoDoc_id") = _Subdocumento.Col.Doc_Id
        Inicializar_Fact_Encabezado.Item("Suc_Id") = _Caja.Col.Suc_Id
        Inicializar_Fact_Encabezado.Item("Caja_Id") = _Caja.Col.Caja_Id
        ' Factura_Id comes from the register record, while the printed number (Factura_Numero) is
        ' set separately for each country format below.
        Inicializar_Fact_Encabezado.Item("Factura_Id") = _Caja.Col.Factura
        Inicializar_Fact_Encabezado.Item("Tipo_Id") = _Subdocumento.Col.Doc_Id
        Inicializar_Fact_Encabezado.Item("SubDoc_id") = _Subdocumento.Col.SubDoc_Id
        Inicializar_Fact_Encabezado.Item("Bodega_Id") = _ParamSucursal.Param.Bodega_Facturacion
        Inicializar_Fact_Encabezado.Item("Cliente_Id") = _Cliente.Col.Cliente_Id
        Inicializar_Fact_Encabezado.Item("Cliente") = _Cliente.Col.Nombre
        Inicializar_Fact_Encabezado.Item("Cliente_Telefono") = _Cliente.Col.Telefono
        Inicializar_Fact_Encabezado.Item("Cliente_Direccion") = _Cliente.Col.Direccion
        Inicializar_Fact_Encabezado.Item("Cliente_Cedula") = _Cliente.Col.Cedula
        Inicializar_Fact_Encabezado.Item("Cliente_Plazo") = _Cliente.Col.Plazo
        Inicializar_Fact_Encabezado.Item("Cliente_Precio") = _Cliente.Col.Precio
        Inicializar_Fact_Encabezado.Item("Cliente_DUI") = _Cliente.Col.Cliente_DUI
        Inicializar_Fact_Encabezado.Item("Afiliado_Id") = -1
        Inicializar_Fact_Encabezado.Item("Afiliado") = ""
        Inicializar_Fact_Encabezado.Item("Afiliado_CodigoInterno") = ""
        Inicializar_Fact_Encabezado.Item("Afiliado_Parentesco") = ""
        Inicializar_Fact_Encabezado.Item("Usuario_Id") = pUsuario_id
        Inicializar_Fact_Encabezado.Item("Usuario") = ""
        Inicializar_Fact_Encabezado.Item("Vendedor_Id") = _Caja.Col.Vendedor_Id
        Inicializar_Fact_Encabezado.Item("Vendedor") = ""
        ' Uses the local clock time at the moment the header is built.
        Inicializar_Fact_Encabezado.Item("Fecha") = Now
        ' Counts, costs, amounts and payment totals all start at zero. This method computes none
        ' of them.
        Inicializar_Fact_Encabezado.Item("Articulos") = 0
        Inicializar_Fact_Encabezado.Item("Puntos") = 0
        Inicializar_Fact_Encabezado.Item("Costo_Bonificacion") = 0
        Inicializar_Fact_Encabezado.Item("Costo") = 0
        Inicializar_Fact_Encabezado.Item("Costo_Dolar") = 0
        Inicializar_Fact_Encabezado.Item("Exento") = 0
        Inicializar_Fact_Encabezado.Item("Exento_Bruto") = 0
        Inicializar_Fact_Encabezado.Item("Descuento_Gravado") = 0
        Inicializar_Fact_Encabezado.Item("Descuento_Exento") = 0
        Inicializar_Fact_Encabezado.Item("Servicios") = 0
        Inicializar_Fact_Encabezado.Item("Servicio") = 0
        Inicializar_Fact_Encabezado.Item("Gravado") = 0
        Inicializar_Fact_Encabezado.Item("Gravado_Bruto") = 0
        Inicializar_Fact_Encabezado.Item("Subtotal") = 0
        Inicializar_Fact_Encabezado.Item("Descuento") = 0
        Inicializar_Fact_Encabezado.Item("Impuesto") = 0
        Inicializar_Fact_Encabezado.Item("Gasto") = 0
        Inicializar_Fact_Encabezado.Item("Total_Sin_Redondeo") = 0
        Inicializar_Fact_Encabezado.Item("Total") = 0
        Inicializar_Fact_Encabezado.Item("Saldo") = 0
        ' Only the global discount percentage is stored here. No discount amount is derived from
        ' it in this method.
        Inicializar_Fact_Encabezado.Item("Porcentaje_Descuento_Global") = pPorc_Descuento
        Inicializar_Fact_Encabezado.Item("MonederoTarj_id") = 0
        Inicializar_Fact_Encabezado.Item("Operacion_id") = _OperacionCaja.Col.Operacion_id
        Inicializar_Fact_Encabezado.Item("Cierre_id") = _OperacionCaja.Col.Cierre_id
        Inicializar_Fact_Encabezado.Item("OnLine") = True
        Inicializar_Fact_Encabezado.Item("AcumMonedero") = 0
        Inicializar_Fact_Encabezado.Item("FP_Efectivo") = 0
        Inicializar_Fact_Encabezado.Item("FP_Tarjeta") = 0
        Inicializar_Fact_Encabezado.Item("FP_Cheque") = 0
        Inicializar_Fact_Encabezado.Item("FP_CoPago") = 0
        Inicializar_Fact_Encabezado.Item("FP_Apartado") = 0
        Inicializar_Fact_Encabezado.Item("FP_Monedero") = 0
        Inicializar_Fact_Encabezado.Item("FP_NotaCredito") = 0
        Inicializar_Fact_Encabezado.Item("FP_Cupon") = 0
        Inicializar_Fact_Encabezado.Item("FP_Puntos") = 0
        Inicializar_Fact_Encabezado.Item("Factura_Cedi") = True
        Inicializar_Fact_Encabezado.Item("PreFactura_id") = pPrefactura_id
        ' Factura_Cedi True and origin CE tag the invoice as issued from the distribution center.
        Inicializar_Fact_Encabezado.Item("Factura_Origen") = "CE"
        Inicializar_Fact_Encabezado.Item("CF_Tarjeta_Id") = ""
        ' Rounding, coupons, cash change and both notes are copied unchanged from the arguments.
        Inicializar_Fact_Encabezado.Item("Redondeo") = pRedondeo
        Inicializar_Fact_Encabezado.Item("Cupones") = pCupones
        Inicializar_Fact_Encabezado.Item("Factura_Cambio_Efectivo") = pCambioEfectivo
        Inicializar_Fact_Encabezado.Item("Nota_Encabezado") = pNota_Encabezado
        Inicializar_Fact_Encabezado.Item("Nota_Pie") = pNota_Pie
        Inicializar_Fact_Encabezado.Item("Unidad_Simbolo") = ""
        Inicializar_Fact_Encabezado.Item("Apartado_Id") = 0

        '----------------------------------------------------------------------------------
        'Obtener datos para facturar
        '----------------------------------------------------------------------------------
        If _ParamEmpresa.Param.Formato_Pais = TFormatoPais.PaisSV Or _ParamEmpresa.Param.Formato_Pais = TFormatoPais.PaisOtro Then '-------------------------------------------
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            'Asociar los datos de la resolucion con la que se va a facturar
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            Inicializar_Fact_Encabezado.Item("Factura_Numero") = 0
            ' In the SV and other-country formats, the number is 0, the resolution fields are
            ' blank and 1900-01-01 serves as the empty date.
            Inicializar_Fact_Encabezado.Item("Serie_id") = ""
            Inicializar_Fact_Encabezado.Item("Resolucion_id") = ""
            Inicializar_Fact_Encabezado.Item("Resolucion_Fecha") = "1900-01-01"
            Inicializar_Fact_Encabezado.Item("Resolucion_Doc_Inicio") = 0
            Inicializar_Fact_Encabezado.Item("Resolucion_Doc_Final") = 0
            Inicializar_Fact_Encabezado.Item("Resolucion_Tipo_Comprobante_FE") = ""
            Inicializar_Fact_Encabezado.Item("Identificacion_Id") = ""
            Inicializar_Fact_Encabezado.Item("Identificacion_Nombre") = ""
            Inicializar_Fact_Encabezado.Item("Identificacion_Direccion") = ""

            If _ParamEmpresa.Param.Formato_Pais = TFormatoPais.PaisSV Then
                ' For SV, identification comes from the pre-invoice header when _PreFactura.Data
                ' holds an Encabezado table with at least one row. Otherwise the blanks above
                ' remain.
                If Not IsNothing(_PreFactura.Data.Tables("Encabezado")) AndAlso _PreFactura.Data.Tables("Encabezado").Rows.Count > 0 Then
                    Inicializar_Fact_Encabezado.Item("Identificacion_Id") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Id")
                    Inicializar_Fact_Encabezado.Item("Identificacion_Nombre") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Nombre")
                    Inicializar_Fact_Encabezado.Item("Identificacion_Direccion") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Direccion")
                End If
            End If

            ' The header is always created in state FA, in both format branches.
            Inicializar_Fact_Encabezado.Item("Estado") = "FA"

            Inicializar_Fact_Encabezado.Item("Descuento_FP") = 0
            Inicializar_Fact_Encabezado.Item("Descuento_Tarjeta_FP") = -1
            Inicializar_Fact_Encabezado.Item("Resolucion_Fec_Vencimiento") = "1900-01-01"
            Inicializar_Fact_Encabezado.Item("Factura_Numero_CAI") = ""

            '----------------------------------------
            'Asignar datos del cliente segun la FE
            '----------------------------------------
            If Not IsNothing(_FETipoIdentificacion) And Not IsNothing(_FEReceptor) Then

                ' For a domestic identification format, the receiver's name, phone and email
                ' replace the client's. The address falls back to the client catalog when
                ' OtrasSenas is empty.
                If Not _FETipoIdentificacion.Formato_Extranjero Then
                    Inicializar_Fact_Encabezado.Item("Identificacion_Id") = _FEReceptor.NumIdentificacion_Con_Formato
                    Inicializar_Fact_Encabezado.Item("Tipo_Identificacion") = _FETipoIdentificacion.Tipo_Identificacion
                    Inicializar_Fact_Encabezado.Item("Formato_id_Identificacion") = _FETipoIdentificacion.Tipo_Identificacion
                    Inicializar_Fact_Encabezado.Item("Factura_Correo") = _FEReceptor.CorreoElectronico
                    Inicializar_Fact_Encabezado.Item("Cliente") = _FEReceptor.Nombre
                    Inicializar_Fact_Encabezado.Item("Cliente_Telefono") = _FEReceptor.NumeroTel
                    If _FEReceptor.OtrasSenas = "" Then
                        Inicializar_Fact_Encabezado.Item("Cliente_Direccion") = _Cliente.Col.Direccion
                    Else
                        Inicializar_Fact_Encabezado.Item("Cliente_Direccion") = _FEReceptor.OtrasSenas
                    End If
                    Inicializar_Fact_Encabezado.Item("Factura_Formato_Extranjero") = False
                Else
                    ' For a foreign format, only the identification and email come from the
                    ' receiver. Name, phone and address stay as the client catalog values, and the
                    ' foreign flag is set.
                    Inicializar_Fact_Encabezado.Item("Identificacion_Id") = _FEReceptor.NumIdentificacion_Con_Formato
                    Inicializar_Fact_Encabezado.Item("Tipo_Identificacion") = _FETipoIdentificacion.Tipo_Identificacion
                    Inicializar_Fact_Encabezado.Item("Formato_id_Identificacion") = _FETipoIdentificacion.Tipo_Identificacion
                    Inicializar_Fact_Encabezado.Item("Factura_Correo") = _FEReceptor.CorreoElectronico
                    Inicializar_Fact_Encabezado.Item("Cliente") = _Cliente.Col.Nombre
                    Inicializar_Fact_Encabezado.Item("Cliente_Telefono") = _Cliente.Col.Telefono
                    Inicializar_Fact_Encabezado.Item("Cliente_Direccion") = _Cliente.Col.Direccion
                    Inicializar_Fact_Encabezado.Item("Factura_Formato_Extranjero") = True
                End If

            Else
                ' Without electronic-invoice data, the identification becomes the text 0 and the
                ' type, email and format fields are blank.
                Inicializar_Fact_Encabezado.Item("Identificacion_Id") = "0"
                Inicializar_Fact_Encabezado.Item("Tipo_Identificacion") = ""
                Inicializar_Fact_Encabezado.Item("Factura_Correo") = ""
                Inicializar_Fact_Encabezado.Item("Formato_id_Identificacion") = ""
            End If

            ' The consecutive type is stored so the header records which numbering series the
            ' invoice belongs to.
            Inicializar_Fact_Encabezado.Item("SubDoc_Tipo_Consecutivo") = _Subdocumento.Col.TipoConsecutivo

            Inicializar_Fact_Encabezado.Item("Factura_Num_Contingencia") = 0
            Inicializar_Fact_Encabezado.Item("Factura_Folio_Electronico") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Clave_Numerica") = ""
            Inicializar_Fact_Encabezado.Item("Factura_FE_IdOrigen") = 0
            Inicializar_Fact_Encabezado.Item("Receptor_Id") = 0

        Else
            '----------------------------------------------------------------------------------
            'Asignar datos del cliente para los paises donde se usa los formatos legales
            '----------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            'Asociar los datos de la resolucion con la que se va a facturar
            '----------------------------------------------------------------------------------------------------------------------------------------------------------------
            If Not _Caja.Obtener_Factura_Numero(_Subdocumento.Col.TipoConsecutivo) Then
                Throw New Exception("No se ha podido obtener el consecutivo de la Caja para generar la factura")
            Else
                Inicializar_Fact_Encabezado.Item("Factura_Numero") = _Caja.Data.Tables.Item(0).Rows.Item(0)("Id")
            End If

            ' The resolution fields are copied from _CajaResolucion.Col, which
            ' InicializarProcesoFact leaves on the active resolution.
            Inicializar_Fact_Encabezado.Item("Serie_id") = _CajaResolucion.Col.Serie_Id
            Inicializar_Fact_Encabezado.Item("Resolucion_id") = _CajaResolucion.Col.Resolucion_Id
            Inicializar_Fact_Encabezado.Item("Resolucion_Fecha") = _CajaResolucion.Col.Resolucion_Fecha
            Inicializar_Fact_Encabezado.Item("Resolucion_Doc_Inicio") = _CajaResolucion.Col.Resolucion_Doc_Inicio
            Inicializar_Fact_Encabezado.Item("Resolucion_Doc_Final") = _CajaResolucion.Col.Resolucion_Doc_Final
            Inicializar_Fact_Encabezado.Item("Resolucion_Tipo_Comprobante_FE") = _CajaResolucion.Col.Resolucion_Tipo_Comprobante_FE
            ' Identification starts as the client's cedula, name and address, and is replaced by
            ' the pre-invoice header values when that table has a row.
            Inicializar_Fact_Encabezado.Item("Identificacion_Id") = _Cliente.Col.Cedula
            Inicializar_Fact_Encabezado.Item("Identificacion_Nombre") = _Cliente.Col.Nombre
            Inicializar_Fact_Encabezado.Item("Identificacion_Direccion") = _Cliente.Col.Direccion

            If Not IsNothing(_PreFactura.Data.Tables("Encabezado")) AndAlso _PreFactura.Data.Tables("Encabezado").Rows.Count > 0 Then
                Inicializar_Fact_Encabezado.Item("Identificacion_Id") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Id")
                Inicializar_Fact_Encabezado.Item("Identificacion_Nombre") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Nombre")
                Inicializar_Fact_Encabezado.Item("Identificacion_Direccion") = _PreFactura.Data.Tables("Encabezado").Rows(0).Item("Identificacion_Direccion")
            End If

            Inicializar_Fact_Encabezado.Item("Estado") = "FA"

            Inicializar_Fact_Encabezado.Item("Descuento_FP") = 0
            Inicializar_Fact_Encabezado.Item("Descuento_Tarjeta_FP") = -1
            ' Unlike the other branch, the expiry date comes from the resolution instead of the
            ' 1900-01-01 placeholder.
            Inicializar_Fact_Encabezado.Item("Resolucion_Fec_Vencimiento") = _CajaResolucion.Col.Resolucion_Fec_Vencimiento
            ' The CAI joins the establishment and emission point, each padded to 3 digits, the
            ' comprobante type, and the number padded to 8 digits. For example, 1, 2, type 01 and
            ' number 57 give 001-002-01-00000057.
            Inicializar_Fact_Encabezado.Item("Factura_Numero_CAI") = Format(_CajaResolucion.Col.Resolucion_Establecimiento, "000") + "-" + Format(_CajaResolucion.Col.Resolucion_Punto_Emision, "000") + "-" + _CajaResolucion.Col.Resolucion_Tipo_Comprobante_FE + "-" + Format(Inicializar_Fact_Encabezado.Item("Factura_Numero"), "00000000")

            ' In this branch the electronic-invoice identification fields are always blank.
            Inicializar_Fact_Encabezado.Item("Tipo_Identificacion") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Correo") = ""
            Inicializar_Fact_Encabezado.Item("Formato_id_Identificacion") = ""

            Inicializar_Fact_Encabezado.Item("SubDoc_Tipo_Consecutivo") = _Subdocumento.Col.TipoConsecutivo

            ' Contingency, folio, numeric key, origin and receiver fields start empty or zero in
            ' both branches.
            Inicializar_Fact_Encabezado.Item("Factura_Num_Contingencia") = 0
            Inicializar_Fact_Encabezado.Item("Factura_Folio_Electronico") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Clave_Numerica") = ""
            Inicializar_Fact_Encabezado.Item("Factura_FE_IdOrigen") = 0
            Inicializar_Fact_Encabezado.Item("Receptor_Id") = 0

        End If
        '----------------------------------------------------------------------------------

        If IsNothing(_PreFactura.Col.Exonera_Tipo) Then
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Tipo") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_NumDoc") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Nombre") = ""
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Fecha") = New DateTime(1900, 1, 1)
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Porcentaje") = 0
        Else
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Tipo") = _PreFactura.Col.Exonera_Tipo
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_NumDoc") = _PreFactura.Col.Exonera_NumDoc
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Nombre") = _PreFactura.Col.Exonera_Nombre
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Fecha") = _PreFactura.Col.Exonera_Fecha
            Inicializar_Fact_Encabezado.Item("Factura_Exonera_Porcentaje") = _PreFactura.Col.Exonera_Porcentaje
        End If

        ' These payment totals are set after both branches, so every header starts them at zero
        ' whatever its format.
        Inicializar_Fact_Encabezado.Item("FP_GiftCard") = 0
        Inicializar_Fact_Encabezado.Item("FP_Transferencia") = 0
        Inicializar_Fact_Encabezado.Item("FP_Otra") = 0

        Inicializar_Fact_Encabezado.Item("Factura_Servicios_Impuesto_Devuelto") = 0


        ' The row is added to Encabezado before it is returned, so any later changes the caller
        ' makes to it show up directly in _Factura.Encabezado.
        _Factura.Encabezado.Rows.Add(Inicializar_Fact_Encabezado)

    End Function

End Class
