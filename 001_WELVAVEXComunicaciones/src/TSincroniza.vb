' Coordinates table synchronization batches for a company and its branches (Suc_Id). It records
' batch headers and per-branch detail rows, and builds structure and record tables through stored
' procedures into the inherited _Data DataSet. On the receiving side it parses delimited files
' back into DataTables and inserts or updates them locally in one transaction. Every step takes
' its keys (Emp_Id, Tipo, Sinc_Id, Suc_Id, Fecha, Grupo) and its working DataSet Detalle from the
' shared _Cols record, so callers fill those fields first. The receiving order is
' Sincronizar_Sucursal_Catalogo to load file bytes, Procesa_Archivos to parse and write them, then
' Actualizar_Detalle to mark the branch done and close the header once no branch is pending.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Comunicaciones
Public Class TSincroniza
    Inherits TManagerTable
    ''' <summary>
    ''' Shared working record: queries, inserts and updates below take their filter keys from it,
    ''' and its Detalle DataSet carries file bytes and parsed tables between the loading, parsing
    ''' and writing steps.
    ''' </summary>
    Dim _Cols As New TRegSincroniza

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Shadows hides any base member named Col, so code holding this object typed as TManagerTable
    ''' reaches the base member, not this typed record.
    ''' </summary>
    Public Shadows Property Col As TRegSincroniza
        Get
            Return _Cols
        End Get
        Set(value As TRegSincroniza)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The five generic base operations Insert, Modify, Remove, ListKey and List return True
    ''' without touching the database; the named methods below do the actual work.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return True
    End Function
    Public Overrides Function Modify() As Boolean
        Return True
    End Function
    Public Overrides Function Remove() As Boolean
        Return True
    End Function
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Resets _Cols and copies the first row of the first table in _Data into it, so _Data must
    ''' already hold at least one row. A null Sinc_Fec_Actualizacion is replaced by the current
    ''' time. The Sinc_*_Nombre columns land in the *_Ruta fields; Sincronizar_Sucursal_Catalogo
    ''' reads the same columns as file paths.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim wDr As DataRow
        _Cols.Initialize()
        wDr = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = wDr.Item("Emp_Id")
        _Cols.Tipo = wDr.Item("Sinc_Tipo")
        _Cols.Sinc_Id = wDr.Item("Sinc_Id")
        _Cols.Fecha = wDr.Item("Sinc_Fecha")
        _Cols.Estructura_Ruta = wDr.Item("Sinc_Estructura_Nombre")
        _Cols.Registros_Ruta = wDr.Item("Sinc_Registros_Nombre")
        _Cols.Usuarios_Ruta = wDr.Item("Sinc_Usuarios_Nombre")
        _Cols.Estado = wDr.Item("Sinc_Estado")
        _Cols.Fec_Actualizacion = IIf(Not IsDBNull(wDr.Item("Sinc_Fec_Actualizacion")), wDr.Item("Sinc_Fec_Actualizacion"), Now)
        wDr = Nothing
    End Sub
    ''' <summary>
    ''' Next batch number within the current company and type: MAX(sinc_id) + 1, or 1 when no header
    ''' exists yet, because MAX then yields NULL. Example: existing ids 1, 2 and 7 give 8. A failed
    ''' query throws rather than returning a value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim wSql As TQuery
        wSql = New TQuery(_Transaccion.Conexion)
        With wSql
            .Selected(New TMax(New TField("A", "sinc_id"), "Maximo"))
            .From(New TFrom("sincronizacion_encabezado", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns the newest header for _Cols.Emp_Id and Tipo by filtering on Sinc_Id =
    ''' GetNext_Identity() - 1, which equals the current maximum. With no headers that filter is 0
    ''' and the result is Nothing. A failed query, or an exception thrown by GetNext_Identity, is
    ''' logged, copied to _MsgError and also yields Nothing.
    ''' </summary>
    Public Function Ultima_Sincronizacion() As TRegSincroniza
        Dim wRes As New TRegSincroniza
        Dim wSql As TQuery
        Try
            wSql = New TQuery(_Transaccion.Conexion)
            With wSql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Sinc_Tipo"))
                .Selected(New TField("A", "Sinc_Id"))
                .Selected(New TField("A", "Sinc_Fecha"))
                .Selected(New TField("A", "Sinc_Estructura"))
                .Selected(New TField("A", "Sinc_Estructura_Nombre"))
                .Selected(New TField("A", "Sinc_Registros"))
                .Selected(New TField("A", "Sinc_Registros_Nombre"))
                .Selected(New TField("A", "Sinc_Usuarios"))
                .Selected(New TField("A", "Sinc_Usuarios_Nombre"))
                .Selected(New TField("A", "Sinc_Estado"))
                .From(New TFrom("sincronizacion_encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                ' Example: headers 3 and 4 exist, GetNext_Identity returns 5, so the filter is
                ' Sinc_Id = 4.
                .Where(New TField("A", "Sinc_Id"), OperadoresFiltros.Igual, New TValue(GetNext_Identity() - 1))
                If .Open Then
                    If .RowCount > 0 Then
                        Dim wDr As DataRow = .Data.Rows(0)
                        wRes.Emp_Id = wDr.Item("Emp_Id")
                        wRes.Tipo = wDr.Item("Sinc_Tipo")
                        wRes.Sinc_Id = wDr.Item("Sinc_Id")
                        wRes.Fecha = wDr.Item("Sinc_Fecha")
                        wRes.Estructura_Ruta = wDr.Item("Sinc_Estructura_Nombre")
                        wRes.Registros_Ruta = wDr.Item("Sinc_Registros_Nombre")
                        wRes.Usuarios_Ruta = wDr.Item("Sinc_Usuarios_Nombre")
                        wRes.Estado = wDr.Item("Sinc_Estado")
                        Return wRes
                    Else
                        Return Nothing
                    End If
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Headers of the company and type whose Sinc_Estado is still 'Sinc', the value
    ''' Actualizar_Encabezado replaces with 'Proc'. No matching rows and a failed query both give
    ''' Nothing; only _MsgError tells them apart.
    ''' </summary>
    Public Function Lista_Sincronizacion() As DataTable
        Dim wReg As New TRegSincroniza
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            With wSql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Sinc_Tipo"))
                .Selected(New TField("A", "Sinc_Id"))
                .Selected(New TField("A", "Sinc_Fecha"))
                .Selected(New TField("A", "Sinc_Estructura"))
                .Selected(New TField("A", "Sinc_Estructura_Nombre"))
                .Selected(New TField("A", "Sinc_Registros"))
                .Selected(New TField("A", "Sinc_Registros_Nombre"))
                .Selected(New TField("A", "Sinc_Usuarios"))
                .Selected(New TField("A", "Sinc_Usuarios_Nombre"))
                .Selected(New TField("A", "Sinc_Estado"))
                .From(New TFrom("sincronizacion_encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Sinc_Estado"), OperadoresFiltros.Igual, New TValue("Sinc"))
                If .Open Then
                    If .RowCount > 0 Then
                        Return .Data()
                    Else
                        Return Nothing
                    End If

                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' File names (aliased Registros) of detail rows not yet marked processed for the current
    ''' company, type, batch and branch, ordered by Detalle_Id so the first row is the lowest id. No
    ''' matches give an empty table, not Nothing; Nothing here means the query failed.
    ''' </summary>
    Public Function Sincronizacion_Detalle() As DataTable
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            Dim wDtBase As New DataTable

            With wSql
                .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New TField("A", "Detalle_Registros_Nombre", "Registros"))
                .From(New TFrom("Sincronizacion_detalle", "A", True))
                .OrdenBy("A", "Detalle_Id")
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Sinc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sinc_Id))
                ' The Suc_Id filter limits the list to one branch; Existe_Detalle uses the same
                ' filter without it.
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Detalle_Procesado"), OperadoresFiltros.Igual, New TValue(False))
                If .Open Then
                    wDtBase = .Data
                    wDtBase.TableName = "Tablas"
                    Return wDtBase
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Genera_Lista_Archivos_A_Sincronizar")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera_Lista_Archivos_A_Sincronizar")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reports whether any branch of the current batch still has unprocessed detail rows.
    ''' Actualizar_Detalle calls it after its own update on the same connection, so that branch's
    ''' rows already count as processed. Failures are logged and give False.
    ''' </summary>
    Public Function Existe_Detalle() As Boolean
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            Dim wDtBase As New DataTable

            With wSql
                .Selected(New TField("A", "Suc_Id", "Suc_Id"))
                .Selected(New TField("A", "Detalle_Registros_Nombre", "Registros"))
                .From(New TFrom("Sincronizacion_detalle", "A", True))
                .OrdenBy("A", "Detalle_Id")
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Sinc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sinc_Id))
                .Where(New TField("A", "Detalle_Procesado"), OperadoresFiltros.Igual, New TValue(False))
                If .Open Then
                    Return .RowCount > 0
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Genera_Lista_Archivos_A_Sincronizar")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera_Lista_Archivos_A_Sincronizar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Branch list of the current company, with columns renamed Id, Nombre and Url and the table
    ''' named 'Sucursales'; Nothing on failure.
    ''' </summary>
    Public Function List_Sucursal() As DataTable
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            With wSql
                .Selected(New TField("A", "Suc_Id", "Id"))
                .Selected(New TField("A", "Suc_Nombre", "Nombre"))
                .Selected(New TField("A", "Suc_Url", "Url"))
                .From(New TFrom("Sincroniza_Sucursales", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If .Open Then
                    .Data.TableName = "Sucursales"
                    Return .Data()
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every catalog table definition, ordered by Tabla_Orden, with no company filter. Its columns
    ''' are the ones Genera_Estructura_General and Genera_Registros read from a 'tablas' table in
    ''' _Cols.Detalle. The name 'Tablas' would satisfy those lookups, since DataSet table names
    ''' match case-insensitively when only one table has the name.
    ''' </summary>
    Public Function List_Tablas_Catalogo() As DataTable
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            Dim wDtBase As New DataTable

            With wSql
                .Selected(New TField("A", "Tabla_Nombre", "Tabla_Nombre"))
                .Selected(New TField("A", "Tabla_Grupo", "Tabla_Grupo"))
                .Selected(New TField("A", "Tabla_LLaves", "Tabla_Llaves"))
                .Selected(New TField("A", "Tabla_Columnas", "Tabla_Columnas"))
                .Selected(New TField("A", "Tabla_Filtros", "Tabla_Filtros"))
                .Selected(New TField("A", "Tabla_CampoFiltro_Fecha", "Tabla_CampoFiltro_Fecha"))
                .From(New TFrom("Sincroniza_Catalogos", "A", True))
                .OrdenBy("A", "Tabla_Orden")
                If .Open Then
                    wDtBase = .Data
                    wDtBase.TableName = "Tablas"
                    Return wDtBase
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Genera_Lista_Tabla_Completa")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera_Lista_Tabla_Completa")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Transaction table definitions carry only name and keys. This matches
    ''' Genera_Transacciones_Sucursal, which sends an empty column list to the structure procedure.
    ''' </summary>
    Public Function List_Tablas_Transaccion() As DataTable
        Try
            Dim wSql As TQuery
            wSql = New TQuery(_Transaccion.Conexion)
            Dim wDtBase As New DataTable

            With wSql
                .Selected(New TField("A", "Tabla_Nombre", "Tabla_Nombre"))
                .Selected(New TField("A", "Tabla_LLaves", "Tabla_Llaves"))
                .From(New TFrom("Sincroniza_Transacciones", "A", True))
                .OrdenBy("A", "Tabla_Orden")
                If .Open Then
                    wDtBase = .Data
                    wDtBase.TableName = "Tablas"
                    Return wDtBase
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Genera_Lista_Tabla_Completa Sincroniza_Transacciones")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera_Lista_Tabla_Completa Sincroniza_Transacciones")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the batch header and then one detail row per branch file inside a single transaction,
    ''' committing only when every detail insert succeeds. Sinc_Id must already be set on _Cols,
    ''' because nothing here assigns it.
    ''' </summary>
    Public Function Insert_Sincronizacion() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim wSpSql As New TInsert(_Transaccion.Conexion)
            With wSpSql
                .Table = "Sincronizacion_Encabezado"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Sinc_Tipo", New TValue(_Cols.Tipo))
                .Into("Sinc_Id", New TValue(_Cols.Sinc_Id))
                .Into("Sinc_Fecha", New TValue(_Cols.Fecha))
                .Into("Sinc_Estructura_Nombre", New TValue(_Cols.Estructura_Ruta))
                .Into("Sinc_Registros_Nombre", New TValue(_Cols.Registros_Ruta))
                .Into("Sinc_Usuarios_Nombre", New TValue(_Cols.Usuarios_Ruta))
                .Into("Sinc_Estado", New TValue(_Cols.Estado))
                ' The update stamp is the time of this call, not a field taken from _Cols.
                .Into("Sinc_Fec_Actualizacion", New TValue(Now))
                If .Execute Then
                    ' A detail failure is raised as an exception, so the Catch below performs the
                    ' one rollback and records this message in _MsgError.
                    If Not Insert_Sincronizacion_Detalle() Then
                        Throw New Exception("No se completo el guardado de sucursales")
                    End If
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    _Transaccion.RollBack()
                    Return False
                End If
            End With
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one Sincronizacion_Detalle row per row of the first table in _Cols.Detalle, reading
    ''' that row's Suc_Id and Archivo columns. It returns False when Detalle has no 'Archivos'
    ''' table. Detalle_Id counts 1, 2, 3 in row order, so three files get ids 1 to 3. It opens no
    ''' transaction of its own and stops at the first failed insert, leaving rollback to the caller.
    ''' </summary>
    Public Function Insert_Sincronizacion_Detalle() As Boolean
        Try
            Dim wSpSql As New TInsert(_Transaccion.Conexion)
            Dim i As Integer = 1
            With _Cols
                If Not .Detalle.Tables.Contains("Archivos") Then
                    Return False
                End If
                For Each wDr As DataRow In .Detalle.Tables(0).Rows
                    ' The same insert object serves every row, so it is cleared and given its
                    ' table again before each row's values are added.
                    wSpSql.Clear()
                    wSpSql.Table = "Sincronizacion_Detalle"
                    wSpSql.Into("Emp_Id", New TValue(.Emp_Id))
                    wSpSql.Into("Sinc_Tipo", New TValue(.Tipo))
                    wSpSql.Into("Sinc_Id", New TValue(.Sinc_Id))
                    wSpSql.Into("Sinc_Fecha", New TValue(.Fecha))
                    wSpSql.Into("Suc_Id", New TValue(wDr.Item("Suc_Id")))
                    wSpSql.Into("Detalle_Id", New TValue(i))
                    wSpSql.Into("Detalle_Registros_Nombre", New TValue(wDr.Item("Archivo")))
                    wSpSql.Into("Sinc_Detalle_Fec_Actualizacion", New TValue(Now))
                    If Not wSpSql.Execute Then
                        METODOS.Save_Msg(Me, wSpSql.MSG_Error, "Insert")
                        _MsgError = wSpSql.MSG_Error
                        Return False
                    End If
                    i += 1
                Next
            End With

            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends pRuta to the Convierte_Cadena stored procedure and returns the first cell of its first
    ''' result row as bytes. If the procedure fails, the array stays Nothing and the ASCII decode
    ''' throws, so the Catch returns Nothing. Other errors also return Nothing, without logging.
    ''' </summary>
    Public Function ConvierteCadena(ByVal pRuta As String) As Byte()
        Dim wSpSql As New TStoreProcedure(_Transaccion.Conexion)
        Dim wSArchivo As String = ""
        Dim wByParArchivo As Byte() = Nothing
        Try
            wSpSql.Clear()
            wSpSql.ResultData = True
            wSpSql.SpName = "Convierte_Cadena"
            wSpSql.Param(New TValue(pRuta), TTipoParamSP.Input)
            If wSpSql.Execute Then
                wByParArchivo = wSpSql.Data.Rows(0)(0)
            End If

            Dim ascii As New System.Text.ASCIIEncoding()
            wSArchivo = New String(ascii.GetChars(wByParArchivo))
            Return wByParArchivo
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Marks every detail row of the current company, type, batch and branch as processed and
    ''' stamps it. If no branch of the batch has rows left, it switches the header to 'Proc' inside
    ''' the same transaction. Example: a batch for branches 1, 2 and 3; when branch 3 is updated
    ''' last, Existe_Detalle finds nothing and the header closes. Any failure rolls back both
    ''' updates; nothing is logged or copied to _MsgError here.
    ''' </summary>
    Public Function Actualizar_Detalle() As Boolean
        Dim wSql As New TUpdate(_Transaccion.Conexion)

        Try
            _Transaccion.BeginTransaction()
            With wSql
                .Table = "Sincronizacion_Detalle"
                .SetValue("Detalle_Procesado", New TValue(True))
                .SetValue("Sinc_Detalle_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("Sinc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sinc_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                If Not .Execute Then
                    _Transaccion.RollBack()
                    Return False
                End If
                ' The check must follow the update above; run earlier, it would still see this
                ' branch's own rows as pending.
                If Not Existe_Detalle() Then
                    If Not Actualizar_Encabezado() Then
                        _Transaccion.RollBack()
                        Return False
                    End If
                End If
                _Transaccion.Commit()
                Return True
            End With

        Catch ex As Exception
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the header state to 'Proc' and stamps it. It starts no transaction, relying on the
    ''' caller's, and reports failure only as False.
    ''' </summary>
    Public Function Actualizar_Encabezado() As Boolean
        Dim wSql As New TUpdate(_Transaccion.Conexion)

        Try
            With wSql
                .Table = "Sincronizacion_Encabezado"
                .SetValue("Sinc_Estado", New TValue("Proc"))
                .SetValue("Sinc_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Sinc_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("Sinc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sinc_Id))
                If Not .Execute Then
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data for the general package: structure and record tables first, then the user table.
    ''' The first failure stops the sequence and logs its message.
    ''' </summary>
    Public Function Consulta_Detalle_General() As Boolean
        Try
            If Not Genera_Estructura_General() Then Throw New Exception(_MsgError)
            If Not Lista_Usuarios() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Registro Archivo Sincronizacion Estructuras")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Branch package: only the record tables of _Cols.Grupo, with no structures or users.
    ''' </summary>
    Public Function Consulta_Detalle_Sucursal() As Boolean
        Try
            If Not Genera_Estructura_Sucursal() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Registro Archivo Sincronizacion detalle sucursales")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds an 'Estructura' table with one row per definition in _Cols.Detalle.Tables("tablas").
    ''' Each row holds the table name, the string Sinc_Genera_Estructuras returns for its column
    ''' list, and its keys. If the procedure fails for a table, the row is still added with an empty
    ''' structure. The table joins _Data before records are generated; a second 'Estructura' in
    ''' _Data makes Tables.Add throw, which the Catch turns into False.
    ''' </summary>
    Private Function Genera_Estructura_General() As Boolean
        Dim wSpSql As New TStoreProcedure(_Transaccion.Conexion)
        Dim wDtEstructuras As New DataTable
        Dim wDtBase As New DataTable
        Dim wDtTablas As New DataTable
        Dim wEstructura As String = ""
        Try

            wDtBase.Columns.Add("Tabla", Type.GetType("System.String"))
            wDtBase.Columns.Add("Cadena", Type.GetType("System.String"))
            wDtBase.Columns.Add("llaves", Type.GetType("System.String"))
            wDtBase.TableName = "Estructura"
            ' siempre debe existir
            wDtTablas = _Cols.Detalle.Tables("tablas")
            With wSpSql
                For Each wDrt As DataRow In wDtTablas.Rows
                    wEstructura = ""
                    ' The one procedure object is reset before each table, because that table's
                    ' parameters are then added to it anew.
                    .Clear()
                    .ResultData = True
                    .SpName = "Sinc_Genera_Estructuras"
                    .Param(New TValue(wDrt("Tabla_Nombre")), TTipoParamSP.Input)
                    .Param(New TValue(wDrt("Tabla_Columnas")), TTipoParamSP.Input)
                    If .Execute Then
                        wEstructura = .Data.Rows(0)(0)
                    End If
                    Dim wDr As DataRow = wDtBase.NewRow()
                    wDr("tabla") = wDrt("tabla_nombre")
                    wDr("cadena") = wEstructura
                    wDr("llaves") = wDrt("Tabla_Llaves")
                    wDtBase.Rows.Add(wDr)
                Next
            End With
            _Data.Tables.Add(wDtBase)
            Return Genera_Registros(wDtTablas)

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Estructura tabla")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function Genera_Estructura_Sucursal() As Boolean
        Try
            Return Genera_Registros(_Cols.Detalle.Tables("tablas"))
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Estructura tabla")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every user id and password from Seg_Usuario into a table named 'UsuarioPassword' in
    ''' _Data. _Eof is set when the table is empty, and success clears _MsgError.
    ''' </summary>
    Private Function Lista_Usuarios() As Boolean
        Try
            Dim wSql As New TQuery(_Transaccion.Conexion)
            With wSql
                .Selected(New TField("A", "Usuario_Id", "Id"))
                .Selected(New TField("A", "Usuario_Password", "Password"))
                .From(New TFrom("Seg_Usuario", "A", True))
                If .Open Then
                    _Eof = .RowCount <= 0
                    _MsgError = ""
                    .Data.TableName = "UsuarioPassword"
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    METODOS.Save_Msg(Me, .MSG_Error, "Lista_Usuarios")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps the definitions whose Tabla_Grupo equals _Cols.Grupo. For each one it runs
    ''' Sincroniza_Genera_Registro with company, branch, date, table name, column set, filter set
    ''' and date filter field, and adds the result to _Data under the table's own name. Example:
    ''' Grupo 2 gives the filter "Tabla_Grupo = 2"; two matching definitions add two tables. The
    ''' first failing call ends the loop, while tables already added stay in _Data.
    ''' </summary>
    Private Function Genera_Registros(ByVal pTablas As DataTable) As Boolean
        Dim wSpSql As New TStoreProcedure(_Transaccion.Conexion)
        Dim wDtDatos As New DataTable
        Dim wDtSelect As New DataTable
        Try
            ' Clone copies only the schema, so ImportRow can copy the selected rows into a table
            ' with identical columns.
            wDtSelect = pTablas.Clone
            Dim wTablas As DataRow()

            ' Grupo is appended unquoted, so the DataTable expression compares it as a number or
            ' expression, not as quoted text.
            wTablas = pTablas.Select("Tabla_Grupo = " & _Cols.Grupo)
            For Each wRow As DataRow In wTablas
                wDtSelect.ImportRow(wRow)
            Next
            For Each wDr As DataRow In wDtSelect.Rows
                With wSpSql
                    .ResultData = True
                    .SpName = "Sincroniza_Genera_Registro"
                    .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Fecha), TTipoParamSP.Input)
                    .Param(New TValue(wDr("Tabla_Nombre")), TTipoParamSP.Input)
                    .Param(New TConjuntoString(wDr("Tabla_Columnas")), TTipoParamSP.Input)
                    .Param(New TConjuntoString(wDr("Tabla_Filtros")), TTipoParamSP.Input)
                    .Param(New TValue(wDr("Tabla_CampoFiltro_Fecha")), TTipoParamSP.Input)
                    If Not .Execute Then
                        METODOS.Save_Msg(Me, .MSG_Error, "Genera Registros")
                        _MsgError = .MSG_Error
                        Return False
                    Else
                        wDtDatos = .Data
                        ' Clear runs after each successful call, before the next definition adds
                        ' its own parameters to the same object.
                        .Clear()
                        wDtDatos.TableName = wDr("Tabla_Nombre")
                        _Data.Tables.Add(wDtDatos)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the branch transaction extraction and logs its failure. On success _Data holds one
    ''' flattened table per transaction table, plus 'Estructura'.
    ''' </summary>
    Public Function Consulta_Transaccion_Sucursales() As Boolean
        Try
            If Not Genera_Transacciones_Sucursal() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Registro Archivo Sincronizacion Estructuras")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works like Genera_Estructura_General over the transaction list, with two differences. The
    ''' structure procedure receives an empty column list, and each table's records are fetched
    ''' right after its structure, using that structure string as the column list. A failure returns
    ''' False before 'Estructura' is added to _Data, while record tables added earlier remain.
    ''' </summary>
    Private Function Genera_Transacciones_Sucursal() As Boolean
        Dim wSpSql As New TStoreProcedure(_Transaccion.Conexion)
        Dim wDtEstructuras As New DataTable
        Dim wDtBase As New DataTable
        Dim wDtTablas As New DataTable
        Dim wEstructura As String = ""
        Try

            wDtBase.Columns.Add("Tabla", Type.GetType("System.String"))
            wDtBase.Columns.Add("Cadena", Type.GetType("System.String"))
            wDtBase.Columns.Add("llaves", Type.GetType("System.String"))
            wDtBase.TableName = "Estructura"
            ' siempre debe existir
            wDtTablas = _Cols.Detalle.Tables("tablas")
            With wSpSql
                For Each wDrt As DataRow In wDtTablas.Rows
                    wEstructura = ""
                    .Clear()
                    .ResultData = True
                    .SpName = "Sinc_Genera_Estructuras"
                    .Param(New TValue(wDrt("Tabla_Nombre")), TTipoParamSP.Input)
                    .Param(New TValue(""), TTipoParamSP.Input)
                    If .Execute Then
                        wEstructura = .Data.Rows(0)(0)
                    End If
                    Dim wDr As DataRow = wDtBase.NewRow()
                    wDr("tabla") = wDrt("tabla_nombre")
                    wDr("cadena") = wEstructura
                    wDr("llaves") = wDrt("Tabla_Llaves")
                    wDtBase.Rows.Add(wDr)
                    ' wDr("tabla") is the name just stored in the row; the structure string
                    ' returned above becomes the column list for the record query.
                    If Not Genera_Registros_Transacciones(wDr("tabla"), wEstructura) Then Return False
                Next
            End With
            _Data.Tables.Add(wDtBase)
            Return True

        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Genera Estructura tabla")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs Sincroniza_Registros_to_Server for one table, passing the structure string as a comma
    ''' list, then company, branch and date. Each result row is flattened into a single 'Cadena'
    ''' value, joining every column with ¤. Example: a row holding 5, A and 3 becomes 5¤A¤3. The
    ''' flattened table is named after the source table and added to _Data.
    ''' </summary>
    Private Function Genera_Registros_Transacciones(pTablas As String, pCampo As String) As Boolean
        Dim wSpSql As New TStoreProcedure(_Transaccion.Conexion)
        Dim wDtDatos As New DataTable
        Dim wDtSelect As New DataTable
        Dim wString As String = ""
        Dim wIndice As Integer = 0
        Try
            With wSpSql
                .ResultData = True
                .SpName = "Sincroniza_Registros_to_Server"
                .Param(New TValue(pTablas), TTipoParamSP.Input)
                ' The structure string separates fields with ¤; the procedure receives the same
                ' fields separated by commas.
                .Param(New TConjuntoString(Replace(pCampo, "¤", ",")), TTipoParamSP.Input)
                .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                .Param(New TValue(_Cols.Fecha), TTipoParamSP.Input)
                If Not .Execute Then
                    METODOS.Save_Msg(Me, .MSG_Error, "Genera Registros")
                    _MsgError = .MSG_Error
                    Return False
                Else
                    wDtDatos.Columns.Add("Cadena")
                    For Each wDr As DataRow In .Data.Rows
                        wIndice = 0
                        Dim wDNew As DataRow = wDtDatos.NewRow()
                        For Each wDc As DataColumn In .Data.Columns
                            ' The first column starts a new string, which also discards the
                            ' previous row's text; later columns are appended after the separator.
                            If wIndice = 0 Then
                                wString = wDr(wDc)
                            Else
                                wString += "¤" & wDr(wDc)
                            End If
                            wIndice += 1
                        Next
                        wDNew("Cadena") = wString
                        wDtDatos.Rows.Add(wDNew)
                    Next
                    .Clear()
                    wDtDatos.TableName = pTablas
                    _Data.Tables.Add(wDtDatos)
                End If
            End With
            Return True
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the AG, RG and US files from the Generales table, plus the file in the first
    ''' Sucursales row. It then replaces _Cols.Detalle with an empty DataSet that the parsers
    ''' rebuild. The parse order is required: AG creates the empty tables, RG fills them, US adds
    ''' passwords to the Seg_Usuario table AG made, and the branch file clears and refills its own
    ''' tables. A missing AG file stops with a message, while missing RG, US or branch bytes are
    ''' skipped. The result is an empty string on success and the error text otherwise.
    ''' </summary>
    Public Function Procesa_Archivos() As String
        Dim wMsg As String = ""
        Dim wByAGeneral As Byte() = Nothing
        Dim wByRGeneral As Byte() = Nothing
        Dim wByUS As Byte() = Nothing
        Dim wBySuc As Byte() = Nothing
        Dim wSucId As Integer = 0
        Try
            For Each wDr As DataRow In _Cols.Detalle.Tables("Generales").Rows
                ' LCase on the stored type and ToLower on the literals let type codes match in any
                ' letter case.
                Select Case LCase(wDr("tipo"))
                    Case "AG".ToLower
                        wByAGeneral = wDr("Archivo")
                    Case "RG".ToLower
                        wByRGeneral = wDr("Archivo")
                    Case "US".ToLower
                        wByUS = wDr("Archivo")
                End Select
            Next
            wBySuc = _Cols.Detalle.Tables("Sucursales").Rows(0)("Archivo")
            wSucId = _Cols.Detalle.Tables("Sucursales").Rows(0)("SucId")
            ' The bytes were copied into locals first because this reset drops the tables they
            ' came from.
            _Cols.Detalle = Nothing
            _Cols.Detalle = New DataSet
            If Not Procesa_Archivo_AG(wByAGeneral) Then Return "Error en estructuras"
            If Not Procesa_Archivo_RG(wByRGeneral) Then Return "Error en RG"
            If Not Procesa_Archivo_US(wByUS) Then Return "Error en US"
            If Not Procesa_Archivo_Suc(wBySuc) Then Return "Error en Suc"
            wMsg = Sincroniza_Registros_to_Local()
            Return wMsg
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

