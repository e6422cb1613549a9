' Loads dispatch headers for the current company into this object's data set, each with picking
' progress counted from its dispatch detail rows. Each method builds two queries with the TQuery
' builder. The first is a grouped subquery over Inv_Despacho_Detalle that counts lines per order
' and sorts them into complete, partial and pending. The second is an outer query over
' Inv_Despacho_Encabezado that left-joins that subquery and takes branch and client names through
' WHERE-based joins. Both read Emp_Id and CEDI_Id from _Cols, so those must be set before the
' call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Newtonsoft.Json

Partial Public Class TDespacho
    Inherits TManagerTable
    ''' <summary>
    ''' Lists headers whose Desp_Estado is in pEstados, newest preparation first, for _Cols.Emp_Id
    ''' and, unless _Cols.CEDI_Id is 0, that centre. Returns True only when at least one row was
    ''' loaded into _Data.
    ''' </summary>
    Public Function Lista_X_Estados(ByVal pEstados As String) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("D", "Pedido_Id"))
            Cmd.Selected(New TField("D", "SubPedido_Id"))
            Cmd.Selected(New TField("D", "Suc_Id"))
            Cmd.Selected(New TField("D", "Emp_Id"))
            Cmd.Selected(New TField("D", "CEDI_Id"))
            ' Lineas counts every detail row in the group, including rows that none of the three
            ' CASE sums below counts, so Lineas can exceed Completas + Incompletas + Pendientes.
            Cmd.Selected(New TCount(New TValue(1), "Lineas"))


            ' Each TCase defaults to 0 and yields 1 when its condition holds, so the TSum over it
            ' counts matching lines. Example: pedida 10 and picking 10 adds 1 to Completas; 10 and
            ' 4 adds 1 to Incompletas; 10 and 0 adds 1 to Pendientes.
            Dim tSelectC1 As New TCase(Nothing, New TValue(0))
            tSelectC1.AddWhen(New TField("D", "Detalle_Cantidad_Pedida"), OperadoresFiltros.Igual, New TField("D", "Detalle_Cantidad_Picking"), New TValue(1))
            Dim tSelectC2 As New TCase(Nothing, New TValue(0))
            ' The field text itself carries the first comparison and the AND. With the D alias in
            ' front and the "> 0" test after it, the condition reads pedida > picking AND picking
            ' > 0, which covers partly picked lines only.
            tSelectC2.AddWhen(New TField("D", "Detalle_Cantidad_Pedida > D.Detalle_Cantidad_Picking AND D.Detalle_Cantidad_Picking"), OperadoresFiltros.Mayor, New TValue(0), New TValue(1))
            Dim tSelectC3 As New TCase(Nothing, New TValue(0))
            ' A line picked beyond what was ordered, such as pedida 10 and picking 12, meets none
            ' of the three conditions and is counted only in Lineas.
            tSelectC3.AddWhen(New TField("D", "Detalle_Cantidad_Picking"), OperadoresFiltros.Igual, New TValue(0), New TValue(1))

            Cmd.Selected(New TSum(tSelectC1, "Completas"))
            Cmd.Selected(New TSum(tSelectC2, "Incompletas"))
            Cmd.Selected(New TSum(tSelectC3, "Pendientes"))

            Cmd.From(New TFrom("Inv_Despacho_Detalle", "D", True))
            ' The five grouping keys are the same five used to join back to the header, giving one
            ' summary row per order and sub-order within a branch, company and centre.
            Cmd.GroupBy("D", "Pedido_Id")
            Cmd.GroupBy("D", "Subpedido_id")
            Cmd.GroupBy("D", "Suc_id")
            Cmd.GroupBy("D", "Emp_Id")
            Cmd.GroupBy("D", "CEDI_Id")


            ' A left join, so a header with no detail rows still appears, with null Lineas,
            ' Completas, Incompletas and Pendientes.
            Dim tJoinDet As New TJoin(TTipoJoin.Left, Cmd, "DS")
            tJoinDet.Where(New TField("DS", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tJoinDet.Where(New TField("DS", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            tJoinDet.Where(New TField("DS", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            tJoinDet.Where(New TField("DS", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
            tJoinDet.Where(New TField("DS", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))


            ' The user is looked up by the counting user, Desp_Usuario_Conteo, and a left join
            ' keeps headers that have no such user.
            Dim tJoinUsuConteo As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)
            tJoinUsuConteo.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Desp_Usuario_Conteo"))


            Dim Sql1 As New TQuery(_Transaccion.Conexion)
            Sql1.Selected(New TField("A", "Consecutivo"))
            Sql1.Selected(New TField("A", "Emp_Id"))
            Sql1.Selected(New TField("A", "CEDI_Id"))
            Sql1.Selected(New TField("A", "Suc_Id"))
            Sql1.Selected(New TField("S", "Suc_Nombre"))
            Sql1.Selected(New TField("A", "Pedido_Id"))
            Sql1.Selected(New TField("A", "Bodega_CEDI"))
            Sql1.Selected(New TField("A", "SubPedido_Id"))
            Sql1.Selected(New TField("A", "Desp_Tipo"))
            Sql1.Selected(New TField("A", "Cliente_Id"))
            Sql1.Selected(New TField("C", "Cliente_Nombre"))
            Sql1.Selected(New TField("A", "Desp_Comentario"))
            Sql1.Selected(New TField("A", "Desp_Estado"))
            Sql1.Selected(New TField("A", "Desp_Original_Lineas", "Desp_Lineas"))
            Sql1.Selected(New TField("A", "Desp_Original_Cantidad", "Desp_Cantidad"))
            Sql1.Selected(New TField("A", "Desp_Despachado_Lineas"))
            Sql1.Selected(New TField("A", "Desp_Despachado_Cantidad"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Despacha"))
            Sql1.Selected(New TField("A", "Desp_Tiempo_Preparacion"))
            Sql1.Selected(New TField("A", "Desp_Estado_Despacho"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Fin_Preparado"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Prepara", "Preparador_Id"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Conteo"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Conteo"))
            ' IsNull turns a missing user match into an empty string for both the name and the
            ' login.
            Sql1.Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Preparador_Nombre"))
            Sql1.Selected(New TIsNull(New TField("U", "Usuario_Login"), New TValue(""), "Usuario_Login"))
            ' Both columns format the same Desp_Fecha_Prepara value, one as date text and one as
            ' time text.
            Sql1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.yyyyMMdd, "Desp_Fecha"))
            Sql1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.HHmmss, "Desp_Hora"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Auditoria"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Aplicado"))

            Sql1.Selected(New TField("DS", "Lineas"))
            Sql1.Selected(New TField("DS", "Incompletas"))
            Sql1.Selected(New TField("DS", "Completas"))
            Sql1.Selected(New TField("DS", "Pendientes"))


            Sql1.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Sql1.From(tJoinUsuConteo)
            Sql1.From(tJoinDet)
            ' S and C have their join conditions in the WHERE clause below, so they behave as
            ' inner joins. A header with no Sucursal or Cliente row for its Emp_Id is dropped from
            ' the result.
            Sql1.From(New TFrom("Sucursal", "S", True))
            Sql1.From(New TFrom("Cliente", "C", True))
            Sql1.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql1.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql1.Where(New TField("C", "Cliente_id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Sql1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' A CEDI_Id of 0 means no centre filter, so headers from every centre of the company
            ' are returned.
            If _Cols.CEDI_Id <> 0 Then
                Sql1.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            End If
            ' pEstados is passed unchanged to TConjunto to build the IN list, so its format must
            ' match what TConjunto expects.
            Sql1.Where(New TField("A", "Desp_Estado"), OperadoresFiltros.En, New TConjunto(pEstados))
            Sql1.OrdenBy(New TField("A", "Desp_Fecha_Prepara"), TipoOrden.Descendente)

            ' There are three outcomes: rows loaded (True), no rows (False with "No hay datos"),
            ' or a query error (False with the query's message). Exceptions also end in False.
            If Sql1.Open Then
                If Sql1.RowCount > 0 Then
                    _Eof = False
                    ' Clear() runs only on this success path, before the new table is added to
                    ' _Data.
                    Clear()
                    _Data.Tables.Add(Sql1.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' The empty case resets _Cols instead of calling Clear(). Callers can tell it
                    ' apart from a failure only through _Eof or _MsgError, since both return
                    ' False.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Query errors are logged under the method name, while the Catch block below logs
                ' under ex.Source.
                MENSAJES.Metodos.Save_Msg(Me, Sql1.MSG_Error, "Lista_X_Estados")
                _MsgError = Sql1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists headers in the states in pEstados that were counted by pUsuario_Id, for _Cols.Emp_Id
    ''' and _Cols.CEDI_Id. When pParam is given, the list is further limited to a counting-date
    ''' range. It returns and stores results the same way as Lista_X_Estados.
    ''' </summary>
    Public Function Lista_X_Usuario_Estados(ByVal pEstados As String,
                                            ByVal pUsuario_Id As Integer,
                                            Optional ByVal pTerminados As Boolean = False,
                                            Optional ByVal pParam As ParamFilter = Nothing) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("D", "Pedido_Id"))
            Cmd.Selected(New TField("D", "SubPedido_Id"))
            Cmd.Selected(New TField("D", "Suc_Id"))
            Cmd.Selected(New TField("D", "Emp_Id"))
            Cmd.Selected(New TField("D", "CEDI_Id"))
            Cmd.Selected(New TCount(New TValue(1), "Lineas"))


            Dim tSelectC1 As New TCase(Nothing, New TValue(0))
            tSelectC1.AddWhen(New TField("D", "Detalle_Cantidad_Pedida"), OperadoresFiltros.Igual, New TField("D", "Detalle_Cantidad_Picking"), New TValue(1))
            Dim tSelectC2 As New TCase(Nothing, New TValue(0))
            ' The same partial-picking condition as in Lista_X_Estados: the field text holds
            ' pedida > picking AND, and the > 0 test completes it.
            tSelectC2.AddWhen(New TField("D", "Detalle_Cantidad_Pedida > D.Detalle_Cantidad_Picking AND D.Detalle_Cantidad_Picking"), OperadoresFiltros.Mayor, New TValue(0), New TValue(1))
            Dim tSelectC3 As New TCase(Nothing, New TValue(0))
            tSelectC3.AddWhen(New TField("D", "Detalle_Cantidad_Picking"), OperadoresFiltros.Igual, New TValue(0), New TValue(1))

            Cmd.Selected(New TSum(tSelectC1, "Completas"))
            Cmd.Selected(New TSum(tSelectC2, "Incompletas"))
            Cmd.Selected(New TSum(tSelectC3, "Pendientes"))

            Cmd.From(New TFrom("Inv_Despacho_Detalle", "D", True))
            Cmd.GroupBy("D", "Pedido_Id")
            Cmd.GroupBy("D", "Subpedido_id")
            Cmd.GroupBy("D", "Suc_id")
            Cmd.GroupBy("D", "Emp_Id")
            Cmd.GroupBy("D", "CEDI_Id")


            Dim tJoinDet As New TJoin(TTipoJoin.Left, Cmd, "DS")
            tJoinDet.Where(New TField("DS", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tJoinDet.Where(New TField("DS", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            tJoinDet.Where(New TField("DS", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            tJoinDet.Where(New TField("DS", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
            tJoinDet.Where(New TField("DS", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))

            Dim Sql1 As New TQuery(_Transaccion.Conexion)
            Sql1.Selected(New TField("A", "Consecutivo"))
            Sql1.Selected(New TField("A", "Emp_Id"))
            Sql1.Selected(New TField("A", "CEDI_Id"))
            Sql1.Selected(New TField("A", "Suc_Id"))
            Sql1.Selected(New TField("S", "Suc_Nombre"))
            Sql1.Selected(New TField("A", "Pedido_Id"))
            Sql1.Selected(New TField("A", "Bodega_CEDI"))
            Sql1.Selected(New TField("A", "SubPedido_Id"))
            Sql1.Selected(New TField("A", "Desp_Tipo"))
            Sql1.Selected(New TField("A", "Cliente_Id"))
            Sql1.Selected(New TField("C", "Cliente_Nombre"))
            Sql1.Selected(New TField("A", "Desp_Comentario"))
            Sql1.Selected(New TField("A", "Desp_Estado"))
            Sql1.Selected(New TField("A", "Desp_Original_Lineas", "Desp_Lineas"))
            Sql1.Selected(New TField("A", "Desp_Original_Cantidad", "Desp_Cantidad"))
            Sql1.Selected(New TField("A", "Desp_Despachado_Lineas"))
            Sql1.Selected(New TField("A", "Desp_Despachado_Cantidad"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Despacha"))
            Sql1.Selected(New TField("A", "Desp_Tiempo_Preparacion"))
            Sql1.Selected(New TField("A", "Desp_Estado_Despacho"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Fin_Preparado"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Prepara", "Preparador_Id"))
            ' Preparador_Nombre here is the Desp_Usuario_Prepara value itself, the same as
            ' Preparador_Id, because this query has no user join.
            Sql1.Selected(New TField("A", "Desp_Usuario_Prepara", "Preparador_Nombre"))
            Sql1.Selected(New TField("A", "Desp_Usuario_Conteo"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Conteo"))
            Sql1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.yyyyMMdd, "Desp_Fecha"))
            Sql1.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.HHmmss, "Desp_Hora"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Auditoria"))
            Sql1.Selected(New TField("A", "Desp_Fecha_Aplicado"))

            Sql1.Selected(New TField("DS", "Lineas"))
            Sql1.Selected(New TField("DS", "Incompletas"))
            Sql1.Selected(New TField("DS", "Completas"))
            Sql1.Selected(New TField("DS", "Pendientes"))


            ' Unlike Lista_X_Estados, there is no Seg_Usuario join, so no Usuario_Login column is
            ' returned.
            Sql1.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Sql1.From(tJoinDet)
            Sql1.From(New TFrom("Sucursal", "S", True))
            Sql1.From(New TFrom("Cliente", "C", True))
            Sql1.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql1.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql1.Where(New TField("C", "Cliente_id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Sql1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' CEDI_Id is always filtered here, so a _Cols.CEDI_Id of 0 matches only headers stored
            ' with centre 0.
            Sql1.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            ' Only headers whose counting user is pUsuario_Id are returned.
            Sql1.Where(New TField("A", "Desp_Usuario_Conteo"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            ' Both bounds are inclusive and apply to Desp_Fecha_Conteo. Without pParam no date
            ' limit is applied, and a header with a null counting date can still appear.
            If pParam IsNot Nothing Then
                Sql1.Where(New TField("A", "Desp_Fecha_Conteo"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                Sql1.Where(New TField("A", "Desp_Fecha_Conteo"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))
            End If

            Sql1.Where(New TField("A", "Desp_Estado"), OperadoresFiltros.En, New TConjunto(pEstados))
            Sql1.OrdenBy(New TField("A", "Desp_Fecha_Prepara"), TipoOrden.Descendente)

            ' Result handling is the same as in Lista_X_Estados: True only with rows, and
            ' otherwise False with the reason in _MsgError.
            If Sql1.Open Then
                If Sql1.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql1.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql1.MSG_Error, "Lista_X_Usuario_Estados")
                _MsgError = Sql1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' As in Lista_X_Estados, exceptions are logged under ex.Source rather than under the
            ' method name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
