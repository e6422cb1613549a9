' Lists and acts on the distribution monitor for supplier orders that pass through a CEDI. Two
' listing methods build SQL through the query-builder types (TQuery, TJoin, TCase and aggregates).
' On success they replace the loaded table in _Data, set _Eof and clear _MsgError; on failure they
' set _MsgError and return False. TieneSugeridoMonitorDetalleSinReferencia reuses the detail
' listing with its pending filter. Two methods run stored procedures that void or apply a
' distribution, passing ParamFilter values by position. All of them run on the connection of
' _Transaccion, and their catch blocks log exceptions through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TSugerido
    Inherits TManagerTable
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Lista las órdenes de proveedores que distribuyen con su estado para el monitor de distribución
    ''' </summary>
    ''' <param name="Param">Empresa, Sucursal (cedi), Estado, FechaDesde, FechaHasta</param>
    ''' <returns></returns>
    Public Function ListarSugeridosXEstado_Monitoreo(ByVal Param As ParamFilter) As Boolean
        Try
            '#######################################################################################################
            Dim estadoMonitor As New TCase(New TMin(New TField("E", "Estado")), New TValue(TEstadoSugerido.Aplicando))
            estadoMonitor.AddWhen(New TValue("AP"), New TValue(TEstadoSugerido.Recibido))
            estadoMonitor.AddWhen(New TValue("EL"), New TValue(TEstadoSugerido.Recibido))
            estadoMonitor.AddWhen(New TValue("MA"), New TValue(TEstadoSugerido.Recibido))

            ' Searched CASE aliased Estado. SQL takes the first WHEN that matches, so the order of
            ' these AddWhen calls is their priority. Example: an 'AP' order whose receipt has
            ' Boleta_estado 'PD' and whose MIN(E.Estado) is 'DI' passes the first three branches
            ' and becomes ExisteDistribucion.
            Dim estado As New TCase(Nothing, New TValue(TEstadoSugerido.NoExiste), "Estado")
            estado.AddWhen(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("RE"), estadoMonitor)
            estado.AddWhen(New TField("D", "Boleta_estado"), OperadoresFiltros.Es_Nulo, New TValue(""), New TValue(TEstadoSugerido.NoExisteEntrada))
            estado.AddWhen(New TField("D", "Boleta_estado"), OperadoresFiltros.Diferente, New TValue("PD"), New TValue(TEstadoSugerido.EntradaNoAplicada))
            estado.AddWhen(New TMin(New TField("E", "Estado")), OperadoresFiltros.Es_Nulo, New TValue(""), New TValue(TEstadoSugerido.NoExisteDistribucion))
            estado.AddWhen(New TMin(New TField("E", "Estado")), OperadoresFiltros.Igual, New TValue("DI"), New TValue(TEstadoSugerido.ExisteDistribucion))
            ' MIN is 'RE' only when no row of the group holds a code that sorts before it, such as
            ' AP or DI.
            estado.AddWhen(New TMin(New TField("E", "Estado")), OperadoresFiltros.Igual, New TValue("RE"), New TValue(TEstadoSugerido.ExisteDistribucion))

            '#######################################################################################################
            Dim estadoDetallado As New TCase(Nothing, New TValue(TEstadoDetalle.Pendiente))
            ' For manual ('MA') monitor rows, a positive Boleta_Id_Suc_Entrada gives PendienteApl.
            ' Zero gives Pendiente, and so does null, because null > 0 is not true.
            estadoDetallado.AddWhen(New TField("E", "Boleta_Id_Suc_Entrada"), OperadoresFiltros.Mayor, New TValue(0), New TValue(TEstadoDetalle.PendienteApl))

            ' Simple CASE on each E.Estado row, summed into CantRE. Rows in 'DI', 'EL' or any
            ' other code add 0. CantRE is therefore a sum of TEstadoDetalle codes, not a count of
            ' rows.
            Dim estadoTemporal As New TCase(New TField("E", "Estado"), New TValue(0))
            estadoTemporal.AddWhen(New TValue("RE"), New TValue(TEstadoDetalle.PendienteApl))
            estadoTemporal.AddWhen(New TValue("AP"), New TValue(TEstadoDetalle.PendienteApl))
            estadoTemporal.AddWhen(New TValue("MA"), estadoDetallado)


            Dim cantidadRegistros As New TCount(New TAsterisco)


            ' Left join, so orders with no matching receipt header in Boleta_Local_Encabezado are
            ' listed as NoExisteEntrada.
            Dim joinCedi As New TJoin(TTipoJoin.Left, "Boleta_Local_Encabezado", "D", True)
            joinCedi.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinCedi.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinCedi.Where(New TField("D", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))

            joinCedi.Where(New TField("D", "Orden_id"), OperadoresFiltros.Igual, New TField("A", "Orden_id"))
            joinCedi.Where(New TField("D", "Prov_id"), OperadoresFiltros.Igual, New TField("A", "Prov_id"))

            ' Inner, so only orders that already have monitor rows appear. The order's Suc_Id
            ' is matched as the CEDI of the distribution.
            Dim joinMonitorDist As New TJoin(TTipoJoin.Inner, "Sugerido_Monitor_Distribucion", "E", True)
            joinMonitorDist.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinMonitorDist.Where(New TField("E", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinMonitorDist.Where(New TField("E", "Orden_id"), OperadoresFiltros.Igual, New TField("A", "Orden_id"))

            ' Nothing from B is selected. Each matching detail row repeats the order's monitor
            ' rows, and those repeats enter both CantRE and CantTotal.
            Dim joinPedidoIns As New TJoin(TTipoJoin.Left, "Sugerido_Pedido_Orden_Detalle", "B", True)
            joinPedidoIns.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinPedidoIns.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinPedidoIns.Where(New TField("B", "Documento_id"), OperadoresFiltros.Igual, New TField("A", "Orden_id"))

            ' Left join, so an order with no Proveedor row is still listed, with a null
            ' Prov_Nombre.
            Dim joinProveedor As New TJoin(TTipoJoin.Left, "Proveedor", "C", True)
            joinProveedor.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinProveedor.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("C", "Prov_Nombre", "Prov_Nombre"))
            oSelect.Selected(New TField("A", "Orden_id", "Orden_id"))
            oSelect.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada", "Fecha"))
            ' Bodega and Boleta come from the receipt header D first, then from the monitor row E,
            ' then -1. Callers therefore see -1 rather than null when neither exists. Dist_id and
            ' Sugerido_id use -1 the same way.
            oSelect.Selected(New TIsNull(New TField("D", "Bodega_id"), New TIsNull(New TField("E", "Bodega_Id"), New TValue(-1)), "Bodega_id"))
            oSelect.Selected(New TIsNull(New TField("D", "Boleta_id"), New TIsNull(New TField("E", "Boleta_Id"), New TValue(-1)), "Boleta_id"))
            oSelect.Selected(New TIsNull(New TField("E", "Dist_id"), New TValue(-1), "Dist_id"))
            oSelect.Selected(New TIsNull(New TField("E", "Sugerido_id"), New TValue(-1), "Sugerido_id"))

            oSelect.Selected(New TSum(estadoTemporal, "CantRE"))
            ' Counts the rows of the group after all joins, so it can exceed the number of monitor
            ' rows.
            oSelect.Selected(New TCount(New TValue(1), "CantTotal"))
            oSelect.Selected(estado)

            oSelect.From(New TFrom("Orden_Local_Encabezado", "A", True))
            oSelect.From(joinCedi)
            oSelect.From(joinMonitorDist)
            oSelect.From(joinPedidoIns)
            oSelect.From(joinProveedor)

            ' Param.Sucursal is the CEDI branch. Prov_Distribuye = 1 keeps only orders of
            ' suppliers flagged as distributing.
            oSelect.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oSelect.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            oSelect.Where(New TField("A", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            ' "PEN" lists approved ('AP') orders with no date limit. Any other Estado lists
            ' received ('RE') orders applied within the date range.
            If Param.Estado = "PEN" Then
                oSelect.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            Else
                oSelect.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("RE"))
                ' The day range is half-open: FechaDesde at midnight is included and FechaHasta
                ' plus one day is excluded. A FechaHasta carrying a time of 15:30 still covers
                ' that whole day.
                oSelect.Where(New TField("A", "Orden_Fecha_Aplica"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde.Date))
                oSelect.Where(New TField("A", "Orden_Fecha_Aplica"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.Date.AddDays(1)))
            End If

            ' A.Orden_estado and D.Boleta_estado are read outside aggregates by the estado CASE,
            ' so they must be grouped. E.Estado and E.Boleta_Id_Suc_Entrada are read only inside
            ' MIN and SUM. Grouping by the E keys gives one row per order and distribution
            ' combination, and the aggregates run over that combination's rows.
            oSelect.GroupBy("A", "Emp_id")
            oSelect.GroupBy("A", "Suc_id")
            oSelect.GroupBy("C", "Prov_nombre")
            oSelect.GroupBy("A", "Orden_id")
            oSelect.GroupBy("A", "Orden_fecha_entrada_estimada")
            oSelect.GroupBy("D", "Bodega_id")
            oSelect.GroupBy("E", "Bodega_id")
            oSelect.GroupBy("D", "Boleta_id")
            oSelect.GroupBy("E", "Boleta_id")
            oSelect.GroupBy("A", "Orden_estado")
            oSelect.GroupBy("D", "Boleta_estado")
            oSelect.GroupBy("E", "Dist_id")
            oSelect.GroupBy("E", "Sugerido_id")

            ' _Eof is taken from RowCount before anything is reset. Clear runs before the new
            ' table is added, so it cannot drop this result, and _Cols is initialized once the
            ' table is in place.
            If oSelect.Open Then
                _Eof = oSelect.RowCount <= 0
                Clear()
                _Data.Tables.Add(oSelect.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                ' A query failure leaves _Data and _Eof as they were and is not logged; only
                ' _MsgError carries the reason.
                _MsgError = oSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The exception is logged with its source and also copied into _MsgError for the
            ' caller.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica si un sugerido tiene registros del monitor en distribución pendientes de aplicación
    ''' </summary>
    ''' <param name="Param"></param>
    ''' <returns></returns>
    Public Function TieneSugeridoMonitorDetalleSinReferencia(ByVal Param As ParamFilter) As Boolean
        ' If the listing fails the answer is False with _MsgError set. Otherwise it rests on _Eof,
        ' and the matching rows stay loaded in _Data.
        Return ListarSugeridosMonitoreoDetalle(Param, True) AndAlso Not _Eof
    End Function

    ''' <summary>
    ''' Lists the monitor rows of one distribution, keyed by empresa, CEDI (Sucursal), bodega and
    ''' boleta (Id), with the branch name, the raw state and a numeric state code. Results load into
    ''' _Data the same way as in the order listing.
    ''' </summary>
    Public Function ListarSugeridosMonitoreoDetalle(ByVal Param As ParamFilter, Optional ByVal pPendientesAplicacion As Boolean = False) As Boolean
        Try
            Dim joinSuc As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            joinSuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            joinSuc.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))

            ' Inner join to the CEDI receipt header of subpedido 1. Monitor rows whose pedido has
            ' no such header are left out of the result entirely.
            Dim joinCedi As New TJoin(TTipoJoin.Inner, "Boleta_Cedi_Encabezado", "C", True)
            joinCedi.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            joinCedi.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
            joinCedi.Where(New TField("A", "Pedido_id"), OperadoresFiltros.Igual, New TField("C", "Pedido_id"))
            joinCedi.Where(New TField("C", "SubPedido_id"), OperadoresFiltros.Igual, New TValue(1))

            ' For 'DI' rows, a null Consecutivo in the CEDI header gives Pendiente, and any value
            ' gives PendienteApl.
            Dim estadoDetallado As New TCase(Nothing, New TValue(TEstadoDetalle.PendienteApl))
            estadoDetallado.AddWhen(New TField("C", "Consecutivo"), OperadoresFiltros.Es_Nulo, New TValue(""), New TValue(TEstadoDetalle.Pendiente))

            Dim estadoAuxManual As New TCase(Nothing, New TValue(TEstadoDetalle.ManualPendiente))
            ' For 'MA' rows, a Boleta_Id_Suc_Entrada above 0 gives ManualRecibida. Zero or null
            ' gives ManualPendiente.
            estadoAuxManual.AddWhen(New TField("A", "Boleta_Id_Suc_Entrada"), OperadoresFiltros.Mayor, New TValue(0), New TValue(TEstadoDetalle.ManualRecibida))

            ' Codes other than DI, RE, AP, EL and MA map to -1. The raw code is also returned as
            ' EstadoStr.
            Dim estado As New TCase(New TField("A", "Estado"), New TValue(-1), "Estado")
            estado.AddWhen(New TValue("DI"), estadoDetallado)
            estado.AddWhen(New TValue("RE"), New TValue(TEstadoDetalle.PreRecibida))
            estado.AddWhen(New TValue("AP"), New TValue(TEstadoDetalle.Recibida))
            estado.AddWhen(New TValue("EL"), New TValue(TEstadoDetalle.Eliminada))
            estado.AddWhen(New TValue("MA"), estadoAuxManual)

            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Suc_id", "Suc_id"))
            oSelect.Selected(New TField("B", "Suc_Nombre", "Suc_Nombre"))
            oSelect.Selected(New TField("A", "Estado", "EstadoStr"))
            oSelect.Selected(New TField("A", "Boleta_id_Suc_Entrada", "Boleta"))
            oSelect.Selected(estado)
            oSelect.Selected(New TField("A", "Fecha_recepcion", "Fecha_recepcion"))

            oSelect.From(New TFrom("Sugerido_Monitor_Distribucion", "A", True))
            oSelect.From(joinSuc)
            oSelect.From(joinCedi)

            oSelect.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            oSelect.Where(New TField("A", "Cedi_ID"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            oSelect.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            oSelect.Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' These two filters match exactly the 'DI' branch with a non-null Consecutivo, so
            ' every row returned is labeled PendienteApl. TieneSugeridoMonitorDetalleSinReferencia
            ' relies on this.
            If pPendientesAplicacion Then
                oSelect.Where(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue("DI"))
                oSelect.Where(New TField("C", "Consecutivo"), OperadoresFiltros.No_Es_Nulo, Nothing)
            End If

            If oSelect.Open Then
                _Eof = oSelect.RowCount <= 0
                Clear()
                _Data.Tables.Add(oSelect.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                _MsgError = oSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Voids a supplier distribution through Com_Sugerido_Anular_Distribucion. Parameters are
    ''' positional, so the order Empresa, Sucursal, Bodega, Id must match the procedure. Success
    ''' returns True and leaves _MsgError and _Data untouched.
    ''' </summary>
    Public Function Anular_SugeridoDistribucionProveedor(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oProc As New TStoreProcedure(_Transaccion.Conexion)
            oProc.SpName = "Com_Sugerido_Anular_Distribucion"

            oProc.Param(New TValue(Param.Empresa), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Sucursal), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Bodega), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Id), TTipoParamSP.Input)

            ' Unlike query failures, a procedure failure is both logged with source "Anular" and
            ' stored in _MsgError.
            If Not oProc.Execute Then
                Save_Msg(Me, oProc.MSG_Error, "Anular")
                _MsgError = oProc.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies a distribution through Com_Sugerido_Aplicar_Distribucion. It passes the same four
    ''' keys as the void call, followed by Usuario and Valor, and this positional order must stay in
    ''' step with the procedure.
    ''' </summary>
    Public Function Aplica_SugeridoDistribucionProveedor(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oProc As New TStoreProcedure(_Transaccion.Conexion)
            oProc.SpName = "Com_Sugerido_Aplicar_Distribucion"

            oProc.Param(New TValue(Param.Empresa), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Sucursal), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Bodega), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Id), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Usuario), TTipoParamSP.Input)
            oProc.Param(New TValue(Param.Valor), TTipoParamSP.Input)

            ' The failure is logged with source "Aplicar", which tells it apart from void failures
            ' in the log.
            If Not oProc.Execute Then
                Save_Msg(Me, oProc.MSG_Error, "Aplicar")
                _MsgError = oProc.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
