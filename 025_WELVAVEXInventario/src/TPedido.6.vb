' Validates a two-column table of article codes and quantities against the catalogue, supplier and
' stock tables, then either reports the rows that fail or builds order detail rows ready to use.
' ValidaExcelMasivo stages the input in a scratch table with a per-call name and adds working
' columns to it. It then runs a fixed sequence of UPDATE statements, and most of them write a
' message into MsgError only for rows whose MsgError is still empty, so a row keeps the first rule
' it broke. Results go back through the class's shared _Data DataSet as an "Error" or a "Detalle"
' table. A failure of the process itself is reported through _MsgError and a False return, and the
' scratch table is dropped on both paths.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class TPedido
    Inherits TManagerTable

#Region "Carga masiva Excel"

    ''' <summary>
    ''' Param supplies the company, the CEDI branch and warehouse, the requesting branch and
    ''' warehouse, supplier, agency, chain and the Verificar_Mayoreo switch. pDataTable must hold
    ''' the code in its first column and the quantity in its second. pTransito and pComprometido are
    ''' copied unchanged into every detail row. True only means the process ran: row-level problems
    ''' still return True, with "Error" in _Data instead of "Detalle".
    ''' </summary>
    Public Function ValidaExcelMasivo(ByVal Param As ParamFilter, pDataTable As DataTable, pTransito As Boolean, pComprometido As Boolean) As Boolean
        Dim Nombre_Tabla As String = System.Guid.NewGuid().ToString
        ' A regular table is used, not a #temp table, because each step below opens its own
        ' connection, and a session-local temp table would not survive from one to the next. The
        ' first eight characters of a fresh GUID give each call its own name, so concurrent
        ' imports do not share rows.
        Dim Temp_PedidoCedi As String = "Temp_PedidoCedi" & Mid(Nombre_Tabla, 1, 8)
        Dim EstructuraTabla As New DataSet
        ' Stays 0 when the branch lookup fails or finds nothing; the chain-specific steps then run
        ' only if Param.Cadena is also 0.
        Dim Tabla_Id As Integer = 0

        Try

            ' Reads the chain of the CEDI branch. Comparing it with Param.Cadena later decides
            ' whether articles are checked and priced against Articulo_x_Sucursal or against the
            ' supplier-agency list.
            Dim InfSql As TQuery = New TQuery(_Transaccion.Conexion)
            InfSql.Selected(New TField("Cadena_Id"))
            InfSql.From(New TFrom("Sucursal"))
            InfSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            InfSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            If InfSql.Open Then
                If InfSql.RowCount <> 0 Then Tabla_Id = InfSql.Data.Rows(0).Item("Cadena_Id")
            End If

            ' Each Using block opens and closes its own connection from the same connection
            ' string, separate from the one _Transaccion's query objects use.
            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)

                Try

                    Dim Sql As New StringBuilder("")
                    Sql.Append("Create Table " & Temp_PedidoCedi & " (")
                    Sql.Append("Cod_Articulo Varchar(50),")
                    Sql.Append("Cantidad Money,")
                    ' Linea is the row number quoted in every message. The identity starts at 2,
                    ' so the first bulk-copied row is reported as row 2, the second as row 3, in
                    ' insertion order.
                    Sql.Append("Linea int IDENTITY(2,1),")
                    Sql.Append(")")
                    Dim cmdk As SqlCommand = New SqlCommand(Sql.ToString(), cn)
                    cmdk.Connection.Open()
                    cmdk.ExecuteNonQuery()
                Catch ex As Exception
                    ' Only the message is rethrown. The outer Catch then drops the table if it
                    ' exists and records the text.
                    Throw New Exception(ex.Message)
                End Try

            End Using

            ' With no column mappings, SqlBulkCopy pairs source and destination columns by
            ' ordinal, so pDataTable's first two columns fill Cod_Articulo and Cantidad. Linea is
            ' generated by the server. The copy uses its own connection and a 30-second timeout.
            Using bulkCopy As New SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)

                bulkCopy.DestinationTableName = Temp_PedidoCedi
                bulkCopy.BulkCopyTimeout = 30
                Try
                    bulkCopy.WriteToServer(pDataTable)
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using

            ' All five ALTERs are sent as one batch. Permite_Decimales defaults to 0, so a row
            ' whose article is not matched below keeps the no-decimals rule.
            Dim SqlColEmp As New StringBuilder("")
            SqlColEmp.Append("Alter Table " & Temp_PedidoCedi & " add Emp_Id smallint ")
            SqlColEmp.Append("Alter Table " & Temp_PedidoCedi & " add Articulo_Id Varchar(13) ")
            SqlColEmp.Append("Alter Table " & Temp_PedidoCedi & " add Existencia_Cedi Money ")
            SqlColEmp.Append("Alter Table " & Temp_PedidoCedi & " add MsgError Varchar(250) ")
            SqlColEmp.Append("Alter Table " & Temp_PedidoCedi & " add Permite_Decimales bit default(0) ")

            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' The UPDATEs that use these columns run as separate commands. SQL Server compiles
                ' a whole batch before executing it and would reject references to columns the
                ' same batch has not yet added.
                Dim cmdk As SqlCommand = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & Temp_PedidoCedi & "') Begin " & SqlColEmp.ToString & "  End", cn)
                cmdk.Connection.Open()
                cmdk.ExecuteNonQuery()
            End Using

            SqlColEmp.Clear()
            ' Articulo_Id starts as the first 13 characters of the typed code, so a 20-character
            ' code keeps only its first 13. Stock starts at 0, and MsgError starts as the empty
            ' string, which the later checks use as the marker of a still-valid row.
            SqlColEmp.Append("Update " & Temp_PedidoCedi & " set Emp_Id = " & Param.Empresa & ", Articulo_Id = substring(Cod_Articulo,1,13), Existencia_Cedi = 0,  MsgError = '' ")
            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmdk As SqlCommand = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & Temp_PedidoCedi & "') Begin " & SqlColEmp.ToString & "  End", cn)
                cmdk.Connection.Open()
                cmdk.ExecuteNonQuery()
            End Using


            SqlColEmp.Clear()
            ' Rows whose Articulo_Id has no match in Articulo are left alone by the inner join and
            ' keep the default 0. This runs before the equivalence step, so it matches on the
            ' truncated code and not on the resolved article.
            SqlColEmp.Append("Update " & Temp_PedidoCedi & " set Permite_Decimales =  B.Articulo_Decimales From " & Temp_PedidoCedi & " A Inner Join Articulo B On A.Emp_Id = B.Emp_Id and A.Articulo_Id = B.Articulo_Id")
            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmdk As SqlCommand = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & Temp_PedidoCedi & "') Begin " & SqlColEmp.ToString & "  End", cn)
                cmdk.Connection.Open()
                cmdk.ExecuteNonQuery()
            End Using

            Dim SqlCodigoCaracterExce As New TUpdate(_Transaccion.Conexion)
            SqlCodigoCaracterExce.Table = Temp_PedidoCedi
            SqlCodigoCaracterExce.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TValue(" debe indicar el artículo."), " "), " "))
            ' This check flags rows with an empty code. It has no MsgError filter, but as the
            ' first check there is nothing yet to overwrite. Linea is converted to text and joined
            ' into the message.
            SqlCodigoCaracterExce.Where(New TField("Cod_Articulo"), OperadoresFiltros.Igual, New TValue(""))
            If SqlCodigoCaracterExce.Execute = False Then Throw New Exception(SqlCodigoCaracterExce.MSG_Error)
            SqlCodigoCaracterExce = Nothing

            Dim SqlCodigoCaracter As New TUpdate(_Transaccion.Conexion)
            SqlCodigoCaracter.Table = Temp_PedidoCedi
            SqlCodigoCaracter.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" excede los 25 caracteres."), " "), " "), " "), " "))
            ' Flags codes longer than 25 characters, with Len passed as a raw field expression.
            ' Rows already flagged are skipped through the MsgError filter, as in the checks that
            ' follow.
            SqlCodigoCaracter.Where(New TField("Len(Cod_Articulo)"), OperadoresFiltros.Mayor, New TValue(25))
            SqlCodigoCaracter.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If SqlCodigoCaracter.Execute = False Then Throw New Exception(SqlCodigoCaracter.MSG_Error)
            SqlCodigoCaracter = Nothing


            ' Equivalence lookup: when the full typed code equals an Equivalente_Id, Articulo_Id
            ' is replaced by the article that code stands for. Rows without an equivalent keep the
            ' truncated code. Every later catalogue check uses this resolved value.
            Dim JoinEquivale As New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "B")
            JoinEquivale.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinEquivale.Where(New TField("B", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("A", "Cod_Articulo"))

            Dim sqlEquivale As New TUpdate(_Transaccion.Conexion)
            sqlEquivale.Table = Temp_PedidoCedi
            sqlEquivale.SetValue("Articulo_Id", New TField("B", "Articulo_Id"))
            sqlEquivale.From(New TFrom(Temp_PedidoCedi, "A"))
            sqlEquivale.From(JoinEquivale)
            sqlEquivale.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If sqlEquivale.Execute = False Then Throw New Exception(sqlEquivale.MSG_Error)
            sqlEquivale = Nothing

            Dim Join1 As New TJoin(TTipoJoin.Left, "Articulo", "B")
            Join1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim SqlNoExiste As New TUpdate(_Transaccion.Conexion)
            SqlNoExiste.Table = Temp_PedidoCedi
            SqlNoExiste.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no existe."), " "), " "), " "), " "))
            SqlNoExiste.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlNoExiste.From(Join1)
            SqlNoExiste.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' A left join plus B.Emp_Id IS NULL means no Articulo row exists for this company and
            ' Articulo_Id, so the code is reported as unknown. The supplier, branch and warehouse
            ' checks below use the same pattern.
            SqlNoExiste.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
            If SqlNoExiste.Execute = False Then Throw New Exception(SqlNoExiste.MSG_Error)
            SqlNoExiste = Nothing

            Dim Join2 As New TJoin(TTipoJoin.Left, "Articulo_Info", "B")
            Join2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join2.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim SqlSerExterno As New TUpdate(_Transaccion.Conexion)
            SqlSerExterno.Table = Temp_PedidoCedi
            SqlSerExterno.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" es de tipo servicio externo."), " "), " "), " "), " "))
            SqlSerExterno.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlSerExterno.From(Join2)
            SqlSerExterno.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' The flag column is not in the scratch table, so it is read from the joined
            ' Articulo_Info. A row with no Articulo_Info record has a NULL flag and passes.
            SqlSerExterno.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(True))
            If SqlSerExterno.Execute = False Then Throw New Exception(SqlSerExterno.MSG_Error)
            SqlSerExterno = Nothing

            Dim Join3 As New TJoin(TTipoJoin.Left, "Articulo", "B")
            Join3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join3.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim SqlNoPertenece As New TUpdate(_Transaccion.Conexion)
            SqlNoPertenece.Table = Temp_PedidoCedi
            SqlNoPertenece.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(", no es distribuido por el CEDI."), " "), " "), " "), " "))
            SqlNoPertenece.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlNoPertenece.From(Join3)
            SqlNoPertenece.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Only an explicit False is rejected; a NULL flag fails the equality and passes.
            SqlNoPertenece.Where(New TField("Articulo_Distribucion_CEDI"), OperadoresFiltros.Igual, New TValue(False))
            If SqlNoPertenece.Execute = False Then Throw New Exception(SqlNoPertenece.MSG_Error)
            SqlNoPertenece = Nothing

            ' The supplier-agency record must match Param.Proveedor and Param.Agencia and have
            ' AxPA_Disponible = 1. Because these conditions sit in the join, a record that exists
            ' but is unavailable counts as missing, and the IS NULL test then flags the row.
            Dim Join4 As New TJoin(TTipoJoin.Left, "Articulo_x_Proveedor_Agencia", "B")
            Join4.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join4.Where(New TField("B", "Prov_id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            Join4.Where(New TField("B", "Agencia_id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
            Join4.Where(New TField("B", "AxPA_Disponible"), OperadoresFiltros.Igual, New TValue(1))
            Join4.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim SqlPrvCedi As New TUpdate(_Transaccion.Conexion)
            SqlPrvCedi.Table = Temp_PedidoCedi
            SqlPrvCedi.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no pertenece al proveedor Cedi."), " "), " "), " "), " "))
            SqlPrvCedi.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlPrvCedi.From(Join4)
            SqlPrvCedi.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            SqlPrvCedi.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
            If SqlPrvCedi.Execute = False Then Throw New Exception(SqlPrvCedi.MSG_Error)
            SqlPrvCedi = Nothing


            ' Only when the order's chain equals the CEDI branch's chain must the article also
            ' exist in Articulo_x_Sucursal for the CEDI. In that case the detail query also takes
            ' its costs from the same table.
            If Param.Cadena = Tabla_Id Then
                Dim Join77 As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "B")
                Join77.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join77.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
                Join77.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Dim SqlNoPerteneceCedi As New TUpdate(_Transaccion.Conexion)
                SqlNoPerteneceCedi.Table = Temp_PedidoCedi
                SqlNoPerteneceCedi.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no pertenece al Cedi."), " "), " "), " "), " "))
                SqlNoPerteneceCedi.From(New TFrom(Temp_PedidoCedi, "A"))
                SqlNoPerteneceCedi.From(Join77)
                SqlNoPerteneceCedi.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                SqlNoPerteneceCedi.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
                If SqlNoPerteneceCedi.Execute = False Then Throw New Exception(SqlNoPerteneceCedi.MSG_Error)
                SqlNoPerteneceCedi = Nothing
            End If

            ' Each remaining row must have an Articulo_x_Bodega record for the CEDI branch and
            ' Param.BodegaCEDI. As a result, the stock join in the Verificar_Mayoreo block finds a
            ' record for every row still unflagged.
            Dim Join5 As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B")
            Join5.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join5.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            Join5.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.BodegaCEDI))
            Join5.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim SqlNoPerteneceBod As New TUpdate(_Transaccion.Conexion)
            SqlNoPerteneceBod.Table = Temp_PedidoCedi
            SqlNoPerteneceBod.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no pertenece a la bodega del Cedi."), " "), " "), " "), " "))
            SqlNoPerteneceBod.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlNoPerteneceBod.From(Join5)
            SqlNoPerteneceBod.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            SqlNoPerteneceBod.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)
            If SqlNoPerteneceBod.Execute = False Then Throw New Exception(SqlNoPerteneceBod.MSG_Error)
            SqlNoPerteneceBod = Nothing

            If Param.Verificar_Mayoreo = True Then
                ' Available CEDI stock is existence minus committed; for example, 100 on hand with
                ' 30 committed gives 70.
                Dim Expresion As New TExpOperation(New TField("B", "AxB_Existencia"), OperacionExp.Resta, New TField("B", "AxB_Comprometido"))

                Dim JoinEx As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B")
                JoinEx.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                JoinEx.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
                JoinEx.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.BodegaCEDI))
                JoinEx.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Dim SqlExitenciaCedi As New TUpdate(_Transaccion.Conexion)
                SqlExitenciaCedi.Table = Temp_PedidoCedi
                ' Only rows still unflagged get a value, and all of them passed the warehouse
                ' check just above.
                SqlExitenciaCedi.SetValue("Existencia_Cedi", Expresion)
                SqlExitenciaCedi.From(New TFrom(Temp_PedidoCedi, "A"))
                SqlExitenciaCedi.From(JoinEx)
                SqlExitenciaCedi.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                If SqlExitenciaCedi.Execute = False Then Throw New Exception(SqlExitenciaCedi.MSG_Error)
                SqlExitenciaCedi = Nothing

                Dim SqlSuficientesExis As New TUpdate(_Transaccion.Conexion)
                SqlSuficientesExis.Table = Temp_PedidoCedi
                SqlSuficientesExis.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no tiene suficientes existencias en el Cedi."), " "), " "), " "), " "))
                SqlSuficientesExis.From(New TFrom(Temp_PedidoCedi, "A"))
                SqlSuficientesExis.From(Join5)
                SqlSuficientesExis.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' Compares the quantity with the stored availability: with 70 available, 80 is
                ' flagged and 70 passes. Join5 from the warehouse check only widens the FROM here,
                ' because the comparison reads the scratch table's own columns.
                SqlSuficientesExis.Where(New TField("A", "Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Existencia_Cedi"))
                If SqlSuficientesExis.Execute = False Then Throw New Exception(SqlSuficientesExis.MSG_Error)
                SqlSuficientesExis = Nothing
            End If

            Dim Join6 As New TJoin(TTipoJoin.Inner, "Articulo_x_Compra", "B")
            Join6.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join6.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Join6.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            Join6.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' An inner join restricted to AxC_Activo = 0 means only articles with an
            ' Articulo_x_Compra record for the requesting branch and warehouse that is marked
            ' inactive get flagged. Articles with no such record pass.
            Join6.Where(New TField("B", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(0))

            Dim SqlNoActivo As New TUpdate(_Transaccion.Conexion)
            SqlNoActivo.Table = Temp_PedidoCedi
            SqlNoActivo.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no está activo para la venta."), " "), " "), " "), " "))
            SqlNoActivo.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlNoActivo.From(Join6)
            SqlNoActivo.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If SqlNoActivo.Execute = False Then Throw New Exception(SqlNoActivo.MSG_Error)
            SqlNoActivo = Nothing

            Dim SqlDecimal As New TUpdate(_Transaccion.Conexion)
            SqlDecimal.Table = Temp_PedidoCedi
            SqlDecimal.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TValue(" el artículo no permite decimales."), " "), " "))

            ' Flags fractional quantities for articles that do not allow decimals: 2.5 differs
            ' from its integer cast and is flagged, while 3.00 equals its cast and passes. This
            ' update has no MsgError filter, so it replaces any earlier message on the same row.
            SqlDecimal.Where(New TCast(New TField("Cantidad"), TypeField.Int), OperadoresFiltros.Diferente, New TField("Cantidad"))
            SqlDecimal.Where(New TField("Permite_Decimales"), OperadoresFiltros.Igual, New TValue(0))
            If SqlDecimal.Execute = False Then Throw New Exception(SqlDecimal.MSG_Error)
            SqlDecimal = Nothing

            Dim SqlQDuplicados As New TQuery(_Transaccion.Conexion)
            SqlQDuplicados.Selected(New TField("A", "Emp_Id"))
            SqlQDuplicados.Selected(New TField("A", "Cod_Articulo"))
            SqlQDuplicados.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlQDuplicados.GroupBy("A", "Emp_Id")
            ' The HAVING clause is appended through the GroupBy field text. The count covers every
            ' staged row, flagged or not, and the update then marks each still-unflagged row of a
            ' repeated code. With three rows of one code, all three are reported unless already
            ' flagged.
            SqlQDuplicados.GroupBy("A", "Cod_Articulo Having count(1) > 1")

            Dim SqlDuplicado As New TUpdate(_Transaccion.Conexion)
            SqlDuplicado.Table = Temp_PedidoCedi
            SqlDuplicado.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue("esta duplicado el artículo"), New TField("A", "Cod_Articulo"), " "), " "), " "))
            SqlDuplicado.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlDuplicado.From(New TFrom(SqlQDuplicados, "B"))
            SqlDuplicado.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            SqlDuplicado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SqlDuplicado.Where(New TField("A", "Cod_Articulo"), OperadoresFiltros.Igual, New TField("B", "Cod_Articulo"))
            If SqlDuplicado.Execute = False Then Throw New Exception(SqlDuplicado.MSG_Error)
            SqlDuplicado = Nothing

            Dim SqlQDup As New TQuery(_Transaccion.Conexion)
            SqlQDup.Selected(New TField("A", "Emp_Id"))
            SqlQDup.Selected(New TField("A", "Articulo_Id"))
            SqlQDup.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlQDup.GroupBy("A", "Emp_Id")
            ' Groups on the resolved Articulo_Id to catch different codes that end up as one
            ' article, such as a code and its equivalent, or two long codes that share their first
            ' 13 characters. Rows flagged by the previous step are skipped.
            SqlQDup.GroupBy("A", "Articulo_Id Having count(1) > 1")

            Dim SqlDuplicadoSup As New TUpdate(_Transaccion.Conexion)
            SqlDuplicadoSup.Table = Temp_PedidoCedi
            SqlDuplicadoSup.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue("esta duplicado el artículo"), New TConcat(New TField("A", "Cod_Articulo"), New TConcat(New TValue("por su equivalente, "), New TField("A", "Articulo_Id"), " "), " "), " "), " "), " "))
            SqlDuplicadoSup.From(New TFrom(Temp_PedidoCedi, "A"))
            SqlDuplicadoSup.From(New TFrom(SqlQDup, "B"))
            SqlDuplicadoSup.Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            SqlDuplicadoSup.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SqlDuplicadoSup.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If SqlDuplicadoSup.Execute = False Then Throw New Exception(SqlDuplicadoSup.MSG_Error)
            SqlDuplicadoSup = Nothing


            ' Returns every flagged row as Articulo (the resolved Articulo_Id) and
            ' Descripcion_Error. The "Error" table is added to _Data only when at least one row
            ' was flagged.
            Dim SqlErrorSinStock As New TQuery(_Transaccion.Conexion)
            SqlErrorSinStock.Selected(New TField("T", "Articulo_Id", "Articulo"))
            SqlErrorSinStock.Selected(New TField("T", "MsgError", "Descripcion_Error"))
            SqlErrorSinStock.From(New TFrom(Temp_PedidoCedi, "T"))
            SqlErrorSinStock.Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
            If SqlErrorSinStock.Open AndAlso SqlErrorSinStock.Data.Rows.Count > 0 Then
                SqlErrorSinStock.Data.TableName = "Error"
                _Data.Tables.Add(SqlErrorSinStock.Data)
            End If
            SqlErrorSinStock = Nothing

            ' The detail is built only when _Data holds no "Error" table. The test looks at _Data
            ' itself, so an "Error" table already there before this call also suppresses the
            ' detail.
            If _Data.Tables.Contains("Error") = False Then
                Dim Join7 As New TJoin(TTipoJoin.Left, "Articulo", "B")
                Join7.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join7.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Dim Join8 As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "F")
                Join8.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join8.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
                Join8.Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.BodegaCEDI))
                Join8.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                ' AxC is limited to active purchase records of Param.Sucursal and Param.Bodega,
                ' and AxB is joined through AxC's keys. An article without an active record
                ' therefore gets NULL for its local stock and rotation columns.
                Dim Join9 As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "AxC")
                Join9.Where(New TField("AxC", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join9.Where(New TField("AxC", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                Join9.Where(New TField("AxC", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
                Join9.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                Join9.Where(New TField("AxC", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(1))

                Dim Join10 As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB")
                Join10.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
                Join10.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxC", "Suc_Id"))
                Join10.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxC", "Bodega_Id"))
                Join10.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxC", "Articulo_Id"))

                Dim Join11 As New TJoin(TTipoJoin.Left, "Articulo_x_Proveedor_Agencia", "C")
                Join11.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join11.Where(New TField("C", "Prov_id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                Join11.Where(New TField("C", "Agencia_id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
                Join11.Where(New TField("C", "AxPA_Disponible"), OperadoresFiltros.Igual, New TValue(1))
                Join11.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Dim Join12 As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "AxS")
                Join12.Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Join12.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
                Join12.Where(New TField("AxS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                ' Both expressions are existence minus committed: Detalle_Existencia_Cedi reads
                ' the CEDI warehouse through alias F, and Detalle_Existencia reads the requesting
                ' warehouse through alias AxB.
                Dim ExisPCedi As New TExpOperation(New TField("F", "AxB_Existencia"), OperacionExp.Resta, New TField("F", "AxB_Comprometido"), "Detalle_Existencia_Cedi")
                Dim ExisP As New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.Resta, New TField("AxB", "AxB_Comprometido"), "Detalle_Existencia")

                Dim SqlSelect As New TQuery(_Transaccion.Conexion)
                SqlSelect.Clear()
                ' These constants give every detail row the same starting values: zero identifiers
                ' and counters, state "GU", the current time, and the transit flag passed in.
                SqlSelect.Selected(New TValue("0", "Emp_Id"))
                SqlSelect.Selected(New TValue("0", "Suc_Id"))
                SqlSelect.Selected(New TValue("0", "Pedido_Id"))
                SqlSelect.Selected(New TValue("GU", "Detalle_Estado"))
                SqlSelect.Selected(New TValue(Now, "Detalle_Fecha"))
                SqlSelect.Selected(New TValue(pTransito, "Detalle_Transito"))
                SqlSelect.Selected(New TValue("0", "SubPedido_Id"))
                SqlSelect.Selected(New TValue("0", "Detalle_Despachado"))
                SqlSelect.Selected(New TValue("0", "Detalle_Demanda"))
                SqlSelect.Selected(New TValue("0", "Pedidos_Especiales"))
                SqlSelect.Selected(New TValue("0", "Detalle_Despachado_Consig"))
                SqlSelect.Selected(New TValue("0", "Detalle_Despachado_Firme"))

                ' When the chains match, costs come from the CEDI branch's current cost; otherwise
                ' they come from the supplier-agency cost. The same value fills unit price, gross
                ' cost and net cost, while discount and tax stay at 0.
                If Param.Cadena = Tabla_Id Then
                    SqlSelect.Selected(New TField("AxS", "AxS_Costo_Actual", "Detalle_Precio_Unitario"))
                    SqlSelect.Selected(New TField("AxS", "AxS_Costo_Actual", "Detalle_Costo_Bruto"))
                Else
                    SqlSelect.Selected(New TField("C", "AxPA_Costo", "Detalle_Precio_Unitario"))
                    SqlSelect.Selected(New TField("C", "AxPA_Costo", "Detalle_Costo_Bruto"))
                End If

                SqlSelect.Selected(New TValue("0", "Detalle_Descuento"))

                If Param.Cadena = Tabla_Id Then
                    SqlSelect.Selected(New TField("AxS", "AxS_Costo_Actual", "Detalle_Costo_Neto"))
                Else
                    SqlSelect.Selected(New TField("C", "AxPA_Costo", "Detalle_Costo_Neto"))
                End If

                SqlSelect.Selected(New TValue("0", "Detalle_Impuesto"))
                SqlSelect.Selected(New TValue("0", "Sugerido_Original"))
                SqlSelect.Selected(New TValue("0", "Sugerido_Diferencia"))
                SqlSelect.Selected(New TValue("0", "Detalle_Id"))
                SqlSelect.Selected(New TField("A", "Articulo_Id")) 'Code
                SqlSelect.Selected(New TField("B", "Articulo_Nombre")) 'Nombre
                SqlSelect.Selected(New TField("A", "Cantidad", "Detalle_Cantidad")) 'Cantidad
                SqlSelect.Selected(New TField("B", "Articulo_Decimales"))
                SqlSelect.Selected(New TField("B", "Articulo_Codigo_Hijo"))
                SqlSelect.Selected(New TField("B", "Articulo_Codigo_Padre"))
                SqlSelect.Selected(New TValue("0", "Detalle_Sugerido"))
                SqlSelect.Selected(ExisP)

                ' Detalle_Existencia_Cedi holds real stock only with Verificar_Mayoreo; otherwise
                ' it is the constant 0 and the F join is not added.
                If Param.Verificar_Mayoreo = True Then
                    SqlSelect.Selected(ExisPCedi)
                Else
                    SqlSelect.Selected(New TValue("0", "Detalle_Existencia_Cedi"))
                End If

                SqlSelect.Selected(New TValue("0", "Detalle_PromedioVentaDiaria"))
                SqlSelect.Selected(New TField("AxC", "AxC_Rotacion_Dias", "Detalle_Rotacion_EnDias"))
                SqlSelect.Selected(New TField("AxC", "AxC_Rotacion_Minimo", "Detalle_Minimo_Existencia"))
                SqlSelect.Selected(New TField("AxC", "AxC_Rotacion_Maximo", "Detalle_Maximo_Existencia"))
                SqlSelect.Selected(New TField("AxC", "AxC_Cantidad_Minima", "Detalle_Cantidad_Minima"))
                SqlSelect.Selected(New TField("AxC", "AxC_Transito", "Detalle_Cant_Transito"))
                ' Every surviving row has a supplier-agency record because of the supplier check,
                ' so the packing factor is found for each of them.
                SqlSelect.Selected(New TField("C", "AxPA_Factor_Empaque", "Detalle_Factor_Unitario"))
                SqlSelect.Selected(New TValue(pComprometido, "Detalle_Comprometido"))
                If Param.Verificar_Mayoreo = True Then SqlSelect.Selected(ExisPCedi)

                SqlSelect.From(New TFrom(Temp_PedidoCedi, "A"))
                SqlSelect.From(Join7)
                SqlSelect.From(Join9)
                SqlSelect.From(Join10)
                SqlSelect.From(Join11)
                ' Joins 8 and 12 are added exactly in the cases where their aliases are selected,
                ' which keeps the FROM consistent with the SELECT list.
                If Param.Verificar_Mayoreo = True Then SqlSelect.From(Join8)
                If Param.Cadena = Tabla_Id Then SqlSelect.From(Join12)

                ' Every staged row carries Param.Empresa, so this filter keeps all rows, and none
                ' of them has a message because the error path was not taken.
                SqlSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If SqlSelect.Open AndAlso SqlSelect.Data.Rows.Count > 0 Then
                    If Param.Verificar_Mayoreo = True Then
                        For Each dr As DataRow In SqlSelect.Data.Rows
                            ' Adds to each row's CEDI availability the value
                            ' Devuelve_Existencias_Padre_Hijo returns for it. The method receives
                            ' the whole row, including the Articulo_Codigo_Hijo and
                            ' Articulo_Codigo_Padre columns selected above.
                            dr("Detalle_Existencia_Cedi") += Devuelve_Existencias_Padre_Hijo(Param, dr)
                        Next
                    End If
                    ' When the query returns no rows, neither "Detalle" nor "Error" is added, yet
                    ' the method still returns True.
                    SqlSelect.Data.TableName = "Detalle"
                    _Data.Tables.Add(SqlSelect.Data)
                End If
                SqlSelect = Nothing
            End If


            ' Drops the scratch table on success; the existence guard skips the drop if the table
            ' is already gone.
            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmdk As SqlCommand = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & Temp_PedidoCedi & "') Begin Drop Table " & Temp_PedidoCedi & " End ", cn)
                cmdk.Connection.Open()
                cmdk.ExecuteNonQuery()
            End Using

            Return True

        Catch ex As Exception
            ' The same guarded drop runs on failure, so the scratch table does not remain, and the
            ' guard skips the drop if the failure came before the table was created.
            Using cn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmdk As SqlCommand = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & Temp_PedidoCedi & "') Begin Drop Table " & Temp_PedidoCedi & " End ", cn)
                cmdk.Connection.Open()
                cmdk.ExecuteNonQuery()
            End Using
            ' The exception text is logged through Save_Msg and kept in _MsgError for the caller,
            ' and the False return marks a failure of the process rather than of individual rows.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
