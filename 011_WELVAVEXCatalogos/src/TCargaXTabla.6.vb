' Loads rows already read from an Excel file into a configured target table, with one variant for
' insurer-article data and one for branch goals. Each function creates a temporary table named
' from the table id and a fresh GUID, bulk copies the DataTable into it, then runs a chain of
' checks against that temporary table. As soon as a check returns non-empty text, the function
' drops the temporary table and returns that text. If every check passes, the column settings in
' cx_Tabla_columna joined to cx_tabla drive a per-column type, length and default-value check,
' whose messages are read back from the MsgError column. Only a temporary table with no messages
' reaches the routine that applies pAccion to the real table, and the function returns an empty
' string on success or the message text otherwise.
Imports WELVAVEX.AccesoDatos

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "CARGA MASIVA BULKCOPY"

#Region "Aseguradora Articulo"

    ''' <summary>
    ''' Returns "" when the load completes; any other value is an error text meant for display.
    ''' pColumnas is passed on to shape the temporary table, and pDt is copied into it as is.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Aseguradora_Articulo(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String()) As String
        ' The GUID is used only to make the temporary table name unique, so concurrent loads of
        ' the same table do not share a temporary table.
        Dim NMaster As String = System.Guid.NewGuid.ToString()
        ' Takes the first eight characters of the GUID string; for pTabla = 12 and a GUID starting
        ' "3f2a9c1e-" the name is "Temp_Carga_Masiva_TablaId12_3f2a9c1e".
        Dim NTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(NMaster, 1, 8)
        ' Built from the same expression as NTemporal, so both arguments passed to the creation
        ' routine hold the same name.
        Dim NTemporal_Dupli As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(NMaster, 1, 8)
        ' This lookup runs before the Try, so an exception raised here reaches the caller directly
        ' and skips the cleanup and logging in the Catch.
        Dim pLlavePrimaria As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            ' An empty key stops the load before any temporary table exists; the Catch still calls
            ' the drop routine for the unused name.
            If pLlavePrimaria = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            'Creamos la tabla temporal que va a tener las columnas de la tabla de la Bd.
            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal, NTemporal_Dupli, pLlavePrimaria, pColumnas, -1) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Si se seleccionaron columnas las almaceno en la tabla temporal.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, NTemporal, 30, pDt) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Ahora voy a validar que los datos ingresados esten bien..
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                If Not Actualizar_Articulos_Equivalentes(NTemporal) Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If


            '==============================================================

            Dim Duplicados As String = Validar_Duplicados_Descuento_Articulo(NTemporal, pLlavePrimaria)
            ' A non-empty result is returned as is, without going through the Catch, so it is
            ' neither logged nor stored in _MsgError.
            If Not String.IsNullOrEmpty(Duplicados) Then 'si existe duplicado en el Excel
                ' The drop result is ignored on these early exits, unlike the success path, which
                ' throws when the drop fails.
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                Return Duplicados
            End If
            '==============================================================
            Dim stv As String = Validar_Dependencias(pBD, pTabla, NTemporal)
            ' Dependency problems reported for pBD and pTabla end the load the same way: drop the
            ' temporary table, then return the text.
            If Not String.IsNullOrEmpty(stv) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                Return stv
            End If

            ' The article-type check is the last early exit before the configured column checks
            ' run.
            Dim start As String = Validar_Tipo_Articulo(NTemporal)
            If Not String.IsNullOrEmpty(start) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                Return start
            End If

            ' The join on both bd_id and tabla_id ties each configured column to its own table row
            ' in cx_tabla, so every result row carries the same tabla_nombre.
            Dim oJoin As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With oJoin
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim oQuery As New TQuery(_Transaccion.Conexion)
            With oQuery
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(oJoin)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' Only columns flagged with columna_cargar = 1 take part, both in the type checks
                ' and in the column list handed to the action routine.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1)) 'Solo almaceno los datos de las columnas que me llegaron al Excel, y que se seleccionaron en la configuracion
                ' Ordering by columna_orden fixes the order of ColumnasBasedeDatos, which the
                ' action routine receives as one comma-separated string.
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

                If .Open() Then
                    If .RowCount > 0 Then
                        ' Joins the configured column names with commas and no spaces; three rows
                        ' named col1, col2, col3 give "col1,col2,col3".
                        Dim ColumnasBasedeDatos As String = String.Join(",", .Data.Rows.Cast(Of Object).[Select](Of String)(Function(A) A("columna_nombre_tabla")).ToArray)

                        ' The first row is enough because the join makes tabla_nombre identical
                        ' across all rows.
                        Dim nombreTabla As String = .Data.Rows(0)("tabla_nombre")

                        ' The return value of each check is ignored; each call's outcome is read
                        ' afterwards only through the MsgError query below.
                        For Each row As DataRow In .Data.Rows
                            Validar_TipoDato_Longitud_ValorXDefecto(row.Item("columna_nombre_tabla"), row.Item("columna_tipo"), row.Item("columna_largo"), row.Item("columna_valorxdefecto"), NTemporal, 0)
                        Next

                        'Selecciono los errores que se capturaron en el metodo para almacenar los datos en la tabla temporal.
                        Dim oQueryError As New TQuery(_Transaccion.Conexion)
                        With oQueryError
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(NTemporal, True))
                            ' Only rows whose MsgError differs from the empty string count as
                            ' errors.
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open Then
                                Dim rErrores As String
                                If .RowCount > 0 Then
                                    'Elimino la estructura de la tabla temporal creada.
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                                    ' Messages are concatenated with no separator, so each stored
                                    ' message carries its own delimiting text, if any.
                                    rErrores = String.Join("", .Data.Rows.Cast(Of Object).[Select](Of Object)(Function(A) A("MsgError")).ToArray)
                                    Return rErrores
                                End If
                                ' The user id comes from the first row only; -1 is passed when pDt
                                ' has no Usuario_Id column. If the column exists but pDt has no
                                ' rows, Rows(0) throws and the Catch returns the message.
                                Dim IdUsu As Integer = -1
                                If pDt.Columns.Contains("Usuario_Id") Then
                                    IdUsu = pDt.Rows(0)("Usuario_Id")
                                End If
                                ' A False result is turned into an exception so the Catch drops
                                ' the temporary table and logs the message.
                                If Not Ejecutar_Acciones_Sobre_Excel_Aseguradora_Articulo(pBD, pTabla, nombreTabla, NTemporal, pAccion, pLlavePrimaria, ColumnasBasedeDatos, IdUsu) Then
                                    Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                Else
                                    'Elimino la estructura de la tabla temporal creada.
                                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal) Then
                                        ' Throwing here sends control to the Catch, which tries
                                        ' the drop once more and appends its own manual-cleanup
                                        ' note if that also fails.
                                        Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & NTemporal & " se debe eliminar dicha tabla de forma manual.")
                                    End If
                                End If
                            Else
                                Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                            End If
                        End With
                    Else
                        ' With no columns flagged for loading there is nothing to validate or
                        ' write, so this is treated as a failure.
                        Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                    End If
                Else
                    Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
                End If
            End With

            ' Reached only after the action succeeded and the temporary table was dropped.
            Return ""
        Catch ex As Exception
            ' Every exception thrown inside the Try ends here, so a failure at any step still
            ' attempts to remove the temporary table.
            Dim Msg As String = ex.Message
            'Elimino la estructura de la tabla temporal creada.
            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal) Then
                ' The pipe separates the original error from the cleanup note within the one
                ' returned string.
                Msg &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & NTemporal & " se debe eliminar dicha tabla de forma manual."
            End If

            ' The message is logged, stored in _MsgError and returned, so callers may read it from
            ' either the result or _MsgError.
            MENSAJES.Save_Msg(Me, Msg, ex.Source)
            _MsgError = Msg
            Return Msg

        End Try
    End Function

#End Region

#Region "Metas Sucursal"

    ''' <summary>
    ''' Follows the same sequence as the insurer-article load, but has no equivalent-article,
    ''' duplicate or article-type step, adds a branch-goal check and passes Emp_Id to its own action
    ''' routine.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Metas_Sucursal(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String()) As String
        Dim NMaster As String = System.Guid.NewGuid.ToString()
        Dim NTemporal As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(NMaster, 1, 8)
        Dim NTemporal_Dupli As String = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(NMaster, 1, 8)
        Dim pLlavePrimaria As String = Consultar_Llave_CXTabla(pBD, pTabla)

        Try
            If pLlavePrimaria = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            'Creamos la tabla temporal que va a tener las columnas de la tabla de la Bd.
            If Not Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal, NTemporal_Dupli, pLlavePrimaria, pColumnas, -1) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Si se seleccionaron columnas las almaceno en la tabla temporal.
            If Not Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, NTemporal, 30, pDt) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Ahora voy a validar que los datos ingresados esten bien..

            Dim stv As String = Validar_Dependencias(pBD, pTabla, NTemporal)
            ' Dependency errors are the only early exit before the configured column checks in
            ' this variant.
            If Not String.IsNullOrEmpty(stv) Then
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                Return stv
            End If

            Dim oJoin As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With oJoin
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With

            Dim oQuery As New TQuery(_Transaccion.Conexion)
            With oQuery
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(oJoin)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1)) 'Solo almaceno los datos de las columnas que me llegaron al Excel, y que se seleccionaron en la configuracion
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

                If .Open() Then
                    If .RowCount > 0 Then
                        Dim ColumnasBasedeDatos As String = String.Join(",", .Data.Rows.Cast(Of Object).[Select](Of String)(Function(A) A("columna_nombre_tabla")).ToArray)

                        Dim nombreTabla As String = .Data.Rows(0)("tabla_nombre")

                        For Each row As DataRow In .Data.Rows
                            Validar_TipoDato_Longitud_ValorXDefecto(row.Item("columna_nombre_tabla"), row.Item("columna_tipo"), row.Item("columna_largo"), row.Item("columna_valorxdefecto"), NTemporal, 0)
                        Next

                        ' Runs after the per-column checks and before the MsgError query, so any
                        ' messages it leaves in the temporary table are returned together with the
                        ' type and length errors; its return value is ignored.
                        Validar_Sucursal_Meta(NTemporal, pLlavePrimaria)

                        'Selecciono los errores que se capturaron en el metodo para almacenar los datos en la tabla temporal.
                        Dim oQueryError As New TQuery(_Transaccion.Conexion)
                        With oQueryError
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(NTemporal, True))
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open Then
                                Dim rErrores As String
                                If .RowCount > 0 Then
                                    'Elimino la estructura de la tabla temporal creada.
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal)
                                    rErrores = String.Join("", .Data.Rows.Cast(Of Object).[Select](Of Object)(Function(A) A("MsgError")).ToArray)
                                    Return rErrores
                                End If
                                Dim IdUsu As Integer = -1
                                If pDt.Columns.Contains("Usuario_Id") Then
                                    ' As in the insurer-article load, the user id is read only
                                    ' from the first row and defaults to -1 when the column is
                                    ' absent.
                                    IdUsu = pDt.Rows(0)("Usuario_Id")
                                End If


                                ' Emp_Id is read from the first row without checking that the
                                ' column exists; if it is missing, the exception goes to the Catch
                                ' and its message is returned.
                                If Not Ejecutar_Acciones_Sobre_Excel_Metas(pBD, pTabla, nombreTabla, NTemporal, pAccion, pLlavePrimaria, ColumnasBasedeDatos, IdUsu, pDt.Rows(0)("Emp_Id")) Then
                                    Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                Else
                                    'Elimino la estructura de la tabla temporal creada.
                                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal) Then
                                        Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & NTemporal & " se debe eliminar dicha tabla de forma manual.")
                                    End If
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

            ' An empty string signals that the goals were applied and the temporary table was
            ' removed.
            Return ""
        Catch ex As Exception
            ' Same cleanup and logging as the insurer-article load: drop attempt, optional
            ' manual-cleanup note, log, store in _MsgError, return.
            Dim Msg As String = ex.Message
            'Elimino la estructura de la tabla temporal creada.
            If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, NTemporal) Then
                Msg &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & NTemporal & " se debe eliminar dicha tabla de forma manual."
            End If

            MENSAJES.Save_Msg(Me, Msg, ex.Source)
            _MsgError = Msg
            Return Msg

        End Try
    End Function

#End Region

#End Region

End Class
