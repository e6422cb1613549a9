' Computes invoice amounts and writes, sends, locks, unlocks and lists pre-invoices, all through
' the connection held in _Transaccion. Results and errors travel through shared state rather than
' return values: _Cols holds keys and computed amounts, _Data holds tables read or produced, and
' _MsgError holds the last failure text. Every method returns False on failure after setting
' _MsgError, and most also log through Save_Msg. The two insert sequences call the header, detail,
' bonus, discount, expense, tax and promotion inserts in the same fixed order. Only
' Insertar_para_PedidoWeb opens and closes a transaction itself.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TPrefacProforma
    Inherits TManagerTable


#Region "Campos"

#End Region

#Region "Metodos"


    ''' <summary>
    ''' Sets _Cols.Monto_Facturar to the sum of prefactura line total times dispatched quantity,
    ''' plus _Cols.Servicios. For example, lines of 10 × 3 and 4 × 5 with Servicios 5 give 30 + 20 +
    ''' 5 = 55. pCedi_id filters the prefactura's Suc_Id and the dispatch Cedi_Id, while pSuc_id
    ''' filters the order and the dispatch Suc_id.
    ''' </summary>
    Public Function Monto_Total_Facturar(ByVal pEmp_id As Integer, ByVal pCedi_id As Integer,
                                         ByVal pPrefactura_id As Integer, ByVal pSuc_id As Integer,
                                         ByVal pPedido_Id As Integer) As Boolean
        Try
            ' Runs before any query, and _Cols.Servicios is read only after it; if it fails, the
            ' method returns False without touching the database.
            If Determina_Total_Servicios() = False Then
                Return False
            End If

            Dim cmd As New TQuery(_Transaccion.Conexion)
            Dim Pedido_Factura_Directo As Boolean = False
            cmd.Clear()
            cmd.Selected(New TField("P", "Pedido_Factura_Directo"))
            cmd.From(New TFrom("Pedido_Encabezado", "P", True))
            cmd.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmd.Where(New TField("P", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            cmd.Where(New TField("P", "Pedido_id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))
            ' A missing order or a failed query throws here, and the outer Catch turns it into
            ' False with the message in _MsgError.
            If cmd.Open = True Then
                If cmd.RowCount > 0 Then
                    Pedido_Factura_Directo = CBool(cmd.Data.Rows(0).Item("Pedido_Factura_Directo"))
                Else
                    Throw New Exception("No hay pedido para determinar si se factura directamente")
                End If
            Else
                Throw New Exception(cmd.MSG_Error)
            End If

            ' The same query object is reset so the second query does not carry the order lookup's
            ' select, from and filters.
            cmd.Clear()
            ' Orders invoiced directly are priced on the quantity ordered, all others on the
            ' audited quantity.
            If Pedido_Factura_Directo = True Then
                cmd.Selected(New TSum(New TExpOperation(New TField("P", "Detalle_Total"), OperacionExp.Mult, New TField("D", "Detalle_Cantidad_Pedida")), "Monto"))
            Else
                cmd.Selected(New TSum(New TExpOperation(New TField("P", "Detalle_Total"), OperacionExp.Mult, New TField("D", "Detalle_Cantidad_Auditada")), "Monto"))
            End If
            ' The two tables are joined only by the Where conditions below on company, center,
            ' branch and article.
            cmd.From(New TFrom("PV_Prefactura_Detalle", "P", True))
            cmd.From(New TFrom("Inv_Despacho_Detalle", "D", True))

            cmd.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            cmd.Where(New TField("P", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pCedi_id))
            cmd.Where(New TField("P", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_id))

            cmd.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            cmd.Where(New TField("D", "Cedi_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
            cmd.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))

            cmd.Where(New TField("D", "Pedido_id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))
            ' Dispatch rows whose SubPedido_id or Detalle_Id is zero are left out of the sum.
            cmd.Where(New TField("D", "SubPedido_id"), OperadoresFiltros.Diferente, New TValue(0))
            cmd.Where(New TField("D", "Detalle_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' The join is by article only, so an article on several dispatch lines of the order
            ' adds one product per matching pair.
            cmd.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("P", "Articulo_Id"))

            If cmd.Open = True Then
                If cmd.RowCount > 0 Then
                    ' The database sum is added to the services total computed earlier; the column
                    ' alias "Monto" set in TSum is the name read here.
                    _Cols.Monto_Facturar = cmd.Data.Rows(0).Item("Monto") + _Cols.Servicios
                    Return True
                Else
                    ' With no row, _Cols is reset through Initialize, so no earlier Monto_Facturar
                    ' survives a failed call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, cmd.MSG_Error, "Monto_Total_Facturar")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the full insert chain, including services and their taxes, stopping at the first step
    ''' that returns False. Each step leaves its reason in _MsgError, which is rethrown so the Catch
    ''' logs it once. No transaction is begun, committed or rolled back here, so rows from steps
    ''' that already ran stay unless the caller's transaction undoes them.
    ''' </summary>
    Public Function Insertar_Distribucion() As Boolean
        Try
            If Me.Insertar_Encabezado() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Detalle() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Bonificaciones() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Descuentos() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Gasto() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Articulo_Gasto = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Impuestos() = False Then
                Throw New Exception(_MsgError)
            End If
            If Me.Insertar_Promociones() = False Then
                Throw New Exception(_MsgError)
            End If

            ' Services and service taxes are inserted only in this sequence; the web order
            ' sequence below omits both.
            If Me.Insertar_Servicios() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Servicio_Impuesto() = False Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same insert chain as Insertar_Distribucion, without services, plus a status log row built
    ''' from the web order parameters. Everything runs inside one transaction: it commits only after
    ''' every step succeeds and rolls back on the first failure.
    ''' </summary>
    Public Function Insertar_para_PedidoWeb(ByVal pPedidoweb_Id As Integer, ByVal pPedidoSuc_Id As Integer, _
                                            ByVal pCantidad_Lineas As Integer, ByVal pProv_Id As Integer, _
                                            ByVal pAgencia_Id As Integer, ByVal pUsuario_Id As Integer) As Boolean
        Try
            ' Begun before the first insert, so the RollBack in the Catch covers every step run so
            ' far.
            _Transaccion.BeginTransaction()

            If Me.Insertar_Encabezado() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Detalle() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Bonificaciones() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Descuentos() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Gasto() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Articulo_Gasto = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Impuestos() = False Then
                Throw New Exception(_MsgError)
            End If

            If Me.Insertar_Promociones() = False Then
                Throw New Exception(_MsgError)
            End If

            ' The status log is written last, only after every document insert succeeded.
            If Me.Insertar_Bitacora_Estatus(pPedidoweb_Id, pPedidoSuc_Id, pCantidad_Lineas, pProv_Id, pAgencia_Id, pUsuario_Id) = False Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolled back after the message is logged and stored, so _MsgError keeps the failing
            ' step's text.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the report fields, looks up the company, branch and client names, and copies totals
    ''' and lines from the "Encabezado" and "Detalle" tables of _Data into _DtDetalle before
    ''' building the e-mail. It returns False with "No hay valores" only when _Data is Nothing. A
    ''' missing or empty "Encabezado" table returns True without sending anything.
    ''' </summary>
    Public Function Enviar_Prefactura(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' Cleared first so a call that fails or finds no header leaves no values from an
            ' earlier prefactura.
            _SucursalActual = ""
            _ClienteActual = ""
            _DocumentoActual = 0
            _ClienteTelefono = ""
            _ClienteEmail = ""
            _EmpresaNombre = ""
            _CBTotal = 0.0
            _DescTotal = 0.0
            _GastoTotal = 0.0
            _ImpuestoTotal = 0.0
            _CNTotal = 0.0
            ' A fresh detail table is built on each call, so lines never accumulate across calls.
            _DtDetalle = Me.ConstruirTablaDetalle()

            If IsNothing(_Data) = False Then
                If _Data.Tables.Contains("Encabezado") Then
                    If _Data.Tables("Encabezado").Rows.Count > 0 Then
                        Dim DREncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)
                        Dim DRDetalle As DataRow = Nothing
                        Dim DRDetalleC As DataRow = Nothing

                        ' Company and branch come from pParam; the client key is taken from the
                        ' header row.
                        Dim _Empresa As New WELVAVEX.Catalogos.TEmpresa(_Transaccion.Conexion)
                        With _Empresa
                            .Col.Emp_Id = pParam.Empresa
                            .ListKey()
                            _EmpresaNombre = .Col.Nombre
                        End With

                        Dim _Sucursal As New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)
                        With _Sucursal
                            .Col.Emp_Id = pParam.Empresa
                            .Col.Suc_Id = pParam.Sucursal
                            .ListKey()
                            Me._SucursalActual = .Col.Nombre
                            Me._SucEmail = .Col.Email
                        End With

                        Dim _Cliente As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                        With _Cliente
                            .Col.Emp_Id = pParam.Empresa
                            .Col.Cliente_Id = CInt(DREncabezado.Item("Cliente_Id"))
                            .ListKey()
                            Me._ClienteActual = .Col.Nombre
                            Me._ClienteTelefono = .Col.Telefono
                            Me._ClienteEmail = .Col.Email
                        End With

                        ' Totals are copied from the header as stored, not recomputed from the
                        ' lines; a DBNull value makes CDbl throw and the Catch returns False.
                        Me._DescTotal = CDbl(DREncabezado.Item("PrefacProf_Descuento"))
                        Me._GastoTotal = CDbl(DREncabezado.Item("PrefacProf_Gasto"))
                        Me._ImpuestoTotal = CDbl(DREncabezado.Item("PrefacProf_Impuesto"))
                        Me._CBTotal = CDbl(DREncabezado.Item("PrefacProf_Subtotal"))
                        Me._CNTotal = CDbl(DREncabezado.Item("PrefacProf_Total"))
                        Me._DocumentoActual = CInt(DREncabezado.Item("PrefacProf_Id"))
                        Me._TituloHtml = "Prefactura Autogenerada : " & DREncabezado.Item("PrefacProf_Id")
                        ' Assumes a "Detalle" table is present whenever the header has rows;
                        ' otherwise this access throws and the method returns False through the
                        ' Catch.
                        Me._Cant_Lineas = Me._Data.Tables("Detalle").Rows.Count

                        ' Each source line is mapped column by column, for example Articulo_Id
                        ' into Articulo and Detalle_Total into PrecioTotal.
                        For Each DRDetalle In Me._Data.Tables("Detalle").Rows
                            DRDetalleC = Me._DtDetalle.NewRow
                            DRDetalleC.Item("Articulo") = DRDetalle.Item("Articulo_Id")
                            DRDetalleC.Item("Articulo_Nombre") = DRDetalle.Item("Articulo_Nombre")
                            DRDetalleC.Item("Cantidad") = DRDetalle.Item("Detalle_Cantidad")
                            DRDetalleC.Item("PrecioUnitario") = DRDetalle.Item("Detalle_Precio_Unitario")
                            DRDetalleC.Item("Descuento") = DRDetalle.Item("Detalle_Descuento_Monto")
                            DRDetalleC.Item("Gasto") = DRDetalle.Item("Detalle_Gasto_Monto")
                            DRDetalleC.Item("Impuesto") = DRDetalle.Item("Detalle_Impuesto_Monto")
                            DRDetalleC.Item("PrecioTotal") = DRDetalle.Item("Detalle_Total")

                            Me._DtDetalle.Rows.Add(DRDetalleC)
                        Next

                        ' Only a failure to build or send the e-mail returns False here. The message
                        ' logged is generic.
                        If Me.Construir_EMail(pParam.Empresa, pParam.Sucursal) = False Then
                            Save_Msg(Me, "Enviar Email", "Enviar Prefactura")
                            Return False
                        End If
                    End If
                End If
                ' Also reached when the header table is missing or empty.
                Return True
            Else
                _MsgError = "No hay valores"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads _Cols.Emp_Id and _Cols.Suc_Id, so both must be set before calling. It returns True if
    ''' at least one web order status row points to the prefactura. False means either no link or a
    ''' query failure; only the latter is logged, and _MsgError tells them apart.
    ''' </summary>
    Public Function Tiene_Pedido_Web_Asociado(ByVal pPrefactura_Id As Integer) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("PedidoWeb_Id"))
            cmd.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", True))
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))
            If cmd.Open = True Then
                If cmd.RowCount > 0 Then
                    Return True
                Else
                    _MsgError = "No hay Pedido WEB asociado"
                    Return False
                End If
            Else
                Save_Msg(Me, cmd.MSG_Error, "Tiene_Pedido_Web_Asociado")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The parameters are untyped and are passed straight into the filters. Every web prefactura
    ''' row matching company, branch, user and client is removed in one statement.
    ''' </summary>
    Public Function Delete_PrefacturaWeb(Emp_Id, Suc_Id, Usuario_Id, Cliente_Id) As Boolean
        Try
            Dim delete As New TDelete(_Transaccion.Conexion)
            delete.Table = "Pv_Prefactura_Web"
            delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))
            delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Suc_Id))
            delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Usuario_Id))
            delete.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Cliente_Id))
            If delete.Execute Then
                Return True
            Else
                Save_Msg(Me, delete.MSG_Error, "Delete_PrefacturaWeb")
                _MsgError = delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Delete_PrefacturaWeb")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Marks the prefactura in _Cols as in use by _Cols.Usuario_Usa, stamped with the current time.
    ''' The update ignores the current lock state, so a second call replaces the user and time
    ''' already stored.
    ''' </summary>
    Public Function Bloquear_Prefactura() As Boolean
        Try
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "PV_Prefactura_Encabezado"
            update.SetValue("Prefactura_En_Uso", New TValue(True))
            update.SetValue("Prefactura_Usuario_Usa", New TValue(_Cols.Usuario_Usa))
            update.SetValue("Prefactura_Fecha_Uso", New TValue(Now()))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            update.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            If update.Execute() = True Then
                Return True
            Else
                _MsgError = update.MSG_Error
                Save_Msg(Me, _MsgError, "Bloquear_Prefactura")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases the lock by setting the user to 0; the time column is still stamped, so it records
    ''' when the lock was released.
    ''' </summary>
    Public Function Desbloquear_Prefactura() As Boolean
        Try
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "PV_Prefactura_Encabezado"
            update.SetValue("Prefactura_En_Uso", New TValue(False))
            update.SetValue("Prefactura_Usuario_Usa", New TValue(0))
            update.SetValue("Prefactura_Fecha_Uso", New TValue(Now()))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            update.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            If update.Execute() = True Then
                Return True
            Else
                _MsgError = update.MSG_Error
                Save_Msg(Me, _MsgError, "Desbloquear_Prefactura")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every locked prefactura of the company in _Cols across all branches, with branch name,
    ''' user name and lock time. Because users are matched through Prefactura_Usuario_Usa, a lock
    ''' whose user has no Seg_Usuario row does not appear.
    ''' </summary>
    Public Function Listado_Prefacturas_Bloqueadas() As Boolean
        Try
            Dim qr As New TQuery(Me._Transaccion.Conexion)

            qr.Selected(New TField("B", "Suc_Nombre", "Sucursal"))
            qr.Selected(New TField("A", "Prefactura_Id", "Prefactura"))
            qr.Selected(New TField("C", "Usuario_Nombre", "Usuario"))
            qr.Selected(New TField("A", "Prefactura_Fecha_Uso", "Fecha"))
            qr.From(New TFrom("PV_Prefactura_Encabezado", "A", True))
            qr.From(New TFrom("Sucursal", "B", True))
            qr.From(New TFrom("Seg_Usuario", "C", True))
            qr.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            qr.Where(New TField("A", "Prefactura_En_Uso"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(True))
            qr.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qr.Where(New TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            qr.Where(New TField("C", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Prefactura_Usuario_Usa"))

            If qr.Open = True Then
                ' The result is added as a new table in _Data for the caller to read, so _Data
                ' must already exist; _MsgError is cleared only on success.
                Me._Data.Tables.Add(qr.Data)
                Me._MsgError = ""
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qr.MSG_Error, "Listado_Prefacturas_Bloqueadas")
                Me._MsgError = qr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