#Region "Sincroniza Registro to Local"

    ''' <summary>
    ''' Writes every parsed table in _Cols.Detalle to the local database in one transaction. Each
    ''' table name has the form 'table ô keys', and tables whose key part is empty are skipped. For
    ''' each row, the code checks whether a row with the same key values exists: it updates when one
    ''' does and inserts otherwise, leaving the column 'Consecutivo' out of both. Any failure
    ''' throws, so the Catch rolls back everything written so far and returns the message; success
    ''' returns an empty string.
    ''' </summary>
    Private Function Sincroniza_Registros_to_Local() As String
        Dim wMsg As String = ""
        Dim wErr As String = ""
        Dim wStField As String = ""
        Dim wCont As Integer = 0
        Dim wDtTabla As DataTable
        Dim wTabla As String
        Dim wStTabla As String()
        Dim wNoUpd As Integer = 0
        Dim wDsTodos As DataSet = _Cols.Detalle
        Try
            If IsNothing(wDsTodos) Then
                Return "No existen Registros para Sincronizar"
            End If
            _Transaccion.BeginTransaction()

            Dim wInsert As New TInsert(_Transaccion.Conexion)
            Dim wUpdate As New TUpdate(_Transaccion.Conexion)
            Dim wQuery As New TQuery(_Transaccion.Conexion)
            For Each wDtTabla In wDsTodos.Tables
                ' Example: a table named 'TôK1, K2' gives table T and key list 'K1, K2', later
                ' split on commas and trimmed. A name without the separator has no second part,
                ' and indexing it throws.
                wStTabla = Split(wDtTabla.TableName, "ô")
                wTabla = wStTabla(0).Trim
                wStField = wStTabla(1).Trim
                wNoUpd = 0

                If Not wStField = "" Then

                    wInsert.Table = wTabla
                    wUpdate.Table = wTabla
                    For Each wDrCol As DataRow In wDtTabla.Rows
                        Dim wIndice As Integer = 0
                        wInsert.Clear()
                        wUpdate.Clear()
                        wQuery.Clear()
                        ' The existence check only needs some row back, so it selects the constant
                        ' 1.
                        wQuery.Selected(New TValue("1"))
                        For wIndice = 0 To wDtTabla.Columns.Count - 1
                            If Not wDtTabla.Columns(wIndice).ColumnName = "Consecutivo" Then
                                wInsert.Into(wDtTabla.Columns(wIndice).ColumnName, New TValue(IIf(IsDBNull(wDrCol(wIndice).ToString.Trim), "", wDrCol(wIndice))))
                                wUpdate.SetValue(wDtTabla.Columns(wIndice).ColumnName, New TValue(wDrCol(wIndice)))
                            End If
                        Next
                        wQuery.From(New TFrom(wTabla, "A", True))

                        Dim wStListField As String() = Split(wStField, ",")
                        For Each wCampo As String In wStListField
                            ' Key values come from the incoming row, so the update and the
                            ' existence query target the same record. The key columns also appear
                            ' in the SET list, where they receive their current values.
                            wUpdate.Where(New TField(wCampo.Trim), OperadoresFiltros.Igual, New TValue(wDrCol(wCampo.Trim)))
                            wQuery.Where(New TField("A", wCampo.Trim), OperadoresFiltros.Igual, New TValue(wDrCol(wCampo.Trim)))
                        Next

                        ' Zero matches means insert. One or more means update, which changes every
                        ' row sharing those key values.
                        If wQuery.Open Then
                            If wQuery.RowCount = 0 Then
                                If Not wInsert.Execute Then
                                    METODOS.Save_Msg(Me, wInsert.MSG_Error, "Update " & wDtTabla.TableName)
                                    ' _MsgError is appended to, so text left by earlier calls on
                                    ' this object precedes this table's error.
                                    _MsgError += wDtTabla.TableName & "  - " & wInsert.MSG_Error
                                    wErr = _MsgError
                                    Throw New Exception(wErr)
                                End If
                            Else
                                If Not wUpdate.Execute Then
                                    METODOS.Save_Msg(Me, wUpdate.MSG_Error, "Update " & wDtTabla.TableName)
                                    _MsgError += wDtTabla.TableName & "  - " & wUpdate.MSG_Error
                                    wErr = _MsgError
                                    Throw New Exception(wErr)
                                End If
                            End If
                        Else
                            METODOS.Save_Msg(Me, wQuery.MSG_Error, "Query " & wDtTabla.TableName)
                            _MsgError += wDtTabla.TableName & "  - " & wQuery.MSG_Error
                            wErr = _MsgError
                            Throw New Exception(wErr)
                        End If
                        wNoUpd += 1
                    Next
                End If
            Next
            ' Commit runs only after every table and row has been written, so the whole file set
            ' lands together or not at all.
            _Transaccion.Commit()
            Return wErr
        Catch ex As Exception
            METODOS.Save_Msg(Me, ex.Message, "Insert lote archivo")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return _MsgError
        End Try
    End Function


