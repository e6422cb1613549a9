' Bulk-loads spreadsheet rows into a temporary table, validates them there, and then applies them
' to a configured destination table, once for article discounts and once for article promotion
' coupons. Both methods follow the same sequence: read the primary key, create the temp table,
' bulk copy, map articles to equivalents, check duplicates and dependencies, validate column
' types, run the action, and drop the temp table. The temp table is named from a fresh GUID, so
' concurrent loads never share one. The column metadata comes from cx_Tabla_columna and cx_tabla,
' and ties the loaded columns to the destination table. Both methods return an empty string on
' success and a message string otherwise.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos.TTipoDatos
Imports WELVAVEX.AccesoDatos.OperadoresFiltros
Imports System.Linq

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Loads discount rows for articles. The returned string is the only signal of the outcome: ""
    ''' means the action ran and the temp table was dropped. Text from the duplicate, dependency or
    ''' type checks is returned as is, and any exception message is returned after being logged and
    ''' stored in _MsgError. pDt must have at least one row and carry Emp_Id and Descuento_Id
    ''' columns, because the action step reads both from its first row.
    ''' </summary>
    Public Function Carga_Masiva_Artivulo_Descuento_BulkCopy(ByVal pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String()) As String
        ' The GUID text begins with eight hex digits before its first hyphen. Mid(…, 1, 8) keeps
        ' exactly those, so a name looks like Temp_Descuento_Venta_Articulo followed by eight hex
        ' characters.
        Dim sTempTabla = System.Guid.NewGuid.ToString

        Dim sTabla1 = ("Temp_Descuento_Venta_Articulo" + Mid(sTempTabla, 1, 8))

        Dim sTabla2 = ("Temp_Descuento_Venta_Articulo" + Mid(sTempTabla, 1, 8))


        ' This lookup runs before the Try, so an exception raised here reaches the caller directly
        ' instead of being turned into a returned message.
        Dim sLlavePrimaria As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            ' An empty key is rejected before any temp table exists, yet the Catch still tries to
            ' drop sTabla1.
            If sLlavePrimaria = "" Then
                Throw (New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos."))
            End If

            'Creacion de tabla temporal
            If Not (Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1, sTabla2, sLlavePrimaria, pColumnas, -1)) Then
                ' Creation failure is reported by a False result rather than an exception, so it
                ' is converted to one here to reach the common cleanup in the Catch.
                Throw (New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos."))
            End If

            'Almaceno los datos masivamente
            If Not (Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, sTabla1, 30, pDt)) Then
                ' The whole pDt is copied into sTabla1 in one operation; every later check works
                ' on the temp table, not on pDt.
                Throw (New Exception("Se produjo un error almacenando los datos."))
            End If

            ' Article codes are replaced by their equivalents before the duplicate check, so that
            ' check and every later step see the replaced values.
            If (Tiene_Columna_Articulo(pBD, pTabla)) Then
                Dim bResul = Actualizar_Articulos_Equivalentes(sTabla1)
                If Not (bResul) Then
                    Throw (New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes."))
                End If
            End If

            ' A duplicate report is returned without throwing. The temp table is dropped here, but
            ' nothing is logged and _MsgError is left unchanged.
            Dim sDuplicados As String = Validar_Duplicados_Descuento_Articulo(sTabla1, sLlavePrimaria)
            If Not (String.IsNullOrEmpty(sDuplicados)) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                Return sDuplicados
            End If

            ' Dependency problems follow the same early-return path as duplicates: drop the temp
            ' table and hand the text back.
            Dim sDependencias As String = Validar_Dependencias(pBD, pTabla, sTabla1)
            If Not (String.IsNullOrEmpty(sDependencias)) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                Return sDependencias
            End If

            ' Left join to cx_tabla on both bd_id and tabla_id supplies the destination table name
            ' alongside each column row.
            Dim vJoin As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Left, "cx_tabla", "B", True)
            vJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "bd_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "bd_id"))
            vJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "tabla_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "tabla_id"))

            Dim vSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With vSql
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_nombre_tabla"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_tipo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_largo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_valorxdefecto"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "tabla_nombre"))

                .From(New WELVAVEX.AccesoDatos.TFrom("cx_Tabla_columna", "A", True))
                .From(vJoin)

                .Where(New WELVAVEX.AccesoDatos.TField("A", "bd_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pBD))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "tabla_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pTabla))
                ' Only columns flagged columna_cargar = 1 take part, and columna_orden fixes their
                ' order for sColumnas below.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "columna_cargar"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
                .OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "columna_orden"))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Builds the column list in columna_orden order, e.g. rows codigo and
                        ' porcentaje give "codigo,porcentaje".
                        Dim sColumnas As String = String.Join(",", vSql.Data.Rows.Cast(Of Object).[Select](Function(A) CStr(A("columna_nombre_tabla"))).ToArray())
                        ' Every row shares the same bd_id and tabla_id, so the table name is read
                        ' from the first row.
                        Dim sNombreTabla As String = vSql.Data.Rows(0)("tabla_nombre")

                        For Each dRow As DataRow In vSql.Data.Rows
                            ' Each loaded column is checked against its configured type, length
                            ' and default on sTabla1. The last argument is 0 here, whereas the
                            ' coupon load passes pTipo. Findings are read back below from the temp
                            ' table's MsgError column.
                            Validar_TipoDato_Longitud_ValorXDefecto(dRow("columna_nombre_tabla"), dRow("columna_tipo"), dRow("columna_largo"), dRow("columna_valorxdefecto"), sTabla1, 0)
                        Next

                        Dim sNomTabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                        With sNomTabla
                            .Selected(New WELVAVEX.AccesoDatos.TField("MsgError"))
                            .From(New WELVAVEX.AccesoDatos.TFrom(sTabla1, True))

                            ' Any row whose MsgError is not an empty string counts as a validation
                            ' failure.
                            .Where(New WELVAVEX.AccesoDatos.TField("MsgError"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(""))

                            If .Open Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                                    ' Messages are concatenated with no separator, and the temp
                                    ' table is already dropped before this text is returned.
                                    Dim sErrores As String = String.Join("", sNomTabla.Data.Rows.Cast(Of Object).[Select](Function(A) A("MsgError")).ToArray())
                                    Return sErrores
                                End If

                                'Buscar cual usuario esta actualizando los articulos
                                Dim iIdUsuario As Integer = -1
                                ' Usuario_Id is optional: when the column is missing, -1 is passed
                                ' on to the action step.
                                If pDt.Columns.Contains("Usuario_Id") Then
                                    iIdUsuario = CInt(pDt.Rows(0)("Usuario_Id"))
                                End If

                                'EJECUTAR LAS ACCIONES
                                If Not (Ejecutar_Acciones_Sobre_Excel_Descuento_Articulo(pBD, pTabla, sNombreTabla, sTabla1, pAccion, CInt(pDt.Rows(0)("Emp_Id")), CInt(pDt.Rows(0)("Descuento_Id")), sLlavePrimaria, sColumnas, iIdUsuario)) Then
                                    ' Emp_Id and Descuento_Id come from the first row only. A
                                    ' missing column or a DBNull value makes CInt throw, which
                                    ' lands in the Catch.
                                    Throw (New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos."))
                                End If

                                'Elimino la tabla temporal
                                If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)) Then
                                    ' A failed drop after a successful action still throws. The
                                    ' Catch then tries the drop once more and appends the same
                                    ' notice.
                                    Throw (New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " + sTabla1 + " se debe eliminar dicha tabla de forma manual."))
                                End If
                            Else
                                ' Reached when the MsgError query itself cannot be opened.
                                Throw (New Exception("No se pudo un error al obtener los errores en el archivo de excel."))
                            End If
                        End With
                    Else
                        ' With no configured columns there is nothing to validate or load, so the
                        ' run is aborted.
                        Throw (New Exception("No existen columnas configuradas para el proceso de carga masiva."))
                    End If
                Else
                    ' Raised when the column metadata query fails to open.
                    Throw (New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel."))
                End If
            End With

            ' Empty string is the success value that callers test for.
            Return ""
        Catch ex As Exception
            ' Every thrown failure above ends here, so the temp table is removed on all exception
            ' paths.
            Dim sMensaje As String = ex.Message
            'Elimino la tabla temporal
            If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)) Then
                ' The drop-failure notice is appended after a "|" separator, so one returned
                ' string can carry both messages.
                sMensaje += "|Se produjo un error al eliminar la estructura de la tabla temporal " + sTabla1 + " se debe eliminar dicha tabla de forma manual."
            End If

            ' Only exception paths are logged; validation results returned earlier are not.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sMensaje, ex.Source)

            ' _MsgError is set only on this path, so it does not reflect duplicate, dependency or
            ' type-validation results.
            _MsgError = sMensaje

            Return sMensaje
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as the discount load, aimed at article promotion coupons. pTipo is forwarded
    ''' to the type and length check, and the action step reads Promocion_Cupon_Id instead of
    ''' Descuento_Id from the first row of pDt.
    ''' </summary>
    Public Function Carga_Masiva_Articulo_PromocionCupon_BulkCopy(ByVal pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String(), pTipo As Integer, pPromoid As Integer, pEmpId As Integer) As String
        Dim sTempTabla = System.Guid.NewGuid.ToString

        ' Same naming scheme as the discount load: a fixed prefix plus the first eight hex
        ' characters of a new GUID.
        Dim sTabla1 = ("Temp_Promocion_Cupon_Articulo" + Mid(sTempTabla, 1, 8))

        Dim sTabla2 = ("Temp_Promocion_Cupon_Articulo" + Mid(sTempTabla, 1, 8))


        ' Read outside the Try, as in the discount load, so failures here propagate to the caller.
        Dim sLlavePrimaria As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            If sLlavePrimaria = "" Then
                Throw (New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos."))
            End If

            'Creacion de tabla temporal
            If Not (Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1, sTabla2, sLlavePrimaria, pColumnas, -1)) Then
                ' A False result from creation is turned into an exception so the Catch performs
                ' cleanup.
                Throw (New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos."))
            End If

            'Almaceno los datos masivamente
            If Not (Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, sTabla1, 30, pDt)) Then
                Throw (New Exception("Se produjo un error almacenando los datos."))
            End If

            ' The equivalent-article replacement runs only when the destination table has an
            ' article column, and always before the duplicate check.
            If (Tiene_Columna_Articulo(pBD, pTabla)) Then
                Dim bResul = Actualizar_Articulos_Equivalentes(sTabla1)
                If Not (bResul) Then
                    Throw (New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes."))
                End If
            End If

            ' This reuses the discount duplicate check with the coupon table's primary key. A
            ' non-empty result ends the run without logging.
            Dim sDuplicados As String = Validar_Duplicados_Descuento_Articulo(sTabla1, sLlavePrimaria)
            If Not (String.IsNullOrEmpty(sDuplicados)) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                Return sDuplicados
            End If

            ' A dependency report also drops the temp table and is returned as plain text.
            Dim sDependencias As String = Validar_Dependencias(pBD, pTabla, sTabla1)
            If Not (String.IsNullOrEmpty(sDependencias)) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                Return sDependencias
            End If

            Dim vJoin As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Left, "cx_tabla", "B", True)
            vJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "bd_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "bd_id"))
            vJoin.Where(New WELVAVEX.AccesoDatos.TField("A", "tabla_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "tabla_id"))

            Dim vSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With vSql
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_nombre_tabla"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_tipo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_largo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "columna_valorxdefecto"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "tabla_nombre"))

                .From(New WELVAVEX.AccesoDatos.TFrom("cx_Tabla_columna", "A", True))
                .From(vJoin)

                .Where(New WELVAVEX.AccesoDatos.TField("A", "bd_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pBD))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "tabla_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pTabla))
                ' Restricted to columns marked for loading, in columna_orden order, matching the
                ' column list passed to the action.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "columna_cargar"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
                .OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "columna_orden"))

                If .Open Then
                    If .RowCount > 0 Then
                        Dim sColumnas As String = String.Join(",", vSql.Data.Rows.Cast(Of Object).[Select](Function(A) CStr(A("columna_nombre_tabla"))).ToArray())
                        Dim sNombreTabla As String = vSql.Data.Rows(0)("tabla_nombre")

                        For Each dRow As DataRow In vSql.Data.Rows
                            ' Unlike the discount load, the caller's pTipo is passed through to
                            ' the per-column validation.
                            Validar_TipoDato_Longitud_ValorXDefecto(dRow("columna_nombre_tabla"), dRow("columna_tipo"), dRow("columna_largo"), dRow("columna_valorxdefecto"), sTabla1, pTipo)
                        Next

                        Dim sNomTabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                        With sNomTabla
                            .Selected(New WELVAVEX.AccesoDatos.TField("MsgError"))
                            .From(New WELVAVEX.AccesoDatos.TFrom(sTabla1, True))

                            .Where(New WELVAVEX.AccesoDatos.TField("MsgError"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(""))

                            If .Open Then
                                If .RowCount > 0 Then
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)
                                    ' Failing rows' MsgError values are joined with no separator
                                    ' after the temp table is dropped.
                                    Dim sErrores As String = String.Join("", sNomTabla.Data.Rows.Cast(Of Object).[Select](Function(A) A("MsgError")).ToArray())

                                    Return sErrores
                                End If

                                'Buscar cual usuario esta actualizando los articulos
                                Dim iIdUsuario As Integer = -1
                                ' When Usuario_Id is absent, -1 stands for "no user" in the action
                                ' call.
                                If pDt.Columns.Contains("Usuario_Id") Then
                                    iIdUsuario = CInt(pDt.Rows(0)("Usuario_Id"))
                                End If

                                'EJECUTAR LAS ACCIONES
                                If Not (Ejecutar_Acciones_Sobre_Excel_PromoCupon_Articulo(pBD, pTabla, sNombreTabla, sTabla1, pAccion, CInt(pDt.Rows(0)("Emp_Id")), CInt(pDt.Rows(0)("Promocion_Cupon_Id")), sLlavePrimaria, sColumnas, iIdUsuario)) Then
                                    ' Emp_Id and Promocion_Cupon_Id must be convertible with CInt
                                    ' from the first row, otherwise the exception is caught below.
                                    Throw (New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos."))
                                End If

                                'Elimino la tabla temporal
                                If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)) Then
                                    ' A drop failure after the action is raised, and the Catch
                                    ' retries the drop once and reports both outcomes.
                                    Throw (New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " + sTabla1 + " se debe eliminar dicha tabla de forma manual."))
                                End If
                            Else
                                Throw (New Exception("No se pudo un error al obtener los errores en el archivo de excel."))
                            End If
                        End With
                    Else
                        Throw (New Exception("No existen columnas configuradas para el proceso de carga masiva."))
                    End If
                Else
                    Throw (New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel."))
                End If
            End With

            ' Success is signalled by an empty string, matching the discount load.
            Return ""
        Catch ex As Exception
            ' All exceptions funnel here: drop the temp table, log the message, store it in
            ' _MsgError and return it.
            Dim sMensaje As String = ex.Message
            'Elimino la tabla temporal
            If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, sTabla1)) Then
                ' Appended with a "|" separator so the caller sees both the original error and the
                ' leftover-table notice.
                sMensaje += "|Se produjo un error al eliminar la estructura de la tabla temporal " + sTabla1 + " se debe eliminar dicha tabla de forma manual."
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sMensaje, ex.Source)

            _MsgError = sMensaje

            Return sMensaje
        End Try
    End Function

End Class
