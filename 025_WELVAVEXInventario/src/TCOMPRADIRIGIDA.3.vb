' Loads, rewrites and looks up the stored data of a directed purchase (compra dirigida) through
' queries on the transaction's connection, keeping results as tables in the shared _Data DataSet.
' The Llenar methods add "Descuentos" and "Impuestos" tables beside whatever _Data already holds,
' while the List methods clear _Data first and set _Eof from the row count. The Modificar methods
' take their keys from row 0 of the "Encabezado" table, then update the header or replace child
' rows by deleting and reinserting them. Retorna_Desc_Faltantes combines stored discounts with
' supplier discount definitions for each article in the "Detalle" table. Failures are logged with
' Save_Msg and reported as a False result.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos.TListPCxCar

Partial Public Class TCompraDirigida
    Inherits TManagerTable

#Region "Cols"
#End Region

    ''' <summary>
    ''' Reads the discount lines of the record keyed by _Cols.Emp_Id, Suc_Id and CDirigida_Id, so
    ''' those must be set before the call. The rows are added to _Data as "Descuentos" without
    ''' clearing anything, so a second call while that table is still present makes Tables.Add throw
    ''' a duplicate-name exception, which the Catch turns into False.
    ''' </summary>
    Public Function LlenarDescuentosCompraDirigida() As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "CDirigida_Id"))
            Query.Selected(New TField("A", "Detalle_Id"))
            Query.Selected(New TField("A", "Articulo_Id"))
            ' The discount definition id is aliased Id, the column name Retorna_Desc_Faltantes
            ' uses as its key and sort column.
            Query.Selected(New TField("A", "DefDesc_Id", "Id"))
            Query.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Detalle_Porcentaje"))
            Query.Selected(New TField("A", "Detalle_Monto"))
            Query.From(New TFrom("Inv_Compra_Dirigida_Detalle_Desc", "A", True))
            Query.From(New TFrom("prov_def_Descuentos", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Query.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CDirigida_Id))
            ' These two conditions compare fields with fields, acting as the join: a definition
            ' row matches only in the same company and with the same discount id, so a line whose
            ' definition is missing is left out of the result.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))

            If Query.Open Then
                Query.Data.TableName = "Descuentos"
                Me._Data.Tables.Add(Query.Data)
                Return True
            Else
                ' The string passed here is only a label for the log entry.
                Save_Msg(Me, Query.MSG_Error, "LlenarDescuentosOrdenLocal")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same keys and loading pattern as the discount query but on a single table with no join. The
    ''' rows are added as "Impuestos" beside the existing tables, so a repeated call throws on the
    ''' duplicate name just as the discount loader does.
    ''' </summary>
    Public Function LlenarImpuestosCompraDirigida() As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "CDirigida_Id"))
            Query.Selected(New TField("A", "Detalle_Id"))
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("A", "Impuesto_id", "Id"))
            Query.Selected(New TField("A", "Detalle_CostoConDesc"))
            Query.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            Query.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            Query.From(New TFrom("Inv_Compra_Dirigida_Detalle_Imp", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Query.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CDirigida_Id))

            If Query.Open Then
                Query.Data.TableName = "Impuestos"
                Me._Data.Tables.Add(Query.Data)
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "LlenarImpuestosOrdenLocal")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs an "Encabezado" table with at least one row, and only row 0 is used. Its keys and
    ''' applying user are copied into _Cols first, so the WHERE clause below targets exactly the
    ''' record described by that row. A DBNull in any of these key columns makes the conversion
    ''' throw, and the Catch returns False.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim Row As DataRow = Me._Data.Tables("Encabezado").Rows(0)
            Me._Cols.Emp_Id = CInt(Row("Emp_Id"))
            Me._Cols.Suc_Id = CInt(Row("Suc_Id"))
            Me._Cols.Bodega_Id = CInt(Row("Bodega_Id"))
            Me._Cols.CDirigida_Id = CLng(Row("CDirigida_Id"))
            Me._Cols.Usuario_Aplica = CInt(Row("CDirigida_Usuario_Aplica"))

            Dim Update As New TUpdate(Me._Transaccion.Conexion)
            Update.Table = "Inv_Compra_Dirigida_Encabezado"
            Update.SetValue("Bodega_Id", New TValue(Row("Bodega_Id")))
            Update.SetValue("CDirigida_Descuento_Global", New TValue(Row("CDirigida_Descuento_Global")))
            Update.SetValue("CDirigida_Observacion", New TValue(Row("CDirigida_Observacion")))
            Update.SetValue("CDirigida_Costo_Bruto", New TValue(Row("CDirigida_Costo_Bruto")))
            Update.SetValue("CDirigida_Descuento", New TValue(Row("CDirigida_Descuento")))
            Update.SetValue("CDirigida_Impuesto", New TValue(Row("CDirigida_Impuesto")))
            Update.SetValue("CDirigida_Gasto", New TValue(Row("CDirigida_Gasto")))
            Update.SetValue("CDirigida_Bonificacion_Monto", New TValue(Row("CDirigida_Bonificacion_Monto")))
            Update.SetValue("CDirigida_Estado", New TValue(Row("CDirigida_Estado")))

            ' The creation date is always overwritten with the row's value, even though this is an
            ' update.
            Update.SetValue("CDirigida_Fecha_Crea", New TValue(Row("CDirigida_Fecha_Crea")))
            ' The creator is written only when positive, so a row carrying 0 leaves the stored
            ' creator unchanged.
            If Row("CDirigida_Usuario_Crea") > 0 Then
                Update.SetValue("CDirigida_Usuario_Crea", New TValue(Row("CDirigida_Usuario_Crea")))
            End If

            Update.SetValue("CDirigida_Fecha_Entrada_Estimada", New TValue(Row("CDirigida_Fecha_Entrada_Estimada")))

            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Update.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CDirigida_Id))
            If Update.Execute Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Modificar_Encabezado")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the detail rows by deleting and then inserting them. A failed delete returns False
    ''' without inserting, and otherwise the insert's result becomes this method's result.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If Me.Borrar_Detalle Then
                Return Me.CDirigida_Insertar_Detalle
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same delete-then-insert replacement as the detail rows, applied to the tax rows.
    ''' </summary>
    Private Function Modificar_Impuestos() As Boolean
        Try
            If Me.Borrar_Impuestos Then
                Return Me.CDirigida_Insertar_Impuestos
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same delete-then-insert replacement, applied to the discount rows.
    ''' </summary>
    Private Function Modificar_Descuentos() As Boolean
        Try
            If Me.Borrar_Descuentos Then
                Return Me.CDirigida_Insertar_Descuentos
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the "Descuentos" table from the stored discounts in pQueryData plus any supplier
    ''' discount definitions not yet stored, article by article. It has no Try block, so exceptions
    ''' reach the caller. When a definition load fails it sets _MsgError and returns False, and
    ''' nothing is added to _Data.
    ''' </summary>
    Private Function Retorna_Desc_Faltantes(pQueryData As DataTable) As Boolean

        Dim dtDescuentos As DataTable = Nothing
        ' Works on a copy, so the row filters below never touch the caller's table.
        Dim dvTemp As New DataView(pQueryData.Copy)
        Dim columnas(0) As DataColumn
        Dim dvDetallesFactura As New DataView(Me._Data.Tables("Detalle"))
        ' ToTable with distinct True gives one row per article, so an article that appears on two
        ' detail lines is processed once.
        Dim dtArticulosFactura As DataTable = dvDetallesFactura.ToTable(True, "Articulo_Id")

        For Each drArticulo As DataRow In dtArticulosFactura.Rows
            Dim dtTemp As DataTable
            Dim ProvDefDescuento As New TProvDefDescuento(Me._Transaccion.Conexion)

            ' Definitions are loaded per article for the current company, supplier and agency.
            ' Prov_Id is converted with CInt here.
            If Not ProvDefDescuento.Lista_AXP_X_Fechas(Me._Cols.Emp_Id, CInt(Me._Cols.Prov_Id), Me._Cols.Agencia_Id, CStr(drArticulo("Articulo_ID")), 0) Then
                Me._MsgError = "Error cuando se cargaban los descuentos del artículo"
                Return False
            Else
                'Aquí se filtra el descuento estableciendo un filtro según el artículo para traer los que aún no están cargados
                dvTemp.RowFilter = "Articulo_Id = '" & Replace(CStr(drArticulo("Articulo_ID")), "'", "''") & "'"
                ' ToTable gives an independent table holding only this article's stored rows.
                dtTemp = dvTemp.ToTable
                columnas(0) = dtTemp.Columns("Id")
                ' With Id as the primary key, Merge matches definitions to stored rows. Because
                ' preserveChanges is True, a matching row keeps its stored values, while unmatched
                ' Ids are added as new rows. For example, stored Ids 3 and 5 and definitions 3, 5
                ' and 8 give rows 3 and 5 unchanged plus a new row 8. Columns found only in the
                ' definition table are added by Merge's default schema handling.
                dtTemp.PrimaryKey = columnas
                'El merge agrega los datos nuevos ya que están ordenados los traídos en la consulta de la vista

                dtTemp.Merge(ProvDefDescuento.Data.Tables(0), True)

                ' With the key removed, the later Merge into dtDescuentos appends rows instead of
                ' matching them, so the same discount Id under two articles stays as two rows.
                dtTemp.PrimaryKey = Nothing

                If IsNothing(dtDescuentos) Then
                    dtDescuentos = dtTemp.Copy
                    dtDescuentos.TableName = "Descuentos"
                Else
                    dtDescuentos.Merge(dtTemp.Copy)
                End If

                ' Runs over every accumulated row on each pass, including rows from earlier
                ' articles. A row with a positive percentage but a zero amount gets its percentage
                ' cleared, so 5% with an amount of 0 becomes 0%. Rows already cleared are not
                ' affected again.
                For Each drDescuento As DataRow In dtDescuentos.Rows
                    If drDescuento("Detalle_Porcentaje") > 0 And drDescuento("Detalle_Monto") = 0 Then
                        drDescuento("Detalle_Porcentaje") = 0
                    End If
                Next
            End If
        Next

        ' When "Detalle" has no articles, an empty table with pQueryData's columns is used so that
        ' a "Descuentos" table still gets added.
        If IsNothing(dtDescuentos) Then
            dtDescuentos = pQueryData.Clone
            dtDescuentos.TableName = "Descuentos"
        End If

        ' DataView.ToTable keeps the source table name, so the sorted result is added as
        ' "Descuentos". If that name already exists in _Data, Add throws to the caller.
        dvTemp = New DataView(dtDescuentos)
        dvTemp.Sort = "Id"

        Me._Data.Tables.Add(dvTemp.ToTable)

        Return True


    End Function
    ''' <summary>
    ''' Lists the detail lines of the directed purchase keyed by Param's company, branch and id,
    ''' joined to Articulo by company and article to get the name and main code, and ordered by
    ''' article name.
    ''' </summary>
    Public Function List_Detalle_Compra_Dirigida(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)

            'campos de los detalles de las facturas
            Query.Selected(New TField("B", "Detalle_Id"))
            Query.Selected(New TField("B", "Articulo_Id"))
            Query.Selected(New TField("A", "Articulo_Nombre"))
            Query.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
            Query.Selected(New TField("B", "Detalle_Existencia"))
            Query.Selected(New TField("B", "Detalle_Sugerido"))
            Query.Selected(New TField("B", "Detalle_Factor_Unitario"))
            Query.Selected(New TField("B", "Detalle_Factor_Empaque"))
            Query.Selected(New TField("B", "Detalle_Cantidad"))
            Query.Selected(New TField("B", "Detalle_Costo_Bruto"))
            Query.Selected(New TField("B", "Detalle_Descuento"))
            Query.Selected(New TField("B", "Detalle_Impuesto"))

            Query.From(New TFrom("Articulo", "A", True))
            Query.From(New TFrom("Inv_Compra_Dirigida_Detalle", "B", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Query.Where(New TField("B", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))



            Query.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            If Query.Open() Then
                ' _Eof is computed before Clear, and Clear drops every earlier table, so this
                ' result replaces _Data instead of adding to it the way the Llenar methods do.
                ' _Cols is reset afterward, so keys set by earlier steps are not kept.
                Me._Eof = (Query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Orden_Id values of local order headers linked to the given directed purchase id.
    ''' An empty result is not an error: it returns True with _Eof set.
    ''' </summary>
    Public Function List_Orden_Compra_Dirigida(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCompra_Dirigida_Id As Integer) As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Orden_Id"))
            Query.From(New TFrom("orden_local_encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Query.Where(New TField("A", "Orden_Compra_Dirigida_Id"), OperadoresFiltros.Igual, New TValue(pCompra_Dirigida_Id))
            If Query.Open() Then
                Me._Eof = (Query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverse lookup of the one above: given a local order id, it returns the directed purchase id
    ''' stored on that order's header, with the same clear-and-replace handling of _Data.
    ''' </summary>
    Public Function List_Compra_Dirigida_Orden(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pOrden_Id As Integer) As Boolean
        Try
            Dim Query As New TQuery(Me._Transaccion.Conexion)
            Query.Selected(New TField("A", "Orden_Compra_Dirigida_Id"))
            Query.From(New TFrom("Orden_Local_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Query.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            If Query.Open() Then
                Me._Eof = (Query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
