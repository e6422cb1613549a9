' Loads and writes the line items of one inventory count, identified by the company, branch,
' warehouse, type and id held in _Cols. Each loader builds a query with the TQuery builder and
' reads the counted quantity in its own way: one takes the value stored on each INV_Conteo_Detalle
' row, the other sums it from approved subcounts. Both then replace the contents of the shared
' _Cols.Detalle DataSet, so the loader that ran last decides what callers see. InsertDetalle
' writes one detail row from _ColsDetalle. Every method reports failure by returning False with
' the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.inventario.ConteoProductoExtensions
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TConteoProducto
    Inherits TManagerTable


#Region "Propiedades"
#End Region

    ''' <summary>
    ''' Reads a count's detail as stored. The rows come from INV_Conteo_Detalle, filtered by the
    ''' five key values in _Cols. Article data and warehouse positions are attached with left joins,
    ''' so a detail row with no match in Articulo_Info or Articulo_X_Bodega is still returned, with
    ''' those columns null.
    ''' </summary>
    Protected Function Determinar_Detalle() As Boolean
        'Se construye tabla para poder realizar visualizacion y edicion de valores
        Const TablaInfo As String = "Articulo_Info"
        Const TablaX As String = "Articulo_X_Bodega"

        Dim joinTable As New TJoin(TTipoJoin.Left, TablaInfo, "B", True)
        joinTable.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        joinTable.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

        ' Positions belong to a warehouse, so this join matches on all four keys, and a detail row
        ' matches only the position row of its own warehouse.
        Dim joinTableX As New TJoin(TTipoJoin.Left, TablaX, "C", True)
        joinTableX.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
        joinTableX.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
        joinTableX.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("C", "Bodega_id"))
        joinTableX.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

        Dim vSql As New TQuery(_Transaccion.Conexion)
        vSql.Selected(New TField("A", "Emp_id"))
        vSql.Selected(New TField("A", "Suc_id"))
        vSql.Selected(New TField("A", "Bodega_id"))
        ' The aliases give short column names such as Tipo and Existencia_Conteo, and
        ' Determinar_Detalle_Distribuido uses the same names, so readers of _Cols.Detalle see one
        ' layout whichever loader filled it.
        vSql.Selected(New TField("A", "Conteo_Tipo", "Tipo"))
        vSql.Selected(New TField("A", "Conteo_id"))
        vSql.Selected(New TField("A", "Articulo_id"))
        vSql.Selected(New TField("B", "Articulo_Nombre"))
        vSql.Selected(New TField("B", "Articulo_Aplica_Lote"))
        vSql.Selected(New TField("B", "Articulo_Vence"))
        vSql.Selected(New TField("B", "Articulo_Decimales"))
        vSql.Selected(New TField("B", "Articulo_Dias_Vence"))
        vSql.Selected(New TField("A", "Detalle_Existencia_Inicio", "Existencia_Inicio"))
        vSql.Selected(New TField("A", "Detalle_Existencia_Conteo", "Existencia_Conteo"))
        vSql.Selected(New TField("A", "Detalle_Existencia_Final", "Existencia_Final"))
        vSql.Selected(New TField("A", "Detalle_Estado", "Estado"))
        vSql.Selected(New TField("A", "Mov_id"))
        vSql.Selected(New TField("C", "AxB_Posicion_A1"))
        vSql.Selected(New TField("C", "AxB_Posicion_A2"))
        vSql.Selected(New TField("C", "AxB_Posicion_A3"))

        vSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
        vSql.From(joinTable)
        vSql.From(joinTableX)

        vSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        vSql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        vSql.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
        vSql.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        vSql.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
        ' The sort follows the warehouse layout by A1, then A2, then A3, with the article name as
        ' the last tie-break. For example, two articles at identical positions come out in
        ' alphabetical order.
        vSql.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

        ' If Open fails, its MSG_Error is logged and copied to _MsgError, and _Cols.Detalle is
        ' left as it was.
        If vSql.Open Then
            ' The DataSet is created when first needed and then emptied. Afterwards the count rows
            ' are table 0, and the lot table, when one is returned, is table 1.
            If _Cols.Detalle Is Nothing Then _Cols.Detalle = New DataSet
            _Cols.Detalle.Tables.Clear()
            _Cols.Detalle.Tables.Add(vSql.Data)

            Dim oDtLotes As DataTable = Consultar_Conteo_Detalle_Lote()
            ' A Nothing lot result is not treated as an error, and the method still returns True
            ' with only the count table.
            If Not IsNothing(oDtLotes) Then
                _Cols.Detalle.Tables.Add(oDtLotes)
            End If

            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "Determinar_Detalle")
            _MsgError = vSql.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Variant for counts split into subcounts. In place of the stored Detalle_Existencia_Conteo it
    ''' reports, per article, the sum counted across subcounts whose header is in state AP, and it
    ''' loads lots through Consultar_SubConteo_Detalle_Lote. The key filter, ordering, column names
    ''' and DataSet handling are the same as in Determinar_Detalle.
    ''' </summary>
    Protected Function Determinar_Detalle_Distribuido() As Boolean
        'Se construye tabla para poder realizar visualizacion y edicion de valores
        Dim SubQry As New TQuery(_Transaccion.Conexion)
        ' The subquery returns one row per article with the total Detalle_Conteo for this count.
        ' Joining the header on all six keys lets the state filter on E drop the lines of
        ' subcounts that are not in AP. Example: approved subcounts with 3 and 5 units and an
        ' unapproved one with 4 give Cantidad 8.
        SubQry.Selected(New TField("D", "Articulo_id"))
        SubQry.Selected(New TSum(New TField("D", "Detalle_Conteo"), "Cantidad"))
        SubQry.From(New TFrom("INV_SubConteo_Detalle", "D", True))
        SubQry.From(New TFrom("INV_SubConteo_Encabezado", "E", True))
        SubQry.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        SubQry.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        SubQry.Where(New TField("D", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
        SubQry.Where(New TField("D", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        SubQry.Where(New TField("D", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
        SubQry.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        SubQry.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
        SubQry.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
        SubQry.Where(New TField("E", "Conteo_Tipo"), OperadoresFiltros.Igual, New TField("D", "Conteo_Tipo"))
        SubQry.Where(New TField("E", "Conteo_Id"), OperadoresFiltros.Igual, New TField("D", "Conteo_Id"))
        SubQry.Where(New TField("E", "SubConteo_Id"), OperadoresFiltros.Igual, New TField("D", "SubConteo_Id"))
        SubQry.Where(New TField("E", "SubConteo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
        SubQry.GroupBy("D", "Articulo_id")

        ' This is an inner join, so an article with no line in any approved subcount has no D row
        ' and is left out of the result entirely.
        Dim joinTable2 As New TJoin(TTipoJoin.Inner, SubQry, "D")
        joinTable2.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

        Dim vSql As New TQuery(_Transaccion.Conexion)
        vSql.Selected(New TField("A", "Emp_id"))
        vSql.Selected(New TField("A", "Suc_id"))
        vSql.Selected(New TField("A", "Bodega_id"))
        vSql.Selected(New TField("A", "Conteo_Tipo", "Tipo"))
        vSql.Selected(New TField("A", "Conteo_id"))
        vSql.Selected(New TField("A", "Articulo_id"))
        vSql.Selected(New TField("B", "Articulo_Nombre"))
        vSql.Selected(New TField("B", "Articulo_Aplica_Lote"))
        vSql.Selected(New TField("B", "Articulo_Vence"))
        vSql.Selected(New TField("B", "Articulo_Decimales"))
        vSql.Selected(New TField("B", "Articulo_Dias_Vence"))
        vSql.Selected(New TField("A", "Detalle_Existencia_Inicio", "Existencia_Inicio"))
        ' ISNULL turns a null sum into 0. After the inner join, a sum is null only when every
        ' summed Detalle_Conteo is null.
        vSql.Selected(New TIsNull(New TField("D", "Cantidad"), New TValue(0), "Existencia_Conteo"))
        vSql.Selected(New TField("A", "Detalle_Existencia_Final", "Existencia_Final"))
        vSql.Selected(New TField("A", "Detalle_Estado", "Estado"))
        vSql.Selected(New TField("A", "Mov_id"))
        vSql.Selected(New TField("B", "Articulo_Decimales"))
        vSql.Selected(New TField("C", "AxB_Posicion_A1"))
        vSql.Selected(New TField("C", "AxB_Posicion_A2"))
        vSql.Selected(New TField("C", "AxB_Posicion_A3"))

        ' These tables are joined only through the WHERE equalities below, which makes B and C
        ' behave as inner joins. Unlike in Determinar_Detalle, an article missing from
        ' Articulo_Info or Articulo_X_Bodega loses its row.
        vSql.From(New TFrom("Articulo_Info", "B", True))
        vSql.From(New TFrom("Articulo_X_Bodega", "C", True))
        vSql.From(New TFrom("INV_Conteo_Detalle", "A", True))
        vSql.From(joinTable2)

        vSql.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        vSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        vSql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        vSql.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
        vSql.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        vSql.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
        vSql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
        vSql.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        vSql.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
        vSql.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
        vSql.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

        vSql.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

        ' On success the DataSet is rebuilt as in Determinar_Detalle, with the subcount lot table
        ' as table 1 when present.
        If vSql.Open Then
            If _Cols.Detalle Is Nothing Then _Cols.Detalle = New DataSet
            _Cols.Detalle.Tables.Clear()
            _Cols.Detalle.Tables.Add(vSql.Data)

            Dim oDtLotes As DataTable = Consultar_SubConteo_Detalle_Lote()
            If Not IsNothing(oDtLotes) Then
                _Cols.Detalle.Tables.Add(oDtLotes)
            End If

            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "Determinar_Detalle_Distribuido")
            _MsgError = vSql.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts one INV_Conteo_Detalle row from _ColsDetalle, which the caller must fill first. The
    ''' insert runs on the connection of _Transaccion, so committing or rolling it back is up to
    ''' whoever owns that transaction. Detalle_Costo_Actual is stored here, although neither loader
    ''' reads it back.
    ''' </summary>
    Public Function InsertDetalle() As Boolean
        Try
            Dim vSql As New TInsert(Me._Transaccion.Conexion)
            vSql.Table = "INV_Conteo_Detalle"
            vSql.Into("Emp_id", New TValue(Me._ColsDetalle.Emp_id))
            vSql.Into("Suc_id", New TValue(Me._ColsDetalle.Suc_id))
            vSql.Into("Bodega_id", New TValue(Me._ColsDetalle.Bodega_id))
            vSql.Into("Conteo_Tipo", New TValue(Me._ColsDetalle.Tipo))
            vSql.Into("Conteo_id", New TValue(Me._ColsDetalle.Conteo_id))
            vSql.Into("Articulo_id", New TValue(Me._ColsDetalle.Articulo_id))
            vSql.Into("Detalle_Existencia_Inicio", New TValue(Me._ColsDetalle.Existencia_Inicio))
            vSql.Into("Detalle_Existencia_Conteo", New TValue(Me._ColsDetalle.Existencia_Conteo))
            vSql.Into("Detalle_Existencia_Final", New TValue(Me._ColsDetalle.Existencia_Final))
            vSql.Into("Detalle_Costo_Actual", New TValue(Me._ColsDetalle.Costo_Actual))
            vSql.Into("Detalle_Estado", New TValue(Me._ColsDetalle.Estado))
            vSql.Into("Mov_id", New TValue(Me._ColsDetalle.Mov_id))

            ' A False from Execute is reported through MSG_Error. A thrown exception is logged
            ' with its Source as context instead. Both paths return False with _MsgError set.
            If vSql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "InsertDetalle")
                _MsgError = vSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
