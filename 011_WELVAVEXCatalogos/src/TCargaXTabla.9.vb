' Bulk-loads rows from a DataTable into a catalog table in two variants, one for users and one for
' article, branch and price data. Each copies the rows into a uniquely named work table through
' bulk copy, runs a chain of checks against that table, and performs the requested action only
' when every check passes. Validation findings come back as the returned text. Unexpected failures
' are caught, logged with Metodos.Save_Msg, stored in _MsgError and returned. An empty string
' means success, and each exit inside the Try attempts to drop the work table.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports System.Data.SqlClient
Imports System.Math
Imports System.Linq
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL

Partial Public Class TCargaXTabla
    Inherits TManagerTable

#Region "Carga Masiva"

    ''' <summary>
    ''' Returns "" on success, otherwise the accumulated error text. pColumnas shapes the work
    ''' table, while pDt supplies the rows and is also what the password check and the final action
    ''' operate on.
    ''' </summary>
    Public Function Alta_Masiva_Usuarios_BulkCopy(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas() As String) As String
        Dim _BdTemporal As Boolean = False
        Dim NewGuid As String = Guid.NewGuid.ToString
        ' Mid is 1-based, so this appends the first 8 characters of the GUID's text, the group
        ' before the first hyphen, making clashes between concurrent loads unlikely.
        Dim _TableName As String = "Temp_Alta_Masiva_Usuarios" & Mid(NewGuid, 1, 8)
        Dim _TableFullName As String = "Temp_Alta_Masiva_Usuarios" & Mid(NewGuid, 1, 8)
        ' This call sits outside the Try, so an exception from it reaches the caller directly and
        ' no work-table cleanup is attempted.
        Dim LLave_Tabla_Destino As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            ' An empty key aborts before the work table exists, yet the Catch still tries to drop
            ' it, which may append the manual-drop notice to the message.
            If LLave_Tabla_Destino = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            ' The work table gets its structure from pColumnas and the destination key; every
            ' later check queries it, so creation must succeed first.
            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName, _TableFullName, LLave_Tabla_Destino, pColumnas, -1) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            ' This fills the work table from pDt; the duplicate, dependency and type checks all
            ' read these copied rows, not pDt.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, _TableName, 30, pDt) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Validar Duplicados
            Dim strDuplicados As String = Validar_Duplicados_Alta_Masiva_Usuario(_TableName, LLave_Tabla_Destino)
            ' A duplicate finding is returned as data rather than thrown, so it skips Save_Msg and
            ' leaves _MsgError untouched; the table is dropped by hand here because the Catch will
            ' not run.
            If Not String.IsNullOrEmpty(strDuplicados) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                Return strDuplicados
            End If

            'Validar Dependencias
            Dim strDependencias As String = Validar_Dependencias_Alta_Masiva_Usuarios(pBD, pTabla, _TableName)
            ' Dependency failures follow the same return-not-throw path as duplicates, and only
            ' run once the duplicate check came back empty.
            If Not String.IsNullOrEmpty(strDependencias) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                Return strDependencias
            End If

            'Extraemos los datos correspondientes a las columnas(nombre en Excel - nombre de la tabla en la bd)
            Dim _JoinTablaColumnas As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            ' Joining on both bd_id and tabla_id pairs each column row with its own table's name,
            ' since tabla_id alone may repeat across databases.
            With _JoinTablaColumnas
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            ' Only columns flagged columna_cargar = 1 are validated, in columna_orden order.
            Dim _QryColumnasTabla As New TQuery(_Transaccion.Conexion)
            With _QryColumnasTabla
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(_JoinTablaColumnas)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

                ' If Open fails, the code throws; an empty result throws "no configured columns".
                ' Both paths end in the Catch, which drops the work table.
                If .Open Then
                    If .RowCount > 0 Then
                        'Validar Tipos de datos
                        Dim ColumnasVal = String.Join(",", _QryColumnasTabla.Data.Rows.Cast(Of Object).Select(Function(F) CStr(F("columna_nombre_tabla"))).ToArray)
                        Dim NombreTabla = CStr(_QryColumnasTabla.Data.Rows(0).Item("tabla_nombre"))
                        ' Each configured column is checked for type, length and default against
                        ' the work table; the findings are read back from its MsgError column by
                        ' the next query.
                        For Each Dr As DataRow In _QryColumnasTabla.Data.Rows
                            'Validar Tipos de datos
                            Validar_TipoDato_Longitud_ValorXDefecto(CStr(Dr.Item("columna_nombre_tabla")), CStr(Dr.Item("columna_tipo")), CInt(Dr.Item("columna_largo")), CStr(Dr.Item("columna_valorxdefecto")), _TableName, 0)
                        Next

                        ' Only rows whose MsgError is not "" are selected, so a clean file yields
                        ' zero rows and the action branch runs.
                        Dim _QryErrores As New TQuery(_Transaccion.Conexion)
                        With _QryErrores
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(_TableName, True))
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open Then
                                If .RowCount > 0 Then
                                    ' The error rows are already held in _QryErrores.Data, so
                                    ' dropping the table before building the message loses
                                    ' nothing.
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                                    ' Messages are joined with no separator, so each MsgError
                                    ' value must carry its own delimiter for the result to stay
                                    ' readable.
                                    Dim MSG As String = String.Join("", _QryErrores.Data.Rows.Cast(Of Object).Select(Function(F) F("MsgError")).ToArray)
                                    Return MSG
                                Else
                                    'Si llego aquí es porque el archivo cumplio con todas las validaciones, por lo que el siguiente paso es ejecutar la acción solicitada sobre los datos de la tabla temporal.
                                    If Not VerificaContraseña(pDt) Then
                                        ' Lists every pDt row with a non-empty MsgError; a row
                                        ' with linea 4 and MsgError "x" contributes "Linea:4.
                                        ' Error: x".
                                        Throw New Exception(String.Join("", (From F In pDt.Rows.Cast(Of Object) Where F("MsgError") <> "" Select "Linea:" & F("linea") & ". Error: " & F("MsgError")).ToArray).ToString)
                                    End If
                                    Dim ValorLLave = -1

                                    ' The action receives the original pDt and pAccion, not the
                                    ' work table, so the validated copy serves only as a checking
                                    ' buffer here.
                                    If Not Ejecutar_Acciones_Sobre_Excel_Alta_Masiva_Usuarios(pDt, pAccion) Then
                                        Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                    End If

                                    'Eliminamos el buffer de datos
                                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName) Then
                                        ' Throwing here sends control to the Catch, which tries
                                        ' the drop once more before reporting.
                                        Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & _TableName & " se debe eliminar dicha tabla de forma manual.")
                                    End If
                                End If

                            Else : Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With

                    Else : Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else : Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With
            ' Callers treat an empty string as success.
            Return "" 'Todo Ok.

        Catch ex As Exception
            Dim MSG As String = ex.Message
            ' The drop is retried on every caught failure; if it fails, a pipe-separated notice is
            ' appended so the leftover table can be removed manually.
            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName) Then
                MSG &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & _TableName & " se debe eliminar dicha tabla de forma manual."
            End If
            ' Only thrown failures are logged and kept in _MsgError; validation messages returned
            ' earlier are not.
            Metodos.Save_Msg(Me, MSG, ex.Source)
            _MsgError = MSG
            Return MSG
        End Try
    End Function

    ''' <summary>
    ''' Same pipeline as the user load, plus article-equivalence substitution and an article-branch
    ''' check. The action receives table names, Usuario_Id and the company id instead of pDt.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_ArticulosSucursalPrecio(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, Usuario_Id As Integer, pColumnas() As String) As String
        Dim NewGuid As String = Guid.NewGuid.ToString
        ' Same 8-character GUID suffix as the user load, with a different prefix so the two loads
        ' never share a work-table name.
        Dim _TableName As String = "Temp_Carga_Masiva_Precio_Detalle" & Mid(NewGuid, 1, 8)
        Dim _TableFullName As String = "Temp_Carga_Masiva_Precio_Detalle" & Mid(NewGuid, 1, 8)
        Dim LLave_Tabla_Destino As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            If LLave_Tabla_Destino = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName, _TableFullName, LLave_Tabla_Destino, pColumnas, -1) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            ' Must run before Actualizar_Articulos_Equivalentes and the later checks, which all
            ' operate on the work table's rows.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, _TableName, 30, pDt) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Cuando es un archivo de precio para artículos, entonces todo artículo equivalente se cambia por su principal
            'para validar precio, actualizarlo o insertarlo.
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                ' Runs only when the target table has an article column; replacing equivalents
                ' first means the branch, duplicate and dependency checks see principal articles.
                Dim resp As Boolean = Actualizar_Articulos_Equivalentes(_TableName)
                If Not resp Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If

            'Validar que el artículo tenga relación con la sucursal
            Dim RespArtSucu As String = Validar_Articulo_Sucursal_Existe(_TableName)
            ' The article-branch check runs before duplicates, so a file with both problems
            ' reports only the missing relations.
            If Not String.IsNullOrEmpty(RespArtSucu) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                Return RespArtSucu
            End If

            'Validar Duplicados
            Dim strDuplicados As String = Validar_Duplicados_Descuento_Articulo(_TableName, LLave_Tabla_Destino)
            If Not String.IsNullOrEmpty(strDuplicados) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                Return strDuplicados
            End If

            'Validar Dependencias
            Dim strDependencias As String = Validar_Dependencias(pBD, pTabla, _TableName)
            If Not String.IsNullOrEmpty(strDependencias) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                Return strDependencias
            End If

            'Extraemos los datos correspondientes a las columnas(nombre en Excel - nombre de la tabla en la bd)
            Dim _JoinTablaColumnas As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)

            With _JoinTablaColumnas
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim _QryColumnasTabla As New TQuery(_Transaccion.Conexion)
            With _QryColumnasTabla
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(_JoinTablaColumnas)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)
                If .Open Then
                    If .RowCount > 0 Then
                        'Validar Tipos de datos
                        Dim ColumnasVal = String.Join(",", _QryColumnasTabla.Data.Rows.Cast(Of Object).Select(Function(F) CStr(F("columna_nombre_tabla"))).ToArray)
                        ' All returned rows share one tabla_id, so row 0 holds the table name that
                        ' the action below needs.
                        Dim NombreTabla = CStr(_QryColumnasTabla.Data.Rows(0).Item("tabla_nombre"))
                        For Each Dr As DataRow In _QryColumnasTabla.Data.Rows
                            'Validar Tipos de datos
                            Validar_TipoDato_Longitud_ValorXDefecto(CStr(Dr.Item("columna_nombre_tabla")), CStr(Dr.Item("columna_tipo")), CInt(Dr.Item("columna_largo")), CStr(Dr.Item("columna_valorxdefecto")), _TableName, 0)
                        Next

                        Dim _QryErrores As New TQuery(_Transaccion.Conexion)
                        With _QryErrores
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(_TableName, True))
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            ' A failed Open here throws, and the message is caught and returned
                            ' like any other failure.
                            If .Open Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName)
                                    Dim MSG As String = String.Join("", _QryErrores.Data.Rows.Cast(Of Object).Select(Function(F) F("MsgError")).ToArray)
                                    Return MSG
                                Else
                                    'Si llego aquí es porque el archivo cumplio con todas las validaciones, por lo que el siguiente paso es ejecutar la acción solicitada sobre los datos de la tabla temporal.
                                    If Not Ejecutar_Acciones_Sobre_Excel_Articulos_Sucursal_Precio(NombreTabla, _TableName, Usuario_Id, CInt(pDt.Rows(0).Item("Emp_Id"))) Then
                                        Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                    End If

                                    'Eliminamos el buffer de datos
                                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName) Then
                                        Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & _TableName & " se debe eliminar dicha tabla de forma manual.")
                                    End If
                                End If

                            Else : Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With

                    Else : Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else : Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With

            ' An empty string tells callers the load was applied and the work table removed.
            Return "" 'Todo Ok.

        Catch ex As Exception
            Dim MSG As String = ex.Message
            ' Same cleanup-and-report path as the user load: retry the drop, append the notice on
            ' failure, log, store in _MsgError and return the message.
            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, _TableName) Then
                MSG &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & _TableName & " se debe eliminar dicha tabla de forma manual."
            End If
            Metodos.Save_Msg(Me, MSG, ex.Source)
            _MsgError = MSG
            Return MSG
        End Try
    End Function

#End Region

End Class