#End Region

#Region "Procesa archivos a insertar"
    ''' <summary>
    ''' Parses the structure file, where each line reads 'name ô columns ô keys' and the columns are
    ''' separated by ¤. Each line becomes an empty DataTable named 'name ô keys' with those columns,
    ''' the naming Sincroniza_Registros_to_Local later splits. Example: 'TôA¤BôA' creates table
    ''' 'TôA' with columns A and B. Nothing input, a line with fewer than three parts, or a repeated
    ''' table name returns False.
    ''' </summary>
    Private Function Procesa_Archivo_AG(ByVal pFile As Byte()) As Boolean
        Dim wReader As System.IO.StreamReader
        Dim wTexto As String = ""
        Dim wIndiceLinea As Integer = 1
        Dim wDt As DataTable
        Dim wTitulo As String
        Dim wMemoryFile As System.IO.MemoryStream
        Dim wStListField As String()
        Dim wStListTitle As String()
        Dim wFila As Integer = 0
        Dim wCadena As String = ""
        Try
            If IsNothing(pFile) Then Return False
            wMemoryFile = New System.IO.MemoryStream(pFile)
            wReader = New System.IO.StreamReader(wMemoryFile, System.Text.Encoding.UTF8)
            Do
                wTexto = wReader.ReadLine()
                If Not wTexto Is Nothing Then
                    wStListTitle = Split(wTexto, "ô")
                    wDt = New DataTable
                    wDt.TableName = wStListTitle(0) & "ô" & wStListTitle(2)
                    wStListField = Split(wStListTitle(1), "¤")
                    Dim wColum As String
                    For wIndice As Integer = 0 To wStListField.Length - 1
                        wColum = wStListField(wIndice)
                        wDt.Columns.Add(wColum)
                    Next
                    _Cols.Detalle.Tables.Add(wDt)
                End If
            Loop Until wTexto Is Nothing
            wReader.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the shared record file line by line. A line starting with æ names the current table,
    ''' and each later line starting with ô is one row for it, passed to LLenaTabla after every ö is
    ''' removed and the text trimmed. Other lines are ignored, and Nothing input counts as nothing
    ''' to load, returning True. Example: 'æT' followed by 'ô1¤X' adds the row (1, X) to the table
    ''' whose name part before ô is T.
    ''' </summary>
    Private Function Procesa_Archivo_RG(ByVal pFile As Byte()) As Boolean
        Dim wReader As System.IO.StreamReader
        Dim wTexto As String = ""
        Dim wIndiceLinea As Integer = 1
        Dim wSString As String = ""
        Dim wMemoryFile As System.IO.MemoryStream
        Try
            If IsNothing(pFile) Then Return True
            wMemoryFile = New System.IO.MemoryStream(pFile)
            wReader = New System.IO.StreamReader(wMemoryFile, System.Text.Encoding.UTF8)
            Do
                wTexto = wReader.ReadLine()
                If Not wTexto Is Nothing Then
                    If Mid(wTexto, 1, 1) = "æ" Then
                        ' Mid from position 2 with the full length takes everything after the
                        ' marker; Mid clips the length to what remains.
                        wSString = Mid(wTexto, 2, wTexto.Length)
                    End If
                    If Mid(wTexto, 1, 1) = "ô" Then
                        If Not LLenaTabla(wSString, Replace(wTexto, "ö", "").Trim) Then
                            Return False
                        End If
                    End If
                End If
            Loop Until wTexto Is Nothing
            wReader.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds a Usuario_Password column to the table whose name part is Seg_Usuario, then reads the
    ''' user file as pairs of lines. 'Usuario &lt;id&gt;' sets the current id, and a following
    ''' 'Clave &lt;value&gt;' is stored in the row whose Usuario_ID equals it. The prefixes match
    ''' case-insensitively. A non-numeric id fails the Integer conversion and returns False; a Clave
    ''' with no matching row changes nothing.
    ''' </summary>
    Private Function Procesa_Archivo_US(ByVal pFile As Byte()) As Boolean
        Dim wReader As System.IO.StreamReader
        Dim wTexto As String = ""
        Dim wIndiceLinea As Integer = 1
        Dim wDt As DataTable
        Dim wDr As DataRow
        Dim wStTabla As String()
        Dim wTablaUs As String = ""
        Dim wMemoryFile As System.IO.MemoryStream
        Dim wIdUser As Integer = 0
        Try
            If IsNothing(pFile) Then Return True
            wIndiceLinea = 1
            For Each wDt In _Cols.Detalle.Tables
                wStTabla = Split(wDt.TableName, "ô")
                If wStTabla(0) = "Seg_Usuario" Then
                    wTablaUs = wDt.TableName
                    Exit For
                End If
            Next
            ' Adding the same column twice throws, so this parse expects the freshly rebuilt
            ' Detalle that Procesa_Archivos creates.
            _Cols.Detalle.Tables(wTablaUs).Columns.Add("Usuario_Password", Type.GetType("System.String"))


            wMemoryFile = New System.IO.MemoryStream(pFile)
            wReader = New System.IO.StreamReader(wMemoryFile, System.Text.Encoding.UTF8)
            Do
                wTexto = wReader.ReadLine()
                If Not wTexto Is Nothing Then
                    If LCase(Mid(wTexto, 1, 7)) = "Usuario".ToLower Then

                        wIdUser = Replace(wTexto, "Usuario", "").Trim
                    End If
                    If LCase(Mid(wTexto, 1, 5)) = "Clave".ToLower Then
                        For Each wDr In _Cols.Detalle.Tables(wTablaUs).Rows
                            If wIdUser = wDr("Usuario_ID") Then
                                wDr("Usuario_Password") = Replace(wTexto, "Clave", "").Trim
                                Exit For
                            End If
                        Next
                    End If
                End If
                wIndiceLinea += 1
            Loop Until wTexto Is Nothing
            wReader.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the same line format as the RG file, except that each æ header first clears that
    ''' table's rows. The branch file therefore replaces whatever the shared record file loaded into
    ''' the same table. A header naming a table AG did not create returns False.
    ''' </summary>
    Private Function Procesa_Archivo_Suc(ByVal pFile As Byte()) As Boolean
        Dim wReader As System.IO.StreamReader
        Dim wTexto As String = ""
        Dim wIndiceLinea As Integer = 1
        Dim wSString As String = ""
        Dim wMemoryFile As System.IO.MemoryStream
        Try
            If IsNothing(pFile) Then Return True
            wMemoryFile = New System.IO.MemoryStream(pFile)
            wReader = New System.IO.StreamReader(wMemoryFile, System.Text.Encoding.UTF8)
            Do
                wTexto = wReader.ReadLine()
                If Not wTexto Is Nothing Then
                    If Mid(wTexto, 1, 1) = "æ" Then
                        wSString = Mid(wTexto, 2, wTexto.Length)
                        If Not LimpiaTabla(wSString) Then
                            Return False
                        End If
                    End If
                    If Mid(wTexto, 1, 1) = "ô" Then
                        If Not LLenaTabla(wSString, Replace(wTexto, "ö", "").Trim) Then
                            Return False
                        End If
                    End If
                End If
            Loop Until wTexto Is Nothing
            wReader.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the table whose name part before ô equals ptabla and removes all its rows; returns
    ''' False when none matches.
    ''' </summary>
    Private Function LimpiaTabla(ByVal ptabla As String) As Boolean
        Dim wTable As String = ""
        Dim wDt As DataTable

        Dim wCampo As String = "¤"
        Dim wStTabla As String()
        Try
            For Each wDt In _Cols.Detalle.Tables
                wStTabla = Split(wDt.TableName, "ô")
                If wStTabla(0) = ptabla Then
                    ptabla = wDt.TableName
                    _Cols.Detalle.Tables(ptabla).Rows.Clear()
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one row to the table whose name part before ô equals ptabla. pCadena still begins with
    ''' its ô marker, which is dropped before the rest is split on ¤ and assigned to columns by
    ''' position. Example: 'ô5¤Ana¤1' fills columns 0, 1 and 2 with 5, Ana and 1. More fields than
    ''' columns, or no matching table, throws and returns False; fewer fields leave later columns
    ''' DBNull.
    ''' </summary>
    Private Function LLenaTabla(ByVal ptabla As String, ByVal pCadena As String) As Boolean
        Dim wTable As String = ""
        Dim wDt As DataTable

        Dim wCampo As String = "¤"
        Dim wStTabla As String()
        Dim wRow As DataRow
        Dim wCadena As String
        Dim wColum As Integer = 0
        Dim wCampos As String = ""
        Try
            For Each wDt In _Cols.Detalle.Tables
                wStTabla = Split(wDt.TableName, "ô")
                If wStTabla(0) = ptabla Then
                    ptabla = wDt.TableName
                    Exit For
                End If
            Next
            wRow = _Cols.Detalle.Tables(ptabla).NewRow
            wCadena = Mid(pCadena, 2, pCadena.Length)
            Dim wArrNombres As String() = wCadena.Split(wCampo)
            For c As Integer = 0 To wArrNombres.Length - 1
                wCampos = wArrNombres(c)
                wRow(wColum) = IIf(IsDBNull(wCampos), "", wCampos)
                wColum += 1
            Next
            _Cols.Detalle.Tables(ptabla).Rows.Add(wRow)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Lee archivo a byte"

    ''' <summary>
    ''' Reads a whole file into memory; a missing file or a read error gives Nothing rather than an
    ''' exception.
    ''' </summary>
    Private Function conversion(filename As String) As Byte()
        Try
            If Not System.IO.File.Exists(filename) Then
                Return Nothing
            End If
            Dim bytes As Byte() = System.IO.File.ReadAllBytes(filename)

            Return bytes
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Replaces _Cols.Detalle with a new DataSet holding the two tables Procesa_Archivos reads.
    ''' 'Generales' holds file bytes, type code and batch id; 'Sucursales' holds file bytes and
    ''' branch id. Anything previously in Detalle is dropped.
    ''' </summary>
    Private Function CreaEstructura_Archivos() As Boolean
        Dim wDt As New DataTable
        Dim wDs As DataSet
        Dim wDtSuc As New DataTable
        Try
            wDs = New DataSet
            wDt.Columns.Add("Archivo", Type.GetType("System.Byte[]"))
            wDt.Columns.Add("Tipo")
            wDt.Columns.Add("SincId")
            wDt.TableName = "Generales"

            wDtSuc.Columns.Add("Archivo", Type.GetType("System.Byte[]"))
            wDtSuc.Columns.Add("SucId")
            wDtSuc.TableName = "Sucursales"

            wDs.Tables.Add(wDt)
            wDs.Tables.Add(wDtSuc)
            _Cols.Detalle = wDs
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears Sucursales before adding, so it holds exactly one branch file, the Rows(0)
    ''' Procesa_Archivos reads. dir is read from disk as a file path.
    ''' </summary>
    Private Function AgregarArchivoSucursal(ByVal dir As String, ByVal pSucId As Integer) As Boolean
        Try
            If Not _Cols.Detalle.Tables.Contains("Sucursales") Then Return False
            _Cols.Detalle.Tables("Sucursales").Rows.Clear()
            Dim wDr As DataRow = _Cols.Detalle.Tables("Sucursales").NewRow
            wDr("Archivo") = conversion(dir)
            wDr("SucId") = pSucId
            _Cols.Detalle.Tables("Sucursales").Rows.Add(wDr)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends one general file tagged with its type code and the current Sinc_Id. The key 'SincID'
    ''' reaches the 'SincId' column because DataRow column names match case-insensitively.
    ''' </summary>
    Private Function AgregarArchivoGeneral(ByVal dir As String, ByVal pTipo As String) As Boolean
        Try
            If Not _Cols.Detalle.Tables.Contains("Generales") Then Return False
            Dim wDr As DataRow = _Cols.Detalle.Tables("Generales").NewRow
            wDr("Archivo") = conversion(dir)
            wDr("Tipo") = pTipo
            wDr("SincID") = _Cols.Sinc_Id
            _Cols.Detalle.Tables("Generales").Rows.Add(wDr)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Prepares _Cols.Detalle for Procesa_Archivos for the branch in _Cols.Suc_Id. It builds the
    ''' file tables, takes the first header still in 'Sinc' state and copies its Sinc_Id into _Cols,
    ''' then loads that branch's unprocessed detail files. Finally it reads the header's three
    ''' general files and the first detail file from disk. Emp_Id, Tipo and Suc_Id must be set
    ''' first. When a file cannot be added, Exit Try leaves the function with no assignment, so it
    ''' returns the Boolean default False.
    ''' </summary>
    Public Function Sincronizar_Sucursal_Catalogo() As Boolean
        Dim wDtSinc As New DataTable
        Dim wDsArchivos As New DataSet
        Dim wDtArchivos As DataTable
        Dim wDtUsuario As New DataTable
        Try
            'Arma la estructura para colocar los archivos
            If Not CreaEstructura_Archivos() Then
                Return False
            End If
            wDtSinc = Lista_Sincronizacion()
            ' Sinc_Id is copied here because Sincronizacion_Detalle filters on it.
            _Cols.Sinc_Id = wDtSinc.Rows(0)("Sinc_Id")

            If IsNothing(wDtSinc) Then
                Return False
            End If

            'consulta los archivos de una sucursal
            wDtArchivos = Sincronizacion_Detalle()
            If IsNothing(wDtArchivos) Then
                Return False
            End If
            If wDtArchivos.Rows.Count = 0 Then
                Return False
            End If
            'recupera la estructura de los archivos
            If Not AgregarArchivoGeneral(wDtSinc.Rows(0)("Sinc_Estructura_Nombre"), "AG") Then Exit Try
            If Not AgregarArchivoGeneral(wDtSinc.Rows(0)("Sinc_Registros_Nombre"), "RG") Then Exit Try
            If Not AgregarArchivoGeneral(wDtSinc.Rows(0)("Sinc_Usuarios_Nombre"), "US") Then Exit Try
            ' Only the first detail row, the one with the lowest Detalle_Id, is attached as the
            ' branch file.
            If Not AgregarArchivoSucursal(wDtArchivos.Rows(0)("Registros"), wDtArchivos.Rows(0)("Suc_Id")) Then Exit Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class

End Namespace
