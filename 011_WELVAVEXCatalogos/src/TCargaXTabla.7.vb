' Loads spreadsheet rows for article agreements and affiliate agreements into a uniquely named
' temporary table with a bulk copy, checks them there, and only then applies the chosen action to
' the configured destination table. Both functions follow the same sequence: read the table key,
' create the temporary table, bulk copy, map articles to their equivalents when the table has an
' article column, run the duplicate, dependency and agreement checks, read the loadable columns
' from the cx_Tabla_columna configuration, apply per-column type, length and default checks, and
' look for MsgError values left in the temporary table. Each exit path tries to drop the temporary
' table. An empty string return means success; any other text is the error message for the caller.
Imports WELVAVEX.AccesoDatos
Imports System.Runtime.CompilerServices

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Carga Masiva Convenios Artículos - Afiliados..."
    'Data Table > BulkCopy
    Public Function Carga_Masiva_BulkCopy_Convenio_Articulo(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas() As String) As String
        ' Returns an empty string when the rows were applied, otherwise the validation or error
        ' text, so the caller must treat any non-empty result as failure.
        Dim GuidTemp As String = Guid.NewGuid.ToString
        ' The first eight characters of a new GUID make the name unique per call, e.g. pTabla 57
        ' and a GUID beginning 3f2a9c1e give Temp_Carga_Masiva_TablaId57_3f2a9c1e, so concurrent
        ' loads of the same table do not share a temporary table.
        Dim TablaTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(GuidTemp, 1, 8)
        ' Built from the same GUID prefix, so it carries the same text as the table name and is
        ' handed to the creation routine together with the key.
        Dim PKTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(GuidTemp, 1, 8)
        ' Read before the Try, so an exception raised while looking up the key leaves this method
        ' without reaching the Catch, its logging or _MsgError.
        Dim LLave As String = Consultar_Llave_CXTabla(pBD, pTabla)

        ' From here on, any exception falls to the Catch, which drops the temporary table, logs
        ' the message and returns it instead of rethrowing.
        Try

            'Validar que la tabla tenga llave primaria... 
            If LLave = "" Then Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")

            'Creación de la tabla temporal... 
            If Not Me.Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal, PKTemporal, _
                                              LLave, pColumnas, -1) Then Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")

            'BulkCopy
            If Not Me.Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, TablaTemporal, 30, pDt) Then Throw New Exception("Se produjo un error almacenando los datos.")

            'Artículos... 
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                ' Runs on the temporary table before any validation, so the later checks and the
                ' final action see the equivalent article values rather than those typed in the
                ' file.
                Dim ResultBoolean As Boolean = Me.Actualizar_Articulos_Equivalentes(TablaTemporal)
                If Not ResultBoolean Then Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
            End If


            'Validación de Descuentos Duplicados para el mismo Artículo 
            Dim ResultVAF As String = Me.Validar_Duplicados_Descuento_Articulo(TablaTemporal, LLave)
            ' Each validator returns text only when it finds problems; the temporary table is
            ' dropped here and the text is returned directly, so these outcomes are neither logged
            ' by this method nor stored in _MsgError.
            If Not String.IsNullOrEmpty(ResultVAF) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultVAF
            End If


            'Validar_Dependencias ... 
            Dim ResultDep As String = Me.Validar_Dependencias(pBD, pTabla, TablaTemporal)
            If Not String.IsNullOrEmpty(ResultDep) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultDep
            End If

            'Validar Conveniós y Tipos de Artículos 
            Dim ResultTasT As String = Me.Validar_Tipo_Articulo(TablaTemporal)
            ' Last of the pre-checks; they run in sequence and the first one that reports problems
            ' ends the load, so the later checks never run for that file.
            If Not String.IsNullOrEmpty(ResultTasT) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultTasT
            End If



            'Obtener las columnas VÁLIDAS para insertar...
            '-----------------------------------------------
            Dim JoinColumnas As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            ' Joins each configured column to its owning table entry on both bd_id and tabla_id so
            ' the table name can be read along with the columns.
            With JoinColumnas
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim Q As New TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))

                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(JoinColumnas)


                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' Only columns flagged columna_cargar = 1 take part; columns not flagged are
                ' neither validated nor passed to the insert or update action.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))

                ' The order matters because ColumnasString below follows it, so the column list
                ' handed to the action keeps the configured sequence.
                .OrdenBy(New TField("A", "columna_orden"))

                If .Open Then
                    ' Zero configured columns is treated as an error rather than as an empty load.
                    If .RowCount > 0 Then
                        ' Comma-separated list of the loadable column names in columna_orden
                        ' order, e.g. three configured rows give col1,col2,col3.
                        Dim ColumnasString As String = String.Join(",", .Data.Rows.Cast(Of Object) _
                            .Select(Function(A) CType(A("columna_nombre_tabla"), String)) _
                            .ToArray)

                        ' Every row shares the same tabla_nombre because the filter fixes bd_id
                        ' and tabla_id, so the first row is enough.
                        Dim NombreTabla As String = CType(.Data.Rows(0).Item("tabla_nombre"), String)

                        'Validar que cumpla con todas las reglas definidas a la columna...
                        For Each X As DataRow In .Data.Rows
                            ' A NULL length throws an InvalidCastException in CType, which the
                            ' Catch below turns into the returned message. A NULL default value is
                            ' passed as Nothing.
                            Validar_TipoDato_Longitud_ValorXDefecto(CType(X("columna_nombre_tabla"), String), CType(X("columna_tipo"), String), CType(X("columna_largo"), Integer), _
                                                                    If(IsDBNull(X("columna_valorxdefecto")), Nothing, CType(X("columna_valorxdefecto"), String)), TablaTemporal, 0)
                        Next

                        ' Collects every row of the temporary table whose MsgError is not empty
                        ' after the column checks; any such row stops the load before the
                        ' destination table is touched.
                        Dim QErr As New TQuery(_Transaccion.Conexion)
                        With QErr
                            .Selected(New TField("MsgError"))

                            .From(New TFrom(TablaTemporal, True))

                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                            If .Open Then
                                If .RowCount > 0 Then
                                    Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)

                                    ' Messages are concatenated with no separator, so each stored
                                    ' MsgError has to carry its own delimiter if the caller is to
                                    ' tell them apart.
                                    Dim Z As String = String.Join("", .Data.Rows.Cast(Of Object) _
                                           .Select(Function(B) B("MsgError")) _
                                           .ToArray)

                                    Return Z
                                Else
                                    '--------------------------------------------------------------------------------------------
                                    'Antes de almacenar los datos en la tabla real, se debe resolver relación con la tabla real
                                    '---------------------------------------------------------------------------------------------
                                    Dim Usuario_Id As Integer = -1
                                    ' The user id is taken from the first row only; if the column
                                    ' exists but the table has no rows, or the value is NULL, the
                                    ' index or cast throws and the Catch returns the message.
                                    ' Without the column, -1 is passed.
                                    If pDt.Columns.Contains("Usuario_Id") Then
                                        Usuario_Id = CType(pDt.Rows(0).Item("Usuario_Id"), Integer)
                                    End If

                                    ' A failed action throws, so the Catch drops the temporary
                                    ' table and logs the error.
                                    If Not Ejecutar_Acciones_Sobre_Excel_Convenio_Articulo(pBD, pTabla, NombreTabla, TablaTemporal, pAccion, LLave, ColumnasString, Usuario_Id) Then Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")

                                    ' The drop after a successful action is checked; if it fails,
                                    ' the exception sends control to the Catch, which tries the
                                    ' drop once more and appends the manual-cleanup note.
                                    If Not Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal) Then Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & TablaTemporal & " se debe eliminar dicha tabla de forma manual.")
                                End If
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
            ' Reached only after the action and the drop have both succeeded.
            Return ""

        Catch EX As Exception
            ' When the drop in the next step also fails, a second part is appended after a |
            ' separator, so the returned text holds the original error followed by the
            ' manual-cleanup note.
            Dim Message As String = EX.Message

            'En caso que el flujo presente algún error, drop la tabla temporal...
            If Not Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal) Then Message &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & TablaTemporal & " se debe eliminar dicha tabla de forma manual."

            'Guarda el error en la bitácora...
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Message, EX.Source)
            ' Kept on the instance so callers can read the last failure after the call; only this
            ' exception path sets it.
            _MsgError = Message

            Return Message
        End Try
    End Function

    'Data Table > BulkCopy
    Public Function Carga_Masiva_BulkCopy_Convenio_Afiliado(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas() As String) As String
        ' Follows the same sequence and return convention as
        ' Carga_Masiva_BulkCopy_Convenio_Articulo, differing in the agreement check and in an
        ' extra parentage check for new records.
        Dim GuidTemp As String = Guid.NewGuid.ToString
        Dim TablaTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(GuidTemp, 1, 8)
        Dim PKTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(GuidTemp, 1, 8)
        ' As in the article load, the key lookup sits outside the Try, so its exceptions bypass
        ' the cleanup and logging below.
        Dim LLave As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try

            'Validar que la tabla tenga llave primaria... 
            If LLave = "" Then Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")

            'Creación de la tabla temporal... 
            If Not Me.Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal, PKTemporal, _
                                              LLave, pColumnas, -1) Then Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")

            'BulkCopy
            If Not Me.Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, TablaTemporal, 30, pDt) Then Throw New Exception("Se produjo un error almacenando los datos.")

            'Artículos... 
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                ' Equivalent article values replace the loaded ones before validation, exactly as
                ' in the article load.
                Dim ResultBoolean As Boolean = Me.Actualizar_Articulos_Equivalentes(TablaTemporal)
                If Not ResultBoolean Then Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
            End If


            'Validación de Descuentos Duplicados para el mismo Artículo 
            Dim ResultVAF As String = Me.Validar_Duplicados_Descuento_Articulo(TablaTemporal, LLave)
            ' Returning here drops the temporary table and hands back the validator's text without
            ' logging it or setting _MsgError.
            If Not String.IsNullOrEmpty(ResultVAF) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultVAF
            End If


            'Validar_Dependencias ... 
            Dim ResultDep As String = Me.Validar_Dependencias(pBD, pTabla, TablaTemporal)
            If Not String.IsNullOrEmpty(ResultDep) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultDep
            End If

            'Validar Conveniós 
            Dim ResultTasT As String = Me.Validar_Convenios_Afiliado(TablaTemporal)
            If Not String.IsNullOrEmpty(ResultTasT) Then
                Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                Return ResultTasT
            End If


            'Obtener las columnas VÁLIDAS para insertar...
            '-----------------------------------------------
            Dim JoinColumnas As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With JoinColumnas
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim Q As New TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))

                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(JoinColumnas)


                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))

                .OrdenBy(New TField("A", "columna_orden"))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Column list in columna_orden order, passed unchanged to the affiliate
                        ' action.
                        Dim ColumnasString As String = String.Join(",", .Data.Rows.Cast(Of Object) _
                            .Select(Function(A) CType(A("columna_nombre_tabla"), String)) _
                            .ToArray)

                        Dim NombreTabla As String = CType(.Data.Rows(0).Item("tabla_nombre"), String)

                        'Validar que cumpla con todas las reglas definidas a la columna...
                        For Each X As DataRow In .Data.Rows
                            ' A NULL length fails the CType cast and ends in the Catch. A NULL
                            ' default value is passed as Nothing.
                            Validar_TipoDato_Longitud_ValorXDefecto(CType(X("columna_nombre_tabla"), String), CType(X("columna_tipo"), String), CType(X("columna_largo"), Integer), _
                                                                    If(IsDBNull(X("columna_valorxdefecto")), Nothing, CType(X("columna_valorxdefecto"), String)), TablaTemporal, 0)
                        Next

                        Dim QErr As New TQuery(_Transaccion.Conexion)
                        With QErr
                            .Selected(New TField("MsgError"))

                            .From(New TFrom(TablaTemporal, True))

                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                            If .Open Then
                                If .RowCount > 0 Then
                                    Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)

                                    ' Concatenated without a separator, as in the article load.
                                    Dim Z As String = String.Join("", .Data.Rows.Cast(Of Object) _
                                           .Select(Function(B) B("MsgError")) _
                                           .ToArray)

                                    Return Z
                                Else
                                    '--------------------------------------------------------------------------------------------
                                    'Antes de almacenar los datos en la tabla real, se debe resolver relación con la tabla real
                                    '---------------------------------------------------------------------------------------------

                                    If pAccion = 1 Then
                                        'Solo para registros nuevos validar llave foránea + parentesco únicos 
                                        Dim ResultRet As String = Me.Validar_Parentesco_Convenio_Afiliado(NombreTabla, TablaTemporal, LLave)

                                        ' The foreign key and parentage uniqueness check runs only
                                        ' when pAccion is 1; for any other action value the data
                                        ' goes straight to the action. It runs after the MsgError
                                        ' check, so it only sees rows that passed the column
                                        ' rules.
                                        If Not String.IsNullOrEmpty(ResultRet) Then
                                            Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal)
                                            Return ResultRet
                                        End If
                                    End If

                                    Dim Usuario_Id As Integer = -1
                                    If pDt.Columns.Contains("Usuario_Id") Then
                                        ' Same first-row rule as the article load: a missing row
                                        ' or NULL value throws and ends in the Catch, and -1
                                        ' remains when the column is absent.
                                        Usuario_Id = CType(pDt.Rows(0).Item("Usuario_Id"), Integer)
                                    End If

                                    ' A failed action throws into the Catch, which drops the
                                    ' temporary table and logs the message.
                                    If Not Ejecutar_Acciones_Sobre_Excel_Convenio_Afiliado(pBD, pTabla, NombreTabla, TablaTemporal, pAccion, LLave, ColumnasString, Usuario_Id) Then Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")

                                    ' A failed drop here sends control to the Catch, which tries
                                    ' the drop again and appends the manual-cleanup note.
                                    If Not Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal) Then Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & TablaTemporal & " se debe eliminar dicha tabla de forma manual.")
                                End If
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
            ' The empty string signals success to the caller.
            Return ""
        Catch EX As Exception
            Dim Message As String = EX.Message

            'En caso que el flujo presente algún error, drop la tabla temporal...
            If Not Me.Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, TablaTemporal) Then Message &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & TablaTemporal & " se debe eliminar dicha tabla de forma manual."

            'Guarda el error en la bitácora...
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Message, EX.Source)
            ' Only the exception path sets _MsgError; the early validation returns leave its
            ' previous value in place.
            _MsgError = Message

            Return Message
        End Try
    End Function
#End Region


End Class
