' Handles the dispatch headers of a distribution center: it cancels dispatch for every subpedido
' of a pedido, activates one subpedido, lists subpedidos and their header detail, applies a
' redistribution between an origin and a destination subpedido, and loads the billing queues. Most
' methods take their key (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id) from _Cols, so callers
' set it first. Query results replace the tables in _Data. Failures are reported by returning
' False, with the text in _MsgError and logged through mMensaje.Save_Msg. Activar and
' AplicaRedistribucion wrap their writes in one transaction on _Transaccion and roll it back on
' any exception.
Option Explicit On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports mMensaje = WELVAVEX.MENSAJES.Metodos

Partial Public Class TDespacho
    Inherits TManagerTable

#Region "Redistribuir"
    ''' <summary>
    ''' Runs the picking-list procedure for the pedido in _Cols, then reads the SubPedido_Id of
    ''' every dispatch header of that pedido and calls NoDespachar for each one in turn. It returns
    ''' True only if the procedure succeeds, at least one header exists and every NoDespachar call
    ''' succeeds; the loop stops at the first failure. No transaction is begun here.
    ''' </summary>
    Public Function NoDespacharPedido(pUsuario_id As Integer) As Boolean
        Dim Resultado As Boolean = False
        Try
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)
            SP.SpName = "INV_Despacho_PickingList"
            SP.Param(New TValue(_Cols.Emp_Id))
            SP.Param(New TValue(_Cols.CEDI_Id))
            SP.Param(New TValue(_Cols.Suc_Id))
            SP.Param(New TValue(_Cols.Pedido_Id))
            SP.Param(New TValue(pUsuario_id))
            ' The last parameter is passed as False, so no invoice is requested from the
            ' procedure.
            SP.Param(New TValue(False)) 'No generar factura de acuerdo a lo solicitado
            If Not SP.Execute() Then
                mMensaje.Save_Msg(Me, SP.MSG_Error, "NoDespacharPedido")
                _MsgError = SP.MSG_Error
            Else
                Dim Q1 As New TQuery(_Transaccion.Conexion)
                Q1.Selected(New TField("A", "SubPedido_Id"))
                Q1.From(New TFrom("INV_Despacho_Encabezado", "A", True))
                Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q1.Where(New TField("A", "Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Q1.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                If Q1.Open Then
                    If Q1.RowCount > 0 Then
                        _Cols.Emp_Id = _Cols.Emp_Id
                        _Cols.CEDI_Id = _Cols.CEDI_Id
                        _Cols.Suc_Id = _Cols.Suc_Id
                        _Cols.Pedido_Id = _Cols.Pedido_Id
                        ' Set only once headers are found, so a pedido with zero headers yields
                        ' False even though the procedure succeeded.
                        Resultado = True
                        Dim row1 As DataRow
                        For Each row1 In Q1.Data.Rows
                            ' NoDespachar receives only the user id, so the subpedido is handed
                            ' over through _Cols; afterwards the field keeps the id of the last
                            ' subpedido processed.
                            _Cols.SubPedido_Id = row1("SubPedido_Id")
                            If Not NoDespachar(pUsuario_id) Then
                                Resultado = False
                                Exit For
                            End If
                        Next row1
                    End If
                Else
                    mMensaje.Save_Msg(Me, Q1.MSG_Error, "NoDespacharPedido")
                    _MsgError = Q1.MSG_Error
                End If
            End If
            ' Still False here if the procedure or the header query failed, with the reason
            ' already stored in _MsgError.
            Return Resultado
        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            _MsgError = oException.Message
            Return Resultado
        End Try
    End Function
#End Region

#Region "Subpedidos"

    ''' <summary>
    ''' Activates the subpedido keyed by _Cols inside one transaction. It first reads its header and
    ''' refuses when an accounting entry exists or the state is anything other than NO, then runs
    ''' the activation procedure with _Cols.Usuario_Activa. When no header row matches, both checks
    ''' are skipped and the procedure still runs.
    ''' </summary>
    Public Function Activar() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "Asiento_Id"))
            Q1.Selected(New TField("A", "Desp_Estado"))
            Q1.From(New TFrom("INV_Despacho_Encabezado", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Q1.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    ' For example, Asiento_Id 0 with Desp_Estado NO passes both checks; Asiento_Id
                    ' 15 stops here with the accounting message.
                    If Q1.Data.Rows(0).Item("Asiento_Id") > 0 Then Throw New Exception("El despacho ya fue contabilizado, no se puede activar")
                    If Q1.Data.Rows(0).Item("Desp_Estado") <> "NO" Then Throw New Exception("El despacho del pedido N. " & _Cols.Pedido_Id & ", de la Sucursal " & _Cols.Suc_Id & ", ya fue activado.")
                End If
            Else
                Throw New Exception(Q1.MSG_Error)
            End If

            Dim SP1 As New TStoreProcedure(_Transaccion.Conexion)
            SP1.SpName = "INV_Despacho_SubPed_Activar"
            SP1.Param(New TValue(_Cols.Emp_Id))
            SP1.Param(New TValue(_Cols.CEDI_Id))
            SP1.Param(New TValue(_Cols.Suc_Id))
            SP1.Param(New TValue(_Cols.Pedido_Id))
            SP1.Param(New TValue(_Cols.SubPedido_Id))
            SP1.Param(New TValue(_Cols.Usuario_Activa))
            If Not SP1.Execute() Then
                Throw New Exception(SP1.MSG_Error)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Every failure path throws, so this single rollback undoes the procedure's work
            ' whatever step failed.
            _Transaccion.RollBack()
            Me._MsgError = ex.Message
            mMensaje.Save_Msg(Me, ex.Message, "Activar")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the subpedido headers of one pedido that are in state PR or in the audited state,
    ''' joined to Sucursal for the branch name. The chosen Param.Estado decides which quantity and
    ''' date fill the Cantidad and Fecha columns. The result replaces everything in _Data, and it
    ''' returns True even when nothing matches, with _Eof set.
    ''' </summary>
    Public Function ListadoSubpedidos(Param As ParamFilter, CEDI_id As Integer) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Pedido_Id", "Pedido"))
            Q1.Selected(New TField("A", "SubPedido_Id", "Id"))
            Q1.Selected(New TConcat("A", "Suc_Id", "C", "Suc_Nombre", "Sucursal", " - "))
            Q1.Selected(New TField("A", "Desp_Estado", "Estado"))
            ' PR shows the original quantity and the preparation date, the audited state shows the
            ' dispatched quantity and the audit date; any other value adds neither column.
            Select Case Param.Estado
                Case "PR"
                    Q1.Selected(New TField("A", "Desp_Original_Cantidad", "Cantidad"))
                    Q1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.YYYYMMddHHmmss, "Fecha"))
                Case _Desp_Estado_Auditado
                    Q1.Selected(New TField("A", "Desp_Despachado_Cantidad", "Cantidad"))
                    Q1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Auditoria"), FormatoFechas.YYYYMMddHHmmss, "Fecha"))
            End Select

            Q1.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Q1.From(New TFrom("Sucursal", "C", True))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(CEDI_id))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))
            ' These two WhereOR conditions accept either state; how they group with the Where
            ' filters is decided by TQuery.
            Q1.WhereOR(New TField("A", "Desp_Estado"), OperadoresFiltros.Igual, New TValue("PR"))
            Q1.WhereOR(New TField("A", "Desp_Estado"), OperadoresFiltros.Igual, New TValue(_Desp_Estado_Auditado))

            ' Field-to-field conditions turn the second FROM table into a join on company and
            ' branch.
            Q1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q1.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))


            If Q1.Open Then
                _Eof = Q1.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Q1.Data)
                Me._MsgError = ""
                ' The key in _Cols is reset after a listing, so a later keyed call needs it set
                ' again.
                Me._Cols.Initialize()
                Return True
            Else
                mMensaje.Save_Msg(Me, Q1.MSG_Error, "ListadoSubpedidos")
                Me._MsgError = Q1.MSG_Error
                Return False
            End If
        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            Me._MsgError = oException.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the full header row of the subpedido keyed by _Cols into _Data, copies it into the
    ''' record through Record_Load, and then calls Obtener_Detalle_Redistribuir. It returns True
    ''' only if the header exists and that call also succeeds.
    ''' </summary>
    Public Function ListaDetalleSubPedido() As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Emp_Id"))
            Q1.Selected(New TField("A", "CEDI_Id"))
            Q1.Selected(New TField("A", "Suc_Id"))
            Q1.Selected(New TField("A", "Bodega_CEDI"))
            Q1.Selected(New TField("A", "Pedido_Id"))
            Q1.Selected(New TField("A", "SubPedido_Id"))
            Q1.Selected(New TField("A", "Guia_id"))
            Q1.Selected(New TField("A", "Cliente_Id"))
            Q1.Selected(New TField("A", "Desp_Tipo"))
            Q1.Selected(New TField("A", "Desp_Subtotal"))
            Q1.Selected(New TField("A", "Desp_Descuento"))
            Q1.Selected(New TField("A", "Desp_Impuesto"))
            Q1.Selected(New TField("A", "Desp_Total"))
            Q1.Selected(New TField("A", "Desp_Precio_Total"))
            Q1.Selected(New TField("A", "Desp_Comentario"))
            Q1.Selected(New TField("A", "Desp_Estado"))
            Q1.Selected(New TField("A", "Desp_Original_Lineas"))
            Q1.Selected(New TField("A", "Desp_Original_Cantidad"))
            Q1.Selected(New TField("A", "Desp_Despachado_Lineas"))
            Q1.Selected(New TField("A", "Desp_Despachado_Cantidad"))


            Q1.Selected(New TField("A", "Desp_Fecha_Prepara"))
            Q1.Selected(New TField("A", "Desp_Usuario_Prepara"))

            Q1.Selected(New TField("A", "Desp_Fecha_Auditoria"))
            Q1.Selected(New TField("A", "Desp_Usuario_Auditoria"))
            Q1.Selected(New TField("A", "Desp_Fecha_Aplicado"))
            Q1.Selected(New TField("A", "Desp_Usuario_Aplica"))

            Q1.Selected(New TField("A", "Desp_Fecha_Transporte"))
            Q1.Selected(New TField("A", "Desp_Fecha_Recibido"))
            Q1.Selected(New TField("A", "Desp_Fecha_Anulado"))
            Q1.Selected(New TField("A", "Desp_Usuario_Anula"))
            Q1.Selected(New TField("A", "Desp_Fecha_Activado"))
            Q1.Selected(New TField("A", "Desp_Usuario_Activa"))

            Q1.Selected(New TField("A", "Desp_Impreso"))
            Q1.Selected(New TField("A", "Desp_Impreso_Fecha"))
            Q1.Selected(New TField("A", "Desp_Usuario_Despacha"))

            Q1.Selected(New TField("A", "Desp_Estado_Despacho"))
            Q1.Selected(New TField("A", "Desp_Usuario_Conteo"))

            Q1.From(New TFrom("INV_Despacho_Encabezado", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Q1.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))


            If Not Q1.Open Then
                mMensaje.Save_Msg(Me, Q1.MSG_Error, "ListaDetalleSubPedido")
                Me._MsgError = Q1.MSG_Error
                Return False
            End If

            ' On an empty result _Data is left as it was, while _Cols is reset and _MsgError reads
            ' No hay datos.
            If Q1.RowCount <= 0 Then
                Me._Eof = True
                Me._MsgError = "No hay datos"
                Me._Cols.Initialize()
                Return False
            End If

            Me._Eof = False
            ' Clearing first keeps the header as the only table before the redistribution detail
            ' is obtained.
            Me.Clear()
            Me._Data.Tables.Add(Q1.Data)
            Record_Load()

            If Not Obtener_Detalle_Redistribuir() Then
                Return False
            End If

            Return True
        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            Me._MsgError = oException.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Applies a redistribution from the Origen table to the Destino table already held in _Data,
    ''' inside one transaction. The key comes from the first Origen row and the destination id from
    ''' the first Destino row. When that id is 0, a new header is created first, and its id is
    ''' returned through psubPedidoDestino. Every Origen row and then every Destino row is applied,
    ''' and both headers are updated last.
    ''' </summary>
    Public Function AplicaRedistribucion(pUsuario_id As Integer, ByRef psubPedidoDestino As Integer) As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Both tables must exist and have at least one row; otherwise this indexing throws,
            ' and the catch rolls back and returns False.
            Dim Emp_id As Integer = _Data.Tables("Origen").Rows(0).Item("Emp_id")
            Dim Suc_id As Integer = _Data.Tables("Origen").Rows(0).Item("Suc_id")
            Dim Cedi_id As Integer = _Data.Tables("Origen").Rows(0).Item("CEDI_id")
            Dim Pedido_id As Integer = _Data.Tables("Origen").Rows(0).Item("Pedido_id")
            Dim Subpedido_Origen_id As Integer = _Data.Tables("Origen").Rows(0).Item("Subpedido_id")
            Dim Subpedido_Destino_id As Integer = _Data.Tables("Destino").Rows(0).Item("SubPedido_id")

            psubPedidoDestino = Subpedido_Destino_id
            If Subpedido_Destino_id = 0 Then
                ' Subpedido_Destino_id is passed so the creation can fill in the new id, which the
                ' later header update for the destination then uses.
                If Not Crea_EncabezadoSubpedido(_Data.Tables("Destino").Rows(0), pUsuario_id, Subpedido_Destino_id, Subpedido_Origen_id) Then
                    Throw New Exception(Me._MsgError)
                End If
                psubPedidoDestino = Subpedido_Destino_id
            End If

            Dim row1 As DataRow
            For Each row1 In _Data.Tables("Origen").Rows
                If Not Aplica_DetalleRedistribucion(row1) Then
                    Throw New Exception(Me._MsgError)
                End If
            Next row1

            For Each row1 In _Data.Tables("Destino").Rows
                If Not Aplica_DetalleRedistribucion(row1) Then
                    Throw New Exception(Me._MsgError)
                End If
            Next row1

            ' Runs only after all detail rows of both sides are applied; either header update
            ' failing rolls back the whole redistribution.
            If Not Actualizar_EncabezadoRedistribucion(Emp_id, Suc_id, Cedi_id, Pedido_id, Subpedido_Origen_id) Then Throw New Exception(Me._MsgError)
            If Not Actualizar_EncabezadoRedistribucion(Emp_id, Suc_id, Cedi_id, Pedido_id, Subpedido_Destino_id) Then Throw New Exception(Me._MsgError)

            _Transaccion.Commit()
            Return True

        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            Me._MsgError = oException.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

