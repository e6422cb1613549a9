' Part of the inventory-count class: it saves counted quantities for a count's detail lines,
' checks whether a count header exists, looks up a scanned article's pending detail line, and
' applies a count by posting adjustment movements and closing its header. Methods share the header
' key in _Cols, the detail key in _ColsDetalle, the loaded rows in _Data and the connection and
' transaction in _Transaccion. Each public method reports failure by returning False, storing the
' text in _MsgError and, in most paths, logging it through Save_Msg. Aplicar wraps all its writes
' in one transaction; Guardar_Cambios_Detalle opens none of its own.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits TManagerTable

#Region "Propiedades"

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Saves edited detail rows from _Data.Tables(0) in five steps: it creates a uniquely named
    ''' work table, bulk-loads the rows into it, updates inv_conteo_detalle by joining on the full
    ''' line key, drops the work table, then rebuilds the lot detail. Returns True only if every
    ''' step succeeds; on any exception it logs, keeps the message in _MsgError and tries to drop
    ''' the work table.
    ''' </summary>
    Public Function Guardar_Cambios_Detalle(ByVal pUsuarioId As Integer) As Boolean

        ' The first 8 characters of a new GUID string, which are hexadecimal digits, make the
        ' work-table name unique per call, so concurrent saves do not share a table.
        Dim _Guid_Str As String = Guid.NewGuid.ToString

        ' Gives "Temp_Conteo" followed by 8 hex characters, a 19-character name. It is a regular
        ' table, not a #temp table, so that the bulk copy and the update can see it, even though
        ' they run on other connections.
        Dim NombreTablaTemporal_Base As String = "Temp_Conteo" & Mid$(_Guid_Str, 1, 8)
        ' Same value as the table name; the index created below is named "IX_" plus this string.
        Dim NombreIndexTablaTemporal_Base As String = "Temp_Conteo" & Mid$(_Guid_Str, 1, 8)

        Try
            'Crear tabla a Bulkear

            Dim _Update As New TUpdate(_Transaccion.Conexion) 'Instancia a Update
            ' Reused later for the drop command, so it is declared outside both Using blocks.
            Dim SqlComm As SqlCommand 'Declaramos SqlComand Que va a recibir el create table de la tabla Temporal
            'Creamos la Tabla Temporal
            'Creamos conexion a la tabla Temporal
            Using sqlConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' The batch first drops any leftover table with the same name and then creates it
                ' along with an index on the six join columns used by the update below.
                Try
                    'Creamos el SqlComand Con el codigo de creacion de la tabla
                    SqlComm = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal_Base & "') Begin " &
                                             "Drop Table " & NombreTablaTemporal_Base &
                                             " End Create Table " & NombreTablaTemporal_Base & " (" &
                                             "Emp_Id SmallInt, " &
                                             "Suc_Id SmallInt, " &
                                             "Bodega_Id SmallInt, " &
                                             "Tipo SmallInt, " &
                                             "Conteo_Id Int, " &
                                             "Articulo_Id Varchar(25), " &
                                             "Conteo Decimal(12,4), " &
                                             "Estado Varchar(2)" &
                                             ") " &
                                             "Create NonClustered Index IX_" & NombreIndexTablaTemporal_Base & " On " &
                                             NombreTablaTemporal_Base & " (Emp_Id, Suc_Id,Bodega_Id,Tipo,Conteo_Id, Articulo_Id)",
                                             sqlConn)
                    ' Runs on its own short-lived connection from the same connection string, not
                    ' on _Transaccion's connection, so the table exists before the bulk copy
                    ' connects.
                    SqlComm.Connection.Open() 'Abrimos la Conexion
                    SqlComm.ExecuteNonQuery() 'Ejecutamos el SqlComand
                Catch ex As Exception
                    ' Rethrows with only the message; the outer Catch then logs it and attempts
                    ' the drop.
                    Throw New Exception(ex.Message)
                End Try
            End Using

            'Creamos instancia al Bulkcopy
            Using BulkCopy As New SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                ' With no column mappings, SqlBulkCopy matches columns by position, so
                ' _Data.Tables(0) must list Emp_Id, Suc_Id, Bodega_Id, Tipo, Conteo_Id,
                ' Articulo_Id, Conteo and Estado in that order, with compatible types.
                BulkCopy.DestinationTableName = NombreTablaTemporal_Base 'Tabla de Destino
                ' Seconds allowed for the whole write; a larger batch that exceeds it raises an
                ' exception and the save returns False.
                BulkCopy.BulkCopyTimeout = 30 'Tiempo limite
                Try
                    'Escribimos todos los datos a bulkear en la tabla de destino
                    BulkCopy.WriteToServer(_Data.Tables(0))
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using

            'Creamos el Join entre la tabla temporal a bulkear y la tabla de valor
            Dim _JoinTemporal As TJoin

            ' Alias B is the work table; A is inv_conteo_detalle, declared by the From call in the
            ' update below.
            _JoinTemporal = New TJoin(TTipoJoin.Inner, NombreTablaTemporal_Base, "B", True)
            _JoinTemporal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _JoinTemporal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _JoinTemporal.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            _JoinTemporal.Where(New TField("A", "Conteo_Id"), OperadoresFiltros.Igual, New TField("B", "Conteo_Id"))
            ' The detail column Conteo_Tipo pairs with the work table's Tipo column; the other
            ' five key columns share names on both sides.
            _JoinTemporal.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TField("B", "Tipo"))
            _JoinTemporal.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            'Hacemos el update entre la tabla de valores y la tabla temporal a bulkear
            With _Update
                ' Only detail lines that match a work-table row on all six key columns are
                ' changed; lines with no bulk-loaded counterpart keep their values.
                .Table = "inv_conteo_detalle"
                .SetValue("Detalle_Existencia_Conteo", New TField("B", "Conteo"))
                .SetValue("Detalle_Estado", New TField("B", "Estado"))

                ' The target table is added first and the join second, giving an update of A
                ' inner-joined to B.
                .From(New TFrom("inv_conteo_detalle", "A", True))
                .From(_JoinTemporal)

                ' A failed update throws, so the catch path still drops the work table.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            'Borramos la tabla temporal
            'Creamos conexion a la tabla Temporal
            Using sqlConnd As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    'Creamos el SqlComand Con el codigo para borrar la tabla Temporal
                    SqlComm = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal_Base & "') Begin " &
                                             "Drop Table " & NombreTablaTemporal_Base &
                                             " End",
                                             sqlConnd)
                    SqlComm.Connection.Open() 'Abrimos la Conexion
                    SqlComm.ExecuteNonQuery() 'Ejecutamos el SqlComand
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using

            'Nos posicionamos en el primer row
            With _Data.Tables(0).Rows(0)
                ' Reads the header key from the first bulk-loaded row, so every row in _Data is
                ' expected to belong to the same count. With an empty table, Rows(0) throws and
                ' the method returns False after the update has changed nothing.
                _Cols.Emp_id = .Item("Emp_id")
                _Cols.Suc_id = .Item("Suc_id")
                _Cols.Bodega_id = .Item("Bodega_id")
                _Cols.Tipo = .Item("Tipo")
                _Cols.Conteo_id = .Item("Conteo_id")
            End With

            'Procesamos el detalle
            If Eliminar_Conteo_Detalle_Lote("") Then
                ' Runs only after the delete succeeds, so the lot detail is replaced instead of
                ' being added on top of existing lines.
                If Not Insertar_Conteo_Detalle_Lote(pUsuarioId) Then
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_MsgError)
            End If
            ' A failed delete or insert of the lot detail makes this function return False.
            Return True
        Catch ex As Exception
            ' Logging and _MsgError are set before cleanup, so a failure while dropping the table
            ' cannot replace the original message.
            Save_Msg(Me, ex.Message, "Guardar_Cambios_Detalle")
            _MsgError = ex.Message
            ' The cleanup drop swallows its own errors; the table may not exist yet if creation
            ' was the step that failed.
            Try
                Using sqlConnc As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    Dim SqlCommDrop As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & NombreTablaTemporal_Base & "') Begin " &
                                                      "Drop Table " & NombreTablaTemporal_Base &
                                                      " End",
                                                      sqlConnc)
                    sqlConnc.Open()
                    SqlCommDrop.ExecuteNonQuery()
                End Using
            Catch
            End Try
            ' Callers read _MsgError for the reason.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when a header row exists for the five-part key in _Cols. False covers both "not found"
    ''' and query failure; only the failure paths write _MsgError, so the "not found" path leaves
    ''' any earlier message unchanged.
    ''' </summary>
    Public Function Existe() As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            ' Selects the constant 1 because only the row count matters.
            oQuery.Selected(New TValue(1))
            oQuery.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            oQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            oQuery.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            oQuery.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            oQuery.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

            ' Open returns False when the query itself fails, which is different from finding no
            ' rows.
            If oQuery.Open Then

                If oQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Save_Msg(Me, oQuery.MSG_Error, "Existe")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like Existe, but also requires the header's Conteo_Estado to be "GU", the state that Aplicar
    ''' checks and changes to "AP".
    ''' </summary>
    Public Function Existe_Sin_Aplicar() As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TValue(1))
            oQuery.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            oQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            oQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            oQuery.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            oQuery.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            oQuery.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))

            oQuery.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            ' The repeated Conteo_id condition above has no effect on the result, because both
            ' compare the same column with the same value.
            oQuery.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

            If oQuery.Open Then

                If oQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Save_Msg(Me, oQuery.MSG_Error, "Existe")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the detail line of the current count for a scanned article. It replaces
    ''' _ColsDetalle.Articulo_id with the result of Determina_Equivalente, then reads the article
    ''' info and the line. On success it replaces _Data with the result and loads it into
    ''' _ColsDetalle; with no match it resets _ColsDetalle and leaves _Data untouched.
    ''' </summary>
    Public Function Scaneo() As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            Dim oColsA As New TArticulo(_Transaccion.Conexion)
            ' The code is swapped before the query, so a code that Determina_Equivalente maps to
            ' another article finds that article's line.
            _ColsDetalle.Articulo_id = oColsA.Determina_Equivalente(_ColsDetalle.Emp_id, _ColsDetalle.Articulo_id)

            oQuery.Selected(New TField("A", "Emp_id"))
            oQuery.Selected(New TField("A", "Suc_id"))
            oQuery.Selected(New TField("A", "Bodega_id"))
            oQuery.Selected(New TField("A", "Conteo_id"))
            oQuery.Selected(New TField("A", "Articulo_id"))
            oQuery.Selected(New TField("B", "Articulo_Nombre"))
            oQuery.Selected(New TField("A", "Detalle_Existencia_Inicio"))
            oQuery.Selected(New TField("A", "Detalle_Existencia_Conteo"))
            oQuery.Selected(New TField("A", "Detalle_Existencia_Final"))
            oQuery.Selected(New TField("A", "Detalle_Estado"))
            oQuery.Selected(New TField("A", "Mov_id"))
            oQuery.Selected(New TField("B", "Articulo_Decimales"))
            oQuery.Selected(New TField("B", "Articulo_Aplica_Lote"))

            ' Two sources without a join clause; the Where conditions below on Emp_id and
            ' Articulo_id between A and B make this an inner join.
            oQuery.From(New TFrom("Articulo_Info", "B", True))
            oQuery.From(New TFrom("INV_Conteo_Detalle", "A", True))

            oQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Emp_id))
            oQuery.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Articulo_id))


            ' Ties the detail to the article row filtered above, so at most the lines of that one
            ' article are returned.
            oQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            oQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Suc_id))
            oQuery.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Bodega_id))
            oQuery.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Tipo))
            oQuery.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_ColsDetalle.Conteo_id))
            oQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            ' Only lines still in "GU" state are returned; lines in any other Detalle_Estado make
            ' the scan report no data.
            oQuery.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    ' Clear runs only after a successful, non-empty query, so a failed or empty
                    ' scan keeps the previously loaded data.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(oQuery.Data)
                    Record_Load_Detalle()
                    Return True
                Else
                    ' Marks end of data and sets a "No hay datos" message, returning False just
                    ' like a query error.
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resets the detail columns, including the equivalent article id set above.
                    _ColsDetalle.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, oQuery.MSG_Error, "Scaneo")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the query succeeds and no detail line of the count in _Cols remains in "GU"
    ''' state; a query error returns False. Without a Try block, exceptions go to the caller.
    ''' </summary>
    Private Function Verificar_Detalle_Aplicado() As Boolean
        Dim blRetorno As Boolean = True

        Dim oQuery As New TQuery(_Transaccion.Conexion)

        oQuery.Selected(New TField("Articulo_Id"))
        oQuery.From(New TFrom("Inv_Conteo_Detalle", True))
        oQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        oQuery.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        oQuery.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
        oQuery.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        oQuery.Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
        ' Any single "GU" line is enough to make the result False.
        oQuery.Where(New TField("Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

        If oQuery.Open Then
            If oQuery.RowCount > 0 Then
                blRetorno = False
            End If
        Else
            Save_Msg(Me, oQuery.MSG_Error, "Verificar_Detalle_Aplicado")
            _MsgError = oQuery.MSG_Error
            blRetorno = False
        End If

        Return blRetorno
    End Function

    ''' <summary>
    ''' Applies a count inside one transaction. It checks the header is still present and not yet
    ''' applied, loads company parameters and currency, updates the detail, creates entry and exit
    ''' movements plus lot redistribution, then marks the header "AP" with both movement ids. On
    ''' success _MsgError holds an "OK=" summary; on failure everything is rolled back.
    ''' </summary>
    Public Function Aplicar() As Boolean
        ' The "deleted by another user" message uses this copy, taken before ListConteo runs.
        Dim TempConteoId As Integer = _Cols.Conteo_id
        Dim TempEntMovId As Integer = 0
        Dim TempSalMovId As Integer = 0

        Dim TempConteoEstado As String = String.Empty

        Dim oParamEmpresa As New TParametrosEmpresa(_Transaccion.Conexion)

        '---------------- Datos de las Tablas Temporales ---------------------
        Dim NombreTablaTemporalEntrada As String = String.Empty
        Dim NombreTablaTemporalSalida As String = String.Empty
        Dim NombreTablaTemporalLote As String = String.Empty

        Try
            ' Everything up to Commit, including the state re-check, runs in this transaction, and
            ' every failure below reaches RollBack.
            _Transaccion.BeginTransaction()

            'Primero Verificamos que el Conteo no haya sido eliminado
            If ListConteo(TempConteoEstado) Then
                ' Another session may have applied the count since it was loaded; applying again
                ' would post duplicate movements.
                If TempConteoEstado = "AP" Then
                    Throw New Exception("El Conteo de Productos " & _Cols.Conteo_id & " fue aplicado por otro usuario.")
                End If
            Else
                ' ListConteo returning False is treated as the count no longer existing.
                Throw New Exception("El Conteo de Productos " & TempConteoId & " fue eliminado por otro usuario.")
            End If

            'Obtemos los parametros del Inventario Por Empresa
            If Not oParamEmpresa.Load(_Cols.Emp_id) Then
                Throw New Exception(oParamEmpresa.MSG_Error)
            End If

            ' Loads _Moneda_Tipo_Cambio, which the following apply steps work with.
            Cargar_Moneda()

            ' A rate of 0 is replaced by 1, the neutral factor, before any movement is built.
            If _Moneda_Tipo_Cambio.Col.Monto = 0 Then
                _Moneda_Tipo_Cambio.Col.Monto = 1
            End If

            ' Each step passes its failure in _MsgError, which is raised so the catch block rolls
            ' back.
            If Not Aplicar_Modifica_Detalle_Aplicar() Then
                Throw New Exception(_MsgError)
            End If

            ' Fills TempEntMovId and the work-table name by reference; a movement id of 0 later
            ' means no entry was created.
            If Not Aplicar_Insertar_Movimiento_Entrada(TempEntMovId, oParamEmpresa.Param.Movimiento_Entrada, NombreTablaTemporalEntrada) Then
                Throw New Exception(_MsgError)
            End If

            ' Exit movement comes next; the lot redistribution after it receives both movement
            ' ids, so it must run last.
            If Not Aplicar_Insertar_Movimiento_Salida(TempSalMovId, oParamEmpresa.Param.Movimiento_Salida, NombreTablaTemporalSalida) Then
                Throw New Exception(_MsgError)
            End If

            'Si Aplica Lote Insertamos los registros de etiquetas en el movimiento
            If Not Aplicar_Insertar_Movimiento_Lote_Redistribucion(TempEntMovId, TempSalMovId, NombreTablaTemporalLote) Then
                Throw New Exception(_MsgError)
            End If

            ' Closes the header only after all movements exist, so the two movement ids can be
            ' stored on it.
            Dim _Update As New TUpdate(_Transaccion.Conexion)

            With _Update
                .Table = "INV_Conteo_Encabezado"
                .SetValue("Conteo_Estado", New TValue("AP"))
                .SetValue("Conteo_Fecha_Aplica", New TValue(Now))
                .SetValue("Conteo_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
                .SetValue("Mov_Id_Entrada", New TValue(TempEntMovId))
                .SetValue("Mov_Id_Salida", New TValue(TempSalMovId))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                ' The "GU" condition limits the change to headers not yet applied.
                .Where(New TField("Conteo_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

                ' Builds the result text from which movements were created. For example, exit 15
                ' and entry 0 takes the exit-only branch. The "OK=" prefix marks success text
                ' placed in _MsgError.
                If (TempSalMovId = 0) And (TempEntMovId = 0) Then
                    _MsgError = "OK=Se aplicó correctamente el Conteo por Toma Física pero no se encontraron Diferencias"
                ElseIf (TempSalMovId <> 0) And (TempEntMovId <> 0) Then
                    _MsgError = "OK=Se aplicó correctamente el Conteo por Toma Física y se generó ajuste por: " & vbCr
                    _MsgError &= "Salida de Inventario número " & TempSalMovId & vbCr
                    _MsgError &= ", Entrada de Inventario número " & TempEntMovId
                ElseIf (TempSalMovId <> 0) Then
                    _MsgError = "OK=Se aplicó correctamente el Conteo por Toma Física y se generó ajuste por: " & vbCr
                    _MsgError &= "Salida de Inventario número " & TempSalMovId & vbCr
                ElseIf (TempEntMovId <> 0) Then
                    _MsgError = "OK=Se aplicó correctamente el Conteo por Toma Física y se generó ajuste por: " & vbCr
                    _MsgError &= "Entrada de Inventario número " & TempEntMovId
                End If
            End With

            ' Commit comes before the work tables are dropped, so the cleanup is not part of the
            ' committed work.
            _Transaccion.Commit()

            ' An empty name means that step created no work table, so there is nothing to drop.
            If NombreTablaTemporalEntrada <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalEntrada)
            End If
            If NombreTablaTemporalSalida <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalSalida)
            End If
            If NombreTablaTemporalLote <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalLote)
            End If

            Return True
        Catch ex As Exception
            ' Undoes the detail changes, movements and header update made in this transaction
            ' before cleanup and logging.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            ' Same cleanup as the success path, so work tables do not outlive a failed apply.
            If NombreTablaTemporalEntrada <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalEntrada)
            End If
            If NombreTablaTemporalSalida <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalSalida)
            End If
            If NombreTablaTemporalLote <> "" Then
                EliminarTablaTemporal(NombreTablaTemporalLote)
            End If

            Return False
        End Try
    End Function
#End Region

End Class
