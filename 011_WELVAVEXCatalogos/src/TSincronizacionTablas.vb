' Copies rows from tables on an origin connection into tables on a destination connection, as
' configured by the rows of Chat_Sincroniza_Tablas on the origin (origin and destination names,
' keys, filters, up to two joins, batch size and whether to empty the destination first). The
' public entry point loads each listed branch's context into fields, then handles the configured
' tables in Tabla_Orden order: a query is built from the columns both tables share, rows are
' upserted into the destination, and per-branch progress (last date and last consecutive) is kept
' in Chat_Sincroniza_Tablas_Sucursal on the origin. A configuration row named BIT_TABLA_BORRAR
' instead applies logged deletions to destination tables. The methods share state through fields:
' the branch ids feed filter resolution and progress keys, _Data carries the current batch from
' the reading step to the writing step, and _MsgError carries the latest error text, which is also
' written back to the configuration row.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TSincronizacionTablas
    ''' <summary>
    ''' Batch read by Sincronizar_Tablas_Datos and written by Sincronizar_Datos_Local; it is cleared
    ''' before and after each table, so the Data property is Nothing once a synchronization ends.
    ''' </summary>
    Protected _Data As DataTable = New DataTable
    ''' <summary>
    ''' Origin holds the configuration, the progress rows and the source data; all reads and all
    ''' progress writes go here.
    ''' </summary>
    Protected _ConexionOrigen As Acceso_Generico
    ''' <summary>
    ''' Destination only receives upserts and deletes, and supplies its column list for the
    ''' common-column selection.
    ''' </summary>
    Protected _ConexionDestino As Acceso_Generico
    ''' <summary>
    ''' Latest error text; later steps overwrite it, Sincronizar_Tablas_Datos clears it, and
    ''' Sincronizar_Datos_Local stores it in Error_Mensaje.
    ''' </summary>
    Protected _MsgError As String
    ''' <summary>
    ''' Branch context for the current loop pass, read by Sincronizar_Tablas_SetWhere and used as
    ''' the key of the progress rows.
    ''' </summary>
    Protected _Emp_Id As Integer
    Protected _Suc_Id As Integer
    Protected _Cadena_Id As Integer
    Protected _Bodega_Id As Integer
    ''' <summary>
    ''' The value 2 means no CLIENTE_MAYOREO condition is added; the value 0 in _Cliente_Id likewise
    ''' means no CLIENTE_ID condition.
    ''' </summary>
    Protected _Cliente_Mayoreo As Integer
    Protected _Cliente_Id As Integer

    ''' <summary>
    ''' Only stores the two connections; no database work happens until Sincronizar_ServerToLocal is
    ''' called.
    ''' </summary>
    Public Sub New(
                pConexionOrigen As Acceso_Generico,
                pConexionDestino As Acceso_Generico)

        _ConexionOrigen = pConexionOrigen
        _ConexionDestino = pConexionDestino
        _MsgError = ""
    End Sub
    Public Property Data As DataTable
        Get
            Return _Data
        End Get
        Set(ByVal value As DataTable)
            _Data = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    ''' <summary>
    ''' pSucursales_Id is a comma list of branch ids, and each one is synchronized in turn; an item
    ''' that does not parse or is not positive is skipped, so "3,x,5" processes branches 3 and 5. An
    ''' exception ends the loop for the branches still left. An empty pTabla_Nombre means every
    ''' configured table.
    ''' </summary>
    Public Sub Sincronizar_ServerToLocal(pTabla_Nombre As String, pEmp_Id As Integer, pSucursales_Id As String, pFecha As DateTime)
        Try
            _Emp_Id = pEmp_Id
            Dim Sucursales_Id As String() = pSucursales_Id.Split(","c)
            For Each Suc_Id As String In Sucursales_Id
                ' Reset per branch so a value found for the previous branch does not carry into
                ' this one.
                _Suc_Id = 0
                _Cadena_Id = 0
                _Bodega_Id = 0
                _Cliente_Mayoreo = 2
                _Cliente_Id = 0
                ' TryParse leaves 0 when the text is not a number, and the check below then skips
                ' the item.
                Integer.TryParse(Suc_Id, _Suc_Id)

                If _Suc_Id > 0 Then
                    Dim oParamSuc As New Welvavex.Parametros.TParametrosSucursal(_ConexionOrigen)
                    ' If the branch parameters do not load, the warehouse stays 0 and the customer
                    ' settings keep the defaults that add no filter.
                    If oParamSuc.Load(pEmp_Id, _Suc_Id) Then
                        _Bodega_Id = oParamSuc.Param.Bodega_Facturacion
                        _Cliente_Mayoreo = oParamSuc.Param.Tipo_Venta_Permitida
                        _Cliente_Id = oParamSuc.Param.Cliente_Default
                    End If

                    Dim oSucursal As New TSucursal(_ConexionOrigen)
                    ' The chain id comes from the first branch row matching this id and company;
                    ' if none is found it stays 0.
                    Dim Lista As List(Of Accesotablas.TRegSucursal) = oSucursal.Lista(New Accesotablas.ParamFilter With {.TipoFiltro = Accesotablas.TParam.Id,
                                                                                                                         .Id = _Suc_Id,
                                                                                                                         .Empresa = _Emp_Id})
                    If Not IsNothing(Lista) AndAlso Lista.Count > 0 Then
                        _Cadena_Id = Lista.Item(0).Cadena_Id
                    End If

                    ' The result is ignored; failures are seen only through _MsgError and the
                    ' Error_Mensaje column.
                    Sincronizar_ServerToLocal_Tablas(pTabla_Nombre, pFecha)
                End If
            Next
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads the configuration rows in ascending Tabla_Orden and handles each in turn. Returns
    ''' False when no rows come back or the query fails, True otherwise, even if single tables
    ''' failed.
    ''' </summary>
    Private Function Sincronizar_ServerToLocal_Tablas(pTabla_Nombre As String, pFecha As DateTime) As Boolean
        Try
            Dim DataTablas As DataTable = Sincronizar_Tablas_ConsultarTablas(pTabla_Nombre, TipoOrden.Ascendente)
            If Not IsNothing(DataTablas) AndAlso DataTablas.Rows.Count > 0 Then
                _Data = Nothing
                For Each row As DataRow In DataTablas.Rows
                    ' Clears the stored error first, so a table that then succeeds ends with an
                    ' empty Error_Mensaje.
                    Sincronizar_Tablas_RegistroMensaje(row("Tabla_Origen_Nombre"), String.Empty)

                    ' Case-insensitive match to the configuration entry that stands for the
                    ' deletion log rather than a data table.
                    If row("Tabla_Origen_Nombre").ToString.ToUpper <> "BIT_TABLA_BORRAR" Then
                        ' The row values are passed as Object into String, Integer and Boolean
                        ' parameters; a DBNull in any of these columns fails the conversion, and
                        ' the catch below ends the remaining tables of this branch.
                        Sincronizar_Tablas_Proceso(row("Tabla_Origen_Nombre"),
                                                   row("Tabla_Origen_Llaves"),
                                                   row("Tabla_Origen_Filtro"),
                                                   row("Tabla_Maximo"),
                                                   row("Tabla_Nombre_Consecutivo"),
                                                   row("Tabla_Join1_Nombre"),
                                                   row("Tabla_Join1_Llaves"),
                                                   row("Tabla_Join1_Filtro"),
                                                   row("Tabla_Join2_Nombre"),
                                                   row("Tabla_Join2_Llaves"),
                                                   row("Tabla_Join2_Filtro"),
                                                   row("Tabla_Destino_Nombre"),
                                                   row("Tabla_Destino_Delete"),
                                                   pFecha,
                                                   True)
                    Else
                        ' The deletion entry uses only its own name; its other configuration
                        ' columns are not read here.
                        Sincronizar_Tablas_BorrarTablas(row("Tabla_Origen_Nombre"), pFecha)
                    End If


                Next

            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads a batch, optionally empties the destination, upserts the batch, and pages through the
    ''' source by recursion while batches come back full. Paging works only with a single
    ''' consecutive column; for a comma list, 0 is passed as the maximum so one unlimited read is
    ''' made. Always returns True; a read failure is recorded with
    ''' Sincronizar_Tablas_RegistroMensaje instead.
    ''' </summary>
    Private Function Sincronizar_Tablas_Proceso(
                    pTabla_Origen_Nombre As String,
                    pTabla_Origen_Llaves As String,
                    pTabla_Origen_Filtros As String,
                    pMaximo As Integer,
                    pNombre_Consecutivo As String,
                    pTabla_Join1_Nombre As String,
                    pTabla_Join1_Llaves As String,
                    pTabla_Join1_Filtros As String,
                    pTabla_Join2_Nombre As String,
                    pTabla_Join2_Llaves As String,
                    pTabla_Join2_Filtros As String,
                    pTabla_Destino_Nombre As String,
                    pTabla_Destino_Delete As Boolean,
                    pFecha As DateTime,
                    pPrimeraVerificacion As Boolean
    ) As Boolean
        Dim Lista_NombreConsecutivo = pNombre_Consecutivo.Split(","c)

        ' pPrimeraVerificacion True makes the first read ignore the stored consecutive, so each
        ' run starts paging from consecutive 0.
        If Sincronizar_Tablas_Datos(pTabla_Origen_Nombre, pTabla_Origen_Llaves, pTabla_Origen_Filtros, If(Lista_NombreConsecutivo.Length = 1, pMaximo, 0), pNombre_Consecutivo, pTabla_Join1_Nombre, pTabla_Join1_Llaves, pTabla_Join1_Filtros, pTabla_Join2_Nombre, pTabla_Join2_Llaves, pTabla_Join2_Filtros, pTabla_Destino_Nombre, pFecha, pPrimeraVerificacion) Then
            ' _Data is Nothing when the read returned no rows; that case already stamped the date
            ' inside Sincronizar_Tablas_Datos.
            If Not IsNothing(_Data) Then
                If pTabla_Destino_Delete Then
                    ' Empty consecutive arguments mean the delete has no condition and removes
                    ' every destination row; it runs only before the first batch.
                    Sincronizar_Tablas_BorrarDatosTabla(pTabla_Destino_Nombre, String.Empty, String.Empty)
                End If

                Sincronizar_Datos_Local(_Data)

                ' A full batch means more rows may follow. Example: maximum 500 and 1200 new rows
                ' give calls with 500, 500 and 200 rows, and only the 200-row call reaches the
                ' date update. Recursive calls pass False for the delete and the first-check
                ' flags, so the destination is not emptied again and the stored consecutive is
                ' used.
                If pMaximo > 0 AndAlso pMaximo = _Data.Rows.Count AndAlso Lista_NombreConsecutivo.Length = 1 Then
                    Return Sincronizar_Tablas_Proceso(pTabla_Origen_Nombre, pTabla_Origen_Llaves, pTabla_Origen_Filtros, pMaximo, pNombre_Consecutivo, pTabla_Join1_Nombre, pTabla_Join1_Llaves, pTabla_Join1_Filtros, pTabla_Join2_Nombre, pTabla_Join2_Llaves, pTabla_Join2_Filtros, pTabla_Destino_Nombre, False, pFecha, False)
                End If

                ' Stamped once per chain, by the innermost call, after the last partial batch.
                Sincronizar_Tablas_ActualizarFecha(pTabla_Origen_Nombre, pFecha)
            End If
        Else
            Sincronizar_Tablas_RegistroMensaje(pTabla_Origen_Nombre, _MsgError)
        End If

        ' Cleared so the next table does not see this batch.
        _Data = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Writes the message into Error_Mensaje of the configuration row for this table, cut to its
    ''' first 200 characters; an empty message clears it. Failures are logged and kept in _MsgError.
    ''' </summary>
    Private Sub Sincronizar_Tablas_RegistroMensaje(pTabla_Nombre As String, pMensaje As String)
        Dim Upd As New TUpdate(_ConexionOrigen)
        With Upd
            .Table = "Chat_Sincroniza_Tablas"
            .SetValue("Error_Mensaje", New TValue(If(pMensaje.Length > 200, pMensaje.Substring(0, 200), pMensaje)))
            .Where(New TField("Tabla_Origen_Nombre"), OperadoresFiltros.Igual, New TValue(pTabla_Nombre))

            If Upd.Execute Then
                Upd.Clear()
            Else
                Metodos.Save_Msg(Me, Upd.MSG_Error, "Sincronizar_Tablas_RegistroMensaje")
                _MsgError = Upd.MSG_Error
            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds and runs the SELECT for one table and leaves the rows in _Data. Returns True when the
    ''' query opens, even with zero rows, and False with _MsgError set when it fails or throws.
    ''' </summary>
    Private Function Sincronizar_Tablas_Datos(pTabla_Origen_Nombre As String,
                                              pTabla_Origen_Llaves As String,
                                              pTabla_Origen_Filtros As String,
                                              pMaximo As Integer,
                                              pNombre_Consecutivo As String,
                                              pTabla_Join1_Nombre As String,
                                              pTabla_Join1_Llaves As String,
                                              pTabla_Join1_Filtros As String,
                                              pTabla_Join2_Nombre As String,
                                              pTabla_Join2_Llaves As String,
                                              pTabla_Join2_Filtros As String,
                                              pTabla_Destino_Nombre As String,
                                              pFecha As DateTime,
                                              pPrimeraVerificacion As Boolean
    ) As Boolean
        Dim Result As Boolean = False

        Try
            ' Cleared so that after this step _MsgError holds only errors from this table.
            _MsgError = ""
            _Data = Nothing

            Dim Lista_Origen_Filtros As String() = pTabla_Origen_Filtros.Split(","c)

            'Crear Query para consultar automaticamente la tabla origen
            Dim _Fecha_Ultima_Sincronizacion As DateTime = CDate("1900/01/01")
            ' When no progress row exists these defaults stand, so date filters compare with
            ' 1900-01-01 and paging starts at consecutive 0.
            Dim _Consecutivo As Long = 0
            Sincronizar_Tablas_ObtenerDatosSincronizacion(pTabla_Origen_Nombre, pPrimeraVerificacion, _Fecha_Ultima_Sincronizacion, _Consecutivo)

            Dim Query As New TQuery(_ConexionOrigen)
            Dim Columnas_Origen = Accesodatos.Rutinas.Obtener_Columnas_Tabla(New TTransaction(_ConexionOrigen), pTabla_Origen_Nombre)
            Dim Columnas_Destino = Accesodatos.Rutinas.Obtener_Columnas_Tabla(New TTransaction(_ConexionDestino), pTabla_Destino_Nombre)
            ' Only columns found in both tables are selected, compared without case, so extra
            ' columns on either side are ignored.
            Dim MismoColumnas = Columnas_Origen.Intersect(Columnas_Destino, StringComparer.OrdinalIgnoreCase)

            For Each Columna As String In MismoColumnas
                Query.Selected(New TField("A", Columna))
            Next

            ' Alias A is the origin table; the joins use B and C, and the filter code refers to
            ' these aliases.
            Query.From(New TFrom(pTabla_Origen_Nombre, "A", True))

            'Si existe Join1
            If Not String.IsNullOrEmpty(pTabla_Join1_Nombre) AndAlso Not String.IsNullOrEmpty(pTabla_Join1_Llaves) Then
                ' Key strings are '|'-separated groups of comma-separated columns; group 0 pairs
                ' origin columns with Join1 columns by position. Example: origin "Art_Id,Emp_Id"
                ' and Join1 "Id,Emp" give B.Id = A.Art_Id and B.Emp = A.Emp_Id.
                Dim Lista_Origen_Llaves As String() = pTabla_Origen_Llaves.Split("|"c)
                Dim Lista_Join1_Llaves As String() = pTabla_Join1_Llaves.Split("|"c)

                Dim Listado_Campos_Origen As String() = Lista_Origen_Llaves(0).Split(","c)
                Dim Listado_Campos_Join1_Origen As String() = Lista_Join1_Llaves(0).Split(","c)

                Dim Join1 = New TJoin(TTipoJoin.[LEFT], pTabla_Join1_Nombre, "B", True)
                ' The Join1 list drives the loop, so the origin group needs at least as many
                ' columns.
                For c As Integer = 0 To Listado_Campos_Join1_Origen.Count - 1
                    Join1.Where(New TField("B", Listado_Campos_Join1_Origen(c)), OperadoresFiltros.Igual, New TField("A", Listado_Campos_Origen(c)))
                Next
                Query.From(Join1)

                'Si existe Join2
                If Not String.IsNullOrEmpty(pTabla_Join2_Nombre) AndAlso Not String.IsNullOrEmpty(pTabla_Join2_Llaves) Then
                    ' Join2 links to the origin through its second key group, or else to Join1
                    ' through Join1's second group, which is the choice made below.
                    Dim Taux_Origen As String = ""
                    Dim Listado_Campos_Join2_Origen() As String = {}

                    If Lista_Origen_Llaves.Count >= 2 AndAlso Not String.IsNullOrEmpty(Lista_Origen_Llaves(1)) Then
                        Listado_Campos_Join2_Origen = Lista_Origen_Llaves(1).Split(","c)
                        Taux_Origen = "A"
                    ElseIf Lista_Join1_Llaves.Count >= 2 AndAlso Not String.IsNullOrEmpty(Lista_Join1_Llaves(1)) Then
                        Listado_Campos_Join2_Origen = Lista_Join1_Llaves(1).Split(","c)
                        Taux_Origen = "B"
                    End If

                    Dim Lista_Join2_Llaves As String() = pTabla_Join2_Llaves.Split("|"c) 'Toma sólo la primera llave, ya que esta debe ser relacionada a la tabla principal
                    Dim Listado_Campos_Join2 As String() = Lista_Join2_Llaves(0).Split(","c)

                    Dim Join2 = New TJoin(TTipoJoin.[LEFT], pTabla_Join2_Nombre, "C", True)
                    For c As Integer = 0 To Listado_Campos_Join2.Count - 1
                        ' Pairs C's columns with the chosen source columns by position, using
                        ' alias A or B as picked above.
                        Join2.Where(New TField("C", Listado_Campos_Join2(c)), OperadoresFiltros.Igual, New TField(Taux_Origen, Listado_Campos_Join2_Origen(c)))
                    Next
                    Query.From(Join2)

                    ' A "column=value" item adds an equality on C; a bare name goes through
                    ' Sincronizar_Tablas_SetWhere as a context id or a date column. Items with
                    ' more than one '=' add nothing.
                    If Not String.IsNullOrEmpty(pTabla_Join2_Filtros) Then
                        Dim Lista_Join2_Filtros As String() = pTabla_Join2_Filtros.Split(","c)
                        For Each Filtro As String In Lista_Join2_Filtros
                            Dim args As String() = Filtro.Split("="c)
                            If args.Count = 2 Then
                                Query.Where(New TField("C", args(0)), OperadoresFiltros.Igual, New TValue(args(1)))
                            ElseIf args.Count = 1 Then
                                Sincronizar_Tablas_SetWhere(Query, "C", args(0), _Fecha_Ultima_Sincronizacion)
                            End If
                        Next
                    End If
                End If

                ' Same rules as the Join2 filters, applied to alias B.
                If Not String.IsNullOrEmpty(pTabla_Join1_Filtros) Then
                    Dim Lista_Join1_Filtros As String() = pTabla_Join1_Filtros.Split(","c)
                    For Each Filtro As String In Lista_Join1_Filtros
                        Dim args As String() = Filtro.Split("="c)
                        If args.Count = 2 Then
                            Query.Where(New TField("B", args(0)), OperadoresFiltros.Igual, New TValue(args(1)))
                        ElseIf args.Count = 1 Then
                            Sincronizar_Tablas_SetWhere(Query, "B", args(0), _Fecha_Ultima_Sincronizacion)
                        End If
                    Next
                End If
            End If

            'Si existen filtros para la tabla de origen
            If Not String.IsNullOrEmpty(pTabla_Origen_Filtros) Then
                For Each Filtro As String In Lista_Origen_Filtros
                    ' Sincronizar_Tablas_SetWhere handles both the bare-name and the
                    ' "column=value" forms.
                    Sincronizar_Tablas_SetWhere(Query, "A", Filtro, _Fecha_Ultima_Sincronizacion)
                Next
            End If

            Dim Lista_NombreConsecutivo = pNombre_Consecutivo.Split(","c)
            ' Paging adds A.key greater than the stored consecutive, a row limit and ascending
            ' order by the key. Example: consecutive 1500 and maximum 500 read the next 500 rows
            ' with key above 1500.
            If pMaximo > 0 AndAlso Lista_NombreConsecutivo.Count = 1 AndAlso Not String.IsNullOrEmpty(Lista_NombreConsecutivo(0)) Then
                Query.Where(New TField("A", Lista_NombreConsecutivo(0)), OperadoresFiltros.Mayor, New TValue(_Consecutivo))
                Query.Top = pMaximo
                Query.OrdenBy("A", Lista_NombreConsecutivo(0), TipoOrden.Ascendente)
            Else
                ' Without paging no consecutive condition or order is added.
                Query.Top = 0
            End If


            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' The "origin#destination" name is how Sincronizar_Datos_Local later learns
                    ' both table names, so neither name may contain '#'.
                    Query.Data.TableName = String.Format("{0}#{1}", pTabla_Origen_Nombre, pTabla_Destino_Nombre)
                    Dim Columnas As New List(Of DataColumn)

                    ' The consecutive columns become the primary key, which
                    ' Sincronizar_Tabla_Local uses as the update key; they must be among the
                    ' selected common columns.
                    For Each Columna As String In Lista_NombreConsecutivo
                        Columnas.Add(Query.Data.Columns(Columna))
                    Next

                    Query.Data.PrimaryKey = Columnas.ToArray

                    _Data = Query.Data
                Else
                    ' Nothing new: the date is stamped here and _Data stays Nothing, so the caller
                    ' writes nothing.
                    Sincronizar_Tablas_ActualizarFecha(pTabla_Origen_Nombre, pFecha)
                End If
                Result = True
            Else
                _MsgError = Query.MSG_Error
                Metodos.Save_Msg(Me, _MsgError & " (" & pTabla_Origen_Nombre & ")", "Sincronizar_Tablas_Datos")
            End If
        Catch ex As Exception
            ' The full exception text includes the stack trace; only its first 200 characters
            ' reach Error_Mensaje.
            _MsgError = ex.ToString
            Metodos.Save_Msg(Me, _MsgError & " (" & pTabla_Origen_Nombre & ")", "Sincronizar_Tablas_Datos")
        End Try


        Return Result

    End Function

    ''' <summary>
    ''' A bare name that matches a context id, compared without case, gives an equality with that
    ''' field; any other bare name is taken as a date column that must be later than the last sync.
    ''' Example: "Emp_Id,Fec_Modifica" gives A.Emp_Id = current company and A.Fec_Modifica &gt; last
    ''' sync date. "column=value" gives a plain equality.
    ''' </summary>
    Private Sub Sincronizar_Tablas_SetWhere(ByRef pQuery As TQuery, pAlias As String, pFiltroNombre As String, pFechaUltimaSinc As Date)
        Dim lstColumnaValor = pFiltroNombre.Split("="c)

        If lstColumnaValor.Count = 1 Then
            Select Case pFiltroNombre.ToUpper
                Case "EMP_ID"
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                Case "SUC_ID"
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                Case "CADENA_ID"
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Cadena_Id))
                Case "BODEGA_ID"
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Bodega_Id))
                Case "CLIENTE_MAYOREO"
                    ' Any value of 2 or more, including the default, adds no condition.
                    If _Cliente_Mayoreo < 2 Then pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Cliente_Mayoreo))
                Case "CLIENTE_ID"
                    ' The default 0 adds no condition.
                    If _Cliente_Id > 0 Then pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Igual, New TValue(_Cliente_Id))
                Case Else
                    ' Every unrecognised bare name ends up here, so a typo in a configured filter
                    ' becomes a date comparison on that name.
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.Mayor, New TValue(pFechaUltimaSinc))
            End Select
        ElseIf lstColumnaValor.Count = 2 Then
            pQuery.Where(New TField(pAlias, lstColumnaValor(0)), OperadoresFiltros.Igual, New TValue(lstColumnaValor(1)))
        End If
    End Sub
    ''' <summary>
    ''' Upserts the progress date for company, branch and table: update first, insert when no row
    ''' matched. The insert leaves Tabla_Consecutivo unset. Returns False with _MsgError set on
    ''' failure.
    ''' </summary>
    Private Function Sincronizar_Tablas_ActualizarFecha(pTabla_Nombre As String, pFecha As DateTime) As Boolean
        Try
            Dim Upd As New TUpdate(_ConexionOrigen)
            With Upd
                .Table = "Chat_Sincroniza_Tablas_Sucursal"
                .SetValue("Tabla_Fec_Sincroniza", New TValue(pFecha))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                .Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTabla_Nombre))

                If .Execute Then
                    If .RowAfected = 0 Then
                        'Si no existe, la inserta
                        Dim Ins As New TInsert(_ConexionOrigen)
                        With Ins
                            .Table = "Chat_Sincroniza_Tablas_Sucursal"
                            .Into("Emp_Id", New TValue(_Emp_Id))
                            .Into("Suc_Id", New TValue(_Suc_Id))
                            .Into("Tabla_Nombre", New TValue(pTabla_Nombre))
                            .Into("Tabla_Fec_Sincroniza", New TValue(pFecha))

                            If Not .Execute Then
                                Metodos.Save_Msg(Me, Ins.MSG_Error, "Sincronizar_Tablas_ActualizarFecha_Auto")
                                _MsgError = Ins.MSG_Error
                                Return False
                            End If
                        End With
                    End If
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Sincronizar_Tablas_ActualizarFecha_Auto")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits the encoded table name, upserts the batch, then writes the current _MsgError to
    ''' Error_Mensaje: empty if every row succeeded, the last row error if not. Exceptions here are
    ''' only logged.
    ''' </summary>
    Private Sub Sincronizar_Datos_Local(pTabla As DataTable)
        Try
            ' Element 0 is the origin name, element 1 the destination, as set in
            ' Sincronizar_Tablas_Datos.
            Dim Lista = pTabla.TableName.Split("#"c)

            Sincronizar_Tabla_Local(pTabla, Lista(0), Lista(1))

            'Registra mensaje en el servidor
            Dim Upd As New TUpdate(_ConexionOrigen)
            With Upd
                .Table = "Chat_Sincroniza_Tablas"
                .SetValue("Error_Mensaje", New TValue(If(_MsgError.Length > 200, _MsgError.Substring(0, 200), _MsgError)))
                .Where(New TField("Tabla_Origen_Nombre"), OperadoresFiltros.Igual, New TValue(Lista(0)))

                If .Execute Then
                    .Clear()
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Sincronizar_Datos_Local_Auto")
                End If
            End With
        Catch ex As Exception
            ' Unlike the other handlers, this one neither sets _MsgError nor passes Me.
            Metodos.Save_Msg(Me.GetType().ToString, ex.Message, ex.Source)
        End Try

    End Sub

    ''' <summary>
    ''' For each row, an UPDATE of all columns keyed by the primary key columns is tried, and an
    ''' INSERT follows when it touches no row. A failed row is logged and overwrites _MsgError, and
    ''' the loop goes on. The highest single-column key is then saved as the consecutive.
    ''' </summary>
    Private Function Sincronizar_Tabla_Local(pDatos As DataTable, pTabla_Origen_Nombre As String, pTabla_Destino_Nombre As String) As Boolean
        Try
            If Not IsNothing(pDatos) AndAlso pDatos.Rows.Count > 0 Then
                Dim Consecutivo As Long = 0

                If pDatos.PrimaryKey.Count = 1 Then
                    ' MAX over the key column. Example: keys 101 to 600 give 600, and the next
                    ' page reads keys above 600. A non-numeric result leaves 0, so no consecutive
                    ' is stored.
                    Long.TryParse(pDatos.Compute(String.Format("MAX({0})", pDatos.PrimaryKey(0).ColumnName), "").ToString, Consecutivo)
                End If

                For Each row As DataRow In pDatos.Rows
                    Dim Upd As New TUpdate(_ConexionDestino)
                    With Upd
                        .Table = pTabla_Destino_Nombre

                        Dim Ins As New TInsert(_ConexionDestino)
                        With Ins
                            .Table = pTabla_Destino_Nombre

                            For Each dc As DataColumn In row.Table.Columns
                                ' Both statements get every column, so the update also rewrites
                                ' the key columns with their current values.
                                Upd.SetValue(dc.ColumnName, New TValue(row(dc.Ordinal)))
                                Ins.Into(dc.ColumnName, New TValue(row(dc.Ordinal)))
                            Next

                            For Each col As DataColumn In pDatos.PrimaryKey
                                Upd.Where(New TField(col.ColumnName), OperadoresFiltros.Igual, New TValue(row(col.ColumnName)))
                            Next

                            'Update the record
                            If Upd.Execute Then
                                'Si no lo actualizó, lo inserta
                                If Upd.RowAfected = 0 Then
                                    If Not Ins.Execute Then
                                        Metodos.Save_Msg(Me, Ins.MSG_Error, "Sincronizar_Tabla_Local_Auto")
                                        _MsgError = Ins.MSG_Error
                                    End If
                                End If
                            Else
                                Metodos.Save_Msg(Me, Upd.MSG_Error, "Sincronizar_Tabla_Local_Auto")
                                _MsgError = Upd.MSG_Error
                            End If
                        End With
                    End With
                Next

                If Consecutivo > 0 Then
                    ' The stored consecutive is read by the next recursive call of
                    ' Sincronizar_Tablas_Proceso for its greater-than condition.
                    Sincronizar_Tablas_ActualizarConsecutivo(pTabla_Origen_Nombre, Consecutivo)
                End If
            End If
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same upsert pattern as Sincronizar_Tablas_ActualizarFecha, for Tabla_Consecutivo.
    ''' </summary>
    Private Function Sincronizar_Tablas_ActualizarConsecutivo(pTabla_Nombre As String, pConsecutivo As Long) As Boolean
        Try
            Dim Upd As New TUpdate(_ConexionOrigen)
            With Upd
                .Table = "Chat_Sincroniza_Tablas_Sucursal"
                .SetValue("Tabla_Consecutivo", New TValue(pConsecutivo))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                .Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTabla_Nombre))

                If .Execute Then
                    If .RowAfected = 0 Then
                        'Si no existe, la inserta
                        Dim Ins As New TInsert(_ConexionOrigen)
                        With Ins
                            .Table = "Chat_Sincroniza_Tablas_Sucursal"
                            .Into("Emp_Id", New TValue(_Emp_Id))
                            .Into("Suc_Id", New TValue(_Suc_Id))
                            .Into("Tabla_Nombre", New TValue(pTabla_Nombre))
                            ' A new progress row gets the 1900-01-01 date, so date filters still
                            ' take every dated row until the table finishes and the run date is
                            ' stamped.
                            .Into("Tabla_Fec_Sincroniza", New TValue("1900-01-01"))
                            .Into("Tabla_Consecutivo", New TValue(pConsecutivo))

                            If Not .Execute Then
                                Metodos.Save_Msg(Me, Ins.MSG_Error, "Sincronizar_Tablas_ActualizarConsecutivo_Auto")
                                _MsgError = Ins.MSG_Error
                                Return False
                            End If
                        End With
                    End If
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Sincronizar_Tablas_ActualizarConsecutivo_Auto")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the configuration rows in the requested Tabla_Orden direction. An empty name returns
    ''' every row; otherwise only the column side is uppercased before comparing. Returns Nothing on
    ''' failure.
    ''' </summary>
    Private Function Sincronizar_Tablas_ConsultarTablas(pTabla_Nombre As String, pTipoOrden As TipoOrden) As DataTable
        Dim Result As DataTable = Nothing

        Try
            Dim Query As New TQuery(_ConexionOrigen)
            Query.Selected(New TField("A", "Tabla_Origen_Nombre"))
            Query.Selected(New TField("A", "Tabla_Orden"))
            Query.Selected(New TField("A", "Tabla_Origen_Llaves"))
            Query.Selected(New TField("A", "Tabla_Origen_Filtro"))
            Query.Selected(New TField("A", "Tabla_Maximo"))
            Query.Selected(New TField("A", "Tabla_Nombre_Consecutivo"))
            Query.Selected(New TField("A", "Tabla_Join1_Nombre"))
            Query.Selected(New TField("A", "Tabla_Join1_Llaves"))
            Query.Selected(New TField("A", "Tabla_Join1_Filtro"))
            Query.Selected(New TField("A", "Tabla_Join2_Nombre"))
            Query.Selected(New TField("A", "Tabla_Join2_Llaves"))
            Query.Selected(New TField("A", "Tabla_Join2_Filtro"))
            Query.Selected(New TField("A", "Tabla_Destino_Nombre"))
            Query.Selected(New TField("A", "Tabla_Destino_Delete"))
            Query.From(New TFrom("Chat_Sincroniza_Tablas", "A", True))
            If Not String.IsNullOrEmpty(pTabla_Nombre) Then Query.Where(New TUpper(New TField("A", "Tabla_Origen_Nombre")), OperadoresFiltros.Igual, New TValue(pTabla_Nombre))
            Query.OrdenBy("A", "Tabla_Orden", pTipoOrden)

            If Query.Open Then
                Result = Query.Data
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Sincronizar_Tablas_ConsultarTablas")
                _MsgError = Query.MSG_Error
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Loads the saved date and consecutive for company, branch and table into the ByRef arguments.
    ''' With no progress row they keep the caller's values. The first check skips the consecutive,
    ''' so paging restarts at 0. A failed conversion, such as from a DBNull, is logged and keeps any
    ''' value already set.
    ''' </summary>
    Private Sub Sincronizar_Tablas_ObtenerDatosSincronizacion(pTabla_Origen_Nombre As String, pPrimeraVerificacion As Boolean, ByRef _Fecha_Ultima_Sincronizacion As Date, ByRef _Consecutivo As Int64)
        Try
            Dim Query As New TQuery(_ConexionOrigen)
            Query.Selected(New TField("A", "Tabla_Fec_Sincroniza"))
            Query.Selected(New TField("A", "Tabla_Consecutivo"))
            Query.From(New TFrom("Chat_Sincroniza_Tablas_Sucursal", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
            Query.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTabla_Origen_Nombre))

            If Query.Open AndAlso Query.RowCount > 0 Then
                _Fecha_Ultima_Sincronizacion = CDate(Query.Data.Rows(0).Item("Tabla_Fec_Sincroniza"))
                If Not pPrimeraVerificacion Then _Consecutivo = CLng(Query.Data.Rows(0).Item("Tabla_Consecutivo"))
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Applies logged deletions since the deletion entry's last date: entries are grouped per table
    ''' and removed from the destination tables by their consecutive values, and then the date is
    ''' stamped even if some delete failed.
    ''' </summary>
    Private Sub Sincronizar_Tablas_BorrarTablas(pTabla_Nombre As String, pFecha As DateTime)
        Try
            Dim _Fecha_Ultima_Sincronizacion As DateTime = CDate("1900/01/01")
            Dim _Consecutivo As Long = 0
            Sincronizar_Tablas_ObtenerDatosSincronizacion(pTabla_Nombre, False, _Fecha_Ultima_Sincronizacion, _Consecutivo)

            Dim oBorrado As New TBitTablaBorrar(_ConexionOrigen)
            ' Lists deletion log entries since the given date whose table appears as
            ' Tabla_Origen_Nombre in the configuration table.
            Dim LstTablasBorrar As List(Of Accesotablas.TRegBitTablaBorrar) = oBorrado.ListaPorSincronizar(String.Empty, "Chat_Sincroniza_Tablas", "Tabla_Origen_Nombre", _Fecha_Ultima_Sincronizacion)

            If Not IsNothing(LstTablasBorrar) AndAlso LstTablasBorrar.Count > 0 Then
                ' Groups consecutives into one comma list per table. Example: (Ventas,10),
                ' (Ventas,12), (Clientes,7) give Ventas "10,12" and Clientes "7". Later key
                ' lookups are case-sensitive.
                Dim dtTablasBorrar = LstTablasBorrar.GroupBy(Function(tb) tb.Tabla_Nombre).ToDictionary(Function(group) group.Key, Function(group) (String.Join(",", group.[Select](Function(lstConsecutivos) lstConsecutivos.Consecutivo))))

                ' Descending Tabla_Orden runs deletions in the reverse order of the loading
                ' sequence.
                Dim DataTablas As DataTable = Sincronizar_Tablas_ConsultarTablas(String.Empty, TipoOrden.Descendente)
                If Not IsNothing(DataTablas) AndAlso DataTablas.Rows.Count > 0 Then
                    _Data = Nothing
                    For Each row As DataRow In DataTablas.Rows
                        If dtTablasBorrar.ContainsKey(CStr(row("Tabla_Origen_Nombre"))) Then
                            ' If a row's Tabla_Nombre_Consecutivo is empty, the delete gets no
                            ' condition and removes every row of that destination table.
                            Sincronizar_Tablas_BorrarDatosTabla(CStr(row("Tabla_Destino_Nombre")), CStr(row("Tabla_Nombre_Consecutivo")), dtTablasBorrar(CStr(row("Tabla_Origen_Nombre"))))
                        End If
                    Next
                End If
            End If

            Sincronizar_Tablas_ActualizarFecha(pTabla_Nombre, pFecha)
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Deletes from the destination table; with a consecutive column only rows whose value is in
    ''' the comma list, otherwise every row. Returns False with _MsgError set on failure.
    ''' </summary>
    Private Function Sincronizar_Tablas_BorrarDatosTabla(pTabla_Nombre As String, Tabla_Nombre_Consecutivo As String, Consecutivos As String) As Boolean
        Try
            Dim Del As New TDelete(_ConexionDestino)
            With Del
                .Table = pTabla_Nombre

                'Filtrar consecutivos si existe algún código
                If Not String.IsNullOrEmpty(Tabla_Nombre_Consecutivo) Then
                    .Where(New TField(Tabla_Nombre_Consecutivo), OperadoresFiltros.En, New TConjunto(Consecutivos))
                End If

                If .Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Remove")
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
