' Persists rows of the printer picking queue table INV_Cola_Picking_Impresor and finds
' picking-queue orders that still need printing for a given printer. The single-record methods
' share _Cols: callers fill its key fields, call ListKey, Modify, Remove or Insert, and ListKey
' loads the first matching row back into _Cols through Record_Load. List fills the inherited _Data
' set instead and then resets _Cols. Impresor_Automatico_Picking_List reads the separate
' Inv_Cola_Picking table, runs one detail stored procedure per pending order and gathers the
' results in _SubPedidosXImprimir.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCola_Picking_Impresor : Inherits TManagerTable

    ''' <summary>
    ''' Current record. It supplies the values for Insert and Modify and the key filter for Modify,
    ''' Remove, ListKey and List, and Record_Load writes into it.
    ''' </summary>
    Private _Cols As New TRegCola_Picking_Impresor
    ''' <summary>
    ''' Stays Nothing until Impresor_Automatico_Picking_List runs, which replaces it with a new list
    ''' on every call.
    ''' </summary>
    Private _SubPedidosXImprimir As List(Of TRegCola_Picking_Impresor)
    ''' <summary>
    ''' Values compared against pCola_origen in Impresor_Automatico_Picking_List; only
    ''' Despacho_Preventa (1) and Despacho_Punto_Venta (2) have a detail procedure there.
    ''' </summary>
    Private Enum Cola_Origen_Despacho
        Despacho_Cedi = 0
        Despacho_Preventa = 1
        Despacho_Punto_Venta = 2
    End Enum

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCola_Picking_Impresor
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCola_Picking_Impresor)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list object itself, so changes made by the caller are visible here until the
    ''' next automatic-print call replaces it.
    ''' </summary>
    Public ReadOnly Property SubPedidosXImprimir() As List(Of TRegCola_Picking_Impresor)
        Get
            Return _SubPedidosXImprimir
        End Get
    End Property

    ''' <summary>
    ''' Writes every column from _Cols except Consecutivo, which is never sent. On a failed Execute
    ''' or an exception, the message is logged and kept in _MsgError, and the method returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim xSql As New TInsert(_Transaccion.Conexion)
            With xSql
                .Table = "INV_Cola_Picking_Impresor"

                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Cedi_id", New TValue(_Cols.Cedi_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Caja_id", New TValue(_Cols.Caja_id))
                .Into("Cola_TipoDoc", New TValue(_Cols.TipoDoc))
                .Into("Cola_Origen", New TValue(_Cols.Origen))
                .Into("Pedido_id", New TValue(_Cols.Pedido_id))
                .Into("SubPedido_id", New TValue(_Cols.SubPedido_id))
                .Into("Impresor_id", New TValue(_Cols.Impresor_id))
                ' The insert time always comes from the clock at insert time; any Fec_Inserta
                ' already in _Cols is ignored here.
                .Into("Cola_Fec_Inserta", New TValue(Now))
                .Into("Pedido_Tipo", New TValue(_Cols.Tipo))
                .Into("PreFactura_id", New TValue(_Cols.PreFactura_id))
                .Into("Cliente_id", New TValue(_Cols.Cliente_id))
                .Into("Cola_Estado", New TValue(_Cols.Estado))
                If .Execute Then
                    Insert = True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Insert = False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the five non-key columns of the rows matching the eight-column key held in
    ''' _Cols, so the key fields cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim xSql As New TUpdate(_Transaccion.Conexion)
            With xSql
                .Table = "INV_Cola_Picking_Impresor"


                ' Unlike Insert, this writes Fec_Inserta from _Cols, so load the row with ListKey
                ' first or the stored insert time is replaced by whatever _Cols holds.
                .SetValue("Cola_Fec_Inserta", New TValue(_Cols.Fec_Inserta))
                .SetValue("Pedido_Tipo", New TValue(_Cols.Tipo))
                .SetValue("PreFactura_id", New TValue(_Cols.PreFactura_id))
                .SetValue("Cliente_id", New TValue(_Cols.Cliente_id))
                .SetValue("Cola_Estado", New TValue(_Cols.Estado))

                ' Key filter of eight equality conditions: Emp_id, Cedi_id, Suc_id, Caja_id,
                ' Cola_TipoDoc, Cola_Origen, Pedido_id and Impresor_id. SubPedido_id is not part
                ' of it, and the same filter is used by Remove, ListKey and List.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Cola_TipoDoc"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc))
                .Where(New TField("Cola_Origen"), OperadoresFiltros.Igual, New TValue(_Cols.Origen))
                .Where(New TField("Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_id))
                .Where(New TField("Impresor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Impresor_id))
                If .Execute Then
                    Modify = True
                Else
                    Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Modify = False
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row matching the eight key fields in _Cols; it reports failure only when
    ''' Execute fails or throws, not when no row matched.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim xSql As New TDelete(_Transaccion.Conexion)
            With xSql
                .Table = "INV_Cola_Picking_Impresor"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Cola_TipoDoc"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc))
                .Where(New TField("Cola_Origen"), OperadoresFiltros.Igual, New TValue(_Cols.Origen))
                .Where(New TField("Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_id))
                .Where(New TField("Impresor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Impresor_id))
                If .Execute Then
                    Remove = True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Remove = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the rows matching the key in _Cols and loads the first one into _Cols. It returns True
    ''' only when at least one row exists; an empty result sets _Eof and "No hay datos" and returns
    ''' False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim xSql As New TQuery(_Transaccion.Conexion)
            With xSql
                .Selected(New TField("A", "Consecutivo"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Cedi_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Caja_id"))
                .Selected(New TField("A", "Cola_TipoDoc"))
                .Selected(New TField("A", "Cola_Origen"))
                .Selected(New TField("A", "Pedido_id"))
                .Selected(New TField("A", "Impresor_id"))
                .Selected(New TField("A", "Cola_Fec_Inserta"))
                .Selected(New TField("A", "Pedido_Tipo"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "Cliente_id"))
                .Selected(New TField("A", "Cola_Estado"))
                .From(New TFrom("INV_Cola_Picking_Impresor", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("A", "Cola_TipoDoc"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc))
                .Where(New TField("A", "Cola_Origen"), OperadoresFiltros.Igual, New TValue(_Cols.Origen))
                .Where(New TField("A", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_id))
                .Where(New TField("A", "Impresor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Impresor_id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads Tables(0), so the query result has to end up as the
                        ' first table; Clear is called before the result is added.
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        ' An exception here, such as a null column that CType cannot convert, is
                        ' caught below and makes ListKey return False.
                        Record_Load()
                        ListKey = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' Initialize wipes the key fields the caller set, so they must be filled
                        ' again before another lookup.
                        _Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    ListKey = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same key filter as ListKey but leaves all rows in _Data for the caller. It returns
    ''' True even when no row matches, and _Eof tells the two cases apart.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim xSql As New TQuery(_Transaccion.Conexion)
            With xSql
                .Selected(New TField("A", "Consecutivo"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Cedi_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Caja_id"))
                .Selected(New TField("A", "Cola_TipoDoc"))
                .Selected(New TField("A", "Cola_Origen"))
                .Selected(New TField("A", "Pedido_id"))
                .Selected(New TField("A", "Impresor_id"))
                .Selected(New TField("A", "Cola_Fec_Inserta"))
                .Selected(New TField("A", "Pedido_Tipo"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "Cliente_id"))
                .Selected(New TField("A", "Cola_Estado"))
                .From(New TFrom("INV_Cola_Picking_Impresor", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("A", "Cola_TipoDoc"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc))
                .Where(New TField("A", "Cola_Origen"), OperadoresFiltros.Igual, New TValue(_Cols.Origen))
                .Where(New TField("A", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_id))
                .Where(New TField("A", "Impresor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Impresor_id))

                If .Open Then
                    ' Example: zero matching rows gives _Eof = True with List still returning
                    ' True.
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' _Cols is reset even on success, so after List it no longer holds the key
                    ' that was used for the filter.
                    _Cols.Initialize()
                    List = True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try

    End Function

    ''' <summary>
    ''' Collects the Inv_Cola_Picking orders for one company, branch, CEDI and origin that have no
    ''' row yet in Inv_Cola_Picking_Impresor for pImpresor_id. For each one it fetches detail rows
    ''' through a stored procedure. It returns True when the query runs, even if some procedure
    ''' calls failed; those failures are only logged and left in _MsgError.
    ''' </summary>
    Public Function Impresor_Automatico_Picking_List(ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal PSuc_id As Integer, ByVal pCola_origen As Integer, ByVal pImpresor_id As Integer) As Boolean
        Try
            ' A new list is created before any query, so a failed call leaves an empty or partly
            ' filled list rather than the previous results.
            _SubPedidosXImprimir = New List(Of TRegCola_Picking_Impresor)


            Dim xSql As New TQuery(_Transaccion.Conexion)
            Dim xExists As New TExists(_Transaccion.Conexion)

            With xSql

                .Selected(New TField("A", "Caja_id", "Caja_id"))
                .Selected(New TField("A", "Cola_TipoDoc", "Cola_TipoDoc"))
                .Selected(New TField("A", "Cola_Origen", "Cola_Origen"))
                .Selected(New TField("A", "Cliente_id", "Cliente_id"))
                .Selected(New TField("A", "Pedido_Id", "Pedido_Id"))
                .From(New TFrom("Inv_Cola_Picking", "A", True))

                ' Turns the subquery into NOT EXISTS: a queue row is selected only when no
                ' printer-queue row matches it on the seven columns below plus the requested
                ' printer.
                xExists.NotExits = True
                    xExists.From(New TFrom("Inv_Cola_Picking_Impresor", "B", True))
                    xExists.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    xExists.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                    xExists.Where(New TField("B", "Cedi_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
                    xExists.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
                    xExists.Where(New TField("B", "Cola_TipoDoc"), OperadoresFiltros.Igual, New TField("A", "Cola_TipoDoc"))
                    xExists.Where(New TField("B", "Cola_Origen"), OperadoresFiltros.Igual, New TField("A", "Cola_Origen"))
                    xExists.Where(New TField("B", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
                    ' Example: an order already queued for printer 3 is skipped when pImpresor_id
                    ' is 3 but is still returned for printer 4, because only this column is
                    ' compared with a fixed value.
                    xExists.Where(New TField("B", "Impresor_id"), OperadoresFiltros.Igual, New TValue(pImpresor_id))


                    ' Outer filter. pCedi_id limits the rows here and is copied into each record,
                    ' but it is not passed to the stored procedure.
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(PSuc_id))
                    .Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCedi_id))
                    .Where(New TField("A", "Cola_Origen"), OperadoresFiltros.Igual, New TValue(pCola_origen))
                    .AndExits(xExists)

                ' Ascending Consecutivo keeps _SubPedidosXImprimir in the same order as the source
                ' queue.
                .OrdenBy("A", "Consecutivo", TipoOrden.Ascendente)
                If .Open Then
                    If .RowCount > 0 Then

                        ' One procedure object is reused for every row; Clear at the start of each
                        ' pass drops the previous name and parameters.
                        Dim xProc As New TStoreProcedure(_Transaccion.Conexion)

                        For Each xRow As DataRow In .Data.Rows
                            xProc.Clear()
                            xProc.ResultData = True
                            Dim xReg As TRegCola_Picking_Impresor


                            ' The choice depends only on pCola_origen, so it is the same for every
                            ' row. An unsupported origin returns False on the first row, while
                            ' with no pending rows the method returns True for any origin.
                            Select Case pCola_origen
                                Case Cola_Origen_Despacho.Despacho_Punto_Venta
                                    xProc.SpName = "INV_Datos_Cola_Picking_List"
                                Case Cola_Origen_Despacho.Despacho_Preventa
                                    xProc.SpName = "INV_Datos_Cola_Picking_List_PreVenta"
                                ' Despacho_Cedi (0) and any other value end here, leaving
                                ' _SubPedidosXImprimir empty.
                                Case Else
                                    _MsgError = "Origen de cola sin procedimiento de detalle: " & pCola_origen.ToString()
                                    Save_Msg(Me, "Impresor auto de Picking List", _MsgError)
                                    Return False
                            End Select

                            ' Parameters are positional, so this order (company, branch, box,
                            ' order, printer, document type, origin) must match the procedure
                            ' signature.
                            xProc.Param(New TValue(pEmp_id), TTipoParamSP.Input)
                            xProc.Param(New TValue(PSuc_id), TTipoParamSP.Input)
                            xProc.Param(New TValue(xRow("Caja_id")), TTipoParamSP.Input)
                            xProc.Param(New TValue(xRow("Pedido_Id")), TTipoParamSP.Input)
                            xProc.Param(New TValue(pImpresor_id), TTipoParamSP.Input)
                            xProc.Param(New TValue(xRow("Cola_TipoDoc")), TTipoParamSP.Input)
                            xProc.Param(New TValue(xRow("Cola_Origen")), TTipoParamSP.Input)

                            ' A failed call for one order is logged and the loop moves on to the
                            ' next order without adding a record for it.
                            If Not xProc.Execute Then
                                Save_Msg(Me, "Impresor auto de Picking List", xProc.MSG_Error)
                                _MsgError = xProc.MSG_Error
                            Else
                                xProc.Data.TableName = "Datos_Cola_Picking_List"
                                ' Orders whose procedure returns no affected rows are left out of
                                ' the list.
                                If xProc.RowAfected > 0 Then
                                    xReg = New TRegCola_Picking_Impresor()
                                    xReg.Emp_id = pEmp_id
                                    xReg.Suc_id = PSuc_id
                                    xReg.Cedi_id = pCedi_id
                                    xReg.Caja_id = CInt(xRow("Caja_id"))
                                    xReg.Pedido_id = CLng(xRow("Pedido_Id"))
                                    xReg.Cliente_id = CLng(xRow("Cliente_id"))
                                    xReg.TipoDoc = CInt(xRow("Cola_TipoDoc"))
                                    xReg.Detalle = New DataSet()
                                    ' Copy gives each record its own table. A DataTable can belong
                                    ' to only one DataSet, and the procedure's table is reused on
                                    ' the next pass.
                                    xReg.Detalle.Tables.Add(xProc.Data.Copy())
                                    _SubPedidosXImprimir.Add(xReg)
                                End If
                            End If
                        Next
                    End If
                Else
                    _MsgError = .MSG_Error
                    Save_Msg(Me, "Impresor auto de Picking List", .MSG_Error)
                    Return False
                End If

                ' Reached both when rows were processed and when the query returned none.
                Return True

            End With

        Catch ex As Exception
            ' Conversion errors such as a null Cliente_id land here; records added before the
            ' failing row stay in _SubPedidosXImprimir.
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols. The caller must make sure that row
    ''' exists, as ListKey does by checking RowCount first. A DBNull in any column makes CType
    ''' throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = CType(.Item("Consecutivo"), Long)
            _Cols.Emp_id = CType(.Item("Emp_id"), Integer)
            _Cols.Cedi_id = CType(.Item("Cedi_id"), Integer)
            _Cols.Suc_id = CType(.Item("Suc_id"), Integer)
            _Cols.Caja_id = CType(.Item("Caja_id"), Integer)
            _Cols.TipoDoc = CType(.Item("Cola_TipoDoc"), Integer)
            _Cols.Origen = CType(.Item("Cola_Origen"), Integer)
            _Cols.Pedido_id = CType(.Item("Pedido_id"), Long)
            _Cols.Impresor_id = CType(.Item("Impresor_id"), Integer)
            _Cols.Fec_Inserta = CType(.Item("Cola_Fec_Inserta"), Date)
            _Cols.Tipo = CType(.Item("Pedido_Tipo"), Integer)
            _Cols.PreFactura_id = CType(.Item("PreFactura_id"), Long)
            _Cols.Cliente_id = CType(.Item("Cliente_id"), Long)
            _Cols.Estado = CType(.Item("Cola_Estado"), Integer)

        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 without querying the table; Insert never writes Consecutivo, so
    ''' nothing in this class uses the value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
