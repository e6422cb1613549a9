' Records goods still owed to a customer after a cash or credit invoice, and lists those pending
' lines back. Insert runs seven steps in order under one transaction: it creates, applies and
' receives an inventory movement, writes a pending-delivery header and its detail lines, stores
' lot rows, and posts lot exits to the inventory queue. Any step that fails rolls the whole
' transaction back. The steps share state through _Cols: the movement sets Mov_Id, the header sets
' Pendiente, later steps read both, and the movement steps edit the Encabezado row in
' _Cols.Detalle. List_Fact_PendientesEntrega returns the open invoice lines together with the
' invoice header data and the lots recorded for that invoice.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TFacturaPendiente
    Inherits TManagerTable

    ''' <summary>
    ''' Working record for a single Insert or Record_Load. Its Detalle DataSet carries the input
    ''' tables (Encabezado, Detalle, Pendientes, DataMatrix), and the steps of Insert write Mov_Id
    ''' and Pendiente back into it.
    ''' </summary>
    Private _Cols As New TRegFacturaPendiente

    ''' <summary>
    ''' Callers fill Emp_Id, Suc_Id, TipoDoc_id, Caja_Id, Factura_Id, Detalle, EsAnulacion,
    ''' BodegaFacturacion_Id and Cliente_Id here before calling Insert, because every step reads its
    ''' keys from this record.
    ''' </summary>
    Public Property Col As TRegFacturaPendiente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFacturaPendiente)
            _Cols = value
        End Set
    End Property
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Each step returns False after putting its reason in _MsgError, and the Throw turns that into
    ''' an exception. The Catch can then roll back and log in one place. The order matters: the
    ''' movement steps must run before the header and detail steps, because the header stores Mov_Id
    ''' and the detail step queues inventory only when Mov_Id is not 0.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim o As Boolean = True

        Try
            ' All queries and writes below use _Transaccion.Conexion, so they all commit together
            ' at Commit or are all undone by RollBack.
            _Transaccion.BeginTransaction()

            If Not Insertar_Movimiento_Inventario() Then
                Throw New Exception(_MsgError)
            End If

            ' Aplicar and Recibir edit the same Encabezado row that Insertar_Movimiento_Inventario
            ' used, moving its state to AP and then RE. They are only meaningful after the
            ' movement exists.
            If Not Aplicar_Movimiento_Inventario() Then
                Throw New Exception(_MsgError)
            End If

            If Not Recibir_Movimiento_Inventario() Then
                Throw New Exception(_MsgError)
            End If

            ' This step generates Pendiente, and the detail step that follows uses it as its key,
            ' so these two calls must keep this order.
            If Not Insertar_Encabezado_Pendiente_Entrega() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Pendiente_Entrega() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Lotes_Pendientes_Entrega() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Lote_Ticket_Factura() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
        Catch ex As Exception
            _Transaccion.RollBack()
            ' This is the only place where errors from the movement steps and the lot/ticket step
            ' are logged, because those helpers only set _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        Return o

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Builds a TRegDataSet for one invoice, identified by Param.Empresa, Sucursal, Caja and Id,
    ''' restricted to the cash and credit invoice types. It holds up to three tables: Detalle for
    ''' the open lines, Adicionales for client and warehouse data, and DetalleLotes for lots already
    ''' recorded. Errors are not thrown; they come back in msgError.
    ''' </summary>
    Public Function List_Fact_PendientesEntrega(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet
        Dim oReg As New WELVAVEX.AccesoTablas.TRegDataSet

        Try
            ' Text list of the two invoice type codes, used as the IN set so that only these
            ' document types match.
            Dim Estados_Factura_Afectan As String = CStr(TTipoDoc.Factura_Contado) & "," & CStr(TTipoDoc.Factura_Credito)
            ' Computed column Pendiente = Detalle_Cantidad - Detalle_Entregado. For example, a
            ' line of 10 with 4 delivered shows 6 pending.
            Dim Exp As New TExpOperation(New TField("Detalle_Cantidad"), OperacionExp.Resta, New TField("Detalle_Entregado"), "Pendiente")

            Dim oData As New TQuery(_Transaccion.Conexion)
            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "TipoDoc_id"))
            oData.Selected(New TField("A", "Suc_Id"))
            oData.Selected(New TField("A", "Caja_Id"))
            oData.Selected(New TField("A", "Factura_Id"))
            oData.Selected(New TField("A", "Detalle_Id"))
            oData.Selected(New TField("A", "Articulo_Id"))
            oData.Selected(New TField("A", "Detalle_Auditada"))
            oData.Selected(New TField("B", "Articulo_Nombre"))
            oData.Selected(New TField("A", "Detalle_Cantidad"))
            oData.Selected(New TField("B", "Articulo_Decimales"))
            oData.Selected(New TField("B", "Articulo_Aplica_Lote"))

            oData.Selected(New TField("B", "Articulo_Vence"))
            oData.Selected(New TField("B", "Articulo_Dias_Vence"))

            oData.Selected(New TField("B", "Articulo_Codigo_Principal"))
            ' The same lot flag is selected a second time under the alias Aplica_Lote, so the
            ' result carries it under both column names.
            oData.Selected(New TField("B", "Articulo_Aplica_Lote", "Aplica_Lote"))
            oData.Selected(Exp)
            ' The output column Detalle_Entregado is a constant 0, not the stored value. Pendiente
            ' above is computed from the stored column before this constant applies.
            oData.Selected(New TValue(0, "Detalle_Entregado"))

            oData.From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
            oData.From(New TFrom("Articulo", "B", True))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(Estados_Factura_Afectan))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
            oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ' These two predicates join the pending lines to Articulo on company and article.
            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oData.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            ' Lines whose delivered amount has reached the quantity are excluded, so a fully
            ' delivered invoice returns no Detalle rows.
            oData.Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Entregado"))


            If oData.Open Then
                ' Datos gets a new DataSet only when the query opens. When no lines are pending it
                ' stays empty, and the two helper tables are not fetched.
                oReg.Datos = New DataSet
                If oData.RowCount > 0 Then
                    oData.Data.TableName = "Detalle"
                    ' Copy gives the result its own DataTable instance, separate from the query
                    ' object's table.
                    oReg.Datos.Tables.Add(oData.Data.Copy)

                    ' If either helper returns Nothing, Tables.Add raises an exception. The Catch
                    ' records it in _MsgError, and Datos keeps the tables that were already added.
                    oReg.Datos.Tables.Add(List_Fact_PendientesEntrega_Adic(Param))
                    oReg.Datos.Tables.Add(ListarDetalleLotes(Param))
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "List_Fact_PendientesEntrega")
                _MsgError = oData.MSG_Error
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        ' Whatever _MsgError holds at this point, including a message left by an earlier call on
        ' this instance, is handed back to the caller.
        oReg.msgError = _MsgError
        Return oReg
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of _Data.Tables(0), so _Data must hold at least one row. The
    ''' Pendiente_Id column maps to _Cols.Pendiente, and fields not read here keep whatever
    ''' Initialize leaves in them.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim oRow As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = oRow("Emp_Id")
        _Cols.Suc_Id = oRow("Suc_Id")
        _Cols.Pendiente = oRow("Pendiente_Id")
        _Cols.Pendiente_Fecha = oRow("Pendiente_Fecha")
        _Cols.TipoDoc_id = oRow("TipoDoc_Id")
        _Cols.Caja_Id = oRow("Caja_Id")
        _Cols.Factura_Id = oRow("Factura_Id")
        _Cols.Mov_Id = oRow("Mov_Id")

        oRow = Nothing
    End Sub

    ''' <summary>
    ''' The next Pendiente_Id is MAX + 1 within the company. For example, a max of 41 gives 42. An
    ''' empty table (MAX is NULL) gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oData As New TQuery(_Transaccion.Conexion)

        ' MAX over the company's headers; the branches below handle the NULL case.
        oData.Selected(New TMax(New TField("A", "Pendiente_Id"), "Maximo"))
        oData.From(New TFrom("Inv_Pendiente_Entrega_Encabezado", "A", True))
        oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If oData.Open Then
            If IsDBNull(oData.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return oData.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Insertar_Encabezado_Pendiente_Entrega catches this exception and turns it into a
            ' False result, which aborts Insert.
            Throw New Exception(oData.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Writes one Inv_Pendiente_Entrega_Encabezado row for the invoice and links it to the movement
    ''' created earlier through Mov_Id.
    ''' </summary>
    Private Function Insertar_Encabezado_Pendiente_Entrega() As Boolean
        Dim o As Boolean = True

        Try
            Dim oData As New TInsert(_Transaccion.Conexion)

            ' The new id is kept in _Cols so that Insertar_Detalle_Pendiente_Entrega keys its rows
            ' to this same header. The MAX read runs inside the open transaction.
            _Cols.Pendiente = GetNext_Identity()

            oData.Table = "Inv_Pendiente_Entrega_Encabezado"

            oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            oData.Into("Pendiente_Id", New TValue(_Cols.Pendiente))
            oData.Into("Pendiente_Fecha", New TValue(Now))
            oData.Into("TipoDoc_Id", New TValue(_Cols.TipoDoc_id))
            oData.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            oData.Into("Factura_Id", New TValue(_Cols.Factura_Id))
            oData.Into("Mov_Id", New TValue(_Cols.Mov_Id))
            ' Pendiente_Origen records the kind of operation: AN when the record comes from an
            ' annulment, AP otherwise.
            If _Cols.EsAnulacion Then
                oData.Into("Pendiente_Origen", New TValue("AN"))
            Else
                oData.Into("Pendiente_Origen", New TValue("AP"))
            End If
            If Not oData.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Insert")
                _MsgError = oData.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        Return o
    End Function

    ''' <summary>
    ''' Requires a Pendientes table in _Cols.Detalle. Each of its rows must supply Articulo_Id,
    ''' Pendiente_Cantidad and Saldo, and also Detalle_Cantidad and Detalle_Costo_Unitario when a
    ''' movement exists. For each row the method writes a detail line, adds the quantity to the
    ''' invoice's delivered balance and, if there is a movement, queues the inventory change.
    ''' </summary>
    Private Function Insertar_Detalle_Pendiente_Entrega() As Boolean
        Dim o As Boolean = True

        Try
            Dim itm As DataRow

            If Not _Cols.Detalle.Tables.Contains("Pendientes") Then
                Throw New Exception("No hay tabla Entrega")
            End If

            ' Any detail rows already stored under this Emp_Id/Suc_Id/Pendiente_Id are removed
            ' first, so the numbering below always starts cleanly at 1.
            Dim oData_Delete = New TDelete(_Transaccion.Conexion)

            oData_Delete.Table = "Inv_Pendiente_Entrega_Detalle"
            oData_Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oData_Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oData_Delete.Where(New TField("Pendiente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pendiente))

            If oData_Delete.Execute Then
                Dim oData As New TInsert(_Transaccion.Conexion)
                ' Detail ids follow row order starting at 1. Three Pendientes rows get Detalle_Id
                ' 1, 2 and 3.
                Dim count As Integer = 1

                For Each itm In _Cols.Detalle.Tables("Pendientes").Rows
                    oData.Clear()

                    oData.Table = "Inv_Pendiente_Entrega_Detalle"

                    oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    oData.Into("Pendiente_Id", New TValue(_Cols.Pendiente))
                    oData.Into("Detalle_Id", New TValue(count))
                    oData.Into("Articulo_Id", New TValue(itm("Articulo_Id")))
                    oData.Into("Pendiente_Cantidad", New TValue(itm("Pendiente_Cantidad")))

                    ' If the insert fails, the row is skipped: the method records the error,
                    ' leaves the result False and moves on to the next row. The balance update
                    ' runs only after a successful insert, and if it fails the whole method stops.
                    If Not oData.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Insertar_Detalle")
                        _MsgError = oData.MSG_Error
                        o = False
                    ElseIf Not Saldos_Fact_PendienteEntrega(itm("Articulo_Id"), itm("Pendiente_Cantidad"), Double.Parse(itm("Saldo"))) Then
                        Throw New Exception(_MsgError)
                    End If

                    ' Mov_Id is non-zero only after Insertar_Movimiento_Inventario has created a
                    ' movement. Without one, no queue entries are written.
                    If _Cols.Mov_Id <> 0 Then
                        Dim pParamEmpresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                        pParamEmpresa.Load(_Cols.Emp_Id)

                        ' Queues the line against the invoicing warehouse, using the line's full
                        ' Detalle_Cantidad and unit cost, not Pendiente_Cantidad.
                        If Not Insertar_Cola_Inventario(_Cols.Suc_Id,
                                                    _Cols.BodegaFacturacion_Id,
                                                    itm("Articulo_Id"),
                                                    itm("Detalle_Cantidad"),
                                                    itm("Detalle_Costo_Unitario"),
                                                    pParamEmpresa.Param.Costo_X_Sucursal) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    count = count + 1
                Next
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData_Delete.MSG_Error, "Insertar_Detalle")
                _MsgError = oData_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        Return o
    End Function

    ''' <summary>
    ''' Copies the optional DataMatrix lot rows into Factura_Detalle_Pendiente_Entrega_Lote for this
    ''' invoice. When there is no DataMatrix table the step succeeds without doing anything.
    ''' </summary>
    Private Function Insertar_Detalle_Lotes_Pendientes_Entrega() As Boolean
        Dim pResp As Boolean = True
        Dim pMaximo As Integer
        Dim itm As DataRow

        Try
            If Not _Cols.Detalle.Tables.Contains("DataMatrix") Then
                Return True
            End If

            Dim oQuery = New TQuery(_Transaccion.Conexion)

            ' Detalle_Id continues after the highest id already stored for this invoice. With an
            ' existing max of 5, three new lots get 6, 7 and 8. If there are no rows or the query
            ' fails, numbering starts at 1.
            oQuery.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            oQuery.From(New TFrom("Factura_Detalle_Pendiente_Entrega_Lote", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then
                If IsDBNull(oQuery.Data.Rows(0)("Maximo")) Then
                    pMaximo = 1
                Else
                    pMaximo = oQuery.Data.Rows(0)("Maximo") + 1
                End If
            Else
                pMaximo = 1
            End If

            Dim oData As New TInsert(_Transaccion.Conexion)

            For Each itm In _Cols.Detalle.Tables("DataMatrix").Rows
                oData.Clear()

                oData.Table = "Factura_Detalle_Pendiente_Entrega_Lote"

                oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                oData.Into("Caja_Id", New TValue(_Cols.Caja_Id))
                oData.Into("Factura_Id", New TValue(_Cols.Factura_Id))
                oData.Into("TipoDoc_Id", New TValue(_Cols.TipoDoc_id))
                oData.Into("Detalle_Id", New TValue(pMaximo))
                ' Lote_Vence is copied from a Vence column only when the DataMatrix table has one;
                ' otherwise 0 is stored.
                If _Cols.Detalle.Tables("DataMatrix").Columns.Contains("Vence") Then
                    oData.Into("Lote_Vence", New TValue(itm("Vence")))
                Else
                    oData.Into("Lote_Vence", New TValue(0))
                End If
                oData.Into("Articulo_Id", New TValue(itm("Articulo_Id")))
                oData.Into("Lote_Numero", New TValue(itm("Lote")))
                oData.Into("Lote_Cantidad", New TValue(itm("Cantidad")))
                oData.Into("Lote_Fecha_Vencimiento", New TValue(itm("Fecha_Vencimiento")))
                oData.Into("Usuario_Id", New TValue(itm("Usuario_Id")))
                oData.Into("Usuario_Id_Autoriza", New TValue(itm("Usuario_Id_Autoriza")))
                oData.Into("Fecha_Actualizacion", New TValue(Now))

                ' A failed insert marks the result False and records the error, but the loop still
                ' tries the remaining lots, and each one still uses up an id.
                If Not oData.Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Insertar_Detalle_Factura_Detalle_Pendiente_Entrega_Lote")
                    _MsgError = oData.MSG_Error

                    pResp = False
                End If

                pMaximo = pMaximo + 1
            Next
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            pResp = False
        End Try

        Return pResp
    End Function

    ''' <summary>
    ''' Asks the database function Obtener_Existencia_Lote for the stock of one lot in one
    ''' warehouse, then compares it with the requested quantity. For example, stock 3 against a
    ''' request of 5 gives False, and 5 against 5 gives True.
    ''' </summary>
    Private Function Existe_Existencias_Articulo_Lote(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pBodegaId As Integer, ByVal pArticulo As String, ByVal pLoteNumero As String, ByVal pCantidad As Double) As Boolean
        Try
            Dim oCant As Double = 0
            Dim oFn As New TFunction(_Transaccion.Conexion)

            oFn.FnName = "Obtener_Existencia_Lote"
            oFn.Param(New TValue(pEmpId))
            oFn.Param(New TValue(pSucId))
            oFn.Param(New TValue(pBodegaId))
            oFn.Param(New TValue(pArticulo))
            oFn.Param(New TValue(pLoteNumero))

            ' A failed call is logged but not returned early. RowAfected then decides: with no row
            ' the stock counts as 0, so only a request of 0 or less passes.
            If Not oFn.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oFn.MSG_Error, "Existe_Existencias_Articulo_Lote")
                _MsgError = oFn.MSG_Error
            End If

            If oFn.RowAfected > 0 Then
                oCant = CDbl(oFn.Data.Rows(0).Item(0))
            End If

            Return oCant >= pCantidad
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Existe_Existencias_Articulo_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes each DataMatrix lot to the ticket or invoice lot table, then posts a lot exit to the
    ''' inventory queue. Numbering works the same way as in
    ''' Insertar_Detalle_Lotes_Pendientes_Entrega.
    ''' </summary>
    Protected Function Insertar_Detalle_Lote_Ticket_Factura() As Boolean
        Try

            If Not _Cols.Detalle.Tables.Contains("DataMatrix") Then
                Return True
            End If


            Dim itm As DataRow
            Dim pMaximo As Integer
            Dim oData As New TInsert(_Transaccion.Conexion)
            Dim pTabla As String

            ' ExistsTicketFactura is True only when the invoice has no Ticket_Encabezado row and
            ' does have a Factura_Encabezado row. In every other case, including query errors,
            ' rows go to Ticket_Detalle_Lote.
            If ExistsTicketFactura(_Cols.Factura_Id) Then
                pTabla = "Factura_Detalle_Lote"
            Else
                pTabla = "Ticket_Detalle_Lote"
            End If

            Dim oQuery = New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            oQuery.From(New TFrom(pTabla, "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then
                If IsDBNull(oQuery.Data.Rows(0)("Maximo")) Then
                    pMaximo = 1
                Else
                    pMaximo = oQuery.Data.Rows(0)("Maximo") + 1
                End If
            Else
                pMaximo = 1
            End If

            Dim oCola As New TColaInventario(_Transaccion.Conexion)

            If Not _Cols.Detalle.Tables.Contains("DataMatrix") Then
                Throw New Exception("No hay tabla Entrega")
            End If

            For Each itm In _Cols.Detalle.Tables("DataMatrix").Rows
                oData.Clear()

                oData.Table = pTabla

                oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                oData.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                oData.Into("Caja_Id", New TValue(_Cols.Caja_Id))
                oData.Into("Factura_Id", New TValue(_Cols.Factura_Id))
                oData.Into("Detalle_Id", New TValue(pMaximo))
                oData.Into("Articulo_Id", New TValue(itm("Articulo_Id")))
                oData.Into("Lote_Numero", New TValue(itm("Lote")))
                oData.Into("Lote_Cantidad", New TValue(itm("Cantidad")))

                If _Cols.Detalle.Tables("DataMatrix").Columns.Contains("Vence") Then
                    oData.Into("Lote_Vence", New TValue(itm("Vence")))
                Else
                    oData.Into("Lote_Vence", New TValue(0))
                End If

                oData.Into("Lote_Fecha_Vencimiento", New TValue(itm("Fecha_Vencimiento")))
                oData.Into("Usuario_Id", New TValue(itm("Usuario_Id")))
                oData.Into("Usuario_Id_Autoriza", New TValue(itm("Usuario_Id_Autoriza")))
                ' Fecha_Despacho_Vale and Fecha_Actualizacion both get the current time at the
                ' moment each row is inserted.
                oData.Into("Fecha_Despacho_Vale", New TValue(Now))
                oData.Into("Fecha_Actualizacion", New TValue(Now))


                ' Unlike the pending-lot step, the first failed insert ends the method. The
                ' message includes the generated SQL and is logged later by Insert's Catch.
                If Not oData.Execute Then
                    _MsgError = "Insertar_Detalle_Lote_Ticket_Factura " & oData.MSG_Error & " " & oData.SQL
                    Return False
                End If

                With oCola.Col
                    .Initialize()
                    .Emp_id = _Cols.Emp_Id
                    ' The branch comes from the first Pendientes row, not from _Cols.Suc_Id. This
                    ' step therefore needs a Pendientes table with at least one row, and otherwise
                    ' it fails through the Catch.
                    .Suc_id = _Cols.Detalle.Tables("Pendientes").Rows(0)("Suc_Id")
                    .Bodega_id = _Cols.BodegaFacturacion_Id
                    .Caja_id = _Cols.Caja_Id
                    .Articulo_id = itm("Articulo_Id")
                    .Lote_Numero = itm("Lote")
                    .Operacion = TTipo_Operacion.Salida

                    .Documento_Tipo = "FAC"
                    .Documento_id = _Cols.Factura_Id
                    .Cliente_Id = _Cols.Cliente_Id
                    ' Exits are stored as negative quantities, so a lot quantity of 4 is queued as
                    ' -4.
                    .Cantidad = itm("Cantidad") * -1
                    ' Fecha_Vencimiento is parsed as text with Date.Parse, so it must be a date
                    ' string that the current culture can read.
                    .Articulo_Fecha_Vence = Date.Parse(itm("Fecha_Vencimiento"))
                    .SubDocumento_Id = 0
                    .Usuario_Id_Aplica = itm("Usuario_Id")
                    .TipoDocumento_Id = _Cols.TipoDoc_id
                End With

                If Not oCola.Insert_Cola_Existencias_Lote() Then
                    Throw New Exception(oCola.MSG_Error)
                End If

                pMaximo = pMaximo + 1
            Next

            Return True
        Catch ex As Exception
            _MsgError = "Insertar_Detalle_Lote_Ticket_Factura " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches Ticket_Encabezado first and Factura_Encabezado second, with the same company, type,
    ''' branch and till keys and the given invoice id. It returns True only when the ticket search
    ''' finds nothing and the invoice search finds a row.
    ''' </summary>
    Private Function ExistsTicketFactura(ByVal pFactura_id As Long) As Boolean
        Dim pResp As Boolean
        Dim oData As TQuery

        Try
            oData = New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.From(New TFrom("Ticket_Encabezado", "A", True))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))


            If oData.Open Then
                If oData.RowCount = 0 Then
                    ' Clear resets the query so the same TQuery object can be rebuilt against
                    ' Factura_Encabezado.
                    oData.Clear()

                    oData.Selected(New TField("A", "Emp_Id"))
                    oData.From(New TFrom("Factura_Encabezado", "A", True))

                    oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                    oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))


                    If oData.Open Then
                        If oData.RowCount > 0 Then
                            pResp = True
                        End If
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Exists")
                        _MsgError = oData.MSG_Error
                        pResp = False
                    End If
                Else
                    pResp = False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Exists")
                _MsgError = oData.MSG_Error
                pResp = False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            pResp = False
        End Try

        Return pResp
    End Function

    ''' <summary>
    ''' Reads the client and warehouse data for the invoice. It tries Ticket_Encabezado first and
    ''' falls back to Factura_Encabezado when no ticket matches. Both queries join Cliente on
    ''' company and client, and Bodega on company, branch and warehouse.
    ''' </summary>
    Private Function List_Fact_PendientesEntrega_Adic(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataTable
        Dim oData As TQuery
        Dim pDatos As DataTable = Nothing

        Try
            Dim Estados_Factura_Afectan As String = CStr(TTipoDoc.Factura_Contado) & "," & CStr(TTipoDoc.Factura_Credito)

            oData = New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "TipoDoc_Id"))
            oData.Selected(New TField("A", "Cliente_Id"))
            oData.Selected(New TField("C", "Cliente_Nombre"))
            oData.Selected(New TField("A", "Factura_Articulos"))
            oData.Selected(New TField("A", "Factura_Fecha"))
            oData.Selected(New TField("A", "Bodega_Id"))
            oData.Selected(New TField("B", "Bodega_Nombre"))

            oData.From(New TFrom("Ticket_Encabezado", "A", True))
            oData.From(New TFrom("Cliente", "C", True))
            oData.From(New TFrom("Bodega", "B", True))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(Estados_Factura_Afectan))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            oData.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            oData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            If oData.Open Then
                If oData.RowCount > 0 Then
                    ' The table is named Adicionales so that callers can find it by that name in
                    ' the returned DataSet.
                    oData.Data.TableName = "Adicionales"
                    pDatos = oData.Data
                Else
                    oData.Clear()

                    oData.Selected(New TField("A", "Emp_Id"))
                    oData.Selected(New TField("A", "TipoDoc_Id"))
                    oData.Selected(New TField("A", "Cliente_Id"))
                    oData.Selected(New TField("C", "Cliente_Nombre"))
                    oData.Selected(New TField("A", "Factura_Articulos"))
                    oData.Selected(New TField("A", "Factura_Fecha"))
                    oData.Selected(New TField("A", "Bodega_Id"))
                    oData.Selected(New TField("B", "Bodega_Nombre"))

                    oData.From(New TFrom("Factura_Encabezado", "A", True))
                    oData.From(New TFrom("Cliente", "C", True))
                    oData.From(New TFrom("Bodega", "B", True))

                    oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                    oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(Estados_Factura_Afectan))
                    oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                    oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
                    oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))

                    oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    oData.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
                    oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                    oData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))


                    ' In the fallback, the Adicionales table is returned even when it has no rows.
                    ' If this second query fails, pDatos stays Nothing and no message is recorded.
                    If oData.Open Then
                        If oData.RowCount > 0 Then
                            oData.Data.TableName = "Adicionales"
                            pDatos = oData.Data
                        Else
                            oData.Data.TableName = "Adicionales"
                            pDatos = oData.Data
                        End If
                    End If
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "List_Fact_PendientesEntrega_Adic")
                _MsgError = oData.MSG_Error
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            pDatos = Nothing
        End Try

        Return pDatos
    End Function

    ''' <summary>
    ''' Lists the lots already recorded in Factura_Detalle_Pendiente_Entrega_Lote for the invoice,
    ''' together with each article's name. On success it returns the table named DetalleLotes,
    ''' possibly empty; on failure it returns Nothing.
    ''' </summary>
    Private Function ListarDetalleLotes(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As DataTable
        Dim oData As TQuery


        Try
            Dim odt As New DataTable
            Dim Estados_Factura_Afectan As String = CStr(TTipoDoc.Factura_Contado) & "," & CStr(TTipoDoc.Factura_Credito)

            oData = New TQuery(_Transaccion.Conexion)

            oData.Selected(New TField("A", "Emp_Id"))
            oData.Selected(New TField("A", "TipoDoc_id"))
            oData.Selected(New TField("A", "Suc_Id"))
            oData.Selected(New TField("A", "Caja_Id"))
            oData.Selected(New TField("A", "Factura_Id"))
            oData.Selected(New TField("A", "Detalle_Id"))
            oData.Selected(New TField("A", "Articulo_Id"))
            oData.Selected(New TField("B", "Articulo_Nombre"))
            oData.Selected(New TField("A", "Lote_Cantidad"))
            oData.Selected(New TField("A", "Lote_Vence"))
            oData.Selected(New TField("A", "Lote_Fecha_Vencimiento"))

            oData.From(New TFrom("Factura_Detalle_Pendiente_Entrega_Lote", "A", True))
            oData.From(New TFrom("Articulo", "B", True))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oData.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(Estados_Factura_Afectan))
            oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
            oData.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oData.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            If oData.Open Then
                ' _Eof is set to False whenever the query opens, whether or not it returned any
                ' rows.
                Me._Eof = False
                oData.Data.TableName = "DetalleLotes"
                Return oData.Data
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "ListarDetalle")
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds pCantidad to Detalle_Entregado on the invoice lines of one article. For example, 4
    ''' already delivered plus 6 gives 10. When the caller's Saldo is exactly 0, the same update
    ''' also sets Detalle_Auditada to 1.
    ''' </summary>
    Private Function Saldos_Fact_PendienteEntrega(ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pSaldo As Double) As Boolean
        Dim o As Boolean = True

        Try
            Dim oData As New TUpdate(_Transaccion.Conexion)
            Dim pExp As TExpOperation

            ' The new value is built as an expression on the current column value, so the database
            ' performs the addition inside the update.
            pExp = New TExpOperation(New TField("Detalle_Entregado"), OperacionExp.Suma, New TValue(pCantidad))

            oData.Clear()

            oData.Table = "Factura_Detalle_Pendiente_Entrega"

            If pSaldo = 0 Then
                oData.SetValue("Detalle_Auditada", New TValue(1))
            End If

            oData.SetValue("Detalle_Entregado", pExp)

            oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oData.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oData.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oData.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' Lines with Detalle_Id 0 are excluded. Every other line of the article on this
            ' invoice receives the same increment.
            oData.Where(New TField("Detalle_Id"), OperadoresFiltros.Diferente, New TValue(0))
            oData.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If Not oData.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Actualizo Saldo")
                _MsgError = oData.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        Return o
    End Function


    ''' <summary>
    ''' Writes lots from _Data.Tables("DataMatrix"), not from _Cols.Detalle. It reads columns with
    ''' the Lote_ prefix and numbers them from 1 without checking for rows already stored. The same
    ''' two user ids are applied to every row.
    ''' </summary>
    Private Function Insert_Factura_Detalle_Pendiente_Entrega_Lote(ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pUsuarioId As Integer, ByVal pUsuarioAutorizaId As Integer) As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim itm As DataRow
                Dim oData As New TInsert(_Transaccion.Conexion)
                Dim pMaximo = 1

                For Each itm In _Data.Tables("DataMatrix").Rows

                    oData.Clear()

                    oData.Table = "Factura_Detalle_Pendiente_Entrega_Lote"

                    oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    oData.Into("TipoDoc_Id", New TValue(_Cols.TipoDoc_id))
                    oData.Into("Caja_Id", New TValue(_Cols.Caja_Id))
                    oData.Into("Factura_Id", New TValue(_Cols.Factura_Id))
                    oData.Into("Detalle_Id", New TValue(pMaximo))
                    oData.Into("Articulo_Id", New TValue(itm("Articulo_Id")))
                    oData.Into("Lote_Numero", New TValue(itm("Lote_Numero")))
                    oData.Into("Lote_Cantidad", New TValue(itm("Lote_Cantidad")))
                    oData.Into("Lote_Vence", New TValue(itm("Lote_Vence")))
                    oData.Into("Lote_Fecha_Vencimiento", New TValue(itm("Lote_Fecha_Vencimiento")))
                    oData.Into("Usuario_Id", New TValue(pUsuarioId))
                    oData.Into("Usuario_Id_Autoriza", New TValue(pUsuarioAutorizaId))
                    oData.Into("Fecha_Actualizacion", New TValue(Now))

                    ' _MsgError is cleared after each successful row. The first failure returns
                    ' False with that row's error, and earlier rows stay written inside the
                    ' transaction.
                    If oData.Execute Then
                        pMaximo = pMaximo + 1
                        _MsgError = ""
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Saldos_Fact_PendienteEntrega_Lotes")
                        _MsgError = oData.MSG_Error

                        Return False
                    End If
                Next
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, "No hay Detalle", "Insertar_Saldos_Fact_PendienteEntrega_Lotes")
                _MsgError = "No hay Detalle"

                Return False
            End If


            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the inventory movement from the whole _Cols.Detalle DataSet, but only when it
    ''' contains both Encabezado and Detalle tables. If either table is missing, the step succeeds
    ''' without doing anything and Mov_Id keeps its current value.
    ''' </summary>
    Private Function Insertar_Movimiento_Inventario() As Boolean
        Dim resp As Boolean = True

        Try
            If _Cols.Detalle.Tables.Contains("Encabezado") And _Cols.Detalle.Tables.Contains("Detalle") Then
                Dim oMov As New TMovimiento(_Transaccion.Conexion, False)

                oMov.Data = _Cols.Detalle
                If oMov.Insert() Then
                    ' The new movement id is stored for the header row and the inventory queue
                    ' entries written later in Insert.
                    _Cols.Mov_Id = oMov.Col.Mov_Id
                Else
                    Throw New Exception(oMov.MSG_Error)
                End If
            End If
        Catch ex As Exception
            resp = False
            _MsgError = ex.Message
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Marks the movement as applied: Mov_Estado becomes AP, and the applying user and date are
    ''' written into the shared Encabezado row before TMovimiento.Aplicar runs. The edits remain in
    ''' _Cols.Detalle for the receive step.
    ''' </summary>
    Private Function Aplicar_Movimiento_Inventario() As Boolean
        Dim resp As Boolean = True

        Try
            If _Cols.Detalle.Tables.Contains("Encabezado") AndAlso _Cols.Detalle.Tables.Contains("Detalle") Then
                Dim oMov As New TMovimiento(_Transaccion.Conexion, False)

                'Aplica movimiento
                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Estado") = "AP"

                ' The applying user is the same Usuario_Id that created the movement.
                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Usuario_Aplica") = _Cols.Detalle.Tables("Encabezado").Rows(0)("Usuario_Id")
                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Fecha_Aplicado") = Now

                oMov.Data = _Cols.Detalle

                If Not oMov.Aplicar Then
                    Throw New Exception(oMov.MSG_Error)
                End If
            End If
        Catch ex As Exception
            resp = False
            _MsgError = ex.Message
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Marks the movement as received: Mov_Estado becomes RE, the receiving user and date are set,
    ''' and every detail line is treated as received in full. TMovimiento.Recibir then runs on the
    ''' same DataSet.
    ''' </summary>
    Private Function Recibir_Movimiento_Inventario() As Boolean
        Dim resp As Boolean = True
        Dim oMov As TMovimiento
        Dim ReciboTmp As DataTable

        Try
            If _Cols.Detalle.Tables.Contains("Encabezado") AndAlso _Cols.Detalle.Tables.Contains("Detalle") Then
                oMov = New TMovimiento(_Transaccion.Conexion, False)
                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Estado") = "RE"

                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Usuario_Recibe") = _Cols.Detalle.Tables("Encabezado").Rows(0)("Usuario_Id")
                _Cols.Detalle.Tables("Encabezado").Rows(0)("Mov_Fecha_Recibido") = Now

                For Each _Reg As DataRow In _Cols.Detalle.Tables("Detalle").Rows
                    ' Each line's received quantity is set equal to its sent quantity, so 7 sent
                    ' records 7 received.
                    _Reg("Detalle_Cantidad_Rec") = _Reg("Detalle_Cantidad")
                Next

                ReciboTmp = _Cols.Detalle.Tables("Detalle").Copy()
                ReciboTmp.TableName = "Recibidos"

                ' The received lines are handed over as a separate table named Recibidos. A second
                ' call on the same DataSet would find that name already present, and Tables.Add
                ' would raise a duplicate-name exception, which the Catch turns into False.
                _Cols.Detalle.Tables.Add(ReciboTmp.Copy())

                oMov.Data = _Cols.Detalle
                If Not oMov.Recibir Then
                    Throw New Exception(oMov.MSG_Error)
                End If

            End If
        Catch ex As Exception
            resp = False
            _MsgError = ex.Message
        End Try

        Return resp

    End Function

    ''' <summary>
    ''' Writes one inventory queue entry of type MTR tied to the current Mov_Id. Gross cost, net
    ''' cost and total all get the same pCosto. The optional relation branch, relation warehouse and
    ''' applying user default to 0.
    ''' </summary>
    Private Function Insertar_Cola_Inventario(ByVal pSuc_Id As Integer,
                                              ByVal pBodega_Id As Integer,
                                              ByVal pArticulo_Id As String,
                                              ByVal pCantidad As Double,
                                              ByVal pCosto As Double,
                                              ByVal pCosteo_Sucursal As Boolean,
                                              Optional ByVal pSuc_Id_Relacion As Integer = 0,
                                              Optional ByVal pBodega_Id_Relacion As Integer = 0,
                                              Optional ByVal pUsuario_Id_Aplica As Integer = 0) As Boolean
        Try
            Dim oData As New TColaInventario(_Transaccion.Conexion)

            With oData.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id
                .Documento_id = _Cols.Mov_Id
                .Cantidad = pCantidad
                .Costo_Bruto = pCosto
                .Costo_Neto = pCosto
                .Total = pCosto
                .Suc_Id_Relacion = pSuc_Id_Relacion
                .Bodega_Id_Relacion = pBodega_Id_Relacion
                .Usuario_Id_Aplica = pUsuario_Id_Aplica

                .Documento_Tipo = "MTR"
                ' The quantity is negated after it is assigned, so a line of 5 is queued as -5.
                .Cantidad = .Cantidad * -1
            End With

            If Not oData.Insert() Then
                _MsgError = oData.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
