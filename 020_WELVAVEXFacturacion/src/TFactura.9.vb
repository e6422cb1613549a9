' Loads a sale document's lines and related data for listing, reprinting and printing. Each public
' loader first queries the ticket tables and falls back to the matching Factura tables when the
' ticket lookup finds nothing. Results go into shared object state: tables are added to _Data,
' _Eof flags an empty result, _MsgError holds the last error, _Cols receives header fields, and
' _enTicket records which table family held the document. Reimprimir_ConTipo depends on ReImprimir
' setting _enTicket and _Cols first. Each public method catches its own exceptions, logs them
' through Save_Msg and reports failure by returning False or 0.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Fncts-Sps Publicos"

    ''' <summary>
    ''' Builds two detail queries, one for serialized lines and one for non-serialized lines, and
    ''' joins them with a union. When the company parameter CargarGarantiasVencidas is False,
    ''' serialized lines are kept only if a serial row exists whose sale date plus warranty days has
    ''' not yet passed. If the ticket tables give no rows, the same union is rebuilt against the
    ''' Factura tables. The resulting "Detalle" table and every related table whose loader succeeds
    ''' are added to _Data.
    ''' </summary>
    Public Function List_Detail() As Boolean
        Try



            ' These builders are reused for the Factura fallback, so each one is cleared before it
            ' is rebuilt.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Query1 As New TQuery(_Transaccion.Conexion)
            Dim union As New TUnion(_Transaccion.Conexion)
            Dim exists As New TExists(_Transaccion.Conexion)
            Dim Impuestos As DataTable = Nothing
            Dim Descuentos As DataTable = Nothing
            Dim Descuentos_Notas As DataTable = Nothing
            Dim Series As DataTable = Nothing
            Dim Servicios As DataTable = Nothing
            Dim ServImprime As DataTable = Nothing
            Dim ServImpuesto As DataTable = Nothing
            Dim Pendientes As DataTable = Nothing
            Dim Observaciones As DataTable = Nothing
            Dim Cupones As DataTable = Nothing
            Dim FormaPago As DataTable = Nothing
            Dim Promociones As DataTable = Nothing
            Dim DescLaboratorios As DataTable = Nothing
            Dim Cupones_Descuentos As DataTable = Nothing


            ' Alias A is the detail table and alias B is the article info table; later filters and
            ' the ordering use these aliases.
            List_Detail_GenerarQuery(Query, "Ticket_Detalle", "Articulo_Info")
            Query.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))
            Dim Parametros As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            ' If the parameters fail to load, no warranty filter is added and every serialized
            ' ticket line is listed.
            If Parametros.Load(_Cols.Emp_Id) = True Then
                If Parametros.Param.CargarGarantiasVencidas = False Then
                    exists.From(New TFrom("Ticket_Detalle_Serie", "E", True))
                    exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                    exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                    exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                    exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                    exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                    ' Warranty test: Detalle_Fecha + Detalle_DiasGarantia >= Now. A serial sold
                    ' 100 days ago with 90 warranty days fails the test, so its line is dropped;
                    ' with 120 warranty days the line is kept.
                    exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.MayorOIgual, New TValue(Now()))
                    ' The EXISTS is correlated on company, document type, branch, register,
                    ' document id and article, so each detail line is matched only against its own
                    ' serial rows.
                    Query.AndExits(exists)
                End If
            End If

            List_Detail_GenerarQuery(Query1, "Ticket_Detalle", "Articulo_Info")
            Query1.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))

            ' Only the non-serialized query has the ordering by article name.
            Query1.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)


            union.AddSql(Query)
            union.AddSql(Query1)
            If union.Open() Then
                ' Zero rows means the document is not in the ticket tables. All four builders are
                ' cleared so that conditions from the ticket attempt do not carry over into the
                ' Factura queries.
                If union.RowCount = 0 Then
                    'vamos por factura facturado
                    union.Clear()
                    Query.Clear()
                    Query1.Clear()
                    exists.Clear()
                    List_Detail_GenerarQuery(Query, "Factura_Detalle", "Articulo_Info")
                    Query.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))
                    ' This branch reuses the parameters loaded above and does not load them again.
                    If Parametros.Param.CargarGarantiasVencidas = False Then
                        exists.From(New TFrom("Factura_Detalle_Serie", "E", True))
                        exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                        exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                        exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                        exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                        exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                        exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                        exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.MayorOIgual, New TValue(Now()))
                        Query.AndExits(exists)
                    End If

                    List_Detail_GenerarQuery(Query1, "Factura_Detalle", "Articulo_Info")
                    Query1.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))

                    Query1.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)


                    union.AddSql(Query)
                    union.AddSql(Query1)


                    ' An empty Factura result still counts as success: _Eof becomes True and the
                    ' method returns True.
                    If union.Open() Then
                        _Eof = IIf(union.RowCount <= 0, True, False)
                        ' Clear() runs before any table is added, so _Data holds only this call's
                        ' results.
                        Clear()
                        union.Data.TableName = "Detalle"
                        _Data.Tables.Add(union.Data)
                        ' In this branch the rows came from the Factura tables, and True is passed
                        ' to each flag-taking loader. The ticket branch passes False. Each related
                        ' table is added only when its loader returns True.
                        If Cargar_Impuestos(True, Impuestos) Then _Data.Tables.Add(Impuestos)
                        If Cargar_Descuentos(True, Descuentos) Then _Data.Tables.Add(Descuentos)
                        If Cargar_Descuento_Notas(True, Descuentos_Notas) Then _Data.Tables.Add(Descuentos_Notas)
                        ' The serial loader also gets the warranty flag, so its filtering can
                        ' follow the rule applied to the detail lines.
                        If Cargar_Series(True, Series, Parametros.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Series)
                        If Cargar_Servicios(True, Servicios) Then _Data.Tables.Add(Servicios)
                        If Cargar_Servicio_Impuesto(True, ServImpuesto) Then _Data.Tables.Add(ServImpuesto)
                        ' The pending-delivery and sponsor-coupon loaders take no ticket/factura
                        ' flag.
                        If Cargar_Pendiente_Entrega(Pendientes) Then _Data.Tables.Add(Pendientes)
                        If Cargar_Observaciones(True, Observaciones) Then _Data.Tables.Add(Observaciones)
                        If Cargar_Cupones_Patrocinador(Cupones) Then _Data.Tables.Add(Cupones)
                        If Cargar_Forma_Pago(True, FormaPago) Then _Data.Tables.Add(FormaPago)
                        If Cargar_Promocion(True, Promociones) Then _Data.Tables.Add(Promociones)
                        If Cargar_Descuentos_Laboratorio(True, DescLaboratorios) Then _Data.Tables.Add(DescLaboratorios)
                        If Cargar_Cupones_Descuentos(True, Cupones_Descuentos) Then _Data.Tables.Add(Cupones_Descuentos)
                        _MsgError = ""
                        ' _Cols is re-initialized after a successful load.
                        _Cols.Initialize()
                        Return True
                    Else
                        ' The Factura union failed. The error is logged and kept in _MsgError.
                        Save_Msg(Me, union.MSG_Error, "List_Detail")
                        _MsgError = union.MSG_Error
                        Return False
                    End If
                Else
                    ' Ticket branch: the union already returned rows and is used as is.
                    _Eof = IIf(union.RowCount <= 0, True, False)
                    Clear()
                    union.Data.TableName = "Detalle"
                    _Data.Tables.Add(union.Data)
                    If Cargar_Impuestos(False, Impuestos) Then _Data.Tables.Add(Impuestos)
                    If Cargar_Descuentos(False, Descuentos) Then _Data.Tables.Add(Descuentos)
                    If Cargar_Descuento_Notas(False, Descuentos_Notas) Then _Data.Tables.Add(Descuentos_Notas)
                    If Cargar_Series(False, Series, Parametros.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Series)
                    If Cargar_Servicios(False, Servicios) Then _Data.Tables.Add(Servicios)
                    ' In this branch the pending-delivery table is added before the service-tax
                    ' table, the reverse of the Factura branch. Code that reads _Data tables by
                    ' position sees a different order.
                    If Cargar_Pendiente_Entrega(Pendientes) Then _Data.Tables.Add(Pendientes)
                    If Cargar_Servicio_Impuesto(False, ServImpuesto) Then _Data.Tables.Add(ServImpuesto)
                    If Cargar_Observaciones(False, Observaciones) Then _Data.Tables.Add(Observaciones)
                    If Cargar_Cupones_Patrocinador(Cupones) Then _Data.Tables.Add(Cupones)
                    If Cargar_Forma_Pago(False, FormaPago) Then _Data.Tables.Add(FormaPago)
                    If Cargar_Promocion(False, Promociones) Then _Data.Tables.Add(Promociones)
                    If Cargar_Descuentos_Laboratorio(False, DescLaboratorios) Then _Data.Tables.Add(DescLaboratorios)
                    If Cargar_Cupones_Descuentos(False, Cupones_Descuentos) Then _Data.Tables.Add(Cupones_Descuentos)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
            Else
                ' The first union failed to open. No Factura fallback is attempted in that case.
                Save_Msg(Me, union.MSG_Error, "List_Detail")
                _MsgError = union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception becomes a False return, with its message in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lighter form of List_Detail. It uses one query joined to the Articulo table and adds its
    ''' Articulo_Tiempo_Garantia column. It applies no serial or warranty filtering and loads no
    ''' related tables. It uses the same ticket-first, Factura-fallback order, and the single result
    ''' is stored as "Detalle".
    ''' </summary>
    Public Function List_Solo_Detail() As Boolean
        Try



            Dim Query As New TQuery(_Transaccion.Conexion)

            List_Detail_GenerarQuery(Query, "Ticket_Detalle", "Articulo")
            ' The warranty-time column is added after the shared query builder, so it appears in
            ' both attempts.
            Query.Selected(New TField("B", "Articulo_Tiempo_Garantia"))
            If Query.Open() Then
                If Query.RowCount = 0 Then
                    'vamos por factura facturado
                    Query.Clear()
                    List_Detail_GenerarQuery(Query, "Factura_Detalle", "Articulo")
                    Query.Selected(New TField("B", "Articulo_Tiempo_Garantia"))
                    If Query.Open() Then
                        ' A Factura result with no rows still returns True, with _Eof set to True.
                        _Eof = IIf(Query.RowCount <= 0, True, False)
                        Clear()
                        Query.Data.TableName = "Detalle"
                        _Data.Tables.Add(Query.Data)
                        _MsgError = ""
                        _Cols.Initialize()
                        Return True
                    Else
                        Save_Msg(Me, Query.MSG_Error, "List_Solo_Detail")
                        _MsgError = Query.MSG_Error
                        Return False
                    End If
                Else
                    _Eof = IIf(Query.RowCount <= 0, True, False)
                    Clear()
                    Query.Data.TableName = "Detalle"
                    _Data.Tables.Add(Query.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
            Else
                ' If the ticket query fails to open, the method returns False without trying the
                ' Factura tables.
                Save_Msg(Me, Query.MSG_Error, "List_Solo_Detail")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs ReImprimir, then chooses which payment table to load from the document type, the
    ''' document class and the family that held the document. Example: a credit note with
    ''' Factura_Clase 3 found in the Factura tables loads "Factura_Detalle_Convenio_FP". Other
    ''' document types and classes load no payment table. It returns True only when every step
    ''' completes without an exception.
    ''' </summary>
    Public Function Reimprimir_ConTipo() As Boolean
        Dim True_ As Boolean = False
        Dim Tabla_FormaPago As String = ""
        Try
            ' _enTicket is reset first. ReImprimir sets it only when it finds a header, so
            ' without the reset a value left over from an earlier call would remain.
            _enTicket = False
            ' If ReImprimir returns False (no header found), this method also returns False and
            ' runs none of the later steps.
            If ReImprimir() Then
                If _Cols.TipoDoc_id = TTipoDoc.Factura Then
                    If _enTicket Then
                        Tabla_FormaPago = "Ticket_Forma_Pago"
                    Else
                        Tabla_FormaPago = "Factura_Forma_Pago"
                    End If
                ElseIf _Cols.TipoDoc_id = TTipoDoc.Nota_Credito And (_Cols.Factura_Clase = 2 Or _Cols.Factura_Clase = 3) Then
                    If _Cols.Factura_Clase = 2 Then
                        If _enTicket Then
                            Tabla_FormaPago = "Ticket_Detalle_Aseguradora_FP"
                        Else
                            Tabla_FormaPago = "Factura_Detalle_Aseguradora_FP"
                        End If
                    ElseIf _Cols.Factura_Clase = 3 Then
                        If _enTicket Then
                            Tabla_FormaPago = "Ticket_Detalle_Convenio_FP"
                        Else
                            Tabla_FormaPago = "Factura_Detalle_Convenio_FP"
                        End If
                    End If
                End If
                If Tabla_FormaPago <> "" Then
                    ' A False return with an empty _MsgError is ignored. The reprint aborts only
                    ' when the loader left a message.
                    If Not Carga_FormaPago_Reimpresion(Tabla_FormaPago) Then
                        If _MsgError <> "" Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If
                ' When the detail dataset in _Cols contains a "FacturaExpress" table, its header
                ' is loaded as well. Here any failure aborts the reprint, even one with an empty
                ' message.
                If _Cols.Detalle.Tables.Contains("FacturaExpress") Then
                    If Not Express_Encabezado_ListKey() Then
                        Throw New Exception(_MsgError)
                    End If
                End If

                True_ = True
            End If
        Catch ex As Exception
            ' On any failure True_ stays False, and the message is kept in _MsgError.
            Save_Msg(Me, ex.Message, "Reimprimir_ConTipo")
            _MsgError = ex.Message
        End Try
        Return True_
    End Function

    ''' <summary>
    ''' Finds the document header in Ticket_Encabezado or Factura_Encabezado and loads its detail.
    ''' It picks the matching family of table names and then runs each reprint loader in sequence.
    ''' It returns True as soon as a header is found. A later loader that fails with a message
    ''' throws into the catch, but True_ is already True, so the method still returns True with
    ''' _MsgError set.
    ''' </summary>
    Public Function ReImprimir() As Boolean
        Dim True_ As Boolean = False
        Dim Tabla_Observacion As String = ""
        Dim Tabla_Servicio As String = ""
        Dim Tabla_ServicioImpuesto As String = ""
        Dim Tabla_Cupon As String = ""
        Dim Tabla_ServExterno As String = ""
        Dim Tabla_Impuestos As String = ""
        Dim Tabla_Aseguradora As String = ""
        Dim Tabla_Convenio As String = ""
        Dim Tabla_DescLaboratorios As String = ""
        Try


            ' Ticket tables are tried first, and the Factura tables only when no ticket header is
            ' found.
            If Consulta_Encabezado("Ticket_Encabezado") Then
                ' The detail load's result is not checked.
                Consulta_Detalle("Ticket_Detalle")
                Tabla_Observacion = "Ticket_Detalle_Observacion"
                Tabla_Servicio = "Ticket_Detalle_Servicio"
                Tabla_ServicioImpuesto = "Ticket_Detalle_Servicio_Impuesto"
                Tabla_Cupon = "Ticket_Detalle_Cupon"
                Tabla_ServExterno = "Ticket_Detalle_ServExterno"
                Tabla_Impuestos = "Ticket_Detalle_Impuestos"
                Tabla_Aseguradora = "Ticket_Detalle_Aseguradora"
                Tabla_Convenio = "Ticket_Detalle_Convenio"
                Tabla_DescLaboratorios = "Ticket_Detalle_Laboratorio_Descuento"
                True_ = True
                ' _enTicket is True in the ticket branch and False in the invoice branch.
                ' Reimprimir_ConTipo and the tax subtotal loader read it to choose table names.
                _enTicket = True
            Else
                If Consulta_Encabezado("Factura_Encabezado") Then
                    Consulta_Detalle("Factura_Detalle")
                    Tabla_Observacion = "Factura_Detalle_Observacion"
                    Tabla_Servicio = "Factura_Detalle_Servicio"
                    Tabla_ServicioImpuesto = "Factura_Detalle_Servicio_Impuesto"
                    Tabla_Cupon = "Factura_Detalle_Cupon"
                    Tabla_ServExterno = "Factura_Detalle_ServExterno"
                    Tabla_Impuestos = "Factura_Detalle_Impuestos"
                    Tabla_Aseguradora = "Factura_Detalle_Aseguradora"
                    Tabla_Convenio = "Factura_Detalle_Convenio"
                    Tabla_DescLaboratorios = "Factura_Detalle_Laboratorio_Descuento"
                    True_ = True
                    _enTicket = False
                End If
            End If
            ' The loaders below run only when a header was found in one of the two families.
            If True_ = True Then
                ' Each loader follows the same rule: False with an empty _MsgError is tolerated,
                ' and False with a message stops the sequence.
                If Not Carga_Observaciones_Reimpresion(Tabla_Observacion) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_Servicios_Reimpresion(Tabla_Servicio) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                ' The pending-delivery table name is the Factura one in both branches.
                If Not Carga_Pendiente_Entrega_Reimpresion("Factura_Detalle_Pendiente_Entrega") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_Cupones_Reimpresion(Tabla_Cupon) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_ServExterno_Reimpresion(Tabla_ServExterno) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                ' Line taxes and service taxes are loaded in one step from two tables of the same
                ' family.
                If Not Carga_Impuesto_Reimpresion(Tabla_Impuestos, Tabla_ServicioImpuesto) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                ' The express-invoice loader takes no table name.
                If Not Carga_Factura_Express() Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_Aseguradora_Reimpresion(Tabla_Aseguradora) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_Convenio_Reimpresion(Tabla_Convenio) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                If Not Carga_DescLaboratorio_Reimpresion(Tabla_DescLaboratorios) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If
                ' The prefix "Ticket" or "Factura" comes from _enTicket, which was set above, so
                ' the subtotal taxes come from the same family as the header.
                If Not Carga_Impuesto_Subtotal_Reimpresion(IIf(_enTicket, "Ticket", "Factura")) Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If


            End If
        Catch ex As Exception
            ' Errors are logged with the exception's Source, not the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return True_
    End Function
    ''' <summary>
    ''' Finds the header and detail like ReImprimir, then fills _Cols with printing fields. These
    ''' come from the customer record, company parameters, prefactura data, seller name, user name
    ''' and the linked order id. The page label is set to "Fact. 1 de 1". It returns True whenever a
    ''' header was found, even if a later step throws.
    ''' </summary>
    Public Function Imprimir(Optional pNombreCliente As String = "") As Boolean
        Dim True_ As Boolean = False
        Try


            Dim Parametro As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            Dim Cliente As TCliente
            Dim Vendedor As TVendedor
            Dim Usuario As TSegUsuario
            Dim Bodega As TArticuloXBodega
            Dim Pedido As TPedido

            Dim Dtp As DataTable

            ' Same ticket-first, Factura-fallback lookup as ReImprimir.
            If Consulta_Encabezado("Ticket_Encabezado") Then
                Consulta_Detalle("Ticket_Detalle")
                True_ = True
            Else
                If Consulta_Encabezado("Factura_Encabezado") Then
                    Consulta_Detalle("Factura_Detalle")
                    True_ = True
                End If
            End If

            If True_ Then

                Cliente = New TCliente(_Transaccion.Conexion)
                Vendedor = New TVendedor(_Transaccion.Conexion)
                Usuario = New TSegUsuario(_Transaccion.Conexion)
                Bodega = New TArticuloXBodega(_Transaccion.Conexion)
                Pedido = New TPedido(_Transaccion.Conexion)

                ' TELEFONO CLIENTE

                Cliente.Col.Emp_Id = _Cols.Emp_Id
                Cliente.Col.Cliente_Id = _Cols.Cliente_Id
                ' Customer fields are copied only when the customer lookup succeeds. Otherwise
                ' they keep their previous values.
                If Cliente.ListKey Then
                    _Cols.Cliente_Telefono = Cliente.Col.Telefono
                    _Cols.Cliente_Direccion = Cliente.Col.Direccion
                    _Cols.Cliente_Cedula = Cliente.Col.Cedula
                    _Cols.Cliente_Plazo = Cliente.Col.Plazo
                    _Cols.Cliente_Precio = Cliente.Col.Precio
                    ' Due date is the document date plus the customer's credit days. A 30-day term
                    ' on a document dated day D gives D + 30.
                    _Cols.Fecha_Vence = _Cols.Fecha.AddDays(Cliente.Col.Plazo)
                End If
                ' A non-empty pNombreCliente replaces the customer name shown on the print. An
                ' empty string keeps the stored name.
                If pNombreCliente <> "" Then
                    _Cols.Cliente = pNombreCliente
                End If

                ' PARAMETROS DE LA EMPRESA
                If Not Parametro.Load(_Cols.Emp_Id) Then
                    ' A parameter load failure skips the remaining enrichment. True_ is already
                    ' True, so the caller still gets True, with _MsgError set.
                    Throw New Exception(Parametro.MSG_Error)
                End If

                ' PREFACTURA FECHA

                Dtp = SeleccionaPrefactura()
                ' A non-Nothing table is assumed to have at least one row, because row 0 is read
                ' directly.
                If Not IsNothing(Dtp) Then
                    _Cols.Prefactura_Fecha = Dtp.Rows(0)("Prefactura_Fecha")
                    _Cols.Transporte = Dtp.Rows(0)("Prefactura_Transporte")
                    _Cols.Transporte_Fecha = Dtp.Rows(0)("Prefactura_Transporte_Fecha")
                End If

                ' NOMBRE DEL VENDEDOR

                Vendedor.Col.Emp_Id = _Cols.Emp_Id
                Vendedor.Col.Vendedor_Id = _Cols.Vendedor_Id
                ' The seller name is set only when the seller lookup succeeds.
                If Vendedor.ListKey Then
                    _Cols.Vendedor = Vendedor.Col.Nombre
                End If

                ' NOMBRE DEL USUARIO

                Usuario.Col.Usuario_Id = _Cols.Usuario_Id
                ' The user lookup is keyed by user id alone, without the company.
                If Usuario.ListKey Then
                    _Cols.Usuario = Usuario.Col.Nombre
                End If

                'PEDIDO_ID

                _Cols.Pedido_Id = Retorna_Pedido
                ' NUMERO_FACTURAS
                _Cols.NumeroFactura = "Fact. 1 de 1"

            End If

        Catch ex As Exception
            ' Failures from the enrichment steps end up here and do not change the return value.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return True_
    End Function
    ''' <summary>
    ''' Looks up the order whose Pedido_Prefactura matches the document's PreFactura_id within the
    ''' same company and branch, and returns its Pedido_Id. A return of 0 means either no match or a
    ''' failure, and _MsgError tells them apart. The method also sets _Eof and calls Clear(), so it
    ''' changes state that the list methods share.
    ''' </summary>
    Public Function Retorna_Pedido() As Integer
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Pedido_Id"))
            Query.From(New TFrom("Pedido_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Pedido_Prefactura"), OperadoresFiltros.Igual, New TValue(_Cols.PreFactura_id))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Query.Data.TableName = "Encabezado"
                    ' If several orders reference the same prefactura, the first returned row
                    ' wins.
                    Return Query.Data.Rows(0)("Pedido_Id")
                Else
                    ' No matching order: _Eof is True and _MsgError is "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return 0
                End If
            Else
                ' Query failure is logged under this method's name and also returns 0.
                Save_Msg(Me, Query.MSG_Error, "Retorna_Pedido")
                _MsgError = Query.MSG_Error
                Return 0
            End If

        Catch ex As Exception
            ' Exceptions give 0 as well, with the message in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try

    End Function

#End Region

End Class
