' Builds the SQL for a general inventory movements report with the query-builder types and loads
' its result into the report's data set. Generar_Query puts together up to two detail queries over
' the same company, branch, warehouse, article, movement type, header and detail tables. The first
' follows the warehouse a movement was issued from; the second follows the destination warehouse
' of received movements. The requested state in _Param.Estado decides whether the outer query
' reads the first query, the second, or their union, and the outer query only re-selects the
' shared columns and sorts them. LlenarDataSet takes a result table, renames it and stores a copy
' with an extra Titulo column in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_MovimientosGenerales
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        ' Passes the report parameters and the "DsReportes" name to TReporteBase; _Param,
        ' _Transaccion, _Query and _Datos are not declared in this class, so they come from that
        ' base.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' All three builders share the transaction's connection; the union _QueryU is only used as
        ' a source when the requested state is AP.
        Dim _QueryU As New TUnion(_Transaccion.Conexion)
        Dim _Query1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim _Query2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        'campos constantes
        Dim _Case As New TCase(New TField("E", "Mov_Estado"), New TValue("GUARDADO"), "Estado")
        _Case.AddWhen(New TValue("AP"), New TValue("APLICADO"))
        _Case.AddWhen(New TValue("AN"), New TValue("ANULADO"))
        _Case.AddWhen(New TValue("RE"), New TValue("RECIBIDO"))

        ' Signs the quantity by movement kind: the detail quantity passes through unchanged unless
        ' the type's Tipo_Tipo_Movimiento equals Tipo_Mov_Clasificacion.Egreso, in which case it
        ' is multiplied by -1. Example: an exit of 5 units gives -5, an entry of 5 stays 5, so
        ' summing the column gives the net change.
        Dim _CaseCantidad As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), New TField("D", "Detalle_Cantidad"), "Detalle_Cantidad")
        _CaseCantidad.AddWhen(New TValue(Tipo_Mov_Clasificacion.Egreso), New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TValue(-1)))

        'Query interno
        With _Query1
            ' These columns and aliases must match _Query2 one for one and in the same order,
            ' because the union combines them by position and the outer query reads them by alias.
            .Selected(New TField("T", "Tipo_Tipo_Movimiento", "Tipo"))
            .Selected(New TField("EM", "Emp_ID", "Emp_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("B", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("E", "Tipo_ID", "Tipo_ID"))
            .Selected(New TField("D", "Mov_ID", "Mov_ID"))
            .Selected(New TField("A", "Articulo_ID", "Articulo_ID"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            ' Only the source-side query applies the signed quantity; _Query2 selects the raw
            ' detail quantity.
            .Selected(_CaseCantidad)
            ' Source-side rows are dated by the header's Mov_Fecha, exposed under the shared alias
            ' Detalle_Fecha.
            .Selected(New TField("E", "Mov_Fecha", "Detalle_Fecha"))
            .Selected(New TRound(New TField("D", "Detalle_Costo_Unitario"), 2, "Detalle_Costo_Unitario", 0))
            .Selected(New TField("D", "Detalle_Estado", "Detalle_Estado"))
            .Selected(New TField("A", "Articulo_Factor_Unitario", "Articulo_Factor_Unitario"))
            .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(_Case)

            ' Tables are only listed here; every join between them is an equality in the Where
            ' calls below, keyed on company, branch, warehouse, movement and article IDs.
            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo", "A", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Mov_Inventario_Detalle", "D", True))
            .From(New TFrom("Mov_Inventario_Encabezado", "E", True))

            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' A nonzero Sucursal restricts the report to that one branch; zero means the list in
            ' Sucursales is used instead.
            If _Param.Sucursal <> 0 Then
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
            Else
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            End If

            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))

            ' Uses the Bodegas list when it is set, otherwise the single Bodega value, converted
            ' to the text TConjunto takes.
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(CStr(IIf(_Param.Bodegas IsNot Nothing, _Param.Bodegas, _Param.Bodega))))

            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.En, New TConjunto(_Param.TiposMovimientos))

            .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))

            ' The filtered date column depends on the requested state: Mov_Fecha for GU, the
            ' applied date for AP, the cancelled date for AN; any other state adds no date range
            ' to this query.
            If (_Param.Estado.ToUpper = "GU") Then
                'filtro por fecha de entrega del movimiento
                .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                ' The upper bound is Fecha_Fin plus one day with a strict less-than, so the whole
                ' end day counts even when stored values carry a time: a movement at 17:30 on the
                ' end day passes, one at midnight of the following day does not.
                .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            ElseIf (_Param.Estado.ToUpper = "AP") Then
                .Where(New TField("E", "Mov_Fecha_Aplicado"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Mov_Fecha_Aplicado"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            ElseIf (_Param.Estado.ToUpper = "AN") Then
                .Where(New TField("E", "Mov_Fecha_Anulado"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Mov_Fecha_Anulado"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))
            End If


            If _Param.TodosArticulos = False Then .Where(New TField("D", "Articulo_ID"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            ' Ties the header to the warehouse that issued it, which makes these rows the source
            ' side of each movement.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            ' For AP, headers in state RE are kept alongside AP ones; every other state is matched
            ' exactly as passed in.
            If _Param.Estado.ToUpper = "AP" Then
                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.En, New TConjunto("'AP','RE'"))
            Else
                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            End If

            ' Details are matched to their header on the full key of company, branch, warehouse
            ' and movement ID; without the warehouse and branch parts, details could pair with
            ' headers from other warehouses that share a movement ID.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            .Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            .Where(New TField("D", "Mov_Id"), OperadoresFiltros.Igual, New TField("E", "Mov_Id"))

            ' Movement types are looked up per company, so both company and type ID are needed.
            .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))

            ' Articles are looked up per company as well.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("D", "Articulo_ID"))


        End With

        'Query externo
        With _Query2
            ' Destination-side query: same columns and aliases as _Query1, but with the unsigned
            ' quantity and Mov_Fecha_Recibido as Detalle_Fecha.
            .Selected(New TField("T", "Tipo_Tipo_Movimiento", "Tipo"))
            .Selected(New TField("EM", "Emp_ID", "Emp_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("B", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("E", "Tipo_ID", "Tipo_ID"))
            .Selected(New TField("D", "Mov_ID", "Mov_ID"))
            .Selected(New TField("A", "Articulo_ID", "Articulo_ID"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("E", "Mov_Fecha_Recibido", "Detalle_Fecha"))
            .Selected(New TRound(New TField("D", "Detalle_Costo_Unitario"), 2, "Detalle_Costo_Unitario", 0))
            .Selected(New TField("D", "Detalle_Estado", "Detalle_Estado"))
            .Selected(New TField("A", "Articulo_Factor_Unitario", "Articulo_Factor_Unitario"))
            .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(_Case)

            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo", "A", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Mov_Inventario_Detalle", "D", True))
            .From(New TFrom("Mov_Inventario_Encabezado", "E", True))

            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            If _Param.Sucursal <> 0 Then
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
            Else
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            End If

            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))

            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(CStr(IIf(_Param.Bodegas IsNot Nothing, _Param.Bodegas, _Param.Bodega))))

            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.En, New TConjunto(_Param.TiposMovimientos))

            .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))


            ' Filters on the received date with the same end-day rule as above, whatever state was
            ' requested.
            .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.Menor, New TDateADD(New TValue(_Param.Fecha_Fin), New TValue(1), PartOfDate.DD, ""))

            If _Param.TodosArticulos = False Then .Where(New TField("D", "Articulo_ID"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            ' Here warehouse B is the header's destination (Suc_Destino, Bodega_Destino), so the
            ' branch and warehouse filters above select movements arriving at the chosen
            ' warehouses rather than leaving them.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("E", "Bodega_Destino"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            ' Only movements in state RE produce destination-side rows.
            .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue("RE"))

            ' The detail is still matched on the header's origin branch and warehouse, not on its
            ' destination.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            .Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("E", "Bodega_Id"))
            .Where(New TField("D", "Mov_Id"), OperadoresFiltros.Igual, New TField("E", "Mov_Id"))

            .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("D", "Articulo_ID"))


        End With
        'union
        _QueryU.AddSql(_Query1)
        ' Source rows go in first, but the outer sort decides the final order.
        _QueryU.AddSql(_Query2)

        'Query principal
        With _Query
            ' Re-selects every alias from derived table A, so the result has the same columns
            ' whichever source is chosen below.
            .Selected(New TField("A", "Tipo"))
            .Selected(New TField("A", "Emp_ID"))
            .Selected(New TField("A", "Emp_Nombre"))
            .Selected(New TField("A", "Suc_ID"))
            .Selected(New TField("A", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_ID"))
            .Selected(New TField("A", "Bodega_Nombre"))
            .Selected(New TField("A", "Tipo_ID"))
            .Selected(New TField("A", "Mov_ID"))
            .Selected(New TField("A", "Articulo_ID"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("A", "Detalle_Cantidad"))
            .Selected(New TField("A", "Detalle_Fecha"))
            .Selected(New TField("A", "Detalle_Costo_Unitario"))
            .Selected(New TField("A", "Detalle_Estado"))
            .Selected(New TField("A", "Articulo_Factor_Unitario"))
            .Selected(New TField("A", "Tipo_Nombre"))
            .Selected(New TField("A", "Estado"))

            ' AP reads the union, so a received movement appears twice: a source row, negative if
            ' it is an Egreso, dated by Mov_Fecha, and a destination row dated by
            ' Mov_Fecha_Recibido. RE reads only the destination side; every other state reads only
            ' the source side.
            If _Param.Estado.ToUpper = "AP" Then
                .From(New TFrom(_QueryU, "A"))
            ElseIf _Param.Estado.ToUpper = "RE" Then
                .From(New TFrom(_Query2, "A"))
            Else
                .From(New TFrom(_Query1, "A"))
            End If

            ' Sorted by branch name, warehouse name, article, date, and then movement ID as the
            ' tie-breaker.
            .OrdenBy("A", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_ID", TipoOrden.Ascendente)
            .OrdenBy("A", "Detalle_Fecha", TipoOrden.Ascendente)
            .OrdenBy("A", "Mov_ID", TipoOrden.Ascendente)

        End With

    End Sub

    ''' <summary>
    ''' When no table is passed, nothing is added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            'asigno al nombre de la tabla mi nombre predefinido

            Dt.TableName = "MovimientosGenerales"


            'ingreso el datatable dentro de la coleccion del data set
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' The returned table is the copy made from Dt, so its rows, columns and the name set by
        ' the caller all come from Dt.
        Dim _Dt As New DataTable("MovimientosGenerales")
        _Dt = Dt.Copy()
        ' Titulo is added as a string column and left empty for every row here.
        _Dt.Columns.Add("Titulo")

        Return _Dt
    End Function
End Class
