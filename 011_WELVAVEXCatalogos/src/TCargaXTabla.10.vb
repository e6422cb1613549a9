' Runs a bulk user-deactivation load and reads this class's catalog configuration from CX_Tabla
' and CX_Tabla_Columna. Baja_Masiva_Usuarios_BulkCopy looks up the target table's key and
' bulk-copies the incoming DataTable into a uniquely named temporary table. It then checks that
' table for duplicates, dependencies and per-column type, length and default problems before
' applying the requested action. Validation or error text comes back as the return string, and an
' empty string means success. Once inside the Try, every exit attempts to drop the temporary
' table. The other members read configuration through the shared transaction connection, scoped by
' the BD_Id and Tabla_Id held in _Cols.
#Region " Imports "

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

#End Region

Partial Public Class TCargaXTabla
    Inherits TManagerTable

    ''' <summary>
    ''' The result is the contract with callers: "" when the action ran and cleanup succeeded,
    ''' otherwise duplicate, dependency or column messages, or an exception message. Only the
    ''' exception path also records the text in _MsgError and through Metodos.Save_Msg.
    ''' </summary>
    Public Function Baja_Masiva_Usuarios_BulkCopy(ByVal pConexion As String, ByVal pDt As DataTable, ByVal pAccion As Integer, ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pColumnas As String()) As String
        Dim vGuid As String = Guid.NewGuid().ToString()
        ' The suffix is the first 8 characters of a fresh GUID, for example "3f2a9c1b", so
        ' concurrent runs get different temporary table names. The name and the display name
        ' passed to the creation call are built identically.
        Dim vTablaTemporal As String = "Temp_Baja_Masiva_Usuarios" & Mid(vGuid, 1, 8)
        Dim vNombreTemporal As String = "Temp_Baja_Masiva_Usuarios" & Mid(vGuid, 1, 8)
        ' This call sits outside the Try, so a missing CX_Tabla row or a failed lookup query
        ' throws straight to the caller, with no message saved and no temporary table drop.
        Dim vLlave As String = Consultar_Llave_CXTabla(pBD, pTabla)
        Try
            If vLlave = "" Then Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            ' The temporary table is created on the transaction's connection string, with the key
            ' column and the caller's column list. The later checks query this table by name, so
            ' it must exist before the bulk copy.
            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal, vNombreTemporal, vLlave, pColumnas, -1) Then Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, vTablaTemporal, 30, pDt) Then Throw New Exception("Se produjo un error almacenando los datos.")

            ' Duplicates are judged on the configured key column. Any non-empty text ends the run
            ' after the drop, and the outcome of that drop is not checked on this path.
            Dim vDuplicados As String = Validar_Duplicados_Baja_Masiva_Usuario(vTablaTemporal, vLlave)
            If Not String.IsNullOrEmpty(vDuplicados) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal)
                Return vDuplicados
            End If

            ' This runs only after the duplicate check passes, so dependency messages never mix
            ' with duplicate messages.
            Dim vDependencias As String = Validar_Dependencias_Baja_Masiva_Usuarios(pBD, pTabla, vTablaTemporal)
            If Not String.IsNullOrEmpty(vDependencias) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal)
                Return vDependencias
            End If

            ' The inner join on both bd_id and tabla_id attaches tabla_nombre to each column row.
            ' A column row with no matching cx_tabla entry is left out of the result.
            Dim vJoin As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With vJoin
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim vQuery As New TQuery(_Transaccion.Conexion)
            With vQuery
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(vJoin)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' Only columns flagged columna_cargar = 1 are validated, in ascending
                ' columna_orden. With no such columns, the run fails with the "no columns
                ' configured" message below.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)
                If .Open() Then
                    If .RowCount > 0 Then
                        For Each vFila As DataRow In .Data.Rows
                            ' Each column goes through the per-column check with its configured
                            ' type, length and default, targeting the temporary table. CStr and
                            ' CInt on a NULL configuration value throw, and the Catch handles
                            ' that. Outcomes are read afterwards only from MsgError.
                            Validar_TipoDato_Longitud_ValorXDefecto(CStr(vFila("columna_nombre_tabla")), CStr(vFila("columna_tipo")), CInt(vFila("columna_largo")), CStr(vFila("columna_valorxdefecto")), vTablaTemporal, 0)
                        Next

                        Dim vQueryErrores As New TQuery(_Transaccion.Conexion)
                        With vQueryErrores
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(vTablaTemporal, True))
                            ' Rows whose MsgError is not the empty string count as errors. Rows
                            ' where it is NULL do not match this comparison under SQL semantics.
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open() Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal)
                                    ' The messages are concatenated with no separator, so any
                                    ' delimiting must already be inside each MsgError value. For
                                    ' example, rows "x;" and "y;" give "x;y;". The drop happens
                                    ' before concatenation because only .Data is needed
                                    ' afterwards.
                                    Dim vErrores As String = String.Join("", .Data.Rows.Cast(Of Object)().Select(Function(A) A("MsgError")).ToArray())
                                    Return vErrores
                                End If

                                ' The action runs on pConexion with the original pDt, not the
                                ' temporary table. pAccion is narrowed to Short, so a value above
                                ' 32767 raises an overflow that the Catch turns into the returned
                                ' message.
                                If Not Ejecutar_Acciones_Sobre_Excel_Baja_Masiva_Usuarios(pConexion, pDt, CShort(pAccion)) Then Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                ' A failed drop after a successful action still throws. The Catch
                                ' then attempts the drop again and appends the manual-cleanup text
                                ' if that fails too.
                                If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal) Then Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & vTablaTemporal & " se debe eliminar dicha tabla de forma manual.")
                            Else
                                Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With
                    Else
                        Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else
                    Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With
            Return ""
        Catch ex As Exception
            Dim vMensaje As String = ex.Message
            ' Every exception path attempts the drop, including failures raised before the
            ' temporary table was created. A failed drop appends a second message after a "|"
            ' separator, for example "Se produjo un error almacenando los datos.|Se produjo un
            ' error al eliminar...".
            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, vTablaTemporal) Then vMensaje = vMensaje & "|Se produjo un error al eliminar la estructura de la tabla temporal " & vTablaTemporal & " se debe eliminar dicha tabla de forma manual."
            Metodos.Save_Msg(Me, vMensaje, ex.Source)
            _MsgError = vMensaje
            Return vMensaje
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Fills _Cols from the first row of the first loaded table, so at least one row must be
        ' present. A NULL in any of these columns makes its CInt, CBool or CStr conversion throw.
        With _Data.Tables(0).Rows(0)
            _Cols.BD_Id = CInt(.Item("BD_id"))
            _Cols.Cargar = CBool(.Item("Tabla_Cargar"))
            _Cols.Conjunto = CInt(.Item("Tabla_Conjunto"))
            _Cols.Descripcion = CStr(.Item("Tabla_Descripcion"))
            _Cols.Inactiva_Identity = CBool(.Item("Tabla_Inactiva_Identity"))
            _Cols.Nombre = CStr(.Item("Tabla_Nombre"))
            _Cols.Nombre_Hoja_XLS = CStr(.Item("Tabla_Hoja_XLS"))
            _Cols.Orden = CInt(.Item("Tabla_Orden"))
            _Cols.Tabla_Id = CInt(.Item("Tabla_id"))
            _Cols.Tabla_Llave = CStr(.Item("Tabla_Llave"))
            _Cols.Tabla_Titulo = CStr(.Item("Tabla_Titulo"))
        End With
    End Sub

    ''' <summary>
    ''' The next id is the highest Tabla_id within the same BD_id plus one. For example, a maximum
    ''' of 7 gives 8. When no rows match, MAX yields NULL and 1 is returned. A failed query
    ''' throws.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        vQuery.Selected(New TMax(New TField("A", "Tabla_id"), "Maximo"))
        vQuery.From(New TFrom("CX_Tabla", "A", True))
        ' The maximum is scoped by _Cols.BD_Id, so BD_Id must be set before this runs. Ids are
        ' numbered separately for each database id.
        vQuery.Where(New TField("BD_id"), OperadoresFiltros.Igual, New TValue(_Cols.BD_Id))
        If vQuery.Open() Then
            If IsDBNull(vQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(vQuery.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Throw New Exception(vQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Builds the loadable columns (Columna_Cargar = 1) for the table in _Cols, ordered by
    ''' Columna_Orden. On a query error or a NULL that fails conversion, it returns Nothing and
    ''' stores the message in _MsgError, so callers must test for Nothing rather than an empty list.
    ''' </summary>
    Private Function Lista_Columnas() As List(Of TRegCXTablaColumna)
        Try
            Dim vLista As New List(Of TRegCXTablaColumna)
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "BD_id"))
            vQuery.Selected(New TField("A", "Tabla_id"))
            vQuery.Selected(New TField("A", "Columna_Nombre_Tabla", "Nombre_Tabla"))
            vQuery.Selected(New TField("A", "Columna_Nombre_XLS", "Nombre_XLS"))
            vQuery.Selected(New TField("A", "Columna_Descripcion", "Descripcion"))
            vQuery.Selected(New TField("A", "Columna_Orden", "Orden"))
            vQuery.Selected(New TField("A", "Columna_Cargar", "Cargar"))
            vQuery.Selected(New TField("A", "Columna_Tipo", "Tipo"))
            vQuery.Selected(New TField("A", "Columna_Tipo_Usuario", "Tipo_Usuario"))
            vQuery.Selected(New TField("A", "Columna_Largo", "Largo"))
            vQuery.Selected(New TField("A", "Columna_ValorxDefecto"))
            vQuery.Selected(New TField("A", "Columna_Validar_Contenido"))
            vQuery.From(New TFrom("CX_Tabla_Columna", "A", True))
            vQuery.Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(_Cols.BD_Id))
            vQuery.Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            vQuery.Where(New TField("A", "Columna_Cargar"), OperadoresFiltros.Igual, New TValue(1))
            vQuery.OrdenBy(New TField("A", "Columna_Orden"), TipoOrden.Ascendente)
            If vQuery.Open() Then
                ' The aliases given in Selected ("Nombre_Tabla", "Tipo" and the rest) are the keys
                ' read here. Columna_ValorxDefecto and Columna_Validar_Contenido keep their own
                ' names because no alias was given.
                vLista = vQuery.Data.Rows.Cast(Of Object)().Select(Function(A) New TRegCXTablaColumna With {
                    .BD_Id = CInt(A("BD_id")),
                    .Cargar = CBool(A("Cargar")),
                    .Descripcion = CStr(A("Descripcion")),
                    .Largo = CInt(A("Largo")),
                    .Nombre_Tabla = CStr(A("Nombre_Tabla")),
                    .Nombre_XLS = CStr(A("Nombre_XLS")),
                    .Orden = CInt(A("Orden")),
                    .Tabla_Id = CInt(A("Tabla_id")),
                    .Tipo_Dato = CStr(A("Tipo")),
                    .Tipo_Usuario = CStr(A("Tipo_Usuario")),
                    .ValorPorDefecto = CStr(A("Columna_ValorxDefecto")),
                    .ValidarContenido = CStr(A("Columna_Validar_Contenido"))
                }).ToList()
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
            Return vLista
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Columnas")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query and projection as the parameterless overload, with the same
    ''' Nothing-on-failure contract and _MsgError update.
    ''' </summary>
    Private Function Lista_Columnas(ByVal pTipo As Integer) As List(Of TRegCXTablaColumna)
        Try
            Dim vLista As New List(Of TRegCXTablaColumna)
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "BD_id"))
            vQuery.Selected(New TField("A", "Tabla_id"))
            vQuery.Selected(New TField("A", "Columna_Nombre_Tabla", "Nombre_Tabla"))
            vQuery.Selected(New TField("A", "Columna_Nombre_XLS", "Nombre_XLS"))
            vQuery.Selected(New TField("A", "Columna_Descripcion", "Descripcion"))
            vQuery.Selected(New TField("A", "Columna_Orden", "Orden"))
            vQuery.Selected(New TField("A", "Columna_Cargar", "Cargar"))
            vQuery.Selected(New TField("A", "Columna_Tipo", "Tipo"))
            vQuery.Selected(New TField("A", "Columna_Tipo_Usuario", "Tipo_Usuario"))
            vQuery.Selected(New TField("A", "Columna_Largo", "Largo"))
            vQuery.Selected(New TField("A", "Columna_ValorxDefecto"))
            vQuery.Selected(New TField("A", "Columna_Validar_Contenido"))
            vQuery.From(New TFrom("CX_Tabla_Columna", "A", True))
            vQuery.Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(_Cols.BD_Id))
            vQuery.Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            vQuery.Where(New TField("A", "Columna_Cargar"), OperadoresFiltros.Igual, New TValue(1))
            vQuery.OrdenBy(New TField("A", "Columna_Orden"), TipoOrden.Ascendente)
            If vQuery.Open() Then
                vLista = vQuery.Data.Rows.Cast(Of Object)().Select(Function(A) New TRegCXTablaColumna With {
                    .BD_Id = CInt(A("BD_id")),
                    .Cargar = CBool(A("Cargar")),
                    .Descripcion = CStr(A("Descripcion")),
                    .Largo = CInt(A("Largo")),
                    .Nombre_Tabla = CStr(A("Nombre_Tabla")),
                    .Nombre_XLS = CStr(A("Nombre_XLS")),
                    .Orden = CInt(A("Orden")),
                    .Tabla_Id = CInt(A("Tabla_id")),
                    .Tipo_Dato = CStr(A("Tipo")),
                    .Tipo_Usuario = CStr(A("Tipo_Usuario")),
                    .ValorPorDefecto = CStr(A("Columna_ValorxDefecto")),
                    .ValidarContenido = CStr(A("Columna_Validar_Contenido"))
                }).ToList()

                Select Case pTipo
                    Case 2
                    Case Else
                        Debug.WriteLine("Not between 1 and 10, inclusive")
                End Select
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
            Return vLista
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Columnas")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the tabla_llave text for one bd_id/tabla_id pair, taking the first row if several
    ''' match. A stored empty string comes back as "", and the bulk method treats that as an
    ''' unconfigured key.
    ''' </summary>
    Private Function Consultar_Llave_CXTabla(ByVal pBD As Integer, ByVal pTabla As Integer) As String
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        With vQuery
            .Selected(New TField("tabla_llave"))
            .From(New TFrom("cx_tabla", True))
            .Where(New TField("bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
            .Where(New TField("tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
            If .Open() Then
                If .RowCount > 0 Then
                    Return CStr(.Data.Rows(0)("tabla_llave"))
                Else
                    ' No configuration row and a failed query both raise exceptions, so the caller
                    ' never receives a value that stands for "not found".
                    Throw New Exception("El proceso de carga masiva no cuenta con la configuración necesaria en la base de datos para ejecutar el proceso.")
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
