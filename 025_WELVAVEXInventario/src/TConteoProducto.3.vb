' Works out per-lot inventory adjustments for a physical count and records them as lot detail of
' an inventory movement. Consultar_Detalle_AjustesLotes unions the counted lot quantities with the
' system lot stock of the counted articles, totals both per article and lot, and stores counted
' minus stock as table "Ajustes" in the shared _Data DataSet. Detalle_AjustesLotes_BulkCopy takes
' such a table and bulk-loads it into a uniquely named work table whose column order matches the
' Ajustes columns. It then stamps the count keys on that table, creates the lots missing from
' Articulo_Lote and inserts the movement's lot rows. Both functions take the count keys from _Cols
' and report failure through _MsgError and the message log instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Text
Partial Public Class TConteoProducto
    Inherits TManagerTable

#Region "Ajustes de Inventario en Lotes"

    ''' <summary>
    ''' Returns _Data with a fresh "Ajustes" table holding one row per article and lot, or Nothing
    ''' on failure. Each True flag adds one filter on the count detail rows: entrada keeps rows
    ''' where the counted quantity is below the final quantity, salida keeps rows where it is above,
    ''' and MovAjusteSoloLotes keeps rows where they are equal.
    ''' </summary>
    Private Function Consultar_Detalle_AjustesLotes(ByVal MovEntrada As Boolean, _
                                                    ByVal MovSalida As Boolean, _
                                                    Optional ByVal MovAjusteSoloLotes As Boolean = False) As DataSet
        Try

            ' Every query part is built on the connection of the current transaction, so it reads
            ' within the same work as the rest of the count process.
            Dim MyUnion As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Dim Estamos1, Estamos2 As New TQuery(_Transaccion.Conexion)
            ' Both joins use alias B. Each join feeds its own branch of the union, so the alias
            ' never clashes.
            Dim MyJoin As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.INNER, "INV_Conteo_Detalle_Lote", "B", True)
            Dim MyJoin2 As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.INNER, "Articulo_x_Bodega_x_Lote", "B", True)

            'Registros que estan en inv_conteo_lotes_detalles
            MyJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyJoin.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            MyJoin.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            MyJoin.Where(New TField("B", "Conteo_Tipo"), OperadoresFiltros.Igual, New TField("A", "Conteo_Tipo"))
            MyJoin.Where(New TField("B", "Conteo_Id"), OperadoresFiltros.Igual, New TField("A", "Conteo_Id"))
            MyJoin.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            'Registros que estan en Articulo_x_Bodega_x_Lote
            MyJoin2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyJoin2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            MyJoin2.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            ' Stock lots are matched by warehouse and article only, not by count. This brings in
            ' every lot the warehouse holds for a counted article, including lots nobody counted.
            MyJoin2.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            'Joins Lote Vs Detalle
            Estamos1.Selected(New TField("B", "Articulo_Id"))
            Estamos1.Selected(New TField("B", "Lote_Numero"))
            Estamos1.Selected(New TField("B", "Lote_Cantidad", "Conteo"))
            ' Each branch fills only one of Conteo and Existencia and puts 0 in the other, so that
            ' summing after the union joins both sides of a lot into one row.
            Estamos1.Selected(New TValue(0, "Existencia"))
            Estamos1.Selected(New TField("B", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            Estamos1.From(New TFrom("INV_Conteo_Detalle", "A", True))
            Estamos1.From(MyJoin)
            Estamos1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Estamos1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Estamos1.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            Estamos1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Estamos1.Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))


            'Joins Lote Vs Detalle
            Estamos2.Selected(New TField("B", "Articulo_Id"))
            Estamos2.Selected(New TField("B", "Lote_Numero"))
            Estamos2.Selected(New TValue(0, "Conteo"))
            Estamos2.Selected(New TField("B", "AxL_Existencia", "Existencia"))
            ' The 1900-01-01 placeholder date loses to any real expiry date in the later TMax. A
            ' counted lot therefore keeps the expiry date that was captured in the count.
            Estamos2.Selected(New TValue(New Date(1900, 1, 1), "Fecha_Vencimiento"))
            Estamos2.From(New TFrom("INV_Conteo_Detalle", "A", True))
            Estamos2.From(MyJoin2)
            Estamos2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Estamos2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Estamos2.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            Estamos2.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Estamos2.Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            ' The union rows are grouped next by article and lot. Example: lot L1 counted at 5
            ' with stock 8 gives the branch rows (Conteo 5, Existencia 0) and (Conteo 0,
            ' Existencia 8), which collapse to Existencia 8 and Conteo 5.
            MyUnion.AddSql(Estamos1)
            MyUnion.AddSql(Estamos2)


            'Total conteo por Producto
            Dim ConsultaConteoLote As New TQuery(_Transaccion.Conexion)
            ConsultaConteoLote.Selected(New TField("X", "Articulo_Id"))
            ConsultaConteoLote.Selected(New TField("X", "Lote_Numero"))
            ConsultaConteoLote.Selected(New TSum(New TField("X", "Existencia"), "Existencia"))
            ConsultaConteoLote.Selected(New TSum(New TField("X", "Conteo"), "Conteo"))
            ' A lot that exists only in stock keeps the 1900-01-01 date here and gets Conteo 0.
            ConsultaConteoLote.Selected(New TMax(New TField("X", "Fecha_Vencimiento"), "Fecha_Vencimiento"))
            ConsultaConteoLote.From(New TFrom(MyUnion, "X"))
            ConsultaConteoLote.GroupBy("X", "Articulo_Id")
            ConsultaConteoLote.GroupBy("X", "Lote_Numero")

            'Join contra el detalle
            Dim MyJoinLotes As New TJoin(TTipoJoin.INNER, ConsultaConteoLote, "AA")
            ' The grouped lots are tied back to the count detail by article alone. The count
            ' detail keys and the movement filters below then decide which articles' lots survive.
            MyJoinLotes.Where(New TField("AA", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            Dim TotalExistencia As New TSum(New TField("AA", "Existencia"))
            Dim TotalConteo As New TSum(New TField("AA", "Conteo"))
            ' Ajuste is counted minus stock, so it is negative when stock exceeds the count. L1
            ' above gives 5 - 8 = -3, and a lot held only in stock at 4 gives -4.
            Dim Ajuste As New TExpOperation(TotalConteo, OperacionExp.Resta, TotalExistencia, "Ajuste")


            With Consulta
                .Selected(New TField("AA", "Articulo_Id"))
                .Selected(New TField("AA", "Lote_Numero"))
                .Selected(New TSum(New TField("AA", "Existencia"), "Cantidad_Existencia"))
                .Selected(New TSum(New TField("AA", "Conteo"), "Cantidad_Conteo"))
                .Selected(Ajuste)
                .Selected(New TMax(New TField("AA", "Fecha_Vencimiento"), "Fecha_Vencimiento"))
                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .From(MyJoinLotes)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

                If MovEntrada Then
                    .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Final"))
                End If
                If MovSalida Then
                    .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Existencia_Final"))
                End If
                If MovAjusteSoloLotes Then
                    .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Igual, New TField("A", "Detalle_Existencia_Final"))
                End If

                ' The outer grouping again gives one row per article and lot, ordered by article
                ' for the caller.
                .GroupBy("AA", "Articulo_Id")
                .GroupBy("AA", "Lote_Numero")

                .OrdenBy(New TField("AA", "Articulo_id"), TipoOrden.Ascendente)

                ' Any failure inside the Open call is turned into an exception, so the Catch below
                ' logs it and makes the function return Nothing.
                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If

                ' An earlier "Ajustes" table is dropped first, because a DataSet rejects a second
                ' table with the same name.
                If _Data.Tables.Contains("Ajustes") Then
                    _Data.Tables.Remove("Ajustes")
                End If
                .Data.TableName = "Ajustes"
                _Data.Tables.Add(.Data)
            End With

            Return _Data

        Catch ex As Exception
            ' The error is written to the message log and kept in _MsgError, and Nothing tells the
            ' caller that _MsgError holds the reason.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' pDsArticulos.Tables(0) must carry the six columns of the work table in the same order.
    ''' SqlBulkCopy is given no column mappings here, so it maps the columns by position. pTabla
    ''' returns the generated table name even when a later step fails.
    ''' </summary>
    Private Function Detalle_AjustesLotes_BulkCopy(ByRef pTabla As String, ByVal pMov_Id As Integer, _
                                                   ByVal pDsArticulos As DataSet) As Boolean

        Dim NomTable As String = String.Empty

        Try

            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Dim Id As String = Guid.NewGuid.ToString
            Dim Tabla As StringBuilder

            ' The first 8 characters of a GUID make the table name unique for each call. The name
            ' has no leading '#', so SQL Server creates an ordinary table that the other
            ' connections used below can also see.
            NomTable = "Temp_INV_Conteo_Detalle_Lotes_Ajuste" & Mid(Id, 1, 8)
            pTabla = NomTable



            ' The table is created on its own connection, opened from the same connection string
            ' rather than from _Transaccion's connection.
            Using sqlConnection As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    Dim DsTableTemp As New StringBuilder("")
                    'Creación de la Tabla Temporal
                    DsTableTemp.Append("Create Table " & NomTable & " (")
                    ' The types and order here must match the Ajustes columns built by
                    ' Consultar_Detalle_AjustesLotes.
                    DsTableTemp.Append("Articulo_Id Varchar(13),")
                    DsTableTemp.Append("Lote_Numero Varchar(60),")
                    DsTableTemp.Append("Cantidad_Existencia decimal (12,3),")
                    DsTableTemp.Append("Cantidad_Conteo decimal (12,3),")
                    DsTableTemp.Append("Ajuste decimal (12,3),")
                    DsTableTemp.Append("Fecha_Vencimiento datetime,")
                    DsTableTemp.Append(")")

                    Dim command As New SqlClient.SqlCommand(DsTableTemp.ToString, sqlConnection)

                    command.Connection.Open()
                    command.ExecuteNonQuery()

                Catch errTable As Exception
                    Throw New Exception(errTable.Message)
                End Try
            End Using

            'Insertar en Tabla Temporal
            Using sbc As New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                ' The bulk copy opens yet another connection from the connection string and has 30
                ' seconds to finish.
                sbc.DestinationTableName = NomTable
                sbc.BulkCopyTimeout = 30
                Try
                    sbc.WriteToServer(pDsArticulos.Tables(0))
                Catch errIns As Exception
                    Throw New Exception(errIns.Message)
                End Try
            End Using


            'Agregar columnas de llave a la Tabla Temporal
            Tabla = New StringBuilder("")
            ' Each column is added as NOT NULL with a default taken from _Cols. SQL Server fills
            ' the rows already copied with that default, which gives every row the count's keys
            ' without any update.
            Tabla.Append("Alter Table " & NomTable & " add Emp_Id SmallInt not null default " & _Cols.Emp_id.ToString)
            Tabla.Append("Alter Table " & NomTable & " add Suc_Id SmallInt not null default " & _Cols.Suc_id.ToString)
            Tabla.Append("Alter Table " & NomTable & " add Bodega_Id SmallInt not null default " & _Cols.Bodega_id.ToString)
            Tabla.Append("Alter Table " & NomTable & " add Conteo_Tipo SmallInt not null default " & _Cols.Tipo.ToString)
            Tabla.Append("Alter Table " & NomTable & " add Conteo_id Int not null default " & _Cols.Conteo_id.ToString)

            Using Connection As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' The ALTER statements run as one batch, and only if a table with the generated
                ' name exists in sys.objects.
                Dim Command2 As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _
                                                         NomTable & "') Begin " & Tabla.ToString & "  End", Connection)
                Command2.Connection.Open()
                Command2.ExecuteNonQuery()
            End Using

            'Crear los lotes que no existen en el sistema, para el uso posterior de esta información.
            '----------------------------------------------------------------------------------------
            Dim MyJoin As New TJoin(TTipoJoin.Left, "Articulo_Lote", "B", True)
            ' Left join against Articulo_Lote on company, article and lot. Together with the null
            ' test on B.Emp_Id, only lots not yet registered are inserted.
            MyJoin.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            MyJoin.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            MyJoin.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TField("B", "Lote_Numero"))

            Dim Modificar As New TInsert(_Transaccion.Conexion)
            Modificar.Clear()
            Modificar.Table = "Articulo_Lote"
            Modificar.Into("Emp_Id", New TField("A", "Emp_Id"))
            Modificar.Into("Articulo_Id", New TField("A", "Articulo_id"))
            Modificar.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            Modificar.Into("Lote_Estado", New TValue(1))
            ' The expiry date is turned into a 'yyyy-MM-dd' text in the SQL itself before it is
            ' stored. A lot that was only in stock carries the 1900-01-01 placeholder.
            Modificar.Into("Lote_Fecha_Vencimiento", New TField("FORMAT(CAST ( A.Fecha_Vencimiento as datetime),'yyyy-MM-dd','en-US')"))
            Modificar.Into("Lote_Fecha_Ingreso", New TValue(Now))
            Modificar.From(New TFrom(NomTable, "A", True))
            Modificar.From(MyJoin)
            Modificar.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)

            If Not Modificar.Execute Then
                Throw New Exception(Modificar.MSG_Error)
            End If

            '-----------------------------------------------------------------------------------------------------
            'Detalle de lotes del movimiento


            Modificar.Clear()
            ' The same TInsert is cleared and reused for the movement's lot detail, which runs
            ' after the missing lots have been created.
            Modificar.Table = "Mov_Inventario_Detalle_lote"
            Modificar.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Modificar.Into("Suc_Id", New TValue(_Cols.Suc_id))
            Modificar.Into("Bodega_Id", New TValue(_Cols.Bodega_id))
            Modificar.Into("Mov_Id", New TValue(pMov_Id))
            Modificar.Into("Articulo_Id", New TField("A", "Articulo_id"))
            Modificar.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            ' The signed Ajuste becomes the lot quantity of the movement, so a negative value
            ' records a shortfall against stock.
            Modificar.Into("Lote_Cantidad", New TField("A", "Ajuste"))
            Modificar.Into("Lote_Fecha_Vencimiento", New TField("FORMAT(CAST ( A.Fecha_Vencimiento as datetime),'yyyy-MM-dd','en-US')"))
            Modificar.Into("Usuario_Id", New TValue(_Cols.Usuario_Aplica))
            Modificar.Into("Fecha_Actualizacion", New TValue(Now))

            ' This insert has no filter, so every row of the work table becomes a movement lot row
            ' under pMov_Id.
            Modificar.From(New TFrom(NomTable, "A", True))

            If Not Modificar.Execute Then
                Throw New Exception(Modificar.MSG_Error)
            End If


            ' True only after both inserts have succeeded. The work table is not dropped here, and
            ' its name stays available through pTabla.
            Return True

        Catch ex As Exception
            ' Errors from any step, including the rethrown table-creation and bulk-copy errors,
            ' end up here. They are logged and kept in _MsgError, and the function returns False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region 'Proceso de AjustesLotes

End Class