#End Region

#Region "Proceso de Facturacion "
    ''' <summary>
    ''' Sets the company and CEDI in _Cols, empties _Data and loads both the pending documents and
    ''' the documents invoiced by the given cash register in the date range. The helpers' results
    ''' are not checked, so only an exception makes it return False.
    ''' </summary>
    Public Function Consultar_Cola_Facturacion(pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As DateTime, pHasta As DateTime) As Boolean
        Try
            _Cols.Emp_Id = pEmp_id
            _Cols.CEDI_Id = pCedi_id

            ' Clear drops the rows and Tables.Clear drops the tables themselves, so the helpers
            ' can add tables without a DataSet duplicate-name error.
            _Data.Clear()
            _Data.Tables.Clear()

            Consultar_Documentos_Pendientes()
            Consultar_Doc_Facturados(pCaja_Id, pDesde, pHasta)

            Return True

        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            _MsgError = oException.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same as Consultar_Cola_Facturacion but loads only the pending documents into the emptied
    ''' _Data.
    ''' </summary>
    Public Function Consultar_Cola_Facturacion_Pendientes(pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer) As Boolean
        Try
            _Cols.Emp_Id = pEmp_id
            _Cols.CEDI_Id = pCedi_id

            _Data.Clear()
            _Data.Tables.Clear()

            Consultar_Documentos_Pendientes()

            Return True

        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            _MsgError = oException.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same as Consultar_Cola_Facturacion but loads only the invoiced documents for the register
    ''' and date range.
    ''' </summary>
    Public Function Consultar_Cola_Facturacion_Facturado(pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As DateTime, pHasta As DateTime) As Boolean
        Try
            _Cols.Emp_Id = pEmp_id
            _Cols.CEDI_Id = pCedi_id

            _Data.Clear()
            _Data.Tables.Clear()

            Consultar_Doc_Facturados(pCaja_Id, pDesde, pHasta)

            Return True

        Catch oException As Exception
            mMensaje.Save_Msg(Me, oException.Message, oException.Source)
            _MsgError = oException.Message
            Return False
        End Try

    End Function

#End Region


End Class
