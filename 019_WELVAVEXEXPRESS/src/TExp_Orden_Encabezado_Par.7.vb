' Reads the billed product lines of export orders and returns them as lists of anonymous objects
' for display. Both functions build the same chain of joins from the order header OE through its
' suborders E and their detail lines D to Articulo, Mov_Inventario_Encabezado, the principal
' Articulo_Imagenes row and Exp_Zona. They then filter on the Emp_Id and CC_Id held in _Cols.
' AR_Obtener_Productos_Ordenes takes a caller-supplied set of order ids and also returns Suc_Id,
' Suc_Nombre, Orden_Id and unit price. AR_Obtener_Productos_Orden uses only _Cols.Orden_Id and
' returns image, name, quantity and total. Both return Nothing for no rows and for any failure,
' leaving _MsgError and _Eof to tell those cases apart.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports System.Data

Partial Public Class TExp_Orden_Encabezado_Par : Inherits TManagerTable

    ''' <summary>
    ''' The ordenes string is handed unchanged to TConjunto to form the set for the IN filter on
    ''' E.Orden_Id, and its contents are not checked here. The result is sorted by E.Suc_Id, then
    ''' A.Articulo_Id, or is Nothing when no row matches or anything fails.
    ''' </summary>
    Public Function AR_Obtener_Productos_Ordenes(ByVal ordenes As String) As List(Of Object)
        Dim R As List(Of Object) = Nothing
        Try

            ' E is joined Left, but the WHERE clause below tests E's Emp_Id, CC_ID, Suc_ID and
            ' Orden_Id. An order with no suborden row gets NULLs there and is filtered out, so in
            ' effect only orders that have suborders come back.
            Dim Jn_Suborden_Encabezado_Par As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "E", True)
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "CC_ID"), OperadoresFiltros.Igual, New TField("E", "CC_ID"))
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))

            ' D is matched on Suc_Id as well as the order keys, so each suborden pulls only the
            ' detail lines of its own Suc_Id.
            Dim Jn_Suborden_Detalle_Par As New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "D", True)
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TField("D", "CC_ID"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))


            Dim Jn_Sucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            Jn_Sucursal.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Jn_Sucursal.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            Dim Jn_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            Jn_Articulo.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn_Articulo.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


            ' Inner join: a suborden whose Suborden_Mov_Bodega and Suborden_Mov_Id do not point to
            ' a Mov_Inventario_Encabezado row with the same Emp_Id and Suc_Id loses all of its
            ' lines from the result.
            Dim Jn_Mov As New TJoin(TTipoJoin.Inner, "Mov_Inventario_Encabezado", "M", True)
            Jn_Mov.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            Jn_Mov.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("M", "Suc_Id"))
            Jn_Mov.Where(New TField("E", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TField("M", "Bodega_Id"))
            Jn_Mov.Where(New TField("E", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TField("M", "Mov_Id"))

            ' Inner join restricted to Imagen_Principal = 1. A detail line whose article has no
            ' such image is left out, and one whose article has two flagged images appears twice.
            Dim Art_img As New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "AI", True)
            Art_img.Where(New TField("AI", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Art_img.Where(New TField("AI", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_id"))
            Art_img.Where(New TField("AI", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            ' Inner join on OE.Zona_Id: an order whose zone has no Exp_Zona row for its Emp_Id and
            ' CC_id returns nothing. No Z column is selected, so this join acts only as a filter.
            Dim ExpZonaJoin As New TJoin(TTipoJoin.Inner, "Exp_Zona", "Z", True)
            ExpZonaJoin.Where(New TField("Z", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            ExpZonaJoin.Where(New TField("Z", "CC_id"), OperadoresFiltros.Igual, New TField("OE", "CC_id"))
            ExpZonaJoin.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TField("OE", "Zona_Id"))


            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("OE", "Orden_Id"))
            Q.Selected(New TField("D", "Suc_Id"))
            ' Suc_Nombre comes from a correlated subquery keyed on D.Suc_Id and OE.Emp_Id rather
            ' than from the S join. It is NULL when no Sucursal row matches.
            Q.Selected(New TField("", "(Select Suc_Nombre From Sucursal where Suc_Id = D.Suc_Id AND Emp_Id = OE.Emp_Id)", "Suc_Nombre"))
            Q.Selected(New TField("AI", "Imagen_Path"))
            Q.Selected(New TField("A", "Articulo_Nombre"))
            Q.Selected(New TField("D", "Detalle_Facturar"))
            Q.Selected(New TField("D", "Detalle_Precio_Unit"))
            ' Total is computed by the database for each line; for example, 3 units at 7.25 give
            ' 21.75. A NULL price or quantity makes it NULL.
            Q.Selected(New TField("", "(D.Detalle_Precio_Unit * D.Detalle_Facturar)", "Total"))

            Q.From(New TFrom("Exp_Orden_Encabezado_Par", "OE", True))
            Q.From(Jn_Suborden_Encabezado_Par)
            Q.From(Jn_Suborden_Detalle_Par)
            Q.From(Jn_Sucursal)
            Q.From(Jn_Articulo)
            Q.From(Jn_Mov)
            Q.From(Art_img)
            Q.From(ExpZonaJoin)


            Q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            ' Suc_ID > 0 excludes suborden rows whose Suc_Id is 0 or negative.
            Q.Where(New TField("E", "Suc_ID"), OperadoresFiltros.Mayor, New TValue(0))
            Q.Where(New TField("E", "Orden_Id"), OperadoresFiltros.En, New TConjunto(ordenes))

            ' Lines of one Suc_Id stay together, with article ids ascending within it. Rows from
            ' several orders under the same Suc_Id are interleaved by article, not grouped by
            ' order.
            Q.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            Q.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)

            If Q.Open Then
                If Q.RowCount > 0 Then
                    R = New List(Of Object)
                    For Each row As DataRow In Q.Data.Rows
                        ' The fields are declared with Key, so the objects compare by value. A
                        ' null Imagen_Path becomes "". A null quantity, price or total makes
                        ' Convert throw into the Catch, so one such row makes the whole call
                        ' return Nothing. The price is read as Double, so a fractional price such
                        ' as 12.5 is kept as is.
                        R.Add(New With {
                              Key .Suc_Id = row("Suc_Id"),
                              Key .Suc_Nombre = row("Suc_Nombre"),
                              Key .Orden_Id = row("Orden_Id"),
                              Key .Imagen_Path = IIf(IsDBNull(row("Imagen_Path")), "", row("Imagen_Path")),
                              Key .Articulo_Nombre = row("Articulo_Nombre"),
                              Key .Detalle_Facturar = Convert.ToInt32(row("Detalle_Facturar")),
                              Key .Precio_Unitario = Convert.ToDouble(row("Detalle_Precio_Unit")),
                              Key .Total = Convert.ToDouble(row("Total"))
                              })
                    Next
                    ' _Eof is cleared and Clear() is called only on this path, after every row has
                    ' been copied into R.
                    _Eof = False
                    Clear()
                Else
                    ' No rows is reported the same way as a failure, by returning Nothing. Here,
                    ' though, _Eof is True and _MsgError holds "No hay datos", which lets callers
                    ' tell it apart from an error.
                    _Eof = True
                    _MsgError = "No hay datos"
                    R = Nothing
                End If
            Else
                ' On a failed Open, the query's message is logged through Save_Msg and copied to
                ' _MsgError. _Eof keeps whatever value it had before.
                Call Save_Msg(Me, Q.MSG_Error, "Listar_Ordenes_A_Pantalla")
                _MsgError = Q.MSG_Error
                R = Nothing
            End If
        Catch ex As Exception
            ' Any exception lands here, including the Convert failures on NULL columns. Rows
            ' already added to R are discarded, because R is reset to Nothing.
            Call Save_Msg(Me, ex.Message, "Listar_Ordenes_A_Pantalla")
            _MsgError = ex.Message
            R = Nothing
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Uses the same joins, filters and ordering as AR_Obtener_Productos_Ordenes, but builds the
    ''' order set from the single value _Cols.Orden_Id. _Cols must therefore hold Emp_Id, CC_Id and
    ''' Orden_Id before the call.
    ''' </summary>
    Public Function AR_Obtener_Productos_Orden() As List(Of Object)
        Dim R As List(Of Object) = Nothing
        Try

            Dim Jn_Suborden_Encabezado_Par As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "E", True)
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "CC_ID"), OperadoresFiltros.Igual, New TField("E", "CC_ID"))
            Jn_Suborden_Encabezado_Par.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))

            Dim Jn_Suborden_Detalle_Par As New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "D", True)
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TField("D", "CC_ID"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            Jn_Suborden_Detalle_Par.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))


            Dim Jn_Sucursal As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            Jn_Sucursal.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Jn_Sucursal.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            Dim Jn_Articulo As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            Jn_Articulo.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Jn_Articulo.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


            Dim Jn_Mov As New TJoin(TTipoJoin.Inner, "Mov_Inventario_Encabezado", "M", True)
            Jn_Mov.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            Jn_Mov.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("M", "Suc_Id"))
            Jn_Mov.Where(New TField("E", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TField("M", "Bodega_Id"))
            Jn_Mov.Where(New TField("E", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TField("M", "Mov_Id"))

            Dim Art_img As New TJoin(TTipoJoin.Inner, "Articulo_Imagenes", "AI", True)
            Art_img.Where(New TField("AI", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Art_img.Where(New TField("AI", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_id"))
            Art_img.Where(New TField("AI", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            Dim ExpZonaJoin As New TJoin(TTipoJoin.Inner, "Exp_Zona", "Z", True)
            ExpZonaJoin.Where(New TField("Z", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            ExpZonaJoin.Where(New TField("Z", "CC_id"), OperadoresFiltros.Igual, New TField("OE", "CC_id"))
            ExpZonaJoin.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TField("OE", "Zona_Id"))


            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("AI", "Imagen_Path"))
            Q.Selected(New TField("A", "Articulo_Nombre"))
            Q.Selected(New TField("D", "Detalle_Facturar"))
            Q.Selected(New TField("", "(D.Detalle_Precio_Unit * D.Detalle_Facturar)", "Total"))

            Q.From(New TFrom("Exp_Orden_Encabezado_Par", "OE", True))
            Q.From(Jn_Suborden_Encabezado_Par)
            Q.From(Jn_Suborden_Detalle_Par)
            Q.From(Jn_Sucursal)
            Q.From(Jn_Articulo)
            Q.From(Jn_Mov)
            Q.From(Art_img)
            Q.From(ExpZonaJoin)


            Q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("E", "CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Q.Where(New TField("E", "Suc_ID"), OperadoresFiltros.Mayor, New TValue(0))
            ' CStr turns the one order id into the text TConjunto takes, giving an IN set with a
            ' single member.
            Q.Where(New TField("E", "Orden_Id"), OperadoresFiltros.En, New TConjunto(CStr(_Cols.Orden_Id)))

            Q.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            Q.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)

            If Q.Open Then
                If Q.RowCount > 0 Then
                    R = New List(Of Object)
                    For Each row As DataRow In Q.Data.Rows
                        ' Suc_Id, Orden_Id and unit price are not carried here, so lines of the
                        ' same article, quantity and total from different Suc_Id values compare
                        ' equal; the List still keeps each one. A NULL Detalle_Facturar or Total
                        ' throws into the Catch, and the whole call returns Nothing. If the
                        ' quantity column holds a fractional number, Convert.ToInt32 rounds to
                        ' nearest with halves to even, so 2.5 becomes 2.
                        R.Add(New With {
                              Key .Imagen_Path = IIf(IsDBNull(row("Imagen_Path")), "", row("Imagen_Path")),
                              Key .Articulo_Nombre = row("Articulo_Nombre"),
                              Key .Detalle_Facturar = Convert.ToInt32(row("Detalle_Facturar")),
                              Key .Total = Convert.ToDouble(row("Total"))
                              })
                    Next
                    _Eof = False
                    Clear()
                Else
                    ' This no-data branch sets _Eof and _MsgError exactly as in the list version,
                    ' so callers can check both functions the same way.
                    _Eof = True
                    _MsgError = "No hay datos"
                    R = Nothing
                End If
            Else
                Call Save_Msg(Me, Q.MSG_Error, "Listar_Ordenes_A_Pantalla")
                _MsgError = Q.MSG_Error
                R = Nothing
            End If
        Catch ex As Exception
            ' An exception thrown after some rows were added still yields Nothing, never a partial
            ' list.
            Call Save_Msg(Me, ex.Message, "Listar_Ordenes_A_Pantalla")
            _MsgError = ex.Message
            R = Nothing
        End Try
        Return R
    End Function

End Class
