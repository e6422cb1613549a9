' Validates a batch of article codes for a bulk inventory load against the company, branch and
' warehouse catalogs, then writes the validation failures or the stock levels as tables into
' _Data. A uniquely named physical work table holds the codes. The codes are mapped to their main
' article through equivalences and then pass through a chain of UPDATE checks. Each check touches
' only rows whose MsgError is still empty, so the first failure found for a row is the one
' reported. The two header methods update the Mov_Inventario_Encabezado row keyed by the Emp_Id,
' Suc_Id, Bodega_Id and Mov_Id in _Cols, so _Cols must be loaded before they are called.
Imports System.Data.SqlClient
Imports System.Text
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TMovimiento
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True whenever the run completes, even if codes failed validation; callers must look
    ''' for an "Errores" table in _Data. Returns False with _MsgError set only when an exception
    ''' occurs.
    ''' </summary>
    Public Function ValidaExcelMasivo(pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulos As String, pObtieneExistencia As Boolean) As Boolean
        ' Each call gets its own work table name from the first 8 characters of a new GUID (Mid is
        ' 1-based), so concurrent calls do not share rows.
        Dim strSufijoTablaFisica As String = Guid.NewGuid.ToString
        Dim strTablaWork As String = "Temp_AjusteInventario" & Mid(strSufijoTablaFisica, 1, 8)

        Try
            Using Conn = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' Linea is an identity seeded at 2, so the first inserted code is reported as
                    ' row 2, the second as row 3, and so on. MsgError is NOT NULL with default '',
                    ' and every later check treats '' as meaning "no error yet".
                    Dim comm As New SqlCommand("Create Table " & strTablaWork & " (Emp_Id smallint, Articulo_Id varchar(25), Equivalente_Id Varchar(25), MsgError Varchar(250) not null default '', Linea Int Identity(2,1))" &
                                               "Create NonClustered Index IX_" & strTablaWork & " On " & strTablaWork & " (Emp_Id, Articulo_Id)", Conn)

                    ' The table is created on its own connection from the connection string,
                    ' outside _Transaccion, so the other connections used below can see it.
                    comm.Connection.Open()
                    comm.ExecuteNonQuery()
                Catch ex As Exception
                    ' The wrapped exception reaches the outer Catch, which tries to drop the
                    ' table.
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Dim Str As New StringBuilder("")
            ' Both columns start with the loaded code. Equivalente_Id keeps that original code,
            ' while Articulo_Id may be overwritten by the equivalence step.
            Str.Append("Insert into " & strTablaWork & " (Emp_Id, Articulo_Id, Equivalente_Id) " &
                       " Select " & pEmp_Id.ToString & ", Id, Id " &
                       " From FN_Tabla(@pArticulos) ")

            Using Conn = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' The insert runs only if the work table exists in sys.objects.
                Dim comm As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & strTablaWork & "') Begin " & Str.ToString & "  End", Conn)
                ' Single quotes are removed from the list before FN_Tabla receives it as a
                ' parameter.
                comm.Parameters.AddWithValue("@pArticulos", pArticulos.Replace("'", ""))

                comm.Connection.Open()
                comm.ExecuteNonQuery()
            End Using


            'Obteniendo el código del artículo equivalente
            Dim jAExV As New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "B", True)
            ' Suppose the file lists "X" and Articulo_Equivalente maps Equivalente_Id "X" to
            ' Articulo_Id "Y". That row's Articulo_Id becomes "Y" while Equivalente_Id stays "X",
            ' so all later checks work on the main code.
            jAExV.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jAExV.Where(New TField("B", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                .SetValue("Articulo_Id", New TField("B", "Articulo_Id"))

                .From(New TFrom(strTablaWork, "A", True))
                .From(jAExV)

                ' No check has run yet, so every row still has an empty MsgError and this filter
                ' matches all rows.
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Validando si el artículo existe
            Dim jA As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            ' With a LEFT join, B.Emp_Id is NULL only when no Articulo row matches the company and
            ' code, which marks the code as nonexistent.
            jA.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jA.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                ' The nested TConcat calls build text such as "En la fila 4 el código del artículo
                ' Y no existe.", with Linea converted to a string.
                .SetValue("MsgError", New TConcat(New TValue("En la fila "),
                                                  New TConcat(New TConvertToString(New TField("Linea")),
                                                              New TConcat(New TValue(" el código del artículo "),
                                                                          New TConcat(New TField("A", "Articulo_Id"), New TValue(" no existe."), " "), " "), " "), " "))

                .From(New TFrom(strTablaWork, "A", True))
                .From(jA)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Validando si el artículo existe más de una vez en el archivo importado
            Dim SubSelect As New TQuery(_Transaccion.Conexion)
            SubSelect.Clear()
            SubSelect.Selected(New TField("Articulo_Id"))
            SubSelect.From(New TFrom(strTablaWork, "A", True))
            ' The having clause is appended to the GROUP BY text, so the subquery returns codes
            ' that appear more than once after equivalence mapping. For example, if row 2 holds
            ' "Y" and row 5 holds "X" (mapped to "Y"), both rows are flagged.
            SubSelect.GroupBy("A", "Articulo_Id having count(1)>1 ")

            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                .SetValue("MsgError", New TConcat(New TValue("En la fila "),
                                                  New TConcat(New TConvertToString(New TField("Linea")),
                                                              New TConcat(New TValue(" el código del artículo "),
                                                                          New TConcat(New TField("A", "Articulo_Id"), New TValue(" ó su equivalente se encuentra mas de una vez en el archivo."), " "), " "), " "), " "))

                .From(New TFrom(strTablaWork, "A", True))
                ' The subquery is joined as TMP. Rows already flagged as nonexistent keep their
                ' earlier message.
                .From(New TFrom(SubSelect, "TMP"))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Validando si el artículo es servicio externo
            Dim jAi As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            jAi.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jAi.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                .SetValue("MsgError", New TConcat(New TValue("En la fila "),
                                                  New TConcat(New TConvertToString(New TField("Linea")),
                                                              New TConcat(New TValue(" el código del artículo "),
                                                                          New TConcat(New TField("A", "Articulo_Id"), New TValue(" es de tipo servicio externo."), " "), " "), " "), " "))

                .From(New TFrom(strTablaWork, "A", True))
                .From(jAi)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(True))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Validando si el artículo pertenece a la sucursal
            Dim jAxS As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "B", True)
            jAxS.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The branch is fixed from pSuc_Id, not taken from the work table. A NULL B.Emp_Id
            ' below means the article is not registered for that branch.
            jAxS.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            jAxS.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                .SetValue("MsgError", New TConcat(New TValue("En la fila "),
                                                  New TConcat(New TConvertToString(New TField("Linea")),
                                                              New TConcat(New TValue(" el código del artículo "),
                                                                          New TConcat(New TField("A", "Articulo_Id"), New TValue(" no pertenece a la sucursal."), " "), " "), " "), " "))

                .From(New TFrom(strTablaWork, "A", True))
                .From(jAxS)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Validando si el artículo pertenece a la bodega
            Dim jAxB As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B", True)
            jAxB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jAxB.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' The same missing-row test applies to the specific branch and warehouse pair.
            jAxB.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            jAxB.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            With New TUpdate(_Transaccion.Conexion)
                .Table = strTablaWork
                .SetValue("MsgError", New TConcat(New TValue("En la fila "),
                                                  New TConcat(New TConvertToString(New TField("Linea")),
                                                              New TConcat(New TValue(" el código del artículo "),
                                                                          New TConcat(New TField("A", "Articulo_Id"), New TValue(" no pertenece a la bodega."), " "), " "), " "), " "))

                .From(New TFrom(strTablaWork, "A", True))
                .From(jAxB)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Gathers every row that received any message. If at least one exists, the rows are
            ' added to _Data as "Errores" and the existence step is skipped.
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Articulo_Id", "Articulo"))
                .Selected(New TField("A", "MsgError", "Descripcion_Error"))
                .From(New TFrom(strTablaWork, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                If .Open Then

                    If .RowCount > 0 Then
                        .Data.TableName = "Errores"
                        _Data.Tables.Add(.Data)
                        GoTo BorrarTablaFisica
                    End If
                Else
                    ' A failed Open is raised to the outer Catch, which drops the work table and
                    ' returns False.
                    Throw New Exception("Error al consultar los errores de validación.")
                End If
            End With


            If pObtieneExistencia Then
                'Devolviendo la tabla de existencia
                Dim jAxBObt As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B", True)
                jAxBObt.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                jAxBObt.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                jAxBObt.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
                jAxBObt.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                ' Control reaches this point only when no row failed validation, so every code
                ' passed the warehouse check and has an Articulo_x_Bodega row supplying
                ' AxB_Existencia.
                With New TQuery(_Transaccion.Conexion)
                    .Selected(New TField("A", "Articulo_Id"))
                    .Selected(New TField("B", "AxB_Existencia"))
                    .From(New TFrom(strTablaWork, "A", True))
                    .From(jAxBObt)
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

                    If .Open Then

                        ' With an empty input list, the query returns no rows and no "Existencia"
                        ' table is added.
                        If .RowCount > 0 Then
                            .Data.TableName = "Existencia"
                            _Data.Tables.Add(.Data)
                        End If
                    Else
                        Throw New Exception("Error al consultar la existencia.")
                    End If
                End With
            Else
                ' Without an existence request, control goes straight to cleanup.
                GoTo BorrarTablaFisica
            End If

' The error branch, the no-existence branch and normal completion all arrive here, so the work
' table is dropped on every successful path.
BorrarTablaFisica:

            Using Conn = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    Dim comm As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & strTablaWork & "') Begin Drop Table " & strTablaWork & " End ", Conn)

                    comm.Connection.Open()
                    comm.ExecuteNonQuery()
                Catch ex As Exception
                    ' If the drop fails, the wrapped exception goes to the outer Catch, which
                    ' attempts the same drop again before returning False.
                    Throw New Exception("Error al eliminar la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Return True

        Catch ex As Exception
            ' Cleanup on failure has no inner Try, so an exception raised while dropping the table
            ' here propagates to the caller instead of returning False.
            Using Conn = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim comm As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & strTablaWork & "') Begin Drop Table " & strTablaWork & " End ", Conn)

                comm.Connection.Open()
                comm.ExecuteNonQuery()
            End Using

            ' The message is logged under this method's name and kept in _MsgError for the caller.
            Metodos.Save_Msg(Me, ex.Message, "ValidaExcelMasivo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Mov_Estado_Interfaz to pEstado on the single header row matched by the four key values
    ''' in _Cols. A failed Execute logs MSG_Error under this method's name, while an exception is
    ''' logged with ex.Source as its location; both paths set _MsgError and return False.
    ''' </summary>
    Public Function Modificar_Estado_Interfaz(ByVal pEstado As String) As Boolean
        Try

            With New TUpdate(_Transaccion.Conexion)
                .Table = "Mov_Inventario_Encabezado"
                .SetValue("Mov_Estado_Interfaz", New TValue(pEstado))

                ' All four key columns are filtered, so stale or default values in _Cols would
                ' update no row, or a different one.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

                If .Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Modificar_Estado_Interfaz")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies Subtotal, Total and Precio_Total from _Cols onto the matching header row, so the
    ''' totals must already be computed in _Cols. Error handling follows the same pattern as
    ''' Modificar_Estado_Interfaz.
    ''' </summary>
    Public Function Modificar_Totales() As Boolean
        Try

            With New TUpdate(_Transaccion.Conexion)
                .Table = "Mov_Inventario_Encabezado"
                .SetValue("Mov_Subtotal", New TValue(_Cols.Subtotal))
                .SetValue("Mov_Total", New TValue(_Cols.Total))
                .SetValue("Mov_Precio_Total", New TValue(_Cols.Precio_Total))

                ' The header row is located by the same four-part key used in
                ' Modificar_Estado_Interfaz.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

                If .Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Modificar_Totales")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
