' Builds the item lookups for invoice lines, returning one row per matching item with its
' available stock, branch price, sales-tax percentage, optional incentive amount and the display
' settings of its highest-ranked active alert. Buscar_Articulo_Info_Especifico assembles and runs
' the whole query through nested TQuery and TJoin objects. Consultar_Sugeridos_Articulo_Especifico
' reads an item's suggested items, feeds their ids to that search, and adds the relabeled result
' to the shared _Data DataSet. Both methods use the connection of the class's _Transaccion. The
' search also reports empty results through _Eof, _MsgError and _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad

Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' pArticulo_Id and pSustituto_Id are used as TConjunto sets with the En operator, so each may
    ''' hold several quoted ids separated by commas, as Consultar_Sugeridos_Articulo_Especifico
    ''' builds them. The method returns Nothing both when no row matches and when the query fails;
    ''' _MsgError is "" in the first case and holds the error text in the second.
    ''' </summary>
    Private Function Buscar_Articulo_Info_Especifico(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_id As Integer, ByVal pVer_Incentivos As Boolean, ByVal pSustituto_Id As String) As DataTable
        Try
            ' Inner joins to branch (B) and warehouse (C) records drop any item not stocked at the
            ' requested branch and warehouse.
            Dim vJoin1 As New TJoin(TTipoJoin.Inner, "Articulo_X_Sucursal", "B", True)
            With vJoin1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            Dim vJoin2 As New TJoin(TTipoJoin.Inner, "Articulo_X_Bodega", "C", True)
            With vJoin2
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            ' Left joins keep items that have no tax; E is limited to taxes that the same branch
            ' applies to sales, so other taxes leave E null and add 0 to the sum.
            Dim vJoin3 As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "D", True)
            With vJoin3
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            End With

            Dim vJoin4 As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "E", True)
            With vJoin4
                .Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                .Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("E", "Impuesto_Id"))
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
                .Where(New TField("E", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(True))
            End With

            'PV_Alerta_Sucursal
            Dim vJoin5 As New TJoin(TTipoJoin.Inner, "PV_Alerta_Sucursal", "AT", True)
            With vJoin5
                .Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AT", "PV_Alerta_Id"))
            End With

            'PV_Alerta_Articulo
            Dim vJoin6 As New TJoin(TTipoJoin.Inner, "PV_Alerta_Articulo", "AA", True)
            With vJoin6
                .Where(New TField("I", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("AA", "PV_Alerta_Id"))
            End With

            'PV_Tipo_Alerta
            Dim vJoin7 As New TJoin(TTipoJoin.Inner, "PV_Tipo_Alerta", "TA", True)
            With vJoin7
                .Where(New TField("I", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TField("TA", "PV_Tipo_Alerta_Id"))
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("TA", "Emp_Id"))
            End With

            ' Lowest priority value of the item's active alerts at the branch.
            Dim vPrioridad As New TQuery(_Transaccion.Conexion)
            With vPrioridad
                .Selected(New TField("AA", "Articulo_Id"))
                .Selected(New TMin(New TField("TA", "PV_Tipo_Alerta_Prioridad"), "PV_Tipo_Alerta_Prioridad"))
                .From(New TFrom("PV_Alerta", "I", True))
                .From(vJoin5)
                .From(vJoin6)
                .From(vJoin7)
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("I", "PV_Alerta_Activa"), OperadoresFiltros.Igual, New TValue(True))
                .Where(New TField("I", "PV_Alerta_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("I", "PV_Alerta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
                .Where(New TField("AT", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                .Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulo_Id))
            End With

            ' Joining back on both item and priority keeps only the alerts that share the item's
            ' lowest priority value.
            Dim vJoinPrioridad As New TJoin(TTipoJoin.Inner, vPrioridad, "P")
            With vJoinPrioridad
                .Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.Igual, New TField("P", "Articulo_Id"))
                .Where(New TField("TA", "PV_Tipo_Alerta_Prioridad"), OperadoresFiltros.Igual, New TField("P", "PV_Tipo_Alerta_Prioridad"))
            End With

            'Prioridad del tipo de alerta por articulo
            Dim vAlerta1 As TQuery
            vAlerta1 = New TQuery(_Transaccion.Conexion)

            With vAlerta1
                .Selected(New TField("AA", "Articulo_Id"))
                ' Only alerts at the item's lowest priority value are kept, so the lowest alert id
                ' comes from one of those alerts.
                .Selected(New TMin(New TField("TA", "PV_Tipo_Alerta_Prioridad"), "PV_Tipo_Alerta_Prioridad"))
                .Selected(New TMin(New TField("I", "PV_Alerta_Id"), "PV_Alerta_Id"))
                .From(New TFrom("PV_Alerta", "I", True))
                .From(vJoin5)
                .From(vJoin6)
                .From(vJoin7)
                .From(vJoinPrioridad)
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("I", "PV_Alerta_Activa"), OperadoresFiltros.Igual, New TValue(True))
                .Where(New TField("I", "PV_Alerta_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("I", "PV_Alerta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
                .Where(New TField("AT", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                .Where(New TField("AA", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulo_Id))
            End With

            ' Fetches the full alert row (K) for the alert id chosen in vAlerta1, so color, flags
            ' and message all come from that one alert.
            Dim vJoin8 As New TJoin(TTipoJoin.Inner, vAlerta1, "J")
            With vJoin8
                .Where(New TField("K", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TField("J", "PV_Alerta_Id"))
            End With

            'Traer el color de la alerta
            Dim vAlerta2 As New TQuery(_Transaccion.Conexion)
            With vAlerta2
                .Selected(New TField("J", "Articulo_Id"))
                .Selected(New TField("K", "PV_Alerta_Id"))
                .Selected(New TField("K", "PV_Alerta_Color"))
                .Selected(New TField("K", "PV_Alerta_Busqueda_Articulo"))
                .Selected(New TField("K", "PV_Alerta_Escaneo_Articulo"))
                .Selected(New TField("K", "PV_Alerta_Mensaje"))
                .Selected(New TField("K", "PV_Alerta_Incluir_Bitacora_Venta"))
                .Selected(New TField("K", "PV_Tipo_Alerta_Id"))
                .Selected(New TField("J", "PV_Tipo_Alerta_Prioridad"))
                .From(New TFrom("PV_Alerta", "K", True))
                .From(vJoin8)
            End With

            ' A left join, so items with no active alert still return and take the defaults set in
            ' the select list below.
            Dim vJoin9 As New TJoin(TTipoJoin.Left, vAlerta2, "L")
            With vJoin9
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("L", "Articulo_Id"))
            End With

            ' Available quantity is stock minus committed, for example 50 on hand with 12
            ' committed gives Disponible 38.
            Dim vTotal_Disponible As New TExpOperation(New TField("C", "AxB_Existencia"), OperacionExp.Resta, New TField("C", "AxB_Comprometido"), "Disponible")

            Dim vq As New TQuery(_Transaccion.Conexion)
            vq.Selected(New TField("A", "Articulo_Id", "Id"))
            vq.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            vq.Selected(New TField("A", "Articulo_Codigo_Interno", "CodigoInterno"))
            vq.Selected(vTotal_Disponible)
            vq.Selected(New TField("B", "AxS_Precio1", "Precio"))
            ' Tax percentages of all matching sales taxes are summed, with a missing tax counted
            ' as 0, for example 13 plus 2 gives 15.
            vq.Selected(New TSum(New TIsNull(New TField("E", "Impuesto_Porcentaje"), New TValue(0)), "Impuesto"))

            ' The Incentivo column exists in both branches, so callers can read it whether or not
            ' incentives were requested; without them it is always 0.
            If pVer_Incentivos Then
                vq.Selected(New TMax(New TIsNull(New TField("G", "Comision_Monto"), New TValue(0)), "Incentivo"))
            Else
                vq.Selected(New TValue(0, "Incentivo"))
            End If

            ' Items without an alert get an empty color and message and both flags False rather
            ' than nulls.
            vq.Selected(New TIsNull(New TField("L", "PV_Alerta_Color"), New TValue(""), "Alerta_Color"))
            vq.Selected(New TIsNull(New TField("L", "PV_Alerta_Busqueda_Articulo"), New TValue(False), "Alerta_Busqueda_Articulo"))
            vq.Selected(New TIsNull(New TField("L", "PV_Alerta_Escaneo_Articulo"), New TValue(False), "Alerta_Escaneo_Articulo"))
            vq.Selected(New TIsNull(New TField("L", "PV_Alerta_Mensaje"), New TValue(""), "Alerta_Mensaje"))

            ' The Tipo column is added only when substitute ids are given; the case maps the code
            ' ST to Sustituto and is built with Equivalente as its other value.
            If pSustituto_Id <> "" Then
                Dim vCase As New TCase(New TField("M", "Sustituto_Tipo"), New TValue("Equivalente"), "Tipo")
                vCase.AddWhen(New TValue("ST"), New TValue("Sustituto"))
                vq.Selected(vCase)
            End If

            ' The tax joins must follow the branch and warehouse joins because their conditions
            ' refer to aliases B and C.
            vq.From(New TFrom("Articulo_Info", "A", True))
            vq.From(vJoin1)
            vq.From(vJoin2)
            vq.From(vJoin3)
            vq.From(vJoin4)

            ' Only commissions in state AP whose date range covers the current time, for this
            ' company, branch and item set, feed the incentive; the largest amount is taken.
            If pVer_Incentivos Then
                Dim vq2 As New TQuery(_Transaccion.Conexion)
                With vq2
                    .Selected(New TField("D", "Emp_Id"))
                    .Selected(New TField("D", "Suc_Id"))
                    .Selected(New TField("D", "Articulo_Id"))
                    .Selected(New TField("D", "Comision_Monto"))
                    .From(New TFrom("Comision_Detalle", "D", True))
                    .From(New TFrom("Comision_Encabezado", "H", True))
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
                    .Where(New TField("D", "Comision_Id"), OperadoresFiltros.Igual, New TField("H", "Comision_Id"))
                    .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                    .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulo_Id))
                    .Where(New TField("H", "Comision_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
                    .Where(New TField("H", "Comision_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                    .Where(New TField("H", "Comision_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
                End With

                ' A left join, so items without a current commission keep their row and report 0
                ' incentive.
                Dim vjoin10 As New TJoin(TTipoJoin.Left, vq2, "G")
                With vjoin10
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                    .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("G", "Suc_id"))
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Articulo_Id"))
                End With
                vq.From(vjoin10)
            End If

            ' The alert join is added after the optional commission join, and the substitute join
            ' last; every join condition points only at aliases already in the query.
            vq.From(vJoin9)

            ' An inner join, so when substitute ids are given the result is narrowed to items
            ' listed under those substitute ids.
            If pSustituto_Id <> "" Then
                Dim vq2 As New TQuery(_Transaccion.Conexion)
                With vq2
                    .Distinct = True
                    .Selected(New TField("Articulo_Id"))
                    .Selected(New TField("Sustituto_Tipo"))
                    .From(New TFrom("Articulo_Sustituto_Detalle", True))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    .Where(New TField("Sustituto_Id"), OperadoresFiltros.En, New TConjunto(pSustituto_Id))
                End With

                Dim vJoin200 As New TJoin(TTipoJoin.Inner, vq2, "M")
                With vJoin200
                    .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("M", "Articulo_Id"))
                End With
                vq.From(vJoin200)
            End If

            ' Stock figures come from the single warehouse pBod_id; the final item filter repeats
            ' the set used in the alert and commission subqueries.
            vq.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vq.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            vq.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
            vq.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulo_Id))
            vq.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            ' Rows are sorted by item name before being returned as the Articulos table.
            If vq.Open Then
                If vq.RowCount > 0 Then
                    vq.Data.TableName = "Articulos"
                    Return vq.Data
                Else
                    ' An empty result marks end of data, clears the error text and reinitializes
                    ' _Cols so no stale column state remains.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                ' A failed open is turned into an exception so the catch below records the query
                ' error the same way as any other failure.
                Throw New Exception(vq.MSG_Error)
            End If

        Catch ex As System.Exception
            ' Errors are logged through Save_Msg under this method's name and kept in _MsgError;
            ' the caller receives Nothing.
            Save_Msg(Me, ex.Message, "Buscar_Articulo_Info_Especifico")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the lookup runs without an exception, including when the item has no
    ''' suggestions or the search returns nothing; only exceptions produce False, and they are not
    ''' logged here.
    ''' </summary>
    Private Function Consultar_Sugeridos_Articulo_Especifico(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As Boolean
        Try
            Dim vTabla As DataTable = Nothing
            Dim vReg As DataRow = Nothing
            Dim vSustituto_Id As String = ""

            ' Suggestions are stored per item in Articulo_Sugerido; each Sustituto_Id found there
            ' is used as an item id for the search.
            Dim vq As New TQuery(_Transaccion.Conexion)
            With vq
                .Selected(New TField("A", "Sustituto_Id"))
                .From(New TFrom("Articulo_Sugerido", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End With

            If vq.Open Then
                If vq.RowCount > 0 Then
                    For Each vReg In vq.Data.Rows
                        ' Each id is wrapped in quotes with a trailing comma, for example rows X1
                        ' and X2 give 'X1','X2', before trimming.
                        vSustituto_Id = vSustituto_Id + "'" + vReg("Sustituto_Id") + "',"
                    Next
                    ' Mid drops the last character, removing the trailing comma so the list reads
                    ' 'X1','X2'; this runs only when at least one row exists, so the length is
                    ' never zero here.
                    vSustituto_Id = Mid(vSustituto_Id, 1, Len(vSustituto_Id) - 1)
                    ' An empty substitute argument skips the substitute join and Tipo column, so
                    ' the suggested items are searched as plain items.
                    vTabla = Buscar_Articulo_Info_Especifico(pEmp_id, pSuc_id, pBod_id, vSustituto_Id, pCliente_id, pVer_Incentivos, "")
                    If Not IsNothing(vTabla) Then
                        vTabla.TableName = "Sugeridos"
                        ' The Articulo column holds the item the suggestions belong to; its
                        ' default value is placed in every row of the returned table.
                        Dim vCol As New DataColumn("Articulo", GetType(String))
                        vCol.DefaultValue = pArticulo_Id
                        vTabla.Columns.Add(vCol)
                        ' The search's Id column is renamed Sugerido so each row pairs the
                        ' suggested item with the original in Articulo.
                        vTabla.Columns("Id").ColumnName = "Sugerido"
                        ' The table is added under the name Sugeridos; a second table with that
                        ' name in _Data raises an exception, which makes this method return False.
                        _Data.Tables.Add(vTabla)
                    End If
                End If
            End If

            ' The query is cleared on every path that reaches here, whether or not any rows were
            ' found.
            vq.Clear()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
