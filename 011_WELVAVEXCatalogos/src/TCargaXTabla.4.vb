' Loads a DataTable into a configured database table in bulk through a staging table with a unique
' name. The rows are bulk-copied into the staging table and checked there in several passes. Only
' then are they applied to the destination table by an action method, after which the staging
' table is dropped. Two public entry points share this pipeline, and the second swaps in its own
' extra check and action method. Each returns "" on success or the text of the first failed check
' or error, and every exit inside the Try block tries to drop the staging table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports System.Xml.Serialization

Partial Public Class TCargaXTabla
    Inherits TManagerTable

#Region "Métodos Carga Masiva"
    ''' <summary>
    ''' pBD and pTabla select the table in the cx_tabla/cx_Tabla_columna configuration, pColumnas
    ''' and pDt shape and fill the staging table, and pAccion is passed unchanged to
    ''' Ejecutar_Acciones_Sobre_Excel. A non-empty result comes either from a validation step, which
    ''' is returned without setting _MsgError, or from the Catch block, which logs it and stores it
    ''' in _MsgError.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String()) As String
        Dim Str_Tabla_Nombre_Temporal, Str_Tabla_Nombre_Alias_Temporal As String
        'Generando nombre unico para la tabla temporal
        Dim Str_Guid As String = Guid.NewGuid.ToString
        ' Mid is 1-based, so this keeps the first 8 characters of the GUID, which are the hex
        ' digits before its first hyphen. With pTabla = 15 and a GUID starting "3f2a9c1b-" the
        ' name is "Temp_Carga_Masiva_TablaId15_3f2a9c1b", so concurrent loads of the same table
        ' get separate staging tables.
        Str_Tabla_Nombre_Temporal = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(Str_Guid, 1, 8)
        ' Built from the same parts, the alias equals the table name.
        Str_Tabla_Nombre_Alias_Temporal = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(Str_Guid, 1, 8)
        Dim Str_Tabla_Llave_Primaria As String
        'Consultando la llave primaria de la tabla
        Str_Tabla_Llave_Primaria = Consultar_Llave_CXTabla(pBD, pTabla)
        Try
            ' An empty key stops the load before any staging table is created, because the key is
            ' needed by the table creation, the duplicate check and the final action.
            If (Str_Tabla_Llave_Primaria = "") Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If
            'Creando la tabla temporal
            If (Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal, Str_Tabla_Nombre_Alias_Temporal, Str_Tabla_Llave_Primaria, pColumnas, pTabla) = False) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If
            'Poblando la tabla temporal
            If (Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal, 30, pDt) = False) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If
            ' Runs only when Tiene_Columna_Articulo is true for this table, and always before the
            ' duplicate and dependency checks below, which read the same staging table and so see
            ' the rows after this step.
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim Bol_Resultado As Boolean = Actualizar_Articulos_Equivalentes(Str_Tabla_Nombre_Temporal)
                If Bol_Resultado = False Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If
            ' Validation helpers report success with Nothing or an empty string; any other text is
            ' returned to the caller after the staging table is dropped, without an exception, so
            ' it is neither logged nor stored in _MsgError.
            Dim valores = Validar_Duplicados_Descuento_Articulo(Str_Tabla_Nombre_Temporal, Str_Tabla_Llave_Primaria)
            If Not String.IsNullOrEmpty(valores) Then
                'Borrando la tabla temporal
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                Return valores
            End If
            ' Dependency problems follow the same return-text contract as the duplicate check and
            ' are only examined once no duplicates were reported.
            valores = Validar_Dependencias(pBD, pTabla, Str_Tabla_Nombre_Temporal)
            If Not String.IsNullOrEmpty(valores) Then
                'Borrando la tabla temporal
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                Return valores
            End If
            'Consulta la información de las columnas finales que se cargaran
            Dim Oj As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With Oj
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With
            Dim Oq As New TQuery(_Transaccion.Conexion)
            With Oq
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(Oj)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                ' Only columns flagged columna_cargar = 1 take part, and columna_orden fixes the
                ' sequence of names in Str_Columnas.
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)
                ' A failed Open and an empty result both throw, since with zero configured columns
                ' there is no column list and no destination name to act on.
                If .Open Then
                    If .RowCount > 0 Then
                        'Por cada columna a cargar se valida que este completa la información requerida
                        Dim Str_Columnas As String = String.Join(",", (From A As Object In .Data.Rows Select CType(A("columna_nombre_tabla"), String)).ToArray)
                        ' All rows are filtered to one bd_id/tabla_id pair, so the first row's
                        ' tabla_nombre is taken as the destination name.
                        Dim Str_Nombre_Tabla_Destino As String = .Data.Rows(0)("tabla_nombre")
                        For Each Columna As DataRow In .Data.Rows
                            'Se valida que los tipos de datos registrados en el archivo sean compatibles con los datos que puede aceptar
                            'la base de datos tambien se actualizan los datos del campo valor por defecto
                            Validar_TipoDato_Longitud_ValorXDefecto(Columna("columna_nombre_tabla"), Columna("columna_tipo"), Columna("columna_largo"), Columna("columna_valorxdefecto"), Str_Tabla_Nombre_Temporal, 0)
                        Next
                        Dim Oq_Errores As New TQuery(_Transaccion.Conexion)
                        With Oq_Errores
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(Str_Tabla_Nombre_Temporal, True))
                            ' Only rows with a non-empty MsgError are fetched; an empty result
                            ' means the load moves on to the action.
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open Then
                                If .RowCount > 0 Then
                                    Dim Str_MsgErrors As String
                                    'Borrando la tabla temporal de errores
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                                    ' Messages are joined with no separator, so each stored
                                    ' message must carry its own delimiter, e.g. "a|" and "b|"
                                    ' give "a|b|".
                                    Str_MsgErrors = String.Join("", (From A As Object In .Data.Rows Select A("MsgError")).ToArray)
                                    Return Str_MsgErrors
                                Else
                                    ' -1 is passed when pDt has no Usuario_Id column; otherwise
                                    ' the id comes from the first row only, and an empty pDt makes
                                    ' Rows(0) throw, which the Catch turns into the returned
                                    ' message.
                                    Dim Int_Usuario_Id As Integer = -1
                                    If pDt.Columns.Contains("Usuario_Id") Then
                                        Int_Usuario_Id = pDt.Rows(0)("Usuario_Id")
                                    End If
                                    ' The validated staging rows are applied to
                                    ' Str_Nombre_Tabla_Destino using pAccion, the primary key and
                                    ' the column list; a False result becomes an exception so the
                                    ' Catch drops the staging table and logs.
                                    If Not Ejecutar_Acciones_Sobre_Excel(pBD, pTabla, Str_Nombre_Tabla_Destino, Str_Tabla_Nombre_Temporal, pAccion, Str_Tabla_Llave_Primaria, Str_Columnas, Int_Usuario_Id) Then
                                        Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                    End If
                                    'Eliminando la estructura de la tabla temporal
                                    If Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal) = False Then
                                        Throw New Exception(String.Format("Se produjo un error al eliminar la estructura de la tabla temporal {0} se debe eliminar dicha tabla de forma manual.", Str_Tabla_Nombre_Temporal))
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
            ' Reached only after the action ran and the staging table was dropped; every other
            ' path returns earlier or throws.
            Return ""
        Catch Ex As Exception
            ' The drop is retried here, and if it fails a "|"-prefixed note naming the staging
            ' table for manual removal is appended before the text is logged with Save_Msg, stored
            ' in _MsgError and returned.
            Dim Str_Error As String = Ex.Message
            'Borrando la tabla temporal
            If Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal) = False Then
                Str_Error = Str_Error & String.Format("|Se produjo un error al eliminar la estructura de la tabla temporal {0} se debe eliminar dicha tabla de forma manual.", Str_Tabla_Nombre_Temporal)
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Str_Error, Ex.Source)
            _MsgError = Str_Error
            Return Str_Error
        End Try
    End Function
    ''' <summary>
    ''' Same pipeline as Carga_Masiva_BulkCopy with three differences: the staging table is created
    ''' with -1 in place of pTabla, Validar_Parentesco_Poliza_Afiliado runs as an extra check after
    ''' the MsgError query, and the last step calls Ejecutar_Acciones_Sobre_Excel_Poliza_Afiliado.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Poliza_Afiliado(pDt As DataTable, pAccion As Integer, pBD As Integer, pTabla As Integer, pColumnas As String()) As String
        Dim Str_Tabla_Nombre_Temporal, Str_Tabla_Nombre_Alias_Temporal As String
        'Generando nombre unico para la tabla temporal
        Dim Str_Guid As String = Guid.NewGuid.ToString
        Str_Tabla_Nombre_Temporal = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(Str_Guid, 1, 8)
        Str_Tabla_Nombre_Alias_Temporal = "Temp_Carga_Masiva_TablaId" & pTabla & "_" & Mid(Str_Guid, 1, 8)
        Dim Str_Tabla_Llave_Primaria As String
        'Consultando la llave primaria de la tabla
        Str_Tabla_Llave_Primaria = Consultar_Llave_CXTabla(pBD, pTabla)
        Try
            If (Str_Tabla_Llave_Primaria = "") Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If
            'Creando la tabla temporal
            If (Crear_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal, Str_Tabla_Nombre_Alias_Temporal, Str_Tabla_Llave_Primaria, pColumnas, -1) = False) Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If
            'Poblando la tabla temporal
            If (Execute_BulkCopy(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal, 30, pDt) = False) Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim Bol_Resultado As Boolean = Actualizar_Articulos_Equivalentes(Str_Tabla_Nombre_Temporal)
                If Bol_Resultado = False Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If
            Dim valores = Validar_Duplicados_Descuento_Articulo(Str_Tabla_Nombre_Temporal, Str_Tabla_Llave_Primaria)
            If Not String.IsNullOrEmpty(valores) Then
                'Borrando la tabla temporal
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                Return valores
            End If
            valores = Validar_Dependencias(pBD, pTabla, Str_Tabla_Nombre_Temporal)
            If Not String.IsNullOrEmpty(valores) Then
                'Borrando la tabla temporal
                Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                Return valores
            End If
            'Consulta la información de las columnas finales que se cargaran
            Dim Oj As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            With Oj
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            End With
            Dim Oq As New TQuery(_Transaccion.Conexion)
            With Oq
                .Selected(New TField("A", "columna_nombre_tabla"))
                .Selected(New TField("A", "columna_tipo"))
                .Selected(New TField("A", "columna_largo"))
                .Selected(New TField("A", "columna_valorxdefecto"))
                .Selected(New TField("B", "tabla_nombre"))
                .From(New TFrom("cx_Tabla_columna", "A", True))
                .From(Oj)
                .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
                .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
                .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)
                If .Open Then
                    If .RowCount > 0 Then
                        'Por cada columna a cargar se valida que este completa la información requerida
                        Dim Str_Columnas As String = String.Join(",", (From A As Object In .Data.Rows Select CType(A("columna_nombre_tabla"), String)).ToArray)
                        Dim Str_Nombre_Tabla_Destino As String = .Data.Rows(0)("tabla_nombre")
                        For Each Columna As DataRow In .Data.Rows
                            'Se valida que los tipos de datos registrados en el archivo sean compatibles con los datos que puede aceptar
                            'la base de datos tambien se actualizan los datos del campo valor por defecto
                            Validar_TipoDato_Longitud_ValorXDefecto(Columna("columna_nombre_tabla"), Columna("columna_tipo"), Columna("columna_largo"), Columna("columna_valorxdefecto"), Str_Tabla_Nombre_Temporal, 0)
                        Next
                        Dim Oq_Errores As New TQuery(_Transaccion.Conexion)
                        With Oq_Errores
                            .Selected(New TField("MsgError"))
                            .From(New TFrom(Str_Tabla_Nombre_Temporal, True))
                            .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                            If .Open Then
                                If .RowCount > 0 Then
                                    Dim Str_MsgErrors As String
                                    'Borrando la tabla temporal de errores
                                    Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                                    Str_MsgErrors = String.Join("", (From A As Object In .Data.Rows Select A("MsgError")).ToArray)
                                    Return Str_MsgErrors
                                Else
                                    ' This check runs only after no MsgError rows were found and
                                    ' before anything touches the destination table; it gets the
                                    ' destination name, staging table and key, and any non-empty
                                    ' result is returned like the other validation texts.
                                    Dim result = Validar_Parentesco_Poliza_Afiliado(Str_Nombre_Tabla_Destino, Str_Tabla_Nombre_Temporal, Str_Tabla_Llave_Primaria)
                                    If Not String.IsNullOrEmpty(result) Then
                                        'Borrando la tabla temporal de errores
                                        Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal)
                                        Return result
                                    End If
                                    Dim Int_Usuario_Id As Integer = -1
                                    If pDt.Columns.Contains("Usuario_Id") Then
                                        Int_Usuario_Id = pDt.Rows(0)("Usuario_Id")
                                    End If
                                    ' Mirrors the action call of the first method, with the same
                                    ' arguments and the same user id taken from the first row of
                                    ' pDt or -1.
                                    If Not Ejecutar_Acciones_Sobre_Excel_Poliza_Afiliado(pBD, pTabla, Str_Nombre_Tabla_Destino, Str_Tabla_Nombre_Temporal, pAccion, Str_Tabla_Llave_Primaria, Str_Columnas, Int_Usuario_Id) Then
                                        Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                                    End If
                                    'Eliminando la estructura de la tabla temporal
                                    If Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal) = False Then
                                        Throw New Exception(String.Format("Se produjo un error al eliminar la estructura de la tabla temporal {0} se debe eliminar dicha tabla de forma manual.", Str_Tabla_Nombre_Temporal))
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
            Return ""
        Catch Ex As Exception
            Dim Str_Error As String = Ex.Message
            'Borrando la tabla temporal
            If Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, Str_Tabla_Nombre_Temporal) = False Then
                Str_Error = Str_Error & String.Format("|Se produjo un error al eliminar la estructura de la tabla temporal {0} se debe eliminar dicha tabla de forma manual.", Str_Tabla_Nombre_Temporal)
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Str_Error, Ex.Source)
            _MsgError = Str_Error
            Return Str_Error
        End Try
    End Function
#End Region


End Class
