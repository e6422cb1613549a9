' Loads lists of local boleta headers into this table object, filtered by the company and branch
' held in _Cols, an inclusive date range and a provider id. Each query joins the header alias A to
' Bodega (B), Proveedor (C) and Seg_Usuario (D) through equality filters between aliases, and
' selects the same column set with aliases Id, Proveedor and Fecha. One method reads a single
' state and picks the history or current header table from _Cols.Estado. The other ignores the
' state and unions both tables, adding an order-header join. On success both replace _Data with
' the result, set _Eof and _MsgError, then call _Cols.Initialize; on failure both log through
' Save_Msg and return False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True whenever the query opens, even with zero rows, so callers must check _Eof to
    ''' know whether anything was found; _Cols.Emp_Id, Suc_Id and Estado must be set before the call
    ''' because they are read while building the query.
    ''' </summary>
    Private Function Lista_X_Estado_Proveedor(ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date, ByVal pProveedor As Integer) As Boolean
        Try
            ' The query runs on the connection of the current _Transaccion, so it sees that
            ' transaction's work.
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Bodega_Id"))
            Sql.Selected(New TField("B", "Bodega_Nombre"))
            ' Boleta_Id, Prov_Nombre and Boleta_Fecha come back under the aliases Id, Proveedor
            ' and Fecha; code reading _Data must use those names, not the column names.
            Sql.Selected(New TField("A", "Boleta_Id", "Id"))
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            Sql.Selected(New TField("A", "Agencia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("D", "Usuario_Nombre"))
            Sql.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            Sql.Selected(New TField("A", "Boleta_Subtotal"))
            Sql.Selected(New TField("A", "Boleta_Descuento"))
            Sql.Selected(New TField("A", "Boleta_Impuesto"))
            Sql.Selected(New TField("A", "Boleta_Total"))
            Sql.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Sql.Selected(New TField("A", "Boleta_Estado"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Sql.Selected(New TField("A", "Prov_Distribuye"))

            ' States AP, AN and DI are read from the history table; any other value, for example
            ' IN, reads the current header table, and the same Estado is then used as the filter
            ' at the Boleta_Estado condition.
            If _Cols.Estado = "AP" Or _Cols.Estado = "AN" Or _Cols.Estado = "DI" Then
                Sql.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            Else
                Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            End If
            Sql.From(New TFrom("Bodega", "B", True))
            Sql.From(New TFrom("Proveedor", "C", True))
            Sql.From(New TFrom("Seg_Usuario", "D", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            ' Both date bounds are inclusive, so passing the same value for start and end selects
            ' rows whose Boleta_Fecha equals that value.
            Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProveedor))

            ' The bodega is matched on company, branch and bodega id, so a bodega id reused in
            ' another branch does not join.
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            ' The provider is matched on id and company, so the same Prov_Id in another company
            ' does not produce a second row.
            Sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            ' The user is matched on Usuario_Id alone, with no company condition.
            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))

            Sql.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            ' Clear runs only on success and before the new table is added; _Eof is True when
            ' RowCount is zero or less.
            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' On failure _Data keeps whatever an earlier call loaded, since Clear is not
                ' reached; the query's error text is logged and copied to _MsgError.
                Save_Msg(Me, Sql.MSG_Error, "Lista_X_Estado")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions while building or opening the query are reported the same way, using the
            ' exception source as the label.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists headers of every state for one provider and date range by combining the history and
    ''' current tables; _Cols.Estado is not used here, only Emp_Id and Suc_Id.
    ''' </summary>
    Private Function Listar_Todos_Estados_Proveedor(ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date, ByVal pProveedor As Integer) As Boolean
        Try
            ' Sql reads the history table and Sql_AP_DI_IN reads the current table; sql_01 joins
            ' their results.
            Dim sql_01 As New TUnion(_Transaccion.Conexion)
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Sql_AP_DI_IN As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Bodega_Id"))
            Sql.Selected(New TField("B", "Bodega_Nombre"))
            Sql.Selected(New TField("A", "Boleta_Id", "Id"))
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            Sql.Selected(New TField("A", "Agencia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("D", "Usuario_Nombre"))
            Sql.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            Sql.Selected(New TField("A", "Boleta_Subtotal"))
            Sql.Selected(New TField("A", "Boleta_Descuento"))
            Sql.Selected(New TField("A", "Boleta_Impuesto"))
            Sql.Selected(New TField("A", "Boleta_Total"))
            Sql.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Sql.Selected(New TField("A", "Boleta_Estado"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Sql.Selected(New TField("A", "Prov_Distribuye"))
            ' The two SELECT lists match column for column, 24 each and in the same order, as
            ' combining the results needs; adding a column to one part requires adding it to the
            ' other at the same position.
            Sql.Selected(New TField("E", "Orden_Compra_Dirigida_Id"))

            ' This part has no Boleta_Estado filter, so rows of every state in the history table
            ' are returned.
            Sql.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            Sql.From(New TFrom("Bodega", "B", True))
            Sql.From(New TFrom("Proveedor", "C", True))
            Sql.From(New TFrom("Seg_Usuario", "D", True))
            Sql.From(New TFrom("Orden_Local_Encabezado", "E", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            Sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TValue(pProveedor))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            Sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))

            ' The order header is matched on company, branch and Orden_Id; a boleta whose Orden_Id
            ' has no row in Orden_Local_Encabezado is left out of the result.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            Sql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))

            Sql_AP_DI_IN.Selected(New TField("A", "Emp_Id"))
            Sql_AP_DI_IN.Selected(New TField("A", "Suc_Id"))
            Sql_AP_DI_IN.Selected(New TField("A", "Bodega_Id"))
            Sql_AP_DI_IN.Selected(New TField("B", "Bodega_Nombre"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Id", "Id"))
            Sql_AP_DI_IN.Selected(New TField("A", "Orden_Id"))
            Sql_AP_DI_IN.Selected(New TField("A", "Prov_Id"))
            Sql_AP_DI_IN.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            Sql_AP_DI_IN.Selected(New TField("A", "Agencia_Id"))
            Sql_AP_DI_IN.Selected(New TField("A", "Usuario_Id"))
            Sql_AP_DI_IN.Selected(New TField("D", "Usuario_Nombre"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Subtotal"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Descuento"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Impuesto"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Total"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Estado"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Sql_AP_DI_IN.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Sql_AP_DI_IN.Selected(New TField("A", "Prov_Distribuye"))
            Sql_AP_DI_IN.Selected(New TField("E", "Orden_Compra_Dirigida_Id"))

            ' Same filters and joins as the first part, but over the current header table.
            Sql_AP_DI_IN.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            Sql_AP_DI_IN.From(New TFrom("Bodega", "B", True))
            Sql_AP_DI_IN.From(New TFrom("Proveedor", "C", True))
            Sql_AP_DI_IN.From(New TFrom("Seg_Usuario", "D", True))
            Sql_AP_DI_IN.From(New TFrom("Orden_Local_Encabezado", "E", True))

            Sql_AP_DI_IN.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql_AP_DI_IN.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql_AP_DI_IN.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            Sql_AP_DI_IN.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            Sql_AP_DI_IN.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TValue(pProveedor))

            Sql_AP_DI_IN.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql_AP_DI_IN.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql_AP_DI_IN.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            Sql_AP_DI_IN.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            Sql_AP_DI_IN.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            Sql_AP_DI_IN.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))

            Sql_AP_DI_IN.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql_AP_DI_IN.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            Sql_AP_DI_IN.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("E", "Orden_Id"))

            ' Ascending Boleta_Id order is requested on this second query only.
            Sql_AP_DI_IN.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            ' History rows are added first and current rows second.
            sql_01.AddSql(Sql)
            sql_01.AddSql(Sql_AP_DI_IN)

            ' _Eof reflects the combined row count of both parts, so it is True only when neither
            ' table matched.
            If sql_01.Open Then
                _Eof = (sql_01.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(sql_01.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The failure is logged under its own label, and _MsgError takes the union's error
                ' text.
                Save_Msg(Me, sql_01.MSG_Error, "Listar_Todos_Estados")
                _MsgError = sql_01.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' An exception from any part of the build or open lands here and returns False without
            ' touching _Data.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
