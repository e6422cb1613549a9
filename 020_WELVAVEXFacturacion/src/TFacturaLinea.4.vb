' Looks up items for point-of-sale invoice lines by building queries with TQuery on the
' transaction's connection. Buscar_Articulo_Info_Basica first finds the ids of items matching the
' search text and packs them into a quoted list. It then reuses that list in every later subquery:
' the top-priority active branch alert per item, approved commissions, and the final query joining
' branch price, warehouse stock and sales taxes. Results go into the shared _Data set, while _Eof
' and _MsgError report empty results and failures, and exceptions are logged through
' Metodos.Save_Msg and turned into Nothing. Buscar_Articulo_Info_Sustituto_Sugerido runs the
' suggested-item lookup and then the substitute lookup, stopping at the first that fails, and
' returns _Data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES

Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' Returns Nothing when no item matches the search text, when the matched items yield no row in
    ''' the final query, or when any step throws; only the last case sets _MsgError to the error
    ''' text.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Basica(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_Nombre As String, ByVal pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet
        Try

            Dim vSQL As New TQuery(_Transaccion.Conexion)
            Dim vRow As DataRow
            Dim vArts As String = ""

            vSQL.Selected(New TField("A", "Articulo_Id"))
            vSQL.From(New TFrom("Articulo_Info", "A", True))
            vSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            ' The three columns are concatenated into one string, so a single Parecido filter
            ' matches the search text against name, id or internal code at once.
            vSQL.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id + A.Articulo_Codigo_Interno") _
                           , OperadoresFiltros.Parecido _
                           , New TConjunto(pArt_Nombre))
            ' Only items visible in both channels or at point of sale only are searched; the enum
            ' names are passed as quoted text, giving a list like 'Ambas','Solo_Punto_Venta'.
            vSQL.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.En _
                        , New TConjunto("'" + TArticuloVisibilidad.Ambas.ToString() + "','" _
                                        + TArticuloVisibilidad.Solo_Punto_Venta.ToString() + "'"))

            If vSQL.Open Then
                If vSQL.RowCount > 0 Then
                    For Each vRow In vSQL.Data.Rows
                        ' Builds a quoted, comma-separated id list: ids A1 and B2 give 'A1','B2',
                        ' once the trailing comma is cut on the next step.
                        vArts = vArts + "'" + vRow.Item("Articulo_Id") + "',"
                    Next

                    ' This runs only when at least one row was read, so vArts always holds at
                    ' least one quoted id here.
                    vArts = Mid(vArts, 1, Len(vArts) - 1)
                Else
                    ' This early exit leaves _Eof and _MsgError as they were, unlike the empty
                    ' result of the main query further down.
                    Return Nothing
                End If
            Else
                ' A query that cannot be opened is raised, so the Catch logs it and sets
                ' _MsgError.
                Throw New Exception(vSQL.MSG_Error)
            End If

            '----------------------------------------
            '15/07/2015

            Dim vJoin_xAlerta As New TJoin(TTipoJoin.Left, "PV_Alerta_Sucursal", "AT", True)
            ' Two sets of joins with identical aliases and conditions are built, the x set for
            ' vSubConsultaArts and the p set for vSubPrioridad, so each subquery gets its own join
            ' objects.
            vJoin_xAlerta.Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AT", "PV_Alerta_Id"))


            Dim vJoin_xAlertaArts As New TJoin(TTipoJoin.Left, "PV_Alerta_Articulo", "AA", True)
            vJoin_xAlertaArts.Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AA", "PV_Alerta_Id"))

            Dim vJoin_xTipoAlerta As New TJoin(TTipoJoin.Left, "PV_Tipo_Alerta", "TA", True)
            vJoin_xTipoAlerta.Where(New TField("I", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TField("TA", "PV_Tipo_Alerta_Id"))
            ' An alert type is matched only within the same company as the alert.
            vJoin_xTipoAlerta.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("TA", "Emp_Id"))

            Dim vJoin_pAlerta As New TJoin(TTipoJoin.Left, "PV_Alerta_Sucursal", "AT", True)
            vJoin_pAlerta.Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AT", "PV_Alerta_Id"))

            Dim vJoin_pAlertaArts As New TJoin(TTipoJoin.Left, "PV_Alerta_Articulo", "AA", True)
            vJoin_pAlertaArts.Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AA", "PV_Alerta_Id"))

            Dim vJoin_pTipoAlerta As New TJoin(TTipoJoin.Left, "PV_Tipo_Alerta", "TA", True)
            vJoin_pTipoAlerta.Where(New TField("I", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TField("TA", "PV_Tipo_Alerta_Id"))
            vJoin_pTipoAlerta.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("TA", "Emp_Id"))

            ' Subquery P pairs each Articulo_Id with the lowest type priority among alerts active
            ' now for this company and branch. Its filters mirror those of vSubConsultaArts, so
            ' both subqueries rank the same set of alerts.
            Dim vSubPrioridad As New TQuery(_Transaccion.Conexion)

            vSubPrioridad.Selected(New TField("AA", "Articulo_Id"))
            vSubPrioridad.Selected(New TMin(New TField("TA", "PV_Tipo_Alerta_Prioridad"), "PV_Tipo_Alerta_Prioridad"))
            vSubPrioridad.From(New TFrom("PV_Alerta", "I", True))
            vSubPrioridad.From(vJoin_pAlerta)
            vSubPrioridad.From(vJoin_pAlertaArts)
            vSubPrioridad.From(vJoin_pTipoAlerta)
            vSubPrioridad.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vSubPrioridad.Where(New TField("I", "PV_Alerta_Activa"), OperadoresFiltros.Igual, New TValue(True))
            ' The start and end dates must bracket the current moment, inclusive at both ends.
            vSubPrioridad.Where(New TField("I", "PV_Alerta_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
            vSubPrioridad.Where(New TField("I", "PV_Alerta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now()))
            vSubPrioridad.Where(New TField("AT", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            ' Restricts alerts to the items found by the search, so only those items get a
            ' priority.
            vSubPrioridad.Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(vArts))

            ' The inner join keeps only alerts whose type priority equals the item's minimum.
            Dim vJoinPrioridad As New TJoin(TTipoJoin.Inner, vSubPrioridad, "P")
            vJoinPrioridad.Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.Igual, New TField("P", "Articulo_Id"))
            ' Both sides pass through IsNull with the same substitute, so an alert with no type
            ' priority still matches an item whose minimum is also null; a plain equality would
            ' drop it.
            vJoinPrioridad.Where(New TIsNull(New TField("TA", "PV_Tipo_Alerta_Prioridad"), New TValue("")), OperadoresFiltros.Igual, New TIsNull(New TField("P", "PV_Tipo_Alerta_Prioridad"), New TValue("")))

            Dim vSubConsultaArts As New TQuery(_Transaccion.Conexion)

            vSubConsultaArts.Selected(New TField("AA", "Articulo_Id"))
            ' Only alerts at the item's lowest priority value are kept, so the lowest alert id
            ' comes from one of those alerts.
            vSubConsultaArts.Selected(New TMin(New TField("TA", "PV_Tipo_Alerta_Prioridad"), "PV_Tipo_Alerta_Prioridad"))
            ' If two alerts share the lowest priority, for example ids 7 and 12, alert 7 is
            ' chosen.
            vSubConsultaArts.Selected(New TMin(New TField("I", "PV_Alerta_Id"), "PV_Alerta_Id"))
            vSubConsultaArts.From(New TFrom("PV_Alerta", "I", True))
            vSubConsultaArts.From(vJoin_xAlerta)
            vSubConsultaArts.From(vJoin_xAlertaArts)
            vSubConsultaArts.From(vJoin_xTipoAlerta)
            ' Joining P here limits the minimum alert id to top-priority alerts; without it, the
            ' lowest id among all of the item's alerts would win.
            vSubConsultaArts.From(vJoinPrioridad)
            vSubConsultaArts.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vSubConsultaArts.Where(New TField("I", "PV_Alerta_Activa"), OperadoresFiltros.Igual, New TValue(True))
            vSubConsultaArts.Where(New TField("I", "PV_Alerta_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
            vSubConsultaArts.Where(New TField("I", "PV_Alerta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now()))
            vSubConsultaArts.Where(New TField("AT", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            vSubConsultaArts.Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(vArts))

            ' Left join from every PV_Alerta row K to the chosen alerts J by alert id, so K rows
            ' not chosen for any item keep a null J.Articulo_Id. An alert chosen for two items
            ' matches two J rows, giving one row per item.
            Dim vJoinPropios As New TJoin(TTipoJoin.Left, vSubConsultaArts, "J")
            vJoinPropios.Where(New TField("K", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("J", "PV_Alerta_Id"))

            Dim vSubAlertas As New TQuery(_Transaccion.Conexion)

            vSubAlertas.Selected(New TField("J", "Articulo_Id"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Id"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Color"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Busqueda_Articulo"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Escaneo_Articulo"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Mensaje"))
            vSubAlertas.Selected(New TField("K", "PV_Alerta_Incluir_Bitacora_Venta"))
            vSubAlertas.Selected(New TField("K", "PV_Tipo_Alerta_Id"))
            ' The priority comes from J, the per-item minimum, rather than from K.
            vSubAlertas.Selected(New TField("J", "PV_Tipo_Alerta_Prioridad"))
            vSubAlertas.From(New TFrom("PV_Alerta", "K", True))
            vSubAlertas.From(vJoinPropios)

            ' Left join on item id: alert data comes only from an L row that carries that
            ' item's id, and L rows get an item id only through J.
            Dim vJoinAlerta As New TJoin(TTipoJoin.Left, vSubAlertas, "L")
            vJoinAlerta.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("L", "Articulo_Id"))


            '-----------------------------------------
            Dim vDisponible As New TExpOperation(New TField("C", "AxB_Existencia"), OperacionExp.Resta, New TField("C", "AxB_Comprometido"), "Disponible")

            ' B is joined on company and item only; the branch is fixed through C, whose Suc_Id
            ' must equal B's and pSuc_id.
            Dim vJoinxSuc As New TJoin(TTipoJoin.Left, "Articulo_X_Sucursal", "B", True)
            vJoinxSuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vJoinxSuc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim vJoinxBodA As New TJoin(TTipoJoin.Left, "Articulo_X_Bodega", "C", True)
            vJoinxBodA.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            vJoinxBodA.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            vJoinxBodA.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' Inner joins to item taxes and branch taxes drop any item that has no tax the branch
            ' applies to sales.
            Dim vJoinImpuestoArticulo As New TJoin(TTipoJoin.Inner, "Impuesto_Articulo", "D", True)
            vJoinImpuestoArticulo.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vJoinImpuestoArticulo.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim vJoinImpuestoSucursal As New TJoin(TTipoJoin.Inner, "Impuesto_Sucursal", "E", True)

            vJoinImpuestoSucursal.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            vJoinImpuestoSucursal.Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("E", "Impuesto_Id"))
            ' E must belong to C's company and branch, so only taxes configured for the searched
            ' branch count.
            vJoinImpuestoSucursal.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            vJoinImpuestoSucursal.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))

            vJoinImpuestoSucursal.Where(New TField("E", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(True))

            vSQL.Clear()
            vSQL.Selected(New TField("A", "Articulo_Id", "Id"))
            vSQL.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            vSQL.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
            vSQL.Selected(New TField("A", "Articulo_Codigo_Interno", "CodigoInterno"))

            ' Disponible is stock minus committed in the chosen warehouse: 10 on hand and 3
            ' committed give 7.
            vSQL.Selected(vDisponible)

            vSQL.Selected(New TField("B", "AxS_Precio1", "Precio"))

            ' Sums all sales-tax percentages applying to the item at the branch: taxes of 13 and 1
            ' give 14, and a null percentage counts as 0.
            vSQL.Selected(New TSum(New TIsNull(New TField("E", "Impuesto_Porcentaje"), New TValue(0)), "Impuesto"))

            ' Items without a chosen alert get an empty color and message and False flags instead
            ' of nulls.
            vSQL.Selected(New TIsNull(New TField("L", "PV_Alerta_Color"), New TValue(""), "Alerta_Color"))
            vSQL.Selected(New TIsNull(New TField("L", "PV_Alerta_Busqueda_Articulo"), New TValue(False), "Alerta_Busqueda_Articulo"))
            vSQL.Selected(New TIsNull(New TField("L", "PV_Alerta_Escaneo_Articulo"), New TValue(False), "Alerta_Escaneo_Articulo"))
            vSQL.Selected(New TIsNull(New TField("L", "PV_Alerta_Mensaje"), New TValue(""), "Alerta_Mensaje"))

            If pVer_Incentivos Then
                ' Takes the highest matching commission amount, so amounts of 5 and 8 give 8, and
                ' 0 when none match.
                vSQL.Selected(New TMax(New TIsNull(New TField("G", "Comision_Monto"), New TValue(0)), "Incentivo"))
            Else
                ' The constant 0 keeps the Incentivo column present when incentives are not
                ' requested, so the result has the same columns either way.
                vSQL.Selected(New TValue(0, "Incentivo"))
            End If


            vSQL.From(New TFrom("Articulo_Info", "A", True))
            vSQL.From(vJoinxSuc)
            vSQL.From(vJoinxBodA)
            vSQL.From(vJoinImpuestoArticulo)
            vSQL.From(vJoinImpuestoSucursal)

            If pVer_Incentivos Then
                ' Selects approved ('AP') commission lines for this company, branch and the
                ' searched items whose header period covers the current moment.
                Dim vSQLComisiones As New TQuery(_Transaccion.Conexion)

                vSQLComisiones.Selected(New TField("D", "Emp_Id"))
                vSQLComisiones.Selected(New TField("D", "Suc_Id"))
                vSQLComisiones.Selected(New TField("D", "Articulo_Id"))
                vSQLComisiones.Selected(New TField("D", "Comision_Monto"))
                vSQLComisiones.From(New TFrom("Comision_Detalle", "D", True))
                ' Detail and header are listed as two FROM sources and tied together by the Where
                ' conditions on company and commission id.
                vSQLComisiones.From(New TFrom("Comision_Encabezado", "H", True))

                vSQLComisiones.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
                vSQLComisiones.Where(New TField("D", "Comision_Id"), OperadoresFiltros.Igual, New TField("H", "Comision_Id"))
                vSQLComisiones.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                vSQLComisiones.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                vSQLComisiones.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(vArts))
                vSQLComisiones.Where(New TField("H", "Comision_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
                vSQLComisiones.Where(New TField("H", "Comision_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
                vSQLComisiones.Where(New TField("H", "Comision_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now()))


                Dim vJoinComision As New TJoin(TTipoJoin.Left, vSQLComisiones, "G")

                ' G is matched by C's company, branch and item, so it is added after the warehouse
                ' join that introduces C.
                vJoinComision.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                vJoinComision.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("G", "Suc_id"))
                vJoinComision.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Articulo_Id"))

                vSQL.From(vJoinComision)

            End If

            ' Added after the join that introduces B, since its condition refers to B.
            vSQL.From(vJoinAlerta)

            ' These filters on C and B undo the left joins: an item with no stock row in warehouse
            ' pBod_id, or not active for sale at the branch, is not returned.
            vSQL.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vSQL.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            vSQL.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
            ' Reuses the search result as the item filter; the main query does not reapply the
            ' text match.
            vSQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(vArts))
            vSQL.Where(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))


            vSQL.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)


            If vSQL.Open Then
                If vSQL.RowCount > 0 Then
                    _Eof = False
                    Clear()

                    ' The result table is named 'Articulos' before being added to _Data, which is
                    ' the set returned.
                    vSQL.Data.TableName = "Articulos"
                    _Data.Tables.Add(vSQL.Data)

                    Return _Data

                Else
                    ' No rows here gives _Eof True with an empty _MsgError, which tells this case
                    ' apart from a failure, which also returns Nothing but sets _MsgError.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                Throw New Exception(vSQL.MSG_Error)
            End If


        Catch ex As Exception
            ' Each failure is logged under this method's name, recorded in _MsgError and reported
            ' as Nothing instead of propagating.
            Call Metodos.Save_Msg(Me, ex.Message, "Buscar_Articulo_Info_Basica")
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both lookups receive the same arguments, including the possibly comma-separated
    ''' pArticulo_Id.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sustituto_Sugerido(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_Id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet
        '--------------------------------------------------
        '   - pArticulo_Id:     Puede recibir varios articulos separados por comas
        '                       siempre y cuando estos sean del mismo grupo de 
        '                       sustituto, sino retorna un mensaje de error
        '--------------------------------------------------
        Try
            ' Suggested items are queried first, and a False result stops the method before
            ' substitutes are queried; the message left in _MsgError is rethrown so it reaches the
            ' common Catch.
            If Not Consultar_Sugeridos_Articulo_Especifico(pEmp_id, pSuc_id, pBod_id, pArticulo_Id, pCliente_Id, pVer_Incentivos) Then
                Throw New Exception(_MsgError)
            End If

            If Not Consultar_Sustitutos_Articulo_Especifico(pEmp_id, pSuc_id, pBod_id, pArticulo_Id, pCliente_Id, pVer_Incentivos) Then
                Throw New Exception(_MsgError)
            End If
            ' Returns the shared _Data once both lookups have succeeded.
            Return _Data
        Catch ex As Exception
            ' Logs using the exception's Source as the location, whereas the method above passes
            ' its own name.
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


End Class
