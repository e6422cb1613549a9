' Loads the rows of a DataTable in bulk into a target table, staging them first in a uniquely
' named work table and checking them there. Each of the two functions builds the staging table
' from the target's key and the given columns, then bulk-copies the rows. It runs the article,
' duplicate, dependency and per-column checks, and only then applies the chosen action through its
' own Ejecutar_Acciones_* call. The policy version also checks the policy number per insurer, and
' the promotion version passes company and promotion ids taken from the first row. Both use the
' connection string of _Transaccion.Conexion, return an empty string on success and otherwise
' return the error text, which the Catch also stores in _MsgError.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Partial Public Class TCargaXTabla
    Inherits TManagerTable

    ''' <summary>
    ''' Returns "" when the load is applied and the staging table is dropped. Otherwise it returns
    ''' one error text, from a check or from the exception handler.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Poliza(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer,
                                                 pColumnas As String()) As String
        Const LBaseNameDomain = "Temp_Carga_Masiva_TablaId"
        Dim LTabla_Id = Guid.NewGuid().ToString()
        ' The staging name joins the base name, the table id and the first 8 characters of a new
        ' GUID. For pTabla = 12 and a GUID starting "3f2a9c1e-" this gives
        ' "Temp_Carga_Masiva_TablaId12_3f2a9c1e". Both staging names are built the same way.
        Dim LTablaLD_Temporal = LBaseNameDomain & pTabla & "_" & Mid(LTabla_Id, 1, 8)
        Dim LTablaSV_Temporal = LBaseNameDomain & pTabla & "_" & Mid(LTabla_Id, 1, 8)

        ' This call sits outside the Try, so an exception thrown during the key lookup is not
        ' caught below, and the staging table is not dropped.
        Dim LLlave = Consultar_Llave_CXTabla(pBD, pTabla)
        Try
            ' An empty key stops the load before any staging table is created. The Catch still
            ' attempts the drop.
            If LLlave = "" Then Throw New Exception(
                "La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")

            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal,
                                                     LTablaSV_Temporal, LLlave, pColumnas, -1) _
                Then Throw New Exception(
                    "Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")

            ' The rows of pDt go into the staging table. Every later check and the final action
            ' read from that table, not from pDt.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal, 30, pDt) _
                Then Throw New Exception("Se produjo un error almacenando los datos.")

            ' Article codes are replaced by their equivalents only when the target table has an
            ' article column. This runs before the duplicate and dependency checks, so those
            ' checks see the replaced values.
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim LActualizo = Actualizar_Articulos_Equivalentes(LTablaLD_Temporal)
                If Not LActualizo _
                    Then Throw New Exception(
                        "Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
            End If

            ' Check failures come back as text rather than exceptions. They drop the staging table
            ' and return directly, so they are neither logged by Save_Msg nor stored in _MsgError.
            Dim LMsgError As String = Validar_Duplicados_Descuento_Articulo(LTablaLD_Temporal, LLlave)

            If Not String.IsNullOrEmpty(LMsgError) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal)

                Return LMsgError
            End If

            Dim LMsgError_2 As String = Validar_Dependencias(pBD, pTabla, LTablaLD_Temporal)

            If Not String.IsNullOrEmpty(LMsgError_2) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal)

                Return LMsgError_2
            End If

            ' The join links each configured column (A) to its table record (B) on both bd_id and
            ' tabla_id. This lets every row also carry the target table's real name.
            Dim LFromJoin As TJoin = New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            LFromJoin.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
            LFromJoin.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))

            Dim oSql As New TQuery(_Transaccion.Conexion)
            With oSql
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))

                .Selected(New TField("B", "tabla_nombre"))

                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(LFromJoin)

                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' Only columns flagged columna_cargar = 1 are read. They come in columna_orden
                ' order, which fixes the order of the column list built below.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))

                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

                If .Open() Then
                    If .RowCount > 0 Then
                        ' The column names are joined with commas in configured order. For
                        ' example, rows "codigo" and "nombre" give "codigo,nombre".
                        Dim LColumnas = String.Join(",", .Data.Rows.Cast(Of Object).Select(Function(A) CStr(A("columna_nombre_tabla"))).ToArray())
                        ' The table name is taken from the first row, because the join gives every
                        ' row the same table.
                        Dim LNameTabla As String = .Data.Rows(0)("tabla_nombre")

                        For Each L As DataRow In .Data.Rows
                            ' One type, length and default-value check runs per configured column
                            ' against the staging table. Their return values are ignored; the only
                            ' check that follows is the MsgError query below.
                            Validar_TipoDato_Longitud_ValorXDefecto(L("columna_nombre_tabla"), L("columna_tipo"), L("columna_largo"), L("columna_valorxdefecto"), LTablaLD_Temporal, 0)
                        Next

                        ' This policy-specific check runs after the column checks and before the
                        ' MsgError scan.
                        Validar_Numero_Poliza_X_Aseguradora(LTablaLD_Temporal)

                        Dim oSql2 As New TQuery(_Transaccion.Conexion)
                        With oSql2
                            .Selected(New TField("MsgError"))

                            .From(New TFrom(LTablaLD_Temporal, True))

                            ' Any staging row whose MsgError is not empty counts as a rejected
                            ' row.
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                            If .Open() Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion,
                                                                     LTablaLD_Temporal)

                                    ' All non-empty MsgError values are joined with no separator,
                                    ' so each value's own text must set it apart from the next.
                                    Dim LMsgError_3 = String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) A("MsgError")).ToArray())

                                    Return LMsgError_3
                                End If

                                Dim LUsuario_Id = -1

                                ' The user id is read from the first row only. If the column
                                ' exists but pDt has no rows, Rows(0) throws and control passes to
                                ' the Catch.
                                If pDt.Columns.Contains("Usuario_Id") Then LUsuario_Id = pDt.Rows(0)("Usuario_Id")

                                ' A False result from the action turns into an exception. The
                                ' Catch then drops the staging table.
                                If Not Ejecutar_Acciones_Sobre_Excel_Poliza(pBD, pTabla, LNameTabla,
                                                                            LTablaLD_Temporal, pAccion, LLlave, LColumnas,
                                                                            LUsuario_Id) _
                                    Then Throw New Exception(
                                        "Se produjo un error ejecutando la acción seleccionada en la base de datos.")

                                ' Dropping the staging table is the last step. A failed drop is
                                ' reported as an error, even though the action has already run.
                                If _
                                    Not _
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion,
                                                                     LTablaLD_Temporal) _
                                    Then Throw New Exception(
                                        "Se produjo un error al eliminar la estructura de la tabla temporal " &
                                        LTablaLD_Temporal & " se debe eliminar dicha tabla de forma manual.")
                            Else
                                Throw New Exception(
                                    "No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With
                    Else
                        Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else
                    Throw New Exception(
                        "Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With

            Return ""
        Catch ex As Exception
            ' The Catch handles every thrown case in the same way. It attempts the drop whatever
            ' step failed, adds a "|"-separated note when that drop fails, logs the text and keeps
            ' it in _MsgError.
            Dim LMsgError = ex.Message

            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal) _
                Then _
                LMsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & LTablaLD_Temporal &
                            " se debe eliminar dicha tabla de forma manual."

            Save_Msg(Me, LMsgError, ex.Source)

            _MsgError = LMsgError

            Return LMsgError
        End Try
    End Function

    ''' <summary>
    ''' Runs the same flow as the policy load, with its own staging name, no policy-number check and
    ''' a promotion-specific action.
    ''' </summary>
    Public Function Carga_Masiva_Promociones_Volumen_Articulos_BulkCopy(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer,
                                                                        pColumnas As String()) As String
        Const LBaseNameDomain = "Temp_Promocion_Volumen_Articulo"
        Dim LTabla_Id = Guid.NewGuid().ToString()
        ' No table id or separator is added here. A GUID starting "3f2a9c1e-" gives
        ' "Temp_Promocion_Volumen_Articulo3f2a9c1e".
        Dim LTablaLD_Temporal = LBaseNameDomain & Mid(LTabla_Id, 1, 8)
        Dim LTablaSV_Temporal = LBaseNameDomain & Mid(LTabla_Id, 1, 8)

        ' As in the policy load, the key lookup sits outside the Try, so an exception from it is
        ' not caught by this handler.
        Dim LLlave = Consultar_Llave_CXTabla(pBD, pTabla)
        Try
            If LLlave = "" Then Throw New Exception(
                "La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")

            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal,
                                                     LTablaSV_Temporal, LLlave, pColumnas, -1) _
                Then Throw New Exception(
                    "Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")

            ' The staging table receives the rows of pDt, and each later step here reads from it.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal, 30, pDt) _
                Then Throw New Exception("Se produjo un error almacenando los datos.")

            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim LActualizo = Actualizar_Articulos_Equivalentes(LTablaLD_Temporal)
                If Not LActualizo _
                    Then Throw New Exception(
                        "Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
            End If

            ' A duplicate failure drops the staging table and returns the text directly, without
            ' logging it or setting _MsgError.
            Dim LMsgError As String = Validar_Duplicados_Descuento_Articulo(LTablaLD_Temporal, LLlave)

            If Not String.IsNullOrEmpty(LMsgError) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal)

                Return LMsgError
            End If

            ' Dependency failures are also returned directly after the staging table is dropped.
            Dim LMsgError_2 As String = Validar_Dependencias(pBD, pTabla, LTablaLD_Temporal)

            If Not String.IsNullOrEmpty(LMsgError_2) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal)

                Return LMsgError_2
            End If

            Dim LFromJoin As TJoin = New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            LFromJoin.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
            LFromJoin.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))

            Dim oSql As New TQuery(_Transaccion.Conexion)
            With oSql
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))

                .Selected(New TField("B", "tabla_nombre"))

                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(LFromJoin)

                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' The same metadata filter applies: only columns with columna_cargar = 1, in
                ' columna_orden order.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))

                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

                If .Open() Then
                    If .RowCount > 0 Then
                        ' This comma-separated list, in configured order, is what the action call
                        ' receives as its column list.
                        Dim LColumnas = String.Join(",", .Data.Rows.Cast(Of Object).Select(Function(A) CStr(A("columna_nombre_tabla"))).ToArray())
                        Dim LNameTabla As String = .Data.Rows(0)("tabla_nombre")

                        ' No policy-number check follows these column checks. Rejected rows are
                        ' found only through MsgError below.
                        For Each L As DataRow In .Data.Rows
                            Validar_TipoDato_Longitud_ValorXDefecto(L("columna_nombre_tabla"), L("columna_tipo"), L("columna_largo"), L("columna_valorxdefecto"), LTablaLD_Temporal, 0)
                        Next

                        Dim oSql2 As New TQuery(_Transaccion.Conexion)
                        With oSql2
                            .Selected(New TField("MsgError"))

                            .From(New TFrom(LTablaLD_Temporal, True))

                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                            If .Open() Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion,
                                                                     LTablaLD_Temporal)

                                    ' Rejected rows' messages are joined with no separator and
                                    ' returned, after the staging table has been dropped.
                                    Dim LMsgError_3 = String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) A("MsgError")).ToArray())

                                    Return LMsgError_3
                                End If

                                Dim LUsuario_Id = -1

                                ' As in the policy load, the user id comes only from the first
                                ' row.
                                If pDt.Columns.Contains("Usuario_Id") Then LUsuario_Id = pDt.Rows(0)("Usuario_Id")

                                ' Emp_Id and Promocion_Id are read from the first row without a
                                ' Contains check. If either column is missing, an exception is
                                ' thrown and handled by the Catch.
                                If Not Ejecutar_Acciones_Sobre_Excel_Promocion_Volumen_Articulo(pBD, pTabla, LNameTabla,
                                                                            LTablaLD_Temporal, pAccion,
                                                                            pDt.Rows(0)("Emp_Id"),
                                                                            pDt.Rows(0)("Promocion_Id"),
                                                                            LLlave, LColumnas,
                                                                            LUsuario_Id) _
                                    Then Throw New Exception(
                                        "Se produjo un error ejecutando la acción seleccionada en la base de datos.")

                                ' A failed final drop becomes an error even after the action has
                                ' succeeded.
                                If _
                                    Not _
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion,
                                                                     LTablaLD_Temporal) _
                                    Then Throw New Exception(
                                        "Se produjo un error al eliminar la estructura de la tabla temporal " &
                                        LTablaLD_Temporal & " se debe eliminar dicha tabla de forma manual.")
                            Else
                                Throw New Exception(
                                    "No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With
                    Else
                        Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else
                    Throw New Exception(
                        "Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With

            Return ""
        Catch ex As Exception
            ' The handler attempts the drop, appends a "|" note if it fails, logs the text, stores
            ' it in _MsgError and returns it.
            Dim LMsgError = ex.Message

            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, LTablaLD_Temporal) _
                Then _
                LMsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & LTablaLD_Temporal &
                            " se debe eliminar dicha tabla de forma manual."

            Save_Msg(Me, LMsgError, ex.Source)

            _MsgError = LMsgError

            Return LMsgError
        End Try
    End Function
End Class
