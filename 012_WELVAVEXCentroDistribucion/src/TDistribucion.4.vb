' Builds the list of articles to distribute for one approved exterior boleta. Cargar_Articulos_Ext
' runs the stored procedure dbo.Inv_Calculo_Exterior_Distribucion into a per-run work table,
' totals it per article into a second work table, and joins those totals with article, stock,
' price and tax tables into a DataTable. EliminaTablaTemp drops both work tables after the query
' succeeds, and again from the catch path. Every SQL step opens its own connection, so the work
' tables are how data passes between steps. Any failure is logged and stored in _MsgError, and the
' caller gets Nothing.
Partial Public Class TDistribucion
    Inherits AccesoTablas.TManagerTable

#Region "4. Obtener Informacion para Distribuir"
    '4-1. Devuelve todos los articulos con su cantidad pedida, para ser distribuidos
    Private Function Cargar_Articulos_Ext(pParam As AccesoTablas.ParamFilter, pCalculo_Id As Integer) As DataTable
        ' The "N" format gives 32 hex digits with no hyphens or braces, so the suffixed names work
        ' as plain, unquoted table identifiers in the SQL text below.
        Dim vSufijo As String = Guid.NewGuid().ToString("N")
        Dim vTmpOrdenes As String = "Tmp_Ordenes_Detalle_" & vSufijo
        Dim vTmpSum As String = "Tmp_Sum_Ordenes_Detalle_" & vSufijo
        ' Every failure below, including the wrapped exceptions from each step, ends in the outer
        ' Catch. That Catch turns it into a Nothing result.
        Try


            ' These are regular tables, not # temporary ones, so they outlive each connection used
            ' below. Each run uses its own table names, so runs at the same time do not share them.

            Using MyconsultaSQL As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' These six columns must match, in order and count, the result set of the
                    ' stored procedure, because Insert ... Exec fills them by position.
                    Dim SQLCommand As New System.Data.SqlClient.SqlCommand("Create Table " & vTmpOrdenes & " (Emp_Id Smallint,   Suc_Id Smallint,   Articulo_id Varchar(10),   Cantidad_Pedida Decimal (12,3) default 0,   Cantidad_Entrada Decimal (12,3) default 0,  Cantidad_Distribuir Decimal (12,3) default 0) ", MyconsultaSQL)
                    SQLCommand.Connection.Open()
                    SQLCommand.ExecuteNonQuery()
                    SQLCommand.Connection.Close()
                Catch ex As Exception
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Using MyconsultaSQL As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' This differs from the detail table: it adds Detalle_Bonificacion and uses
                    ' Detalle_Cantidad in place of Cantidad_Pedida, to match the totals query that
                    ' fills it.
                    Dim SQLCommand As New System.Data.SqlClient.SqlCommand("Create Table " & vTmpSum & " (Emp_Id Smallint,   Suc_Id Smallint,   Articulo_id Varchar(10),   Detalle_Cantidad Decimal (12,3) default 0,   Cantidad_Entrada Decimal (12,3) default 0,  Cantidad_Distribuir Decimal (12,3) default 0,   Detalle_Bonificacion Decimal (12,3) default 0) ", MyconsultaSQL)
                    SQLCommand.Connection.Open()
                    SQLCommand.ExecuteNonQuery()
                    SQLCommand.Connection.Close()
                Catch ex As Exception
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Using MyconsultaSQL As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' Insert ... Exec puts every row the procedure returns for this company,
                    ' branch and calculation into the detail table, in column order.
                    Dim SQLCommand As New System.Data.SqlClient.SqlCommand("Insert Into " & vTmpOrdenes & " Exec dbo.Inv_Calculo_Exterior_Distribucion @Emp_Id, @Suc_Id, @Calculo_Id", MyconsultaSQL)
                    SQLCommand.Parameters.AddWithValue("@Emp_Id", pParam.Empresa)
                    SQLCommand.Parameters.AddWithValue("@Suc_Id", pParam.Sucursal)
                    SQLCommand.Parameters.AddWithValue("@Calculo_Id", pCalculo_Id)
                    SQLCommand.Connection.Open()
                    SQLCommand.ExecuteNonQuery()
                    SQLCommand.Connection.Close()
                Catch ex As Exception
                    Throw New Exception("Error al insertar en la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Using MyconsultaSQL As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' Adds up Cantidad_Distribuir for each company, article and Cantidad_Entrada.
                    ' Two rows for one article with 4 and 6, both with Cantidad_Entrada 10, become
                    ' one row with Detalle_Cantidad 10. Rows that differ in Cantidad_Entrada stay
                    ' apart. Suc_Id is left NULL and Cantidad_Distribuir takes its default of 0.
                    Dim SQLCommand As New System.Data.SqlClient.SqlCommand("Insert  Into " & vTmpSum & " (Emp_Id, Articulo_Id, Detalle_Cantidad, Cantidad_Entrada, Detalle_Bonificacion ) Select  A.Emp_Id, A.Articulo_Id, SUM(A.Cantidad_Distribuir) Detalle_Cantidad, A.Cantidad_Entrada, 0 Detalle_Bonificacion From    " & vTmpOrdenes & " A with(nolock) Group by A.Emp_Id, A.Articulo_Id, A.Cantidad_Entrada", MyconsultaSQL)
                    SQLCommand.Connection.Open()
                    SQLCommand.ExecuteNonQuery()
                    SQLCommand.Connection.Close()
                Catch ex As Exception
                    Throw New Exception("Error al insertar en la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            ' The totals table is matched to the boleta header only on Emp_Id, because its Suc_Id
            ' column is NULL after the totals insert.
            Dim vTmp As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, vTmpSum, "B", True)
            vTmp.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))


            ' These are inner joins, so an article without an Articulo_Info, Articulo_x_Bodega or
            ' Articulo_x_Sucursal row is left out of the result.
            Dim vArt As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo_Info", "C", True)
            vArt.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            vArt.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Articulo_Id"))

            ' Stock is read for the branch and warehouse of the boleta header (A), not from the
            ' totals table.
            Dim vAxB As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo_x_Bodega", "D", True)
            vAxB.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Emp_Id"))
            vAxB.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Suc_Id"))
            vAxB.Where(New AccesoDatos.TField("A", "Bodega_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Bodega_Id"))
            vAxB.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Articulo_Id"))

            Dim vAxS As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo_x_Sucursal", "E", True)
            vAxS.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            vAxS.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Suc_Id"))
            vAxS.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Articulo_Id"))

            ' The two tax joins are left joins, so articles with no tax, or with no sales tax for
            ' this branch, still appear. Their Impuesto comes out as 0.
            Dim vIArt As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Impuesto_Articulo", "F", True)
            vIArt.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Emp_Id"))
            vIArt.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Articulo_Id"))

            Dim vISuc As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Impuesto_Sucursal", "G", True)
            vISuc.Where(New AccesoDatos.TField("F", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("G", "Emp_Id"))
            vISuc.Where(New AccesoDatos.TField("F", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("G", "Impuesto_Id"))
            ' The branch tax is matched to the article-by-branch row (E) and kept only where
            ' Impuesto_Aplica_Venta is 1.
            vISuc.Where(New AccesoDatos.TField("E", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("G", "Suc_Id"))
            vISuc.Where(New AccesoDatos.TField("G", "Impuesto_Aplica_Venta"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

            Dim vSql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With vSql
                .Selected(New AccesoDatos.TField("B", "Articulo_Id"))
                .Selected(New AccesoDatos.TField("C", "Articulo_Nombre", "Articulo_Nombre"))
                ' Cantidad_Scaneo is Detalle_Cantidad plus Detalle_Bonificacion. The totals insert
                ' always writes a bonus of 0, so here it equals Detalle_Cantidad.
                .Selected(New AccesoDatos.TExpOperation(New AccesoDatos.TField("B", "Detalle_Cantidad"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TField("B", "Detalle_Bonificacion"), "Cantidad_Scaneo"))
                ' Cantidad_Distribuir and Cantidad_Sugerida are constant zero columns, so the
                ' result table has them ready for later steps.
                .Selected(New AccesoDatos.TValue(0, "Cantidad_Distribuir"))
                .Selected(New AccesoDatos.TField("C", "Articulo_Decimales", "Articulo_Decimales"))
                ' Available stock is existence minus committed stock. For example, 50 on hand with
                ' 12 committed gives Cantidad_Disponible 38.
                .Selected(New AccesoDatos.TExpOperation(New AccesoDatos.TField("D", "AxB_Existencia"), AccesoDatos.OperacionExp.Resta, New AccesoDatos.TField("D", "AxB_Comprometido"), "Cantidad_Disponible"))
                .Selected(New AccesoDatos.TField("E", "AxS_Precio1", "Precio"))
                ' Adds up all matching sales-tax percentages for the article; 13 and 2 give 15.
                ' IsNull turns the NULL from the unmatched left join into 0.
                .Selected(New AccesoDatos.TIsNull(New AccesoDatos.TSum(New AccesoDatos.TField("G", "Impuesto_Porcentaje")), New AccesoDatos.TValue(0), "Impuesto"))
                ' The ROW_NUMBER expression goes into the SQL as raw text with an empty alias. It
                ' gives a 1-based Indice in article-name order.
                .Selected(New AccesoDatos.TField("", "Row_Number() Over(Order By C.Articulo_Nombre Asc)", "Indice"))
                .Selected(New AccesoDatos.TValue(0, "Cantidad_Sugerida"))

                ' The header selects a single boleta through the filters below; only boletas with
                ' state "AP" produce rows.
                .From(New AccesoDatos.TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
                .From(vTmp)
                .From(vArt)
                .From(vAxB)
                .From(vAxS)
                .From(vIArt)
                .From(vISuc)

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pParam.Empresa))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pParam.Sucursal))
                .Where(New AccesoDatos.TField("A", "Bodega_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pParam.Bodega))
                .Where(New AccesoDatos.TField("A", "Boleta_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pParam.DocId))
                .Where(New AccesoDatos.TField("A", "Boleta_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("AP"))

                ' The group list has every column that is not aggregated. Several tax rows per
                ' article therefore collapse into one row with a summed Impuesto.
                .GroupBy("B", "Articulo_Id")
                .GroupBy("C", "Articulo_Nombre")
                .GroupBy("B", "Detalle_Cantidad")
                .GroupBy("B", "Detalle_Bonificacion")
                .GroupBy("C", "Articulo_Decimales")
                .GroupBy("D", "AxB_Existencia")
                .GroupBy("D", "AxB_Comprometido")
                .GroupBy("E", "AxS_Precio1")

                .OrdenBy("C", "Articulo_Nombre", AccesoDatos.TipoOrden.Ascendente)

                ' Open runs the query. If it fails, the error text from MSG_Error is raised and
                ' handled by the outer Catch.
                If .Open Then
                    ' The returned table is named "Articulos".
                    .Data.TableName = "Articulos"
                    ' On the error path the tables are dropped in the Catch below. Their names are
                    ' unique per run, so several runs can use the same database at once.
                    EliminaTablaTemp(vTmpOrdenes, vTmpSum)
                    Return .Data
                Else
                    Throw New Exception("Cargar_Articulos_Ext: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            ' The error is logged through Save_Msg and kept in _MsgError, because the caller only
            ' gets Nothing back.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Errors while dropping here are ignored, so the first error stays in _MsgError and
            ' the method still returns Nothing instead of throwing.
            Try
                EliminaTablaTemp(vTmpOrdenes, vTmpSum)
            Catch
            End Try
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Drops the detail table, then the totals table, on one connection that is reopened for each
    ''' command. Any error is wrapped and raised to the caller.
    ''' </summary>
    Private Function EliminaTablaTemp(pTmpOrdenes As String, pTmpSum As String) As Boolean

        Using MyconsultaSQL As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
            Try
                ' The existence check on sys.Objects skips a table that was never created. This
                ' happens when the run failed before or during its Create Table.
                Dim SQLCommand As New System.Data.SqlClient.SqlCommand("If Exists(Select O.Name From sys.Objects O Where O.Name = '" & pTmpOrdenes & "') begin drop table " & pTmpOrdenes & " end", MyconsultaSQL)
                SQLCommand.Connection.Open()
                SQLCommand.ExecuteNonQuery()
                SQLCommand.Connection.Close()
            Catch ex As Exception
                Throw New Exception("Error al borrar la tabla física-temporal: " & ex.Message)
            End Try

            ' This second drop runs only if the first did not throw, because the first Catch
            ' raises out of the method.
            Try
                Dim SQLCommand As New System.Data.SqlClient.SqlCommand("If Exists(Select O.Name From sys.Objects O Where O.Name = '" & pTmpSum & "') begin drop table " & pTmpSum & " end", MyconsultaSQL)
                SQLCommand.Connection.Open()
                SQLCommand.ExecuteNonQuery()
                SQLCommand.Connection.Close()
            Catch ex As Exception
                Throw New Exception("Error al borrar la tabla física-temporal: " & ex.Message)
            End Try

        End Using

    End Function
#End Region

End Class
