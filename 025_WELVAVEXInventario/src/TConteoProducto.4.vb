' Records the lot-level results of a physical inventory count and prepares the count's detail rows
' for application. The lot routine bulk-copies a dataset into a uniquely named SQL table and
' stamps each row with the count's keys from _Cols. It then feeds that table into lot
' registration, redistribution history and the lot stock queue, and hands the table name back
' through pTabla so EliminarTablaTemporal can drop it. The other routines compute the next
' movement number, load company currency settings and refresh detail costs and stock before the
' discount steps. Failures are reported through a False result with the text left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports System.Text

Imports WELVAVEX.Mensajes
Imports WELVAVEX.Catalogos

Imports Welvavex.Parametros

Partial Public Class TConteoProducto
    Inherits TManagerTable

    Private Function Detalle_AjustesLotes_Redistribucion_BulkCopy(ByRef pTabla As String, ByVal pDsArticulos As DataSet) As Boolean
        Dim sTabla As String = String.Empty

        Try

            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim nombreTabla As String = Guid.NewGuid.ToString()
            ' Mid is 1-based, so this keeps the GUID's first eight hex digits, e.g. "3f2a9c1b",
            ' giving a per-call name such as Temp_INV_Conteo_Detalle_Lotes_Ajuste3f2a9c1b.
            sTabla = "Temp_INV_Conteo_Detalle_Lotes_Ajuste" + Mid(nombreTabla, 1, 8)
            ' The name is handed back before the table exists, so the caller still holds it if a
            ' later step fails and the table has to be dropped.
            pTabla = sTabla
            ' The table is created on a connection of its own rather than inside _Transaccion. It
            ' is a permanent table, not a # temporary one, so it outlives this connection and has
            ' to be dropped explicitly.
            Using sqlClnn As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    Dim sqlstr As New StringBuilder("")
                    ' These columns must keep the same order as pDsArticulos.Tables(0):
                    ' SqlBulkCopy with no ColumnMappings matches source and destination columns by
                    ' position.
                    sqlstr.Append("Create Table " & sTabla & " (")
                    sqlstr.Append("Articulo_Id Varchar(13),")
                    sqlstr.Append("Lote_Numero Varchar(60),")
                    sqlstr.Append("Cantidad_Existencia decimal (12,3),")
                    sqlstr.Append("Cantidad_Conteo decimal (12,3),")
                    sqlstr.Append("Ajuste decimal (12,3),")
                    sqlstr.Append("Fecha_Vencimiento datetime,")
                    sqlstr.Append(")")

                    Dim sqlCommd As New SqlClient.SqlCommand(sqlstr.ToString, sqlClnn)
                    sqlCommd.Connection.Open()
                    sqlCommd.ExecuteNonQuery()

                Catch SQLex As Exception
                    Throw New Exception(SQLex.Message)
                End Try
            End Using

            ' The copy opens its own connection from the connection string, so the rows are
            ' written outside _Transaccion; the timeout is in seconds.
            Using bulkCopy As New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = sTabla
                bulkCopy.BulkCopyTimeout = 30
                Try
                    bulkCopy.WriteToServer(pDsArticulos.Tables(0))
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using


            ' Each key column is added as NOT NULL with a default, so SQL Server fills every row
            ' already copied with the current count's company, branch, warehouse, type and count
            ' id. The statements are concatenated without separators, which T-SQL accepts within
            ' one batch.
            Dim sql As New StringBuilder("")
            sql.Append("Alter Table " & sTabla & " add Emp_Id SmallInt not null default " & _Cols.Emp_id.ToString)
            sql.Append("Alter Table " & sTabla & " add Suc_Id SmallInt not null default " & _Cols.Suc_id.ToString)
            sql.Append("Alter Table " & sTabla & " add Bodega_Id SmallInt not null default " & _Cols.Bodega_id.ToString)
            sql.Append("Alter Table " & sTabla & " add Conteo_Tipo SmallInt not null default " & _Cols.Tipo.ToString)
            sql.Append("Alter Table " & sTabla & " add Conteo_id Int not null default " & _Cols.Conteo_id.ToString)

            Using Connt As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' The alterations run only if the table is found by name in sys.objects.
                Dim rst_command As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & sTabla & "') Begin " + sql.ToString + "  End", Connt)
                rst_command.Connection.Open()
                rst_command.ExecuteNonQuery()
            End Using

            ' The left join plus the B.Emp_Id IS NULL filter below acts as an anti-join: only lots
            ' with no matching company/article/lot row in Articulo_Lote are inserted, so lots
            ' already registered are not duplicated.
            Dim Jo As New TJoin(TTipoJoin.Left, "Articulo_Lote", "B", True)
            Jo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Jo.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            Jo.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TField("B", "Lote_Numero"))

            Dim qInsertLoteA As New TInsert(_Transaccion.Conexion)
            qInsertLoteA.Clear()

            qInsertLoteA.Table = "Articulo_Lote"
            qInsertLoteA.Into("Emp_Id", New TField("A", "Emp_Id"))
            qInsertLoteA.Into("Articulo_Id", New TField("A", "Articulo_id"))
            qInsertLoteA.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            qInsertLoteA.Into("Lote_Estado", New TValue(1))
            ' FORMAT turns the expiry into a 'yyyy-MM-dd' string, dropping any time of day before
            ' it is stored as the lot's expiry date.
            qInsertLoteA.Into("Lote_Fecha_Vencimiento", New TField("FORMAT(CAST ( A.Fecha_Vencimiento as datetime),'yyyy-MM-dd','en-US')"))
            qInsertLoteA.Into("Lote_Fecha_Ingreso", New TValue(Now))
            qInsertLoteA.From(New TFrom(sTabla, "A", True))
            qInsertLoteA.From(Jo)
            qInsertLoteA.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)

            If qInsertLoteA.Execute = False Then
                Throw New Exception(qInsertLoteA.MSG_Error)
            End If

            qInsertLoteA.Clear()
            ' Writes one redistribution row per copied lot: the quantity on hand goes to
            ' Lote_Cantidad_Inicial and the adjustment to Lote_Cantidad, stamped with the applying
            ' user and the client's current time.
            qInsertLoteA.Table = "INV_Conteo_Detalle_Lote_Redistribucion"
            qInsertLoteA.Into("Emp_Id", New TValue(_Cols.Emp_id))
            qInsertLoteA.Into("Suc_Id", New TValue(_Cols.Suc_id))
            qInsertLoteA.Into("Bodega_Id", New TValue(_Cols.Bodega_id))
            qInsertLoteA.Into("Conteo_Tipo", New TField("A", "Conteo_Tipo"))
            qInsertLoteA.Into("Conteo_id", New TField("A", "Conteo_id"))
            qInsertLoteA.Into("Articulo_Id", New TField("A", "Articulo_id"))
            qInsertLoteA.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            qInsertLoteA.Into("Lote_Cantidad_Inicial", New TField("A", "Cantidad_Existencia"))
            qInsertLoteA.Into("Lote_Cantidad", New TField("A", "Ajuste"))
            qInsertLoteA.Into("Usuario_Id", New TValue(_Cols.Usuario_Aplica))
            qInsertLoteA.Into("Fecha_Actualizacion", New TValue(Now))
            qInsertLoteA.From(New TFrom(sTabla, "A", True))

            If qInsertLoteA.Execute = False Then
                Throw New Exception(qInsertLoteA.MSG_Error)
            End If

            qInsertLoteA.Clear()
            ' Queues one lot stock movement per row with the adjustment as its quantity, marked as
            ' a physical inventory of document type "CON" and numbered by the count's type and id;
            ' the supplier, agency, client, member, till and related branch or warehouse fields
            ' are set to zero.
            qInsertLoteA.Table = "INV_Cola_Existencias_lote"
            qInsertLoteA.Into("Emp_id", New TField("A", "Emp_id"))
            qInsertLoteA.Into("Suc_id", New TField("A", "Suc_id"))
            qInsertLoteA.Into("Bodega_id", New TField("A", "bodega_Id"))
            qInsertLoteA.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            qInsertLoteA.Into("Articulo_id", New TField("A", "Articulo_Id"))
            qInsertLoteA.Into("Cola_Fecha", New TValue(Now))
            qInsertLoteA.Into("Tipo_Operacion", New TValue(TTipo_Operacion.Inventario_FISICO))
            qInsertLoteA.Into("Cola_Cantidad", New TField("A", "Ajuste"))
            qInsertLoteA.Into("Articulo_Fecha_Vence", New TField("A", "Fecha_Vencimiento"))
            qInsertLoteA.Into("Prov_id", New TValue(0))
            qInsertLoteA.Into("Agencia_Id", New TValue(0))

            qInsertLoteA.Into("Cliente_id", New TValue(0))
            qInsertLoteA.Into("Afiliado_id", New TValue(0))
            qInsertLoteA.Into("Documento_Tipo", New TValue("CON"))
            qInsertLoteA.Into("TipoDocumento_Id", New TField("A", "Conteo_Tipo"))
            qInsertLoteA.Into("Documento_Id", New TField("A", "Conteo_id"))
            qInsertLoteA.Into("Caja_id", New TValue(0))
            qInsertLoteA.Into("Suc_Id_Relacion", New TValue(0))
            qInsertLoteA.Into("Bodega_Id_Relacion", New TValue(0))
            qInsertLoteA.Into("Usuario_Id_Aplica", New TValue(_Cols.Usuario_Aplica))
            qInsertLoteA.From(New TFrom(sTabla, "A", True))

            If qInsertLoteA.Execute = False Then
                Throw New Exception(qInsertLoteA.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            ' The error is logged and kept in _MsgError; the scratch table is not dropped here,
            ' but pTabla already holds its name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The name travels as a parameter and is wrapped with QuoteName before the dynamic DROP. The
    ''' existence check makes the call do nothing if the table is already gone.
    ''' </summary>
    Private Sub EliminarTablaTemporal(ByVal _Tabla As String)
        Using Connt As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
            Dim rst_command As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = @Tabla) Begin Declare @Sql nvarchar(400) = N'Drop Table ' + QuoteName(@Tabla); Exec(@Sql) End", Connt)
            rst_command.Parameters.AddWithValue("@Tabla", If(_Tabla, String.Empty))
            rst_command.Connection.Open()
            rst_command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns MAX(Mov_Id)+1 for the current company, branch and warehouse: a maximum of 41 gives
    ''' 42.
    ''' </summary>
    Protected Function GetNext_IdentityMov() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)

        Q.Selected(New TMax(New TField("A", "Mov_Id"), "Maximo"))
        Q.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
        Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Q.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))

        If Q.Open Then
            ' With no movements yet MAX yields NULL, so numbering starts at 1; a failed query also
            ' returns 1.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function

    Private Function Cargar_Moneda() As Boolean
        '******************************************************************
        '* Proposito: Cargar las Propiedades de las monedas
        '* Creado: 25/05/2007
        '*******************************************************************
        Dim pParam As New TParametrosEmpresa(_Transaccion.Conexion)

        ' If the company parameters fail to load, _ParamEmpresa keeps whatever it held before, and
        ' that value is still read on the next step.
        If CBool(pParam.Load(_Cols.Emp_id)) Then
            _ParamEmpresa = pParam.Param
        End If

        ' Loads the exchange-rate differential for the company's dollar currency as of the current
        ' time.
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_id, Now, _ParamEmpresa.Moneda_Dolar)
    End Function

    ''' <summary>
    ''' Brings the current count's detail rows up to date and marks them "AP", then runs the
    ''' article, category, department and supplier discount steps in that order. The first step that
    ''' fails stops the rest.
    ''' </summary>
    Private Function Aplicar_Modifica_Detalle_Aplicar() As Boolean
        Try

            ' Inner joins: a detail row with no matching Articulo_x_Sucursal or Articulo_X_Bodega
            ' row is left untouched by the update.
            Dim j As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
            j.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            j.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            j.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))


            Dim k As New TJoin(TTipoJoin.Inner, "Articulo_X_Bodega", "C", True)
            k.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            k.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            k.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
            k.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))


            Dim updateCompra As New TUpdate(_Transaccion.Conexion)
            updateCompra.Table = "INV_Conteo_Detalle"
            ' The current cost comes from the branch-level article row and the final stock from
            ' the warehouse's firm stock.
            updateCompra.SetValue("Detalle_Costo_Actual", New TField("B", "AxS_Costo_Actual"))
            updateCompra.SetValue("Detalle_Existencia_Final", New TField("C", "AxB_Existencia_Firme"))
            updateCompra.SetValue("Detalle_Estado", New TValue("AP"))
            updateCompra.From(New TFrom("INV_Conteo_Detalle", "A", True))
            updateCompra.From(j)
            updateCompra.From(k)
            updateCompra.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            updateCompra.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            updateCompra.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            updateCompra.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            updateCompra.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

            If updateCompra.Execute = False Then
                Throw New Exception(updateCompra.MSG_Error)
            End If

            updateCompra = Nothing


            ' Each discount routine reports failure through _MsgError, which is rethrown here so
            ' the catch below records it.
            If Not Aplicar_Modifica_Detalle_Descuento_Articulo() Then
                Throw New Exception(_MsgError)
            End If

            If Not Aplicar_Modifica_Detalle_Descuento_Categoria() Then
                Throw New Exception(_MsgError)
            End If

            If Not Aplicar_Modifica_Detalle_Descuento_Departamento() Then
                Throw New Exception(_MsgError)
            End If

            If Not Aplicar_Modifica_Detalle_Descuento_Proveedor() Then
                Throw New Exception(_MsgError)
            End If

            Return True

        Catch Ex As Exception
            ' Unlike the lot routine, this keeps the full exception text, including the stack
            ' trace, rather than just the message.
            _MsgError = Ex.ToString
            Return False
        End Try
    End Function


End Class
