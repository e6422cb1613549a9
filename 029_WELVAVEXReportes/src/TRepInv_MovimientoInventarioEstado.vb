' Builds an inventory movement report for one company, filtered by movement state, date range,
' branches and optional movement types. Generar_Query builds two grouped queries that share the
' same destination joins. Q covers movements that start at the selected branches, dated by the
' column that matches the requested state. Q2 covers received movements whose destination branch
' is selected, dated by the receipt date. Depending on the state, the outer _Query reads from Q,
' from Q2 or from their union. LlenarDataSet names the returned table and adds a copy of it to
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_MovimientoInventarioEstado
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Each derived column is aliased to the same name in Q and Q2, so that the union and the outer
    ''' query can refer to them through alias A.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' The union is filled from Q and Q2 further down, but the outer query reads from it only
        ' when the state is AP.
        Dim Union As New TUnion(_Transaccion.Conexion)
        Dim Q As New TQuery(_Transaccion.Conexion)
        Dim Q2 As New TQuery(_Transaccion.Conexion)
        ' Both Q and Q2 reuse this join object, so its conditions must refer to header alias E in
        ' both queries. It matches the destination warehouse by company, destination branch and
        ' destination warehouse.
        Dim Join_Bodega As New TJoin(TTipoJoin.Inner, "Bodega", "BD", True)
        Join_Bodega.Where(New TField("BD", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        Join_Bodega.Where(New TField("BD", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Destino"))
        Join_Bodega.Where(New TField("BD", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Destino"))

        Dim Join_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "SD", True)
        Join_Sucursal.Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        Join_Sucursal.Where(New TField("SD", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Destino"))

        ' Yields the line's unit cost, negated when the movement type's classification is
        ' Devolucion. Example: quantity 3 at cost 10 gives a gross of 30, or -30 for a return.
        Dim TC As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), New TField("D", "Detalle_Costo_Unitario"), "Detalle_Costo_Unitario")
        TC.AddWhen(New TValue(Tipo_Mov_Clasificacion.Devolucion), New TExpOperation(New TField("D", "Detalle_Costo_Unitario"), OperacionExp.Mult, New TValue(-1)))


        ' Q reports movements whose origin branch (SO) is among the selected branches.
        With Q
            .Selected(New TField("SO", "Suc_ID", "Suc_ID"))
            .Selected(New TField("SO", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Mov_ID", "Mov_ID"))
            .Selected(New TField("BO", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("BO", "Bodega_Nombre", "Bodega_Nombre"))
            ' This plain sum of unit costs across a movement's detail lines is never negated. Only
            ' the gross column below uses the case expression.
            .Selected(New TSum(New TField("D", "Detalle_Costo_Unitario"), "Detalle_Costo_Unitario"))
            .Selected(New TSum(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, TC), "Detalle_Costo_Bruto"))
            .Selected(New TSum(New TField("D", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TField("E", "Mov_Fecha", "Mov_Fecha"))
            .Selected(New TField("E", "Mov_Estado", "Mov_Estado"))
            .Selected(New TField("T", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            ' A missing destination branch or warehouse name is reported as an empty string
            ' instead of null.
            .Selected(New TIsNull(New TField("SD", "Suc_Nombre"), New TValue(""), "Suc_Destino_Nombre"))
            .Selected(New TIsNull(New TField("BD", "Bodega_Nombre"), New TValue(""), "Bodega_Destino_Nombre"))

            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "SO", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Bodega", "BO", True))
            .From(New TFrom("Mov_Inventario_Detalle", "D", True))
            .From(New TFrom("Mov_Inventario_Encabezado", "E", True))
            .From(Join_Bodega)
            .From(Join_Sucursal)

            'Filtros
            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' The branch list is passed as a set for the IN filter, as is the movement type list
            ' below.
            .Where(New TField("SO", "Suc_Id"), OperadoresFiltros.EN, New TConjunto(_Param.Sucursales))
            .Where(New TField("SO", "Emp_ID"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))

            ' The date column depends on the state: GU uses Mov_Fecha, AP and RE use
            ' Mov_Fecha_Aplicado, AN uses Mov_Fecha_Anulado. Any other state gets no date filter.
            ' The upper bound is end date plus one day, compared with less-than, so a Fecha_Fin of
            ' the 10th keeps times up to the end of the 10th.
            If _Param.Estado.ToUpper = "GU" Then
                .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            ElseIf _Param.Estado.ToUpper = "AP" Or _Param.Estado.ToUpper = "RE" Then
                .Where(New TField("E", "Mov_Fecha_Aplicado"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Mov_Fecha_Aplicado"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            ElseIf _Param.Estado.ToUpper = "AN" Then
                .Where(New TField("E", "Mov_Fecha_Anulado"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Mov_Fecha_Anulado"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            End If
            ' AP and RE both match either state, so an applied movement still counts at its origin
            ' after it is received. Any other state is matched exactly, using the parameter value
            ' as given, not upper-cased.
            If _Param.Estado.ToUpper = "AP" Or _Param.Estado.ToUpper = "RE" Then
                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.EN, New TConjunto("'AP','RE'"))
            Else
                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            End If
            ' An empty type list means every movement type is included.
            If _Param.TiposMovimientos <> "" Then 'Filtro de TiposMovimientos
                .Where(New TField("E", "Tipo_ID"), OperadoresFiltros.EN, New TConjunto(_Param.TiposMovimientos))
            End If
            ' These equalities link the comma-listed tables by company, branch, warehouse, type
            ' and movement id. They act as the inner joins of this query.
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("SO", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("SO", "Suc_ID"))
            .Where(New TField("BO", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("BO", "Suc_ID"), OperadoresFiltros.Igual, New TField("E", "Suc_ID"))
            .Where(New TField("BO", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_ID"))
            .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            .Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            .Where(New TField("D", "Mov_Id"), OperadoresFiltros.Igual, New TField("E", "Mov_Id"))


            ' The grouping repeats every non-aggregated column, including the two destination
            ' names. Each row is therefore one movement per origin branch, warehouse and type,
            ' with its detail lines summed.
            .GroupBy("SO", "Suc_ID")
            .GroupBy("SO", "Suc_Nombre")
            .GroupBy("D", "Mov_ID")
            .GroupBy("BO", "Bodega_ID")
            .GroupBy("BO", "Bodega_Nombre")
            .GroupBy("E", "Mov_Fecha")
            .GroupBy("E", "Mov_Estado")
            .GroupBy("T", "Tipo_Id")
            .GroupBy("T", "Tipo_Nombre")
            .GroupBy("SD", "Suc_Nombre")
            .GroupBy("BD", "Bodega_Nombre")

        End With

        ' Q2 exposes Mov_Fecha_Recibido under the name Mov_Fecha so that its columns line up with
        ' Q in the union.
        With Q2
            .Selected(New TField("S", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Mov_ID", "Mov_ID"))
            .Selected(New TField("B", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TSum(New TField("D", "Detalle_Costo_Unitario"), "Detalle_Costo_Unitario"))
            ' Unlike Q, the gross cost here is quantity times unit cost, with no negation for
            ' returns.
            .Selected(New TSum(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TField("D", "Detalle_Costo_Unitario")), "Detalle_Costo_Bruto"))
            .Selected(New TSum(New TField("D", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TField("E", "Mov_Fecha_Recibido", "Mov_Fecha"))
            .Selected(New TField("E", "Mov_Estado", "Mov_Estado"))
            .Selected(New TField("T", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New TIsNull(New TField("SD", "Suc_Nombre"), New TValue(""), "Suc_Destino_Nombre"))
            .Selected(New TIsNull(New TField("BD", "Bodega_Nombre"), New TValue(""), "Bodega_Destino_Nombre"))

            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Mov_Inventario_Detalle", "D", True))
            .From(New TFrom("Mov_Inventario_Encabezado", "E", True))
            .From(Join_Bodega)
            .From(Join_Sucursal)

            'Filtros
            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))
            ' Received movements are selected by destination branch, not origin branch.
            .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.EN, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            ' This query keeps only the RE state, whatever _Param.Estado holds.
            .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue("'RE'"))
            If _Param.TiposMovimientos <> "" Then 'Filtro de TiposMovimientos
                .Where(New TField("E", "Tipo_ID"), OperadoresFiltros.EN, New TConjunto(_Param.TiposMovimientos))
            End If
            ' S is still bound to the origin branch, so Suc_Nombre shows where the movement came
            ' from. Suc_Destino_Nombre shows the selected receiving branch.
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("E", "Suc_ID"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            .Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            .Where(New TField("D", "Mov_Id"), OperadoresFiltros.Igual, New TField("E", "Mov_Id"))


            .GroupBy("S", "Suc_ID")
            .GroupBy("S", "Suc_Nombre")
            .GroupBy("D", "Mov_ID")
            .GroupBy("B", "Bodega_ID")
            .GroupBy("B", "Bodega_Nombre")
            .GroupBy("E", "Mov_Fecha_Recibido")
            .GroupBy("E", "Mov_Estado")
            .GroupBy("T", "Tipo_Id")
            .GroupBy("T", "Tipo_Nombre")
            .GroupBy("SD", "Suc_Nombre")
            .GroupBy("BD", "Bodega_Nombre")

        End With

        ' Q comes first, then Q2. Their selected columns match in count and order, which the union
        ' relies on.
        Union.AddSql(Q)
        Union.AddSql(Q2)

        ' The outer query only re-selects the fourteen columns of its source A, with no further
        ' filter or grouping.
        With _Query
            .Selected(New TField("A", "Suc_ID"))
            .Selected(New TField("A", "Suc_Nombre"))
            .Selected(New TField("A", "Mov_ID"))
            .Selected(New TField("A", "Bodega_ID"))
            .Selected(New TField("A", "Bodega_Nombre"))
            .Selected(New TField("A", "Detalle_Costo_Unitario"))
            .Selected(New TField("A", "Detalle_Costo_Bruto"))
            .Selected(New TField("A", "Detalle_Cantidad"))
            .Selected(New TField("A", "Mov_Fecha"))
            .Selected(New TField("A", "Mov_Estado"))
            .Selected(New TField("A", "Tipo_Id"))
            .Selected(New TField("A", "Tipo_Nombre"))
            .Selected(New TField("A", "Suc_Destino_Nombre"))
            .Selected(New TField("A", "Bodega_Destino_Nombre"))
            ' The state picks the source. AP uses the union of origin and received movements, RE
            ' uses only received movements (Q2), and GU, AN and anything else use Q. Example: an
            ' Estado of "re" upper-cases to RE and reads Q2.
            If _Param.Estado.ToUpper = "AP" Then
                .From(New TFrom(Union, "A"))
            ElseIf _Param.Estado.ToUpper = "RE" Then
                .From(New TFrom(Q2, "A"))
            Else
                .From(New TFrom(Q, "A"))
            End If


        End With
    End Sub

    ''' <summary>
    ''' A null table adds nothing to _Datos. Otherwise the table is renamed before it is copied, so
    ''' the copy keeps the name MovInventarioEstado.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "MovInventarioEstado"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' The named table created here is replaced by Dt.Copy, which carries Dt's schema, rows and
    ''' table name. The result therefore does not depend on the table created on the first line, and
    ''' later changes to Dt do not affect the table added to _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dtx As New DataTable("MovInventarioEstado")
        Dtx = Dt.Copy
        Return Dtx
    End Function
End Class
