' Updates delivery assignment and status for orders in the order header, suborder header and
' courier tables, and reads the order lists and billing warehouse used by picking. Each update
' method runs its TUpdate statements one after another on the shared _Transaccion.Conexion; a
' later statement runs only if the earlier one succeeded. On any failure the error text goes to
' MENSAJES.Save_Msg and _MsgError and the method returns False or Nothing. The query methods read
' through TQuery; on success they set _Eof to False and call Me.Clear, and on an empty result they
' set _Eof to True and _MsgError to "No hay datos".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Inventario

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Releases one order from its courier by setting Repartidor_Id to 0 and the header status to
    ''' "F", then sets "F" on every suborder of that order; rows are matched by company, call center
    ''' and order id.
    ''' </summary>
    Public Function AR_Desasignar_Ordenes_Repartidor(empId As Integer, sucursalId As Integer,
                                                     callCenterId As Integer, ordenId As Integer, repartidorId As Integer) As Boolean
        Try
            ' Both updaters are bound to the same connection as the rest of the class, so they run
            ' inside whatever transaction _Transaccion holds.
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            Dim oUpdate2 As New TUpdate(_Transaccion.Conexion)

            With oUpdate
                .Table = "Exp_Orden_Encabezado_Par"
                .SetValue("Repartidor_Id", New TValue(0))
                .SetValue("Estatus_Id", New TValue("F"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empId))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
                ' The suborder update runs only after the header update succeeds; if it then
                ' fails, the header change has already been sent and this method returns False
                ' without undoing it.
                If .Execute Then
                    With oUpdate2
                        .Table = "Exp_Suborden_Encabezado_Par"
                        .SetValue("Estatus_Id", New TValue("F"))
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empId))
                        .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                        ' A one-element set with En matches the same suborders an equality filter
                        ' on ordenId would.
                        .Where(New TField("Orden_Id"), OperadoresFiltros.En, New TConjunto(ordenId))

                        If .Execute Then
                            Return True
                        Else
                            MENSAJES.Save_Msg(Me, oUpdate2.MSG_Error, "AR_Desasignar_Ordenes_Repartidor")
                            _MsgError = oUpdate2.MSG_Error
                            Return False
                        End If
                    End With
                Else
                    MENSAJES.Save_Msg(Me, oUpdate.MSG_Error, "AR_Desasignar_Ordenes_Repartidor")
                    _MsgError = oUpdate.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' The exception source, not the method name, is logged as the location here.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo que coloca ordenes en estado "R"
    ''' </summary>
    ''' <param name="empresaId">Integer enviado</param>
    ''' <param name="callCenterId">Integer enviado</param>
    ''' <param name="repartidorId">Integer enviado</param>
    ''' <param name="ordenes">String enviado, lista de ordenes separados por comas para colocar como repartidor R</param>
    ''' <param name="setEnRoute">Booleano enviado, define si manda "R" = True o "F" = False a Exp_Orden_Encabezado y "R" = True o "D" = False a Exp_Repartidor</param>
    ''' <returns>Boolean</returns>
    Public Function AR_Repartidor_En_Ruta(empresaId As Integer, callCenterId As Integer, repartidorId As Integer,
                                          ordenes As String, setEnRoute As Boolean) As Boolean
        Try
            Dim estatus As String = ""
            Dim rep As Integer = 0

            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            Dim oUpdate2 As New TUpdate(_Transaccion.Conexion)
            Dim oUpdate3 As New TUpdate(_Transaccion.Conexion)
            Dim repEstatus As String = ""
            ' The raw list is rebuilt before it reaches the IN filters, so " 12, 7,,30" becomes
            ' "12,7,30"; a non-numeric entry such as "12a" throws inside the Try, and the method
            ' returns False before any update runs.
            Dim listaOrdenes As String = Normalizar_Lista_Ordenes(ordenes)

            ' True keeps the courier on the orders with status "R"; False sets status "F" and
            ' clears the courier to 0.
            If setEnRoute Then
                estatus = "R"
                rep = repartidorId
            Else
                estatus = "F"
                rep = 0
            End If

            With oUpdate
                .Table = "Exp_Orden_Encabezado_Par"
                .SetValue("Estatus_Id", New TValue(estatus))
                .SetValue("Repartidor_Id", New TValue(rep))
                ' GETDATE() is passed as a TField so the server evaluates it as an expression; the
                ' route timestamp is rewritten in both directions.
                .SetValue("Orden_Fec_Ruta", New TField("GETDATE()"))
                ' Only orders currently assigned to repartidorId are changed; with list "12,7" and
                ' order 7 held by another courier, only order 12 is updated.
                .Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(repartidorId))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                .Where(New TField("Orden_Id"), OperadoresFiltros.En, New TConjunto(listaOrdenes))
                If .Execute Then
                    With oUpdate2
                        .Table = "Exp_Suborden_Encabezado_Par"
                        .SetValue("Estatus_Id", New TValue(estatus))
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
                        .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                        ' Suborders are matched by the order list alone, without the courier
                        ' filter, so their status changes even for listed orders the header update
                        ' skipped.
                        .Where(New TField("Orden_Id"), OperadoresFiltros.En, New TConjunto(listaOrdenes))
                        If .Execute Then
                            ' The courier itself becomes "R" when sent on route and "D" when
                            ' brought back.
                            If setEnRoute Then
                                repEstatus = "R"
                            Else
                                repEstatus = "D"
                            End If
                            With oUpdate3
                                .Table = "Exp_Repartidor"
                                .SetValue("Repartidor_Estatus", New TValue(repEstatus))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
                                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                                .Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(repartidorId))
                                ' A failure here leaves the order and suborder status changes
                                ' already executed.
                                If Not .Execute Then
                                    MENSAJES.Save_Msg(Me, oUpdate3.MSG_Error, "AR_Repartidor_En_Ruta")
                                    _MsgError = oUpdate3.MSG_Error
                                    Return False
                                End If
                            End With
                            Return True
                        Else
                            MENSAJES.Save_Msg(Me, oUpdate2.MSG_Error, "AR_Repartidor_En_Ruta")
                            _MsgError = oUpdate2.MSG_Error
                            Return False
                        End If
                    End With
                Else
                    MENSAJES.Save_Msg(Me, oUpdate.MSG_Error, "AR_Repartidor_En_Ruta")
                    _MsgError = oUpdate.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits on commas, drops empty pieces, trims each one and reparses it as an invariant-culture
    ''' integer, so " 007, -3" yields "7,-3"; a value outside the Integer range throws
    ''' OverflowException and a Nothing argument fails at Split, both left for the caller's Catch.
    ''' </summary>
    Private Shared Function Normalizar_Lista_Ordenes(ordenes As String) As String
        Dim ids As New List(Of String)
        For Each parte As String In ordenes.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim id As Integer = Integer.Parse(parte.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture)
            ids.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Returns one anonymous object per order row for the picking screen, or Nothing when no rows
    ''' match or an error occurs, so callers must test for Nothing rather than for an empty list.
    ''' </summary>
    Public Function Picking_Obtener_Ordenes(usuarioId As Integer, ByVal empId As Integer, callCenterId As Integer,
                                            sucursalFacturaId As Integer, fechaActiva As Date,
                                            Optional sucursalApoyoId As Object = Nothing, Optional estado As Object = Nothing) As List(Of Object)

        Dim _Return As List(Of Object) = Nothing

        Try
            ' The join is Left, but the later filter on B.Suc_Id drops orders that have no
            ' suborder at the billing branch.
            Dim oOEncPar As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "B", True)
            With oOEncPar
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TField("B", "CC_ID"))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))
            End With
            Dim oOSBodegaPar As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Detalle_Par", "C", True)
            With oOSBodegaPar
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "CC_ID"), OperadoresFiltros.Igual, New TField("C", "CC_ID"))
                .Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TField("C", "Orden_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            End With
            Dim oEstatusJoin As New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            With oEstatusJoin
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
                .Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))
            End With

            Dim oParamQuery As New TQuery(_Transaccion.Conexion)
            ' Distinct collapses duplicate rows from several suborders, but an order can still
            ' appear once per distinct Estatus_Picking value, since that column is selected.
            oParamQuery.Distinct = True
            With oParamQuery
                .Selected(New TField("A", "*"))
                .Selected(New TField("B", "Estatus_Picking"))
                .Selected(New TField("ES", "Estatus_Nombre"))
                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(oOEncPar)
                .From(oEstatusJoin)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empId))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(callCenterId))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalFacturaId))
                ' A future date lists only status "E" orders whose activation day equals that
                ' date; today or an earlier date lists orders registered strictly before that day.
                ' Both comparisons use yyyyMMdd text, which sorts in the same order as the dates.
                If Date.Parse(fechaActiva).Date > Date.Today.Date Then
                    .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("E"))
                    oParamQuery.Where(New TDateTOString(New TField("A", "Orden_Fec_Activar"), FormatoFechas.yyyyMMdd, ""), OperadoresFiltros.Igual,
                                      New TValue(fechaActiva.ToString("yyyyMMdd")))
                Else
                    ' Menor is strict, so orders registered on fechaActiva itself are left out.
                    oParamQuery.Where(New TDateTOString(New TField("A", "Orden_Inicio_Registro"), FormatoFechas.yyyyMMdd, ""), OperadoresFiltros.Menor,
                                      New TValue(fechaActiva.ToString("yyyyMMdd")))
                End If

                ' Keeps only orders that also have a suborder at the support branch, counted by a
                ' correlated subquery on B.Orden_Id; single quotes in the branch value are doubled
                ' before it is put into the SQL text.
                If Not IsNothing(sucursalApoyoId) Then
                    Dim sqlQuery = New TField("", "(SELECT COUNT(Orden_Id) FROM Exp_Suborden_Encabezado_Par WHERE Emp_Id = '" & empId & "' AND " &
                                              "CC_ID = '" & callCenterId & "' AND Orden_Id = B.Orden_Id AND Suc_Id = '" & CStr(sucursalApoyoId).Replace("'", "''") & "')")
                    .Where(sqlQuery, OperadoresFiltros.Diferente, New TValue(0))
                End If

                If Not IsNothing(estado) Then
                    Dim sqlCountQuery = New TField("", "(SELECT COUNT(Orden_Id) FROM Exp_Suborden_Encabezado_Par WHERE Emp_Id = '" & empId & "' AND " &
                                              "CC_ID = '" & callCenterId & "' AND Orden_Id = B.Orden_Id AND Estatus_Picking = 'PE')")
                    ' Estado 0 keeps orders in status I, O or E that still have at least one
                    ' suborder with picking status "PE"; estado 1 keeps orders outside B, F, R, T
                    ' and V with no "PE" suborder; any other value adds neither filter.
                    Select Case estado
                        Case 0
                            .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.En, New TConjunto("'I', 'O', 'E'"))
                            .Where(sqlCountQuery, OperadoresFiltros.Diferente, New TValue(0))
                        Case 1
                            .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.No_En, New TConjunto("'B', 'F', 'R', 'T', 'V'"))
                            .Where(sqlCountQuery, OperadoresFiltros.Igual, New TValue(0))

                    End Select
                End If

                ' Rows come back earliest activation date first, which sets the order of the
                ' returned list.
                .OrdenBy("A", "Orden_Fec_Activar", TipoOrden.Ascendente)
            End With

            With oParamQuery
                If .Open Then
                    If .RowCount > 0 Then
                        _Return = New List(Of Object)

                        ' Each row triggers two more lookups, the branch list and the audit check,
                        ' so the cost grows with the number of orders returned.
                        For Each oRow As DataRow In .Data.Rows
                            Dim oSucursal As New Catalogos.TSucursal(_Transaccion.Conexion)
                            Dim sucursalList As New List(Of TRegSucursal)

                            sucursalList = oSucursal.Picking_Obtener_Sucursales_X_Orden(oRow.Item("Emp_Id"), oRow.Item("CC_Id"), oRow.Item("Orden_Id"))

                            ' Fecha is the activation date for status "E" orders and the
                            ' registration date otherwise; estatus is "pendiente" only when the
                            ' joined picking status is "PE" and "aplicada" for any other value.
                            _Return.Add(New With {
                                                .Emp_Id = oRow.Item("Emp_Id"),
                                                .Orden_Fec_Activar = oRow.Item("Orden_Fec_Activar"),
                                                .Orden_Inicio_Registro = oRow.Item("Orden_Inicio_Registro"),
                                                .CC_Id = oRow.Item("CC_Id"),
                                                .Orden_Id = oRow.Item("Orden_Id"),
                                                .Estatus_id = oRow.Item("Estatus_id"),
                                                .Fecha = IIf(oRow.Item("Estatus_Id") = "E", oRow.Item("Orden_Fec_Activar"), oRow.Item("Orden_Inicio_Registro")),
                                                .estatus = IIf(oRow.Item("Estatus_Picking") = "PE", "pendiente", "aplicada"),
                                                .Sucursales = sucursalList,
                                                .Orden_Suc_Factura = oRow.Item("Orden_Suc_Factura"),
                                                .estatusAuditoria = Picking_Orden_Esta_Auditada(oRow.Item("Orden_Id"), oRow.Item("Emp_Id"), oRow.Item("CC_Id"))
                                        })
                        Next

                        ' Me.Clear runs only after the whole list is built from the query data.
                        _Eof = False
                        Me.Clear()
                    Else
                        ' An empty result returns Nothing, like an error does; _Eof set to True is
                        ' what tells the two apart.
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    MENSAJES.Save_Msg(Me, oParamQuery.MSG_Error, "Picking_Obtener_Ordenes")
                    _MsgError = oParamQuery.MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Picking_Obtener_Ordenes")
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Reads Suborden_Mov_Bodega, exposed as Bodega_Id, from the suborder of one order at one
    ''' branch; the parameters and return value are untyped, and Nothing comes back when no row
    ''' matches or the query fails.
    ''' </summary>
    Public Function Picking_Obtener_Bodega_Facturacion(empresaId, sucursalId, callCenterId, ordenId)
        Dim bodegaId As Object = Nothing

        Try
            Dim oParamQuery As New TQuery(_Transaccion.Conexion)

            With oParamQuery
                .Selected(New TField("A", "Suborden_Mov_Bodega", "Bodega_Id"))
                .From(New TFrom("Exp_Suborden_Encabezado_Par", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))

                If .Open Then
                    If .RowCount > 0 Then
                        ' When several rows match, each one overwrites the previous value, so the
                        ' last row read decides the result.
                        For Each oRow As DataRow In .Data.Rows
                            bodegaId = oRow.Item("Bodega_Id")
                        Next

                        _Eof = False
                        Me.Clear()
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    MENSAJES.Save_Msg(Me, oParamQuery.MSG_Error, "Picking_Obtener_Bodega_Facturacion")
                    _MsgError = oParamQuery.MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Picking_Obtener_Bodega_Facturacion")
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return bodegaId
    End Function
End Class
