' Loads the clients whose special orders match the articles of a receipt, and writes a
' distribution (header, article lines and per-destination lines) through the connection of the
' shared _Transaccion. Both load methods build a TQuery that joins receipt header, receipt detail,
' special-order and client tables by company, branch and order keys, then pass the result to
' Formatea_Datatable_Boleta so that Cantidad becomes a Double column. The insert methods read
' their values from _Cols. Insertar_Encabezado sets _Cols.Dist_id, which both detail inserts
' reuse, so the header must be written first. On failure, each method logs through Save_Msg,
' copies the text to _MsgError and returns Nothing or False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TDistribucion
    Inherits TManagerTable

#Region " Campos "

#End Region

#Region " Metodos Privados "

    ''' <summary>
    ''' Walks the exterior chain: the historical receipt header (A) is filtered by the company,
    ''' branch, warehouse and receipt id in pParam and state "AP". Its detail (B) shares those four
    ''' keys. The calculation header (CE) is found through A.Calculo_Id. Special orders (C) are
    ''' matched on CE.Orden_Id and on the article of each detail line, and client (D) on
    ''' C.PedidoEsp_Cliente.
    ''' </summary>
    Private Function Cargar_Clientes_Boletas_Ext(ByVal pParam As ParamFilter) As DataTable
        Try
            ' Double zero used as the constant Cantidad column, so every returned row starts with
            ' Cantidad = 0 for the caller to fill in.
            Dim tmp As Double = 0

            Dim qry As New TQuery(_Transaccion.Conexion)

            ' The "Distinct C" alias carries the Distinct keyword into the select list ahead of
            ' the first column.
            qry.Selected(New TField("Distinct C", "PedidoEsp_Cliente", "ID"))
            qry.Selected(New TField("D", "Cliente_Nombre", "Nombre"))
            qry.Selected(New TField("C", "Articulo_Id", "Articulo"))
            qry.Selected(New TValue(tmp, "Cantidad"))
            ' Existencia is the quantity requested on the special order, not a stock figure read
            ' from inventory.
            qry.Selected(New TField("C", "PedidoEsp_Cantidad", "Existencia"))

            qry.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            qry.From(New TFrom("Boleta_Exterior_Detalle_Hist", "B", True))
            qry.From(New TFrom("Calculo_Encabezado", "CE", True))
            qry.From(New TFrom("Orden_Exterior_Pedido_Esp", "C", True))
            qry.From(New TFrom("Cliente", "D", True))

            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            qry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))
            qry.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

            qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            qry.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            qry.Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            qry.Where(New TField("CE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("CE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            qry.Where(New TField("CE", "Calculo_Id"), OperadoresFiltros.Igual, New TField("A", "Calculo_Id"))

            qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("CE", "Emp_Id"))
            qry.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("CE", "Suc_Id"))
            qry.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("CE", "Orden_Id"))
            qry.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            qry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            qry.Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "PedidoEsp_Cliente"))

            ' TableName is set before formatting because DataTable.Clone copies it, so the
            ' returned table is also named "Clientes".
            If qry.Open Then
                qry.Data.TableName = "Clientes"
                Return Formatea_Datatable_Boleta(qry.Data)
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Cargar_Clientes_Boletas")
                _MsgError = qry.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies pDt into a structural clone whose Cantidad column is retyped to Double. Retyping is
    ''' only allowed because the clone has no rows yet. Each value is copied by column name, and
    ''' Cantidad goes through CDbl, so an integer 0 becomes 0.0. A missing Cantidad column or a
    ''' value CDbl cannot convert (such as DBNull) raises an exception. In that case Nothing is
    ''' returned without calling Save_Msg or setting _MsgError.
    ''' </summary>
    Private Function Formatea_Datatable_Boleta(ByVal pDt As DataTable) As DataTable
        Try
            Dim tmd As DataTable
            Dim columna As DataColumn
            Dim fila As DataRow
            Dim row As DataRow

            tmd = pDt.Clone()
            ' Must come before any row is added, because DataColumn.DataType cannot change once
            ' the table holds data.
            tmd.Columns("Cantidad").DataType = Type.GetType("System.Double")

            For Each row In pDt.Rows

                fila = tmd.NewRow

                For Each columna In pDt.Columns
                    fila(columna.ColumnName) = row(columna.ColumnName)
                    ' The raw value was already assigned above, and for Cantidad it is overwritten
                    ' with the converted Double.
                    If columna.ColumnName = "Cantidad" Then
                        fila(columna.ColumnName) = CDbl(row(columna.ColumnName))
                    End If
                Next

                tmd.Rows.Add(fila)
            Next

            Return tmd
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Local variant of the client load. C joins straight to A.Orden_Id, with no calculation
    ''' header. Aliases A and B are kept in both branches so that the same join conditions below
    ''' apply whichever pair of tables is chosen.
    ''' </summary>
    Private Function Cargar_Clientes_Boletas(ByVal pParam As ParamFilter) As DataTable
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("Distinct C", "PedidoEsp_Cliente", "ID"))
            qry.Selected(New TField("D", "Cliente_Nombre", "Nombre"))
            qry.Selected(New TField("C", "Articulo_Id", "Articulo"))
            ' The integer literal yields an integer-typed Cantidad, which
            ' Formatea_Datatable_Boleta later turns into Double.
            qry.Selected(New TValue(0, "Cantidad"))
            qry.Selected(New TField("C", "PedidoEsp_Cantidad", "Existencia"))

            ' With Prov_Distribuye set, the live header and detail tables are read. Otherwise the
            ' _Hist tables are read.
            If pParam.Prov_Distribuye Then
                qry.From(New TFrom("Boleta_Local_Encabezado", "A", True))
                qry.From(New TFrom("Boleta_Local_Detalle", "B", True))
            Else
                qry.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
                qry.From(New TFrom("Boleta_Local_Detalle_Hist", "B", True))
            End If

            qry.From(New TFrom("Orden_Local_Pedido_Esp", "C", True))
            qry.From(New TFrom("Cliente", "D", True))

            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            qry.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))

            ' The state filter follows the same flag. Live receipts need state "PD" and
            ' Prov_Distribuye = 1, while historical ones need state "AP".
            If pParam.Prov_Distribuye Then
                qry.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("PD"))
                qry.Where(New TField("A", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            Else
                qry.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End If


            qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            qry.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            qry.Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Unlike the exterior query, the order id comes from the receipt header itself.
            qry.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            qry.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            qry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            qry.Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "PedidoEsp_Cliente"))

            If qry.Open Then
                qry.Data.TableName = "Clientes"
                Return Formatea_Datatable_Boleta(qry.Data)
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Cargar_Clientes_Boletas")
                _MsgError = qry.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#Region " Insert "

    ''' <summary>
    ''' Writes one Inv_Dist_Encabezado row from _Cols.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim qry As New TInsert(_Transaccion.Conexion)

            qry.Table = "Inv_Dist_Encabezado"
            ' The new id is stored in _Cols before the insert runs, and it stays there even if
            ' Execute fails. Insertar_Detalle and Insertar_Distribucion insert with this same
            ' _Cols.Dist_id, so they must be called after this method.
            _Cols.Dist_id = GetNext_Identity()
            qry.Into("Emp_id", New TValue(_Cols.Emp_id))
            qry.Into("Suc_id", New TValue(_Cols.Suc_id))
            qry.Into("Dist_id", New TValue(_Cols.Dist_id))
            qry.Into("Dist_Estado", New TValue(_Cols.Estado))
            qry.Into("Dist_Comentario", New TValue(_Cols.Comentario))
            qry.Into("Dist_Porcentaje", New TValue(_Cols.Porcentaje))
            qry.Into("Dist_Politica", New TValue(_Cols.Politica))
            qry.Into("Boleta_tipo", New TValue(_Cols.tipo))
            qry.Into("Boleta_id", New TValue(_Cols.Boleta_id))
            qry.Into("Dist_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            qry.Into("Dist_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            qry.Into("Dist_usuario_Crea", New TValue(_Cols.Usuario_Crea))
            qry.Into("Dist_Usuario_aplica", New TValue(_Cols.Usuario_Aplica))
            qry.Into("Prov_Distribuye", New TValue(_Cols.Prov_Distribuye))
            qry.Into("Dist_Fecha_PreDistribucion", New TValue(_Cols.Fecha_PreDistribucion))

            qry.Into("Dist_Clase", New TValue(_Cols.Clase))

            If qry.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Insertar_Encabezado")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Inv_Dist_Detalle_Art row per row of the first table in _Cols.DsArtDetalle, keyed
    ''' by the header's company, branch and Dist_id. A Nothing DataSet or an empty table inserts
    ''' nothing and returns True. A DataSet with no tables makes Tables(0) throw, which ends in the
    ''' catch and returns False.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim qry As New TInsert(_Transaccion.Conexion)
            Dim row As DataRow = Nothing

            If Not IsNothing(_Cols.DsArtDetalle) AndAlso Not IsNothing(_Cols.DsArtDetalle.Tables(0)) AndAlso _Cols.DsArtDetalle.Tables(0).Rows.Count > 0 Then
                ' A single TInsert is reused. Table is set again and the columns are re-added for
                ' each row.
                For Each row In _Cols.DsArtDetalle.Tables(0).Rows

                    qry.Table = "Inv_Dist_Detalle_Art"
                    qry.Into("Emp_id", New TValue(_Cols.Emp_id))
                    qry.Into("Suc_id", New TValue(_Cols.Suc_id))
                    qry.Into("Dist_id", New TValue(_Cols.Dist_id))
                    qry.Into("Articulo_id", New TValue(row("Articulo_id")))
                    qry.Into("Detalle_Cantidad", New TValue(row("Detalle_Cantidad")))
                    qry.Into("Detalle_Cantidad_Dist", New TValue(row("Detalle_Cantidad_Dist")))

                    If qry.Execute Then
                        ' Clear runs after each successful insert, so the next row's Into calls
                        ' start from an empty column list.
                        qry.Clear()
                    Else
                        ' The loop stops at the first failing row. Rows already executed on the
                        ' shared connection are not undone here.
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Insertar_Detalle")
                        _MsgError = qry.MSG_Error
                        Return False
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the per-destination lines from the first table of _Cols.DsPedDetalle into
    ''' Inv_Dist_Detalle_Ped, keyed by the header's Dist_id. A missing DataSet or an empty table
    ''' returns True with nothing written.
    ''' </summary>
    Private Function Insertar_Distribucion() As Boolean
        Try
            Dim qry As New TInsert(_Transaccion.Conexion)
            Dim row As DataRow = Nothing

            If Not IsNothing(_Cols.DsPedDetalle) AndAlso Not IsNothing(_Cols.DsPedDetalle.Tables(0)) AndAlso _Cols.DsPedDetalle.Tables(0).Rows.Count > 0 Then
                For Each row In _Cols.DsPedDetalle.Tables(0).Rows

                    ' Only positive quantities are stored. For example, rows with Detalle_Cantidad
                    ' 3, 0 and 2 produce two inserts, and zero or negative lines are skipped
                    ' without error.
                    If row("Detalle_Cantidad") > 0 Then

                        qry.Table = "Inv_Dist_Detalle_Ped"
                        qry.Into("Emp_id", New TValue(_Cols.Emp_id))
                        qry.Into("Suc_id", New TValue(_Cols.Suc_id))
                        qry.Into("Dist_id", New TValue(_Cols.Dist_id))
                        qry.Into("Destino", New TValue(row("Destino")))
                        qry.Into("Articulo_id", New TValue(row("Articulo_id")))
                        qry.Into("Tipo", New TValue(row("Tipo")))
                        qry.Into("Detalle_Cantidad", New TValue(row("Detalle_Cantidad")))
                        qry.Into("Detalle_Existencia", New TValue(row("Detalle_Existencia")))
                        qry.Into("Detalle_PVD", New TValue(row("Detalle_PVD")))

                        ' As with the article lines, Clear resets the reused insert after success,
                        ' and the first failure returns False, leaving earlier rows in place.
                        If qry.Execute Then
                            qry.Clear()
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Insert")
                            _MsgError = qry.MSG_Error
                            Return False
                        End If

                    End If

                Next
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
