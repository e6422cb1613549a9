' Loads local boleta header rows into this table manager's data set for three kinds of listing:
' every state within a date window, one state within a date window, and current headers in one
' state with their summed detail entry quantities. Each method builds its query from the filter
' values in _Cols and runs it on the connection of _Transaccion. On success it replaces the
' contents of _Data with the single result table. The caller must set the _Cols filters before
' each call, because every success ends with _Cols.Initialize(). On failure the message goes to
' Save_Msg and _MsgError, and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True after loading headers in every state, dated inside the two parameters. It
    ''' combines the history header table and the current header table through a TUnion.
    ''' </summary>
    Private Function Listar_Todos_Estados(ByVal pFecha_Inicial As Date, pFecha_Final As Date) As Boolean

        Try

            ' Sql unions the two header queries. As their From calls below show, sqEnc reads
            ' Boleta_Local_Encabezado_Hist and sqEncHist reads Boleta_Local_Encabezado.
            Dim Sql As New TUnion(_Transaccion.Conexion)
            Dim sqEnc As New TQuery(_Transaccion.Conexion)
            Dim sqEncHist As New TQuery(_Transaccion.Conexion)

            ' This column list, with the aliases Id, Proveedor and Fecha, must stay identical in
            ' count and order to the list given for sqEncHist, because a union matches its
            ' branches column by column.
            sqEnc.Selected(New TField("A", "Emp_Id"))
            sqEnc.Selected(New TField("A", "Suc_Id"))
            sqEnc.Selected(New TField("A", "Bodega_Id"))
            sqEnc.Selected(New TField("B", "Bodega_Nombre"))
            sqEnc.Selected(New TField("A", "Boleta_Id", "Id"))
            sqEnc.Selected(New TField("A", "Orden_Id"))
            sqEnc.Selected(New TField("A", "Prov_Id"))
            sqEnc.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            sqEnc.Selected(New TField("A", "Agencia_Id"))
            sqEnc.Selected(New TField("A", "Usuario_Id"))
            sqEnc.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            sqEnc.Selected(New TField("A", "Boleta_Subtotal"))
            sqEnc.Selected(New TField("A", "Boleta_Descuento"))
            sqEnc.Selected(New TField("A", "Boleta_Impuesto"))
            sqEnc.Selected(New TField("A", "Boleta_Total"))
            sqEnc.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            sqEnc.Selected(New TField("A", "Boleta_Estado"))
            sqEnc.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            sqEnc.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            sqEnc.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            sqEnc.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            sqEnc.Selected(New TField("A", "Prov_Distribuye"))

            ' Listing three tables in From, with the join conditions in Where, acts as an inner
            ' join. A header whose Bodega or Proveedor row is missing therefore drops out of the
            ' result.
            sqEnc.From(New TFrom("Boleta_Local_Encabezado_Hist", "A"))
            sqEnc.From(New TFrom("Bodega", "B"))
            sqEnc.From(New TFrom("Proveedor", "C"))

            ' Only company and branch come from _Cols here. There is no Boleta_Estado condition,
            ' which is why every state is returned.
            sqEnc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sqEnc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Mayor and Menor make both date bounds exclusive, so a boleta stamped exactly at
            ' pFecha_Inicial or exactly at pFecha_Final is left out.
            sqEnc.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Mayor, New TValue(pFecha_Inicial))
            sqEnc.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(pFecha_Final))
            sqEnc.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            sqEnc.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            sqEnc.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            ' Proveedor is matched on both Prov_id and Emp_id, so a provider id used by several
            ' companies joins only with the row of the header's own company.
            sqEnc.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            sqEnc.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            sqEncHist.Selected(New TField("A", "Emp_Id"))
            sqEncHist.Selected(New TField("A", "Suc_Id"))
            sqEncHist.Selected(New TField("A", "Bodega_Id"))
            sqEncHist.Selected(New TField("B", "Bodega_Nombre"))
            sqEncHist.Selected(New TField("A", "Boleta_Id", "Id"))
            sqEncHist.Selected(New TField("A", "Orden_Id"))
            sqEncHist.Selected(New TField("A", "Prov_Id"))
            sqEncHist.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            sqEncHist.Selected(New TField("A", "Agencia_Id"))
            sqEncHist.Selected(New TField("A", "Usuario_Id"))
            sqEncHist.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            sqEncHist.Selected(New TField("A", "Boleta_Subtotal"))
            sqEncHist.Selected(New TField("A", "Boleta_Descuento"))
            sqEncHist.Selected(New TField("A", "Boleta_Impuesto"))
            sqEncHist.Selected(New TField("A", "Boleta_Total"))
            sqEncHist.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            sqEncHist.Selected(New TField("A", "Boleta_Estado"))
            sqEncHist.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            sqEncHist.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            sqEncHist.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            sqEncHist.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            sqEncHist.Selected(New TField("A", "Prov_Distribuye"))

            ' Same columns, joins and filters as sqEnc, but read from the current header table.
            sqEncHist.From(New TFrom("Boleta_Local_Encabezado", "A"))
            sqEncHist.From(New TFrom("Bodega", "B"))
            sqEncHist.From(New TFrom("Proveedor", "C"))

            sqEncHist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sqEncHist.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sqEncHist.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Mayor, New TValue(pFecha_Inicial))
            sqEncHist.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(pFecha_Final))
            sqEncHist.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            sqEncHist.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            sqEncHist.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            sqEncHist.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            sqEncHist.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            ' The ordering is attached only to this second query. How it applies to the combined
            ' rows depends on how TUnion renders the statement.
            sqEncHist.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            Sql.AddSql(sqEnc)
            Sql.AddSql(sqEncHist)

            ' On success, Clear() runs before the new table is added, so the result replaces
            ' whatever _Data held. _Eof is True when no rows came back. _Cols is then reset, so a
            ' repeat call needs its filters set again.
            If Sql.Open() Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' On failure the database message is both logged and kept in _MsgError. _Data and
                ' _Cols are left as they were, since neither Clear() nor Initialize() runs on this
                ' path.
                Save_Msg(Me, Sql.MSG_Error, "Listar_Todos_Estados")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            ' Exceptions raised while building or opening the query are logged with ex.Source
            ' instead of the method name and reported as False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads current headers in the state held in _Cols.Estado. Each row carries the sum of its
    ''' detail entry quantities under the alias Detalle_Cantidad.
    ''' </summary>
    Public Function ListaDashboardInvWeb() As Boolean

        Try
            ' Left joins keep headers that have no detail lines, warehouse row or provider row.
            ' Such headers still appear, with null Bodega_Nombre, Prov_Nombre or summed quantity.
            Dim joinBoletDetalle As New TJoin(TTipoJoin.Left, "Boleta_Local_Detalle", "D")
            Dim joinBodega As New TJoin(TTipoJoin.Left, "Bodega", "B")
            Dim joinProveedor As New TJoin(TTipoJoin.Left, "Proveedor", "C")

            ' A detail line belongs to a header only when all four keys match. Dropping one key
            ' would pull in lines of other boletas that share the same Boleta_Id.
            joinBoletDetalle.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinBoletDetalle.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinBoletDetalle.Where(New TField("D", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            joinBoletDetalle.Where(New TField("D", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            joinBodega.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            joinBodega.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            joinBodega.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            joinProveedor.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            joinProveedor.Where(New TField("C", "Prov_id"), OperadoresFiltros.Igual, New TField("A", "Prov_id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Boleta_Id"))
            Query.Selected(New TField("A", "Orden_Id"))
            Query.Selected(New TField("A", "Bodega_Id"))
            Query.Selected(New TField("B", "Bodega_Nombre"))
            Query.Selected(New TField("A", "Prov_Id"))
            Query.Selected(New TField("C", "Prov_Nombre"))
            Query.Selected(New TField("A", "Agencia_Id"))
            Query.Selected(New TField("A", "Boleta_Fecha"))
            Query.Selected(New TField("A", "Boleta_Total"))
            ' TSum totals D.Detalle_Cantidad_Entrada over the joined detail lines. For example, a
            ' header with three lines of 2, 5 and 1 units yields a Detalle_Cantidad of 8.
            Query.Selected(New TSum(New TField("D", "Detalle_Cantidad_Entrada", "Detalle_Cantidad_Entrada"), "Detalle_Cantidad"))

            Query.From(New TFrom("Boleta_Local_Encabezado", "A"))
            Query.From(joinBoletDetalle)
            Query.From(joinBodega)
            Query.From(joinProveedor)

            ' Unlike the other listings, this one has no date window and reads only the current
            ' header table. _Cols.Emp_Id, Suc_Id and Estado must be set before the call.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))

            Query.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            ' Same success and failure handling as Listar_Todos_Estados: _Data is replaced, _Eof
            ' flags an empty result, and _Cols is reset only when the query opens.
            If Query.Open Then

                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)


                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "ListaDashboardInvWeb")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads headers in the single state _Cols.Estado, dated strictly between pFecha_Inicial and
    ''' pFecha_Final, and chooses which header table to read from that state.
    ''' </summary>
    Private Function Lista_X_Estado(ByVal pFecha_Inicial As Date, pFecha_Final As Date) As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Bodega_Id"))
            Query.Selected(New TField("B", "Bodega_Nombre"))
            Query.Selected(New TField("A", "Boleta_Id", "Id"))
            Query.Selected(New TField("A", "Orden_Id"))
            Query.Selected(New TField("A", "Prov_Id"))
            Query.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            Query.Selected(New TField("A", "Agencia_Id"))
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            Query.Selected(New TField("A", "Boleta_Subtotal"))
            Query.Selected(New TField("A", "Boleta_Descuento"))
            Query.Selected(New TField("A", "Boleta_Impuesto"))
            Query.Selected(New TField("A", "Boleta_Total"))
            Query.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Query.Selected(New TField("A", "Boleta_Estado"))
            Query.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Query.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Query.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Query.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Query.Selected(New TField("A", "Prov_Distribuye"))

            ' States AP, AN and DI are read from Boleta_Local_Encabezado_Hist, and every other
            ' state from Boleta_Local_Encabezado. For example, Estado AN selects the history
            ' table, while any code outside those three, an empty one included, selects the
            ' current table. A new state stored in the history table needs to be added to this
            ' test.
            If (_Cols.Estado = "AP") Or (_Cols.Estado = "AN") Or (_Cols.Estado = "DI") Then

                Query.From(New TFrom("Boleta_Local_Encabezado_Hist", "A"))

            Else

                Query.From(New TFrom("Boleta_Local_Encabezado", "A"))

            End If

            ' As in Listar_Todos_Estados, these tables are joined through Where conditions, so
            ' headers without a matching warehouse or provider are dropped.
            Query.From(New TFrom("Bodega", "B"))
            Query.From(New TFrom("Proveedor", "C"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The state filter applies to whichever table was chosen above. A state code whose
            ' rows live in the other table therefore returns no rows.
            Query.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            ' Both date bounds are exclusive here as well, matching Listar_Todos_Estados.
            Query.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Mayor, New TValue(pFecha_Inicial))
            Query.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(pFecha_Final))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Query.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            Query.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            Query.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            ' On success the previous contents of _Data are cleared before the new table is added,
            ' and _Eof records an empty result. On failure the message is saved and _Cols keeps
            ' its filters.
            If Query.Open() Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Lista_X_Estado")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception

            ' Exceptions are logged under ex.Source and surface only as False with the text in
            ' _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

End Class
