' Validates a list of article codes loaded from an Excel sheet for a distribution run. When every
' row passes, it loads the article and branch data derived from those codes into the shared _Data
' DataSet. The incoming rows are bulk-copied into a uniquely named physical SQL table. A fixed
' sequence of set-based UPDATEs then writes a row-numbered message into MsgError for the first
' rule each row breaks. Failing rows come back as an "Errores" table; otherwise
' Cargar_Articulos_Excel and Cargar_Sucursales_Excel read the work table, which is dropped
' afterwards on both the success and the error path.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TDistribucion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Methods Carga Articulos-Existencias desde Excel"
    ''' <summary>
    ''' Returns True whenever the whole pipeline completes, even when rows fail validation, so
    ''' callers must look for an "Errores" table in _Data to tell a rejected file from an accepted
    ''' one. False means an exception occurred and its text is in _MsgError. pParam supplies the
    ''' company, branch and CEDI warehouse that the checks filter on.
    ''' </summary>
    Public Function Verifica_Articulos_Excel(ByVal pParam As ParamFilter, ByVal pDsArticulos As DataSet) As Boolean
        Dim CodPag As String = System.Guid.NewGuid.ToString() 'Codigo Unico 
        ' The first eight characters of a GUID are hex digits, so each call gets its own table
        ' name, for example Temp_Articulos_Distribucion_3f2a9c1e, and concurrent loads do not
        ' collide.
        Dim NombreTablaTemporal As String = "Temp_Articulos_Distribucion_" & Mid(CodPag, 1, 8)
        Dim queryStr As System.Text.StringBuilder
        Dim tableJoin, tableIngredActivos, tableArtxB, tableArtToArtEquiv, tableActivosVenta As TJoin
        Dim tabla As DataTable
        Dim articulosInventarioCicloSucursales As DataTable

        ' Everything after the name is built sits inside this Try so that any failure reaches the
        ' handler, which drops the work table.
        Try
            'creando tabla física temporal
            Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    Dim cmd As System.Data.SqlClient.SqlCommand
                    ' Linea is an identity starting at 2, so the first bulk-copied row is reported
                    ' as row 2, the next as row 3, and so on. Every error message quotes this
                    ' number.
                    cmd = New System.Data.SqlClient.SqlCommand("Create Table " & NombreTablaTemporal & " (Articulo_Id Varchar(150), Linea Int Identity(2,1))", conn)
                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            'copiando la información a la tabla temporal
            Using bulkCopy = New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = NombreTablaTemporal
                ' The copy must finish within 30 seconds; a timeout raises here and goes to the
                ' handler like any other failure.
                bulkCopy.BulkCopyTimeout = 30
                Try
                    ' With no column mappings, SqlBulkCopy matches columns by position, so the
                    ' first column of Tables(0) lands in Articulo_Id. Linea is generated by the
                    ' server.
                    bulkCopy.WriteToServer(pDsArticulos.Tables(0))
                Catch ex As Exception
                    Throw New Exception("Error al insertar los datos provenientes del archivo excel: " & ex.Message)
                End Try
            End Using

            'Alter Table a la tabla temporal
            queryStr = New System.Text.StringBuilder("")

            ' Adding a NOT NULL column with a default fills every row already loaded with
            ' pParam.Empresa. This is what lets the later joins on Emp_Id match the company's
            ' catalog tables.
            queryStr.Append("Alter Table " & NombreTablaTemporal & " add Emp_Id SmallInt not null default " & pParam.Empresa.ToString())
            queryStr.Append("Alter Table " & NombreTablaTemporal & " add MsgError Varchar(250) not null default '' ")
            ' The index keys match the (Emp_Id, Articulo_Id) joins used by the equivalence,
            ' article and warehouse lookups below.
            queryStr.Append("Create NonClustered Index IX_" & NombreTablaTemporal & " On " & NombreTablaTemporal & " (Emp_Id, Articulo_Id)")

            Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmd As System.Data.SqlClient.SqlCommand
                ' The three statements run as one batch, and only if the work table exists.
                cmd = New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal & "') Begin " & queryStr.ToString() & "  End", conn)
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using

            'Verifica que el articulo por columna de codigo articulo no esté en blancos ó nulos.
            Dim Upd_BlancosNulos As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            ' First check: rows with no code. It also sets those codes to an empty string, so
            ' later comparisons and the length test see '' instead of null.
            Upd_BlancosNulos.Table = NombreTablaTemporal
            Upd_BlancosNulos.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TValue(" debe indicar el artículo."), " "), " "))
            Upd_BlancosNulos.SetValue("Articulo_Id", New TValue(""))
            Upd_BlancosNulos.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TValue("NULL"))

            If Not Upd_BlancosNulos.Execute() Then
                Throw New Exception(Upd_BlancosNulos.MSG_Error)
            End If
            Upd_BlancosNulos = Nothing

            'Verifica que el articulo por columna de codigo articulo no esté en blancos.
            Dim Upd_Blancos As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Upd_Blancos.Table = NombreTablaTemporal
            Upd_Blancos.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TValue(" debe indicar el artículo."), " "), " "))
            Upd_Blancos.Where(New TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' This and every later step filter on MsgError = '', so a row keeps only the first
            ' message it receives. Here the filter stops rows already flagged as null, and now
            ' holding '', from being rewritten.
            Upd_Blancos.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            If Not Upd_Blancos.Execute() Then
                Throw New Exception(Upd_Blancos.MSG_Error)
            End If
            Upd_Blancos = Nothing

            Dim Upd_TamanoArticulo As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Upd_TamanoArticulo.Table = NombreTablaTemporal
            Upd_TamanoArticulo.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Articulo_Id"), New TValue(" excede los 25 caracteres."), " "), " "), " "), " "))
            ' The column accepts up to 150 characters, so longer codes load successfully and are
            ' caught here. For example, a 30-character code in row 7 gets "En la fila 7 el código
            ' del artículo … excede los 25 caracteres."
            Upd_TamanoArticulo.Where(New TField("Len(Articulo_Id)"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New TValue(25))
            Upd_TamanoArticulo.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            If Not Upd_TamanoArticulo.Execute() Then
                Throw New Exception(Upd_TamanoArticulo.MSG_Error)
            End If
            Upd_TamanoArticulo = Nothing

            ' The inner join keeps only rows whose code is registered as an Equivalente_Id for the
            ' same company.
            tableArtToArtEquiv = New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "AE", True)

            tableArtToArtEquiv.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AE", "Emp_Id"))
            tableArtToArtEquiv.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AE", "Equivalente_Id"))


            ' Equivalent codes are replaced by their main article code before the duplicate,
            ' existence and stock checks, so those checks work on main codes. As a result, a file
            ' listing both a main code and one of its equivalents has that code twice and both
            ' rows are reported as duplicates. Messages show the replaced code.
            Dim Update_Articulo_Id_Si_Es_Equivalente As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Update_Articulo_Id_Si_Es_Equivalente.Table = NombreTablaTemporal
            Update_Articulo_Id_Si_Es_Equivalente.SetValue("Articulo_Id", New TField("AE", "Articulo_Id"))
            Update_Articulo_Id_Si_Es_Equivalente.From(New TFrom(NombreTablaTemporal, "A", True))
            Update_Articulo_Id_Si_Es_Equivalente.From(tableArtToArtEquiv)
            Update_Articulo_Id_Si_Es_Equivalente.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            If Not Update_Articulo_Id_Si_Es_Equivalente.Execute() Then
                Throw New Exception(Update_Articulo_Id_Si_Es_Equivalente.MSG_Error)
            End If
            Update_Articulo_Id_Si_Es_Equivalente = Nothing

            'Revisa si el articulo no esta repetido en columna articulo_id
            Dim queryDuplicados = New TQuery(_Transaccion.Conexion)
            queryDuplicados.Clear()
            queryDuplicados.Selected(New TField("Articulo_Id"))
            queryDuplicados.From(New TFrom(NombreTablaTemporal, "A", True))
            ' The HAVING clause is passed inside the GROUP BY field text so the subquery returns
            ' only repeated codes.
            queryDuplicados.GroupBy("A", "Articulo_Id having count(1)>1 ")

            Dim Upd_Duplicados = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Upd_Duplicados.Table = NombreTablaTemporal
            Upd_Duplicados.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" ó su equivalente se encuentra mas de una vez en el archivo."), " "), " "), " "), " "))
            Upd_Duplicados.From(New TFrom(NombreTablaTemporal, "A", True))
            Upd_Duplicados.From(New TFrom(queryDuplicados, "TMP"))
            Upd_Duplicados.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' Every occurrence of a repeated code is flagged. For example, a code present in rows
            ' 3 and 9 gives both rows the duplicate message.
            Upd_Duplicados.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
            If Not Upd_Duplicados.Execute() Then
                Throw New Exception(Upd_Duplicados.MSG_Error)
            End If

            Upd_Duplicados = Nothing


            'Verifica el articulo si existe en tabla Articulo
            tableJoin = New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            tableJoin.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tableJoin.Where(New TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim Update_Articulo As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Update_Articulo.Table = NombreTablaTemporal
            Update_Articulo.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no existe."), " "), " "), " "), " "))
            Update_Articulo.From(New TFrom(NombreTablaTemporal, "A", True))
            Update_Articulo.From(tableJoin)
            Update_Articulo.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' A null B.Emp_Id means no Articulo row exists for this company and code.
            Update_Articulo.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New TValue("NULL"))
            If Not Update_Articulo.Execute() Then
                Throw New Exception(Update_Articulo.MSG_Error)
            End If

            Update_Articulo = Nothing

            'Verifica que el articulo no sea suelto
            tableIngredActivos = New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            tableIngredActivos.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tableIngredActivos.Where(New TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim Update_ArticuloSuelto As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Update_ArticuloSuelto.Table = NombreTablaTemporal
            Update_ArticuloSuelto.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no debe ser suelto."), " "), " "), " "), " "))
            Update_ArticuloSuelto.From(New TFrom(NombreTablaTemporal, "A", True))
            Update_ArticuloSuelto.From(tableIngredActivos)
            Update_ArticuloSuelto.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' Articles that carry a non-empty parent code are rejected with the "no debe ser
            ' suelto" message.
            Update_ArticuloSuelto.Where(New TField("B", "Articulo_Codigo_Padre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New TValue(""))

            If Not Update_ArticuloSuelto.Execute() Then
                Throw New Exception(Update_ArticuloSuelto.MSG_Error)
            End If

            Update_ArticuloSuelto = Nothing

            'Verifica Articulo-Bodega
            tableArtxB = New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
            tableArtxB.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            tableArtxB.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))
            tableArtxB.Where(New TField("AxB", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            tableArtxB.Where(New TField("AxB", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            tableArtxB.Where(New TField("AxB", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))

            Dim Update_ArticulosxB As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Update_ArticulosxB.Table = NombreTablaTemporal
            Update_ArticulosxB.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no esta ligado a la bodega del CEDI."), " "), " "), " "), " "))
            Update_ArticulosxB.From(New TFrom(NombreTablaTemporal, "A", True))
            Update_ArticulosxB.From(tableArtxB)
            Update_ArticulosxB.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' A null AxB.Emp_Id means the article has no row for the CEDI warehouse.
            Update_ArticulosxB.Where(New TField("AxB", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New TValue("NULL"))

            If Not Update_ArticulosxB.Execute() Then
                Throw New Exception(Update_ArticulosxB.MSG_Error)
            End If

            Update_ArticulosxB = Nothing

            'Verifica Articulo-Sucursal
            tableActivosVenta = New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            tableActivosVenta.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            tableActivosVenta.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            tableActivosVenta.Where(New TField("AxS", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            tableActivosVenta.Where(New TField("AxS", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

            Dim Update_ArticulosxS As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Update_ArticulosxS.Table = NombreTablaTemporal
            Update_ArticulosxS.SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString((New TField("Linea"))), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no esta activo para la venta."), " "), " "), " "), " "))
            Update_ArticulosxS.From(New TFrom(NombreTablaTemporal, "A", True))
            Update_ArticulosxS.From(tableActivosVenta)
            Update_ArticulosxS.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(""))
            ' Rows whose branch record has AxS_Activo_Venta set to false are rejected.
            Update_ArticulosxS.Where(New TField("AxS", "AxS_Activo_Venta"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(False))

            If Not Update_ArticulosxS.Execute() Then
                Throw New Exception(Update_ArticulosxS.MSG_Error)
            End If

            Update_ArticulosxS = Nothing

            ' Collects every flagged row, exposing the code as Articulo and the message as
            ' Descripcion_Error.
            Dim queryErrorData = New TQuery(_Transaccion.Conexion)
            queryErrorData.Selected(New TField("A", "Articulo_Id", "Articulo"))
            queryErrorData.Selected(New TField("A", "MsgError", "Descripcion_Error"))
            queryErrorData.From(New TFrom(NombreTablaTemporal, "A", True))
            queryErrorData.Where(New TField("MsgError"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New TValue(""))

            If Not queryErrorData.Open() Then
                Throw New Exception(queryErrorData.MSG_Error)
            End If
            ' If any row failed, the error table is handed to the caller through _Data and nothing
            ' is loaded. The function still returns True.
            If queryErrorData.RowCount > 0 Then
                queryErrorData.Data.TableName = "Errores"
                _Data.Tables.Add(queryErrorData.Data)
            Else
                queryErrorData = Nothing

                tabla = Nothing
                ' Cargar_Articulos_Excel reads the work table by name, so it must run before the
                ' drop below. A Nothing or empty result is not added to _Data.
                tabla = Cargar_Articulos_Excel(NombreTablaTemporal, pParam)

                If Not IsNothing(tabla) AndAlso tabla.Rows.Count > 0 Then
                    _Data.Tables.Add(tabla)
                End If

                articulosInventarioCicloSucursales = Nothing
                ' Cargar_Sucursales_Excel also reads the work table by name, and it is added to
                ' _Data under the same condition.
                articulosInventarioCicloSucursales = Cargar_Sucursales_Excel(NombreTablaTemporal, pParam)
                If Not IsNothing(articulosInventarioCicloSucursales) AndAlso articulosInventarioCicloSucursales.Rows.Count > 0 Then
                    _Data.Tables.Add(articulosInventarioCicloSucursales)
                End If
            End If

            'Eliminar tabla temporal
            Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' Success-path cleanup. If the drop fails, the exception is caught by the
                    ' outer handler, which tries the drop again and then returns False.
                    Dim cmd = New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal & "') Begin Drop Table " & NombreTablaTemporal & " End ", conn)
                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error al eliminar la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Return True
        Catch ex As Exception
            ' Error-path cleanup. The existence test lets it run even when the failure happened
            ' before the table was created. This drop is not wrapped in a Try, so an error here
            ' leaves the function as an exception rather than a False result.
            Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim cmd = New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal & "') Begin Drop Table " & NombreTablaTemporal & " End ", conn)
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using

            ' Tables already added to _Data before the failure, such as "Errores", stay there. The
            ' message is logged and kept in _MsgError for the caller.
            Save_Msg(Me, ex.Message, "Verifica_Articulos_Excel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
