' Stages a bulk load into a SQL Server work table and then validates that table's text columns in
' place. If an object with the work table's name exists it is dropped; the table is then created
' with each listed column as VARCHAR(500), or SMALLINT for Emp_Id, plus a nonclustered index, and
' filled from a DataTable with SqlBulkCopy. The validators build UPDATE statements through TUpdate
' on _Transaccion.Conexion that write a "Fila: … Columna: …|" message into MsgError for offending
' rows, using the table's Linea and MsgError columns. Every update filters on MsgError being
' empty, so a row keeps only the first message it receives. The datetime validator also rewrites
' valid dd/mm/yyyy values as yyyy/MM/dd.
Imports System.Data.SqlClient
Imports System.Text
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad

Partial Public Class TCargaXTabla
    Inherits TManagerTable

#Region "Métodos privados para manejar el proceso de carga de archivos to BD"

    ''' <summary>
    ''' Returns True once the statement has run; any connection or SQL error propagates as an
    ''' exception, so the caller never sees False.
    ''' </summary>
    Private Function Drop_Tabla_Temporal_Carga_Masiva(ByVal pConexion As String,
                                     ByVal pTablaTemp As String) As Boolean
        Using SqlCn As New SqlConnection(pConexion)
            ' The existence test uses the raw name as a parameter, while the DROP needs the name
            ' spliced in as a bracketed identifier, because identifiers cannot be parameters.
            Dim cmdDropColumn As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = @Name) Begin Drop Table " & Identificador(pTablaTemp) & " End", SqlCn)
            cmdDropColumn.Parameters.AddWithValue("@Name", pTablaTemp)
            cmdDropColumn.Connection.Open()
            cmdDropColumn.ExecuteNonQuery()
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Quotes a name for SQL Server by wrapping it in brackets and doubling any closing bracket,
    ''' e.g. "a]b" becomes "[a]]b]", so the name cannot end the identifier early.
    ''' </summary>
    Private Shared Function Identificador(ByVal pNombre As String) As String
        Return "[" & pNombre.Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Builds one batch holding CREATE TABLE and CREATE INDEX. For columns {"Emp_Id","Nombre"},
    ''' table "T", index "IX" and key "nombre" the text is "Create Table [T] (Emp_Id
    ''' SMALLINT,[nombre] VARCHAR(500))Create NonClustered Index [IX] On [T] (nombre) ".
    ''' </summary>
    Private Function Crear_Tabla_Temporal_Carga_Masiva(ByVal pConexion As String,
                                  ByVal pTablaTemp As String,
                                  ByVal pIndiceTemp As String,
                                  ByVal pLlaveTablaTemp As String,
                                  ByVal pColumnas() As String, Optional pTablaId As Integer = -1) As Boolean

        ' Index of the last column; that column's fragment ends with ")" to close the column list
        ' instead of ",".
        Dim ValorMax As Integer = pColumnas.Length - 1

        Dim StringBuilderSql As StringBuilder = New StringBuilder("")

        StringBuilderSql.Append("Create Table " & Identificador(pTablaTemp) & " (")
        ' For table id 6 an extra leading column is added, so the bulk-copied DataTable must
        ' supply a value for it in first position.
        If pTablaId = 6 Then
            StringBuilderSql.Append("vendedor_nombre_completo VARCHAR(500),")
        End If

        For Cont As Integer = 0 To ValorMax

            Dim cadena As String = ""
            ' Column names are lowercased before quoting and comparing, so "EMP_ID" also matches
            ' the emp_id case.
            Dim valor As String = pColumnas(Cont).ToLower()

            If Cont = ValorMax Then
                ' IIf evaluates both branches, which is harmless here because both are plain
                ' string expressions.
                cadena = IIf(valor = "emp_id", "Emp_Id SMALLINT)", Identificador(valor) & " VARCHAR(500))")
            Else
                'Antes estaba VARCHAR(200) de cuando el crm_07 el campo de Precios_Xml tenia 200 caracteres
                cadena = IIf(valor = "emp_id", "Emp_Id SMALLINT,", Identificador(valor) & " VARCHAR(500),")
            End If

            StringBuilderSql.Append(cadena)
        Next

        ' pLlaveTablaTemp is inserted as given, not passed through Identificador, so it can be a
        ' comma-separated column list.
        StringBuilderSql.Append("Create NonClustered Index " & Identificador(pIndiceTemp) & " On " & Identificador(pTablaTemp) & " (" & pLlaveTablaTemp & ") ")

        Using SqlCn As New SqlConnection(pConexion)
            Try
                Dim cmdCreate As New SqlCommand(StringBuilderSql.ToString, SqlCn)
                cmdCreate.Connection.Open()
                cmdCreate.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                ' Callers receive a plain Exception carrying only the original message; the
                ' SqlException type and its details are not kept.
                Throw New Exception(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns True on success; failures are rethrown as a plain Exception with the original
    ''' message.
    ''' </summary>
    Private Function Execute_BulkCopy(ByVal pConexion As String,
                                 ByVal pTablaTemp As String,
                                 ByVal pBulkCopyTimeout As Integer,
                                  ByVal pDt As DataTable) As Boolean

        Using SqlBc As New SqlBulkCopy(pConexion)

            ' The destination name is passed unquoted. With no ColumnMappings, SqlBulkCopy maps
            ' columns by position, so the DataTable's column order must match the table created by
            ' Crear_Tabla_Temporal_Carga_Masiva.
            SqlBc.DestinationTableName = pTablaTemp
            SqlBc.BulkCopyTimeout = pBulkCopyTimeout
            Try
                SqlBc.WriteToServer(pDt)
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Chooses the validator from the lowercased type name, so "VarChar" and "varchar" behave the
    ''' same. The original casing is still passed on to each validator.
    ''' </summary>
    Private Sub Validar_TipoDato_Longitud_ValorXDefecto(ByVal pColumna As String,
                                 ByVal pTipoDato As String,
                                 ByVal pLargo As Integer,
                                 ByVal pValoresXDefecto As String,
                                 ByVal pTabla As String,
                                        ByVal pTipo As Integer)

        Dim tipo As String = pTipoDato.ToLower()

        Select Case tipo
            Case "varchar", "text"
                Validar_Varchar_Text(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            Case "smallint", "int"
                Validar_Smallint_Int(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            ' Only this branch receives pTipo, and it gets a SQL type string in place of the raw
            ' type name.
            Case "money", "decimal"
                ' "decimal" in any casing maps to DECIMAL(18,3); any other value
                ' reaching this case gets MONEY.
                Validar_Money_Decimal(pColumna, pLargo, pValoresXDefecto, pTabla, IIf(tipo = "decimal", "DECIMAL(18,3)", "MONEY"), pTipo)
            Case "datetime"
                Validar_Datetime(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            Case "float"
                Validar_Float(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            Case "bigint"
                Validar_BigInt(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            Case "bit"
                Validar_Bit(pColumna, pLargo, pValoresXDefecto, pTabla, pTipoDato)
            Case Else
                ' Types outside the listed cases stop the whole load with an exception naming the
                ' type instead of marking rows.
                Throw New Exception("El tipo de dato " & pTipoDato & " no está definido como un tipo de dato válido para formato de carga.")
        End Select
    End Sub

    ''' <summary>
    ''' Runs up to three marking passes: length, blank value, and the allowed-value list. Because
    ''' each pass skips rows that already have a message, a row that is too long is not also
    ''' reported as blank.
    ''' </summary>
    Private Sub Validar_Varchar_Text(ByVal pColumna As String,
                                ByVal pLargo As Integer,
                                ByVal pValoresXDefecto As String,
                                ByVal pTabla As String,
                                ByVal pTipoDato As String)

        'Se selecciona todos los registros que superen el LARGO de columna.
        'Y se muestra el mensaje de que la fila no puede superar el LARGO.

        If pLargo = -1 Then
            ' A length of -1 skips every check in this method, not only the length check.
            Return
        End If

        '***********************************************************************************************************************************************'
        Dim UpdateMsgError As New TUpdate(_Transaccion.Conexion)

        With UpdateMsgError
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"),
                                                          New TValue(". Columna: " & pColumna &
                                                                     ". El valor no puede ser mayor a " & pLargo & " caracteres.|"), " "), " "))

            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' LEN is applied to the bracketed column. For pLargo 10, a 12-character value is
            ' marked and a 10-character value passes.
            .Where(New TField("LEN(" & Identificador(pColumna) & ")"), OperadoresFiltros.Mayor, New TValue(pLargo))
            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If

        End With

        '***********************************************************************************************************************************************'

        'Si la columna por el cual se especifica como PK es vacío, entonces regresa un mensaje
        'El valor no puede estar vacío

        Dim UpdateMsgError2 As New TUpdate(_Transaccion.Conexion)
        ' The comparison is case-sensitive. Only the exact name "Prov_Parte" takes this branch,
        ' which writes an empty value into the column instead of recording a blank-value error.
        If pColumna = "Prov_Parte" Then

            With UpdateMsgError2
                .Table = pTabla

                ' Matching rows are changed in the data itself, and MsgError is not touched, so
                ' these rows stay eligible for later checks.
                .SetValue("Prov_Parte", New TValue(""))

                .Where(New TField(pColumna), OperadoresFiltros.Igual, New TValue("NULL"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Else
            With UpdateMsgError2
                .Table = pTabla

                .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                                  New TConcat(New TField("Linea"),
                                                              New TValue(". Columna: " & pColumna &
                                                                         ". El valor no puede estar en blanco.|"), " "), " "))

                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' Rows matching the "NULL" value get the blank-value message, but only if an
                ' earlier check has not already marked them.
                .Where(New TField(pColumna), OperadoresFiltros.Igual, New TValue("NULL"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With
        End If

        'Si se detalla en la descripción del campo los posibles valores por defecto separados por coma a mostrar
        'entonces selecciona que su valor no esté dentro del listado mencionado.

        '***********************************************************************************************************************************************'

        If Not String.IsNullOrEmpty(pValoresXDefecto) Then

            Dim UpdateMsgError_ValoresPorDefecto As New TUpdate(_Transaccion.Conexion)

            With UpdateMsgError_ValoresPorDefecto
                .Table = pTabla

                .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                                  New TConcat(New TField("Linea"),
                                                              New TValue(". Columna: " & pColumna &
                                                                         ". El valor debe ser alguno de los siguientes valores  " & String.Join(",", {pValoresXDefecto}) & ".|"), " "), " "))

                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' Rows whose value is not in the configured set are marked; the set is built by
                ' TConjunto from the same string shown in the message.
                .Where(New TField(pColumna), OperadoresFiltros.No_En, New TConjunto(pValoresXDefecto))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With
        End If

    End Sub

    ''' <summary>
    ''' Three passes on the same column: a positional check, a check that converts the value as
    ''' dd/mm/yyyy, and finally an in-place rewrite of the rows still unmarked. Rows marked in
    ''' earlier passes are excluded by the MsgError filter of later passes.
    ''' </summary>
    Private Sub Validar_Datetime(ByVal pColumna As String,
                                ByVal pLargo As Integer,
                                ByVal pValoresXDefecto As String,
                                ByVal pTabla As String,
                                ByVal pTipoDato As String)

        '************************************************************************************************************************************************'
        Dim UpdateMsgError As New TUpdate(_Transaccion.Conexion)

        With UpdateMsgError
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"),
                                                          New TValue(". Columna: " & pColumna &
                                                                     ". El valor ingresado no es un valor válido de fecha.|"), " "), " "))

            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            'Esta validación es decir, mmddyyyy funciona en el idioma inglés sin embargo necesitamos dd/mm/yyyy
            .Where(New TField("ISDATE(SUBSTRING(" & Identificador(pColumna) & ",7,4)+SUBSTRING(" & Identificador(pColumna) & ",4,2)+SUBSTRING(" & Identificador(pColumna) & ",1,2))"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then
                ' Any failure of the update, including a conversion error raised by SQL Server,
                ' becomes an exception whose text asks for date cells stored as text in
                ' dd/mm/yyyy.
                Throw New Exception("Se produjo un error al tratar de convertir los valores de fecha al formato DD/MM/YYYY. Verifique las columnas del excel son de tipo texto para los valores de fecha y que los mismos esten en un formato válido indicado por el sistema. Error del sistema: " & .MSG_Error)
            End If
        End With

        ' Clear is called before the same TUpdate object is configured again for the second pass.
        UpdateMsgError.Clear()

        '************************************************************************************************************************************************'

        With UpdateMsgError
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"),
                                                          New TValue(". Columna: " & pColumna &
                                                                     ". El valor ingresado no es un valor válido de fecha.|"), " "), " "))

            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            'Esta es la validación que necesitamos para poder validar el formato.
            .Where(New TField("ISDATE(FORMAT(convert(date, " & Identificador(pColumna) & ", 103),'yyyy/MM/dd', 'en-US' ))"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then
                Throw New Exception("Se produjo un error al tratar de convertir los valores de fecha al formato DD/MM/YYYY. Verifique las columnas del excel son de tipo texto para los valores de fecha y que los mismos esten en un formato válido indicado por el sistema. Error del sistema: " & .MSG_Error)
            End If
        End With

        'Se convierte las fechas al idioma inglés para que el bulkcopy pase los datos a la tabla temporal correspondiente

        '*************************************************************************************************************************************************'

        Dim UpdateFormater As New TUpdate(_Transaccion.Conexion)

        With UpdateFormater
            .Table = pTabla

            ' The column is overwritten with its yyyy/MM/dd form. This only works for rows that
            ' passed both checks, which is why the same MsgError filter is applied.
            .SetValue(pColumna, New TField("FORMAT(convert(date, " & Identificador(pColumna) & ", 103),'yyyy/MM/dd', 'en-US' )"))

            ' Rows marked by any earlier check, on any column, keep their original text because
            ' they do not match this filter.
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If Not .Execute Then
                Throw New Exception("Se produjo un error al actualizar los valores de fecha al formato DD/MM/YYYY para realizar la acción seleccionada. Verifique las columnas del excel son de tipo texto para los valores de fecha y que los mismos esten en un formato válido indicado por el sistema. Error del sistema: " & .MSG_Error)
            End If

        End With

        '****************************************************************************************************************************'

    End Sub

    ''' <summary>
    ''' Two passes: the first marks non-numeric values, and the second marks numeric values outside
    ''' 0..1 among the rows still unmarked.
    ''' </summary>
    Private Sub Validar_Bit(ByVal pColumna As String,
                      ByVal pLargo As Integer,
                      ByVal pValoresXDefecto As String,
                      ByVal pTabla As String,
                      ByVal pTipoDato As String)
        '**********************************************************************************************************************************'

        Dim UpdateMSgError1 As New TUpdate(_Transaccion.Conexion)

        With UpdateMSgError1
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"),
                                                          New TValue(". Columna: " & pColumna &
                                                                     ". El valor ingresado debe ser numérico.|"), " "), " "))

            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            'Para SqlServer 2012+, en caso de ser vacios o letras devuelve FALSE
            .Where(New TField("ISNUMERIC(" & Identificador(pColumna) & ")"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        '***************************************************************************************************************************************************'

        Dim campoBit As String = "CONVERT(SMALLINT," & Identificador(pColumna) & ")"
        ' Extra condition applied after the numeric check, e.g. a value of 2 converts to 2 > 1 and
        ' is marked, while 0 and 1 pass.
        Dim filtrosAnteriores As String = "AND (" & campoBit & " < 0 OR " & campoBit & " > 1)"

        Dim UpdateMSgError2 As New TUpdate(_Transaccion.Conexion)

        With UpdateMSgError2
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"),
                                                          New TValue(". Columna: " & pColumna &
                                                                     ". El valor ingresado no puede ser menor a 0 y mayor a 1.|"), " "), " "))

            ' The range condition is carried inside the field text, so the generated filter reads
            ' MsgError = '' followed by the AND clause. The range test therefore applies only to
            ' rows the first pass left unmarked.
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TField("'' " & filtrosAnteriores))
            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If

        End With

    End Sub

#End Region

End Class
