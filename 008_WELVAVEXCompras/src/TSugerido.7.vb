' Supports a purchase-suggestion table manager with stock lookups, temporary SQL tables built from
' an imported grid, article-activity checks and status reads and writes on Sugerido_Encabezado.
' Every query runs on the connection held by _Transaccion, filters by company through
' _Cols.Emp_ID, and reports failures through _MsgError. CreaBorraTablasTemporales is used in two
' calls. The first, with pBorrarTabla False, builds the header and detail tables and returns their
' names through the ByRef arguments. A later call with pBorrarTabla True takes those names and
' drops both tables. The two Verifica methods replace the tables in _Data with their result set.
Imports System.Text
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TSugerido
   Inherits TManagerTable

   ''' <summary>
   ''' Returns the stock still free (existence minus committed) for a suggestion row, converted to
   ''' other units through the article's unit factor. The parent and child parts are added together
   ''' when both codes are filled. Parent example: factor 12, existence 5, committed 1 gives 5*12 -
   ''' 1*12 = 48. Child example: factor 12, existence 30, committed 6 gives 30/12 - 6/12 = 2. A
   ''' missing article or warehouse row adds nothing, so the result can be 0.
   ''' </summary>
   Private Function Devuelve_Existencias_Padre_Hijo(ByVal pRow As System.Data.DataRow) As Double
      ' One query object is reused for up to four queries, so every query after the first must
      ' call Clear to drop the previous select, from and where clauses.
      Dim _Sql As TQuery = New TQuery(_Transaccion.Conexion)
      Dim _ExistxCantidad As Double = 0
      Dim _Factor_Unitario As Double = 0

      Try

         ' The parent stock is multiplied by the factor read from the parent article itself.
         If pRow("Articulo_Codigo_Padre").ToString <> "" Then

            _Sql.Selected(New TField("A", "Articulo_Factor_Unitario"))
            _Sql.From(New TFrom("Articulo", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            _Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Padre")))

            If _Sql.Open AndAlso _Sql.RowCount > 0 Then
               _Factor_Unitario = _Sql.Data.Rows(0).Item("Articulo_Factor_Unitario")
               _Sql.Clear()
               _Sql.Selected(New TField("A", "AxB_Existencia"))
               _Sql.Selected(New TField("A", "AxB_Comprometido"))
               _Sql.From(New TFrom("Articulo_X_Bodega", "A", True))
               _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
               ' The row's Cedi_id is used as the branch filter, so stock is read from the
               ' distribution-centre warehouse and not from the row's own branch.
               _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pRow("Cedi_id")))
               _Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pRow("Bodega_Id")))
               _Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Padre")))
               If _Sql.Open AndAlso _Sql.RowCount > 0 Then _ExistxCantidad += (_Sql.Data.Rows(0).Item("AxB_Existencia") * _Factor_Unitario) - (_Sql.Data.Rows(0).Item("AxB_Comprometido") * _Factor_Unitario)
            End If
         End If

         If pRow("Articulo_Codigo_Hijo").ToString <> "" Then
            ' Clear is needed here because _Sql may still hold the warehouse query of the parent
            ' branch.
            _Sql.Clear()
            _Sql.Selected(New TField("A", "Articulo_Factor_Unitario"))
            _Sql.From(New TFrom("Articulo", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            ' The factor comes from the row's Articulo_Id, while the stock comes from the child
            ' code. The child stock is then divided by that factor.
            _Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Id")))
            If _Sql.Open AndAlso _Sql.RowCount > 0 Then

               _Factor_Unitario = _Sql.Data.Rows(0).Item("Articulo_Factor_Unitario")
               _Sql.Clear()
               _Sql.Selected(New TField("A", "AxB_Existencia"))
               _Sql.Selected(New TField("A", "AxB_Comprometido"))
               _Sql.From(New TFrom("Articulo_X_Bodega", "A", True))
               _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
               _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pRow("Cedi_id")))
               _Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pRow("Bodega_Id")))
               _Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Hijo")))
               If _Sql.Open AndAlso _Sql.RowCount > 0 Then _ExistxCantidad += (_Sql.Data.Rows(0).Item("AxB_Existencia") / _Factor_Unitario) - (_Sql.Data.Rows(0).Item("AxB_Comprometido") / _Factor_Unitario)
            End If
         End If


         Return _ExistxCantidad
      Catch ex As Exception
         ' Any error is recorded and passed on to the caller, so it is not read as having no stock.
         _MsgError = ex.Message
         Throw
      End Try
   End Function

   ''' <summary>
   ''' In drop mode it only removes the tables named in pTabla and pTablaDetalle. In create mode it
   ''' gives them new names and loads pDataTable into the header table. It then adds company and
   ''' article columns, resolves equivalent codes, and unpivots each branch column into rows of the
   ''' detail table. Returns False with _MsgError set on failure.
   ''' </summary>
   Public Function CreaBorraTablasTemporales(ByVal pDataTable As System.Data.DataTable, ByRef pTabla As String, ByRef pTablaDetalle As String, ByVal pBorrarTabla As Boolean) As Boolean
      'Encabezado
      If pBorrarTabla Then
         Try
            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               ' The names are sent as parameters and wrapped with QuoteName inside dynamic SQL.
               ' The detail table is dropped before the header. A name that matches no object is
               ' skipped, and Nothing is sent as an empty string.
               Dim _Cmd As New SqlClient.SqlCommand("Declare @Sql nvarchar(300) If Exists(Select 1 From sys.objects Where Name = @TablaDetalle) Begin Set @Sql = N'Drop Table ' + QuoteName(@TablaDetalle) Exec(@Sql) End If Exists(Select 1 From sys.objects Where Name = @Tabla) Begin Set @Sql = N'Drop Table ' + QuoteName(@Tabla) Exec(@Sql) End", _Cnn)
               _Cmd.Parameters.AddWithValue("@TablaDetalle", If(pTablaDetalle, ""))
               _Cmd.Parameters.AddWithValue("@Tabla", If(pTabla, ""))

               _Cmd.Connection.Open()
               _Cmd.ExecuteNonQuery()
            End Using
            Return True
         Catch ex As Exception
            _MsgError = ex.Message
            Return False
         End Try
      Else
         Dim _Caracteres() As Char = {"("c, ")"c}
         Dim _Columnas(pDataTable.Columns.Count - 1) As String
         Dim _NombreTablaTemp As String = System.Guid.NewGuid.ToString
         ' The first 8 characters of a new GUID make the name unique, for example
         ' Temp_Sugerido1a2b3c4d with Temp_Sugerido1a2b3c4d_Detalle.
         Dim _TablaTemp = "Temp_Sugerido" & Mid(_NombreTablaTemp, 1, 8)
         Dim _TablaTempDetalle = _TablaTemp & "_Detalle"

         ' The ByRef outputs are set before any SQL runs, so the caller holds the names it needs
         ' for the later drop call.
         pTabla = _TablaTemp
         pTablaDetalle = _TablaTempDetalle

         Try
            Dim _ComplementoSQL As System.Text.StringBuilder

            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Try
                  Dim _ComplementoSQL1 As New StringBuilder("")

                  _ComplementoSQL1.Append("Create Table " & _TablaTemp & " (")
                  _ComplementoSQL1.Append("Cod_Articulo Varchar(50),")
                  ' Column 0 of the grid is the article code. Every later column is a branch whose
                  ' caption carries its id inside parentheses. A caption "Centro (5)" splits into
                  ' "Centro ", "5" and "", which gives column SUC_5. _Columnas(0) stays Nothing,
                  ' and the unpivot loop skips it.
                  For _Col As Integer = 1 To pDataTable.Columns.Count - 1
                     ' Any "]" in the id is doubled so the bracketed identifier stays valid.
                     _ComplementoSQL1.Append("[SUC_" & pDataTable.Columns(_Col).Caption.Split(_Caracteres)(1).Replace("]", "]]") & "] Varchar(25),")
                     _Columnas(_Col) = "SUC_" & pDataTable.Columns(_Col).Caption.Split(_Caracteres)(1)
                  Next
                  ' The identity column is placed last, so the grid's columns line up with
                  ' Cod_Articulo and the SUC_ columns in order.
                  _ComplementoSQL1.Append("Linea int IDENTITY(2,1),")
                  _ComplementoSQL1.Append(")")

                  Dim _Cmd As New SqlClient.SqlCommand(_ComplementoSQL1.ToString, _Cnn)

                  _Cmd.Connection.Open()
                  _Cmd.ExecuteNonQuery()
               Catch ex As Exception
                  Throw New Exception(ex.Message)
               End Try
            End Using

            ' The bulk copy opens its own connection from the connection string and waits at most
            ' 30 seconds. With no column mappings, source columns are matched by position, so
            ' pDataTable's column order must match the table just created.
            Using BCP As New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
               BCP.DestinationTableName = _TablaTemp
               BCP.BulkCopyTimeout = 30

               Try
                  BCP.WriteToServer(pDataTable)
               Catch ex As Exception
                  Throw New Exception(ex.Message)
               End Try
            End Using

            _ComplementoSQL = New System.Text.StringBuilder("")
            ' Emp_Id and Articulo_Id are added only after the bulk load, so they do not shift the
            ' positional column match.
            _ComplementoSQL.Append("Alter Table " & _TablaTemp & " add Emp_Id smallint ")
            _ComplementoSQL.Append("Alter Table " & _TablaTemp & " add Articulo_Id Varchar(50) ")

            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Dim _Cmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp & "') Begin " & _ComplementoSQL.ToString & "  End", _Cnn)

               _Cmd.Connection.Open()
               _Cmd.ExecuteNonQuery()
            End Using

            _ComplementoSQL.Clear()
            ' Articulo_Id starts as the imported code for every row.
            _ComplementoSQL.Append("Update " & _TablaTemp & " set Emp_Id = " & _Cols.Emp_ID & ", Articulo_Id = Cod_Articulo ")

            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Dim _Cmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp & "') Begin " & _ComplementoSQL.ToString & "  End", _Cnn)

               _Cmd.Connection.Open()
               _Cmd.ExecuteNonQuery()
            End Using

            ' Codes found as an Equivalente_Id are replaced by their main article. Codes with no
            ' match keep the imported value.
            Dim _Join1 As New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "B", True)
            _Join1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join1.Where(New TField("B", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("A", "Cod_Articulo"))

            With New TUpdate(_Transaccion.Conexion)
               .Table = _TablaTemp
               .SetValue("Articulo_Id", New TField("B", "Articulo_Id"))

               .From(New TFrom(_TablaTemp, "A", True))
               .From(_Join1)

               If Not .Execute Then
                  Throw New Exception(.MSG_Error)
               End If
            End With

            ' For provider type 3 the lookup is skipped, and _Cols.CEDI_Id keeps whatever value it
            ' already had.
            If _Cols.TipoProveedor <> 3 Then
               'Obtiene el CEDI menor
               With New TQuery(_Transaccion.Conexion)
                  ' Takes the lowest branch id flagged as a distribution centre, or 0 when the
                  ' company has none.
                  .Selected(New TIsNull(New TMin(New TField("S", "Suc_Id")), New TValue(0), "CEDI_Id"))

                  .From(New TFrom("Sucursal", "S", True))
                  .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                  .Where(New TField("S", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(1))

                  If .Open Then
                     If .RowCount > 0 Then _Cols.CEDI_Id = .Data.Rows(0).Item("CEDI_Id")
                  Else
                     Throw New Exception("Obtiene el CEDI menor: " & .MSG_Error)
                  End If
               End With
            End If

            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Try
                  Dim _ComplementoSQL2 As New StringBuilder("")

                  _ComplementoSQL2.Append("Create Table " & _TablaTempDetalle & " (")
                  ' Cantidad is Varchar(25) like the SUC_ columns, so quantities are copied as
                  ' text without conversion.
                  _ComplementoSQL2.Append("Linea int IDENTITY(1,1),")
                  _ComplementoSQL2.Append("Emp_Id Smallint,")
                  _ComplementoSQL2.Append("Suc_Id Smallint,")
                  _ComplementoSQL2.Append("Bodega_Id Smallint,")
                  _ComplementoSQL2.Append("CEDI_Id Smallint,")
                  _ComplementoSQL2.Append("Articulo_Id Varchar(50),")
                  _ComplementoSQL2.Append("Articulo_Codigo_Hijo Varchar(50),")
                  _ComplementoSQL2.Append("Articulo_Codigo_Padre Varchar(50),")
                  _ComplementoSQL2.Append("Cantidad Varchar(25),")
                  _ComplementoSQL2.Append(")")

                  Dim _Cmd As New SqlClient.SqlCommand(_ComplementoSQL2.ToString, _Cnn)

                  _Cmd.Connection.Open()
                  _Cmd.ExecuteNonQuery()
               Catch ex As Exception
                  Throw New Exception(ex.Message)
               End Try
            End Using

            ' One insert object and one query object are reused across all branch columns, each
            ' cleared per pass.
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            Dim _Query As New TQuery(_Transaccion.Conexion)

            ' Unpivots the grid by running one insert-select per branch column. The branch id
            ' comes from the column name (SUC_5 gives 5), with warehouse 0, the chosen CEDI, and
            ' empty parent and child codes. For example, 3 articles and 2 branches give 6 detail
            ' rows.
            For Each _columna As String In _Columnas
               If Not IsNothing(_columna) Then
                  With _Query

                     .Clear()
                     .Selected(New TField("A", "Emp_Id"))
                     .Selected(New TField("A", "Articulo_Id"))
                     .Selected(New TField("A", _columna, "Cantidad"))

                     .From(New TFrom(_TablaTemp, "A", True))

                     With _Insert
                        .Clear()
                        .Table = _TablaTempDetalle
                        .Into("Emp_Id", New TField("Emp_Id"))
                        .Into("Suc_Id", New TValue(_columna.Replace("SUC_", "")))
                        .Into("Bodega_Id", New TValue(0)) 'Por ahora solo hay 1 bodega (principal)
                        .Into("CEDI_Id", New TValue(_Cols.CEDI_Id))
                        .Into("Articulo_Id", New TField("Articulo_Id"))
                        .Into("Articulo_Codigo_Hijo", New TValue(""))
                        .Into("Articulo_Codigo_Padre", New TValue(""))
                        .Into("Cantidad", New TField("Cantidad"))

                        .From(New TFrom(_Query, "A"))

                        If Not .Execute() Then
                           Throw New Exception(.MSG_Error)
                        End If
                     End With

                  End With
               End If
            Next

            Return True
         Catch ex As Exception
            ' On any failure in create mode, both temporary tables are dropped if they exist, so
            ' no half-built table is left behind. An error during this drop is not caught here.
            Using _Cnn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Dim _Cmd As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempDetalle & "') Begin Drop Table " & _TablaTempDetalle & " End If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp & "') Begin Drop Table " & _TablaTemp & " End", _Cnn)

               _Cmd.Connection.Open()
               _Cmd.ExecuteNonQuery()
            End Using
            _MsgError = ex.Message
            Return False
         End Try
      End If

   End Function


   ''' <summary>
   ''' Reads each requested article with its active flag and the matching warehouse id for the given
   ''' branch and warehouse. The left join keeps articles that have no warehouse row and shows 0 for
   ''' them. On success the result becomes the only table in _Data.
   ''' </summary>
   Public Function VerificaArticuloActivoxBodega(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pBodegaId As Integer, ByVal pArticulos As String) As Boolean
      Try
         Dim _Join1 As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B", True)
         _Join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
         _Join1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
         _Join1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
         _Join1.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodegaId))

         With New TQuery(_Transaccion.Conexion)
            .Selected(New TField("A", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Activo"))
            .Selected(New TIsNull(New TField("B", "Bodega_Id"), New TValue(0)))

            .From(New TFrom("Articulo", "A", True))
            .From(_Join1)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            ' pArticulos is handed as is to TConjunto to build the IN list.
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))

            If .Open Then
               ' Clear runs before the add, so _Data holds only this result.
               Clear()
               _Data.Tables.Add(.Data)
               _MsgError = ""
               Return True
            Else
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Returns True only when the header for _Cols.Emp_ID and _Cols.Sugerido_ID exists with state
   ''' "AP". A missing header, any other state, or a failed query gives False. _MsgError is set only
   ''' when the query fails.
   ''' </summary>
   Public Function EstaAplicado() As Boolean
      Try
         With New TQuery(_Transaccion.Conexion)
            .Selected(New TField("A", "Sugerido_Estado"))

            .From(New TFrom("Sugerido_Encabezado", "A", True))
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            .Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))

            If .Open Then
               If .RowCount > 0 AndAlso .Data.Rows(0).Item("Sugerido_Estado") = "AP" Then
                  Return True
               End If
            Else
               _MsgError = .MSG_Error
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
      End Try

      Return False
   End Function

   ''' <summary>
   ''' Same check as the warehouse version, but with no warehouse join, so only the article's own
   ''' active flag is returned.
   ''' </summary>
   Public Function VerificaArticuloActivoCompra(ByVal pEmpId As Integer, ByVal pArticulos As String) As Boolean
      Try
         With New TQuery(_Transaccion.Conexion)
            .Selected(New TField("A", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Activo"))

            .From(New TFrom("Articulo", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))

            If .Open Then
               Clear()
               _Data.Tables.Add(.Data)
               _MsgError = ""
               Return True
            Else
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Writes _Cols.Estado to the header picked by company and suggestion id. Unlike the public
   ''' methods, a failure here is only stored in _MsgError and not logged through Save_Msg.
   ''' </summary>
   Private Function ModificarEstado() As Boolean
      Try
         With New TUpdate(_Transaccion.Conexion)
            .Table = "Sugerido_Encabezado"
            .SetValue("Sugerido_Estado", New TValue(_Cols.Estado))

            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            .Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_ID))

            If .Execute() Then
               Return True
            Else
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch ex As Exception
         _MsgError = ex.Message
         Return False
      End Try
   End Function

End Class
