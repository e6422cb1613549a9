' Private helpers for a bulk table load that moves rows from a temporary table into a target
' table, with checks along the way. The column helpers take comma-separated key and column lists,
' remove spaces and drop duplicates. They then add select columns, insert mappings, update
' assignments or key conditions to a TQuery, TInsert or TUpdate that the caller passes in. Several
' of them first look up the target's identity column so that it is never written. The validation
' routines query the temporary table against the target or Articulo, report rejected rows as
' pipe-terminated per-line messages, and use the transaction's connection from _Transaccion.
Partial Public Class TCargaXTabla : Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Rutinas Privadas"
    'PROPOSITO: Permite obtener la consutla SQL que permite obtener el nombre de la tabla que tiene como valor por defecto getdate()
    Private Function Consulta_Tiene_Columna_Fecha_Actualizacion(ByVal pBd_Id As Integer, _
                                                                ByVal pTabla As Integer) As String
        ' Reads the column catalog CX_Tabla_Columna for the table identified by pBd_Id and pTabla,
        ' and returns a column name rather than SQL text.
        Dim SelectSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim Resultado As String = ""

        With SelectSql
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Columna_Nombre_Tabla"))
            .From(New WELVAVEX.AccesoDatos.TFrom("CX_Tabla_Columna", "A"))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "bd_id"), New WELVAVEX.AccesoDatos.TValue(pBd_Id))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "tabla_id"), New WELVAVEX.AccesoDatos.TValue(pTabla))
            ' The default is lowercased before it is compared, so a default stored as GETDATE()
            ' also matches "getdate()".
            .Where(New WELVAVEX.AccesoDatos.TLower(New WELVAVEX.AccesoDatos.TField("A", "Columna_ValorxDefecto")), New WELVAVEX.AccesoDatos.TValue("getdate()"))
            ' Only columns whose columna_cargar is 0 qualify, so a date column that is itself part
            ' of the load is not chosen.
            .Where(New WELVAVEX.AccesoDatos.TField("A", "columna_cargar"), New WELVAVEX.AccesoDatos.TValue(0))

            If .Open Then
                If .RowCount > 0 Then
                    ' When several columns match, only the first returned row is used.
                    Resultado = .Data.Rows(0).Item("Columna_Nombre_Tabla")
                Else
                    SelectSql = Nothing
                    ' No match and a failed query both give "", which callers read as "no
                    ' update-date column".
                    Return ""
                End If
            Else
                SelectSql = Nothing
                Return ""
            End If

            Return Resultado
        End With
    End Function
    'PROPOSITO: Permite indicar si la tabla tiene llave primaria identity
    Private Function Tabla_Contiene_Columna_Identity(ByVal pTabla As String) As String
        Dim ExecuteSql As New WELVAVEX.AccesoDatos.TExecute(_Transaccion.Conexion)
        With ExecuteSql
            ' The colstat = 1 filter on sys.syscolumns keeps the identity column of the object
            ' whose name matches pTabla.
            .StringSql = "Select A.name Columna From sys.syscolumns A WITH(NOLOCK) " & _
                         "Inner Join sys.sysobjects B WITH(NOLOCK)  ON A.id = B.id AND   B.name = '" & Replace(pTabla, "'", "''") & "' AND   A.colstat = 1"
            If .Execute Then
                If .RowCount > 0 Then
                    ' Returns the first identity column found, or "" when there is none or the
                    ' query fails, so callers can compare it with column names without a null
                    ' check.
                    Return .Data.Rows(0).Item("columna")
                Else
                    Return ""
                End If
            Else
                ExecuteSql = Nothing
                Return ""
            End If
        End With
    End Function
    'PROPOSITO: Permite obtener las marcas que identifican a las llaves primarias de la tabla a cargar
    Private Function Obtener_Datos_Llaves_DataRow(ByVal pRow As DataRow, _
                                                  ByVal pLlaves As String()) As String
        ' Builds the key values of one row as text; for keys {"A ", " B"} and a row with A=5 and
        ' B=7 the result is " 5,  7, ", trailing separator included.
        Dim DatosLlaves As String = ""
        For Each Llave As String In pLlaves
            ' Key names are trimmed before the lookup, so lists written with spaces such as "A, B"
            ' still find their columns.
            DatosLlaves &= " " & pRow(Llave.TrimStart.TrimEnd) & ", "
        Next

        Return DatosLlaves
    End Function

    'PROPOSITO: Permite crear las columnas de la seleccion de datos en la tabla temporal
    Private Sub Crear_Columnas_Seleccion_Query_Insert_Temp(ByVal pLlaveTabla As String, _
                                                           ByVal pColumnasTabla As String, _
                                                               ByRef pQuery As WELVAVEX.AccesoDatos.TQuery, _
                                                                    ByVal TablaAlias As String)
        ' Keys come first, then columns. Spaces are removed so that names written as "A, B" split
        ' cleanly.
        Dim pDataCarga As String = pLlaveTabla.Replace(" ", "") & "," & pColumnasTabla.Replace(" ", "")
        ' Distinct keeps a key that also appears in the column list from being selected twice. For
        ' example, "Emp_Id,Art_Id" plus "Art_Id,Nombre" gives Emp_Id, Art_Id, Nombre.
        Dim ColumnasTabla As String() = pDataCarga.Split(",").Distinct.ToArray

        With pQuery
            For Each Col As String In ColumnasTabla
                ' Each remaining name becomes a field qualified with TablaAlias, in list order.
                .Selected(New WELVAVEX.AccesoDatos.TField(TablaAlias, Col))
            Next
        End With

    End Sub

    'PROPOSITO: Permite crear las columnas de la seleccion de datos en la tabla temporal
    Private Sub Crear_Columnas_Seleccion_Query_Insert_Alta_Masiva_Usuarios_Temp(ByVal pLlaveTabla As String, _
                                                           ByVal pColumnasTabla As String, _
                                                               ByRef pQuery As WELVAVEX.AccesoDatos.TQuery, _
                                                                    ByVal TablaAlias As String)
        ' Same merging and de-duplication as Crear_Columnas_Seleccion_Query_Insert_Temp, so the
        ' two select lists stay in the same order apart from the skipped columns.
        Dim pDataCarga As String = pLlaveTabla.Replace(" ", "") & "," & pColumnasTabla.Replace(" ", "")
        Dim ColumnasTabla As String() = pDataCarga.Split(",").Distinct.ToArray

        With pQuery
            For Each Col As String In ColumnasTabla
                ' Contains is a case-sensitive substring test, so any name that includes one of
                ' these six texts is left out of the select. "Sub_Suc_Id" would be skipped too,
                ' but "emp_id" would not.
                If Col.Contains("Emp_Id") Or Col.Contains("Suc_Id") Or Col.Contains("Cadena_Id") Or Col.Contains("Horario_Id") Or Col.Contains("Cliente_Id") Or Col.Contains("Vendedor_Id") Then
                Else
                    .Selected(New WELVAVEX.AccesoDatos.TField(TablaAlias, Col))
                End If
            Next
        End With

    End Sub


    'PROPOSITO: Permite crear las columnas de la carga a insertar en la tabla temporal
    Private Sub Crear_Columnas_Insert_Temp(ByVal pTabla As String, _
                                           ByVal pLlaveTabla As String, _
                                           ByVal pColumnasTabla As String, _
                                           ByRef pInsert As WELVAVEX.AccesoDatos.TInsert, _
                                           ByVal TablaAlias As String, _
                                           ByVal pUsuario As Integer)
        ' The identity column is looked up first because the database assigns its value, so it
        ' must not appear among the inserted columns.
        Dim Columnaidentity As String = Tabla_Contiene_Columna_Identity(pTabla)
        Dim pDataCarga As String = pLlaveTabla.Replace(" ", "") & "," & pColumnasTabla.Replace(" ", "")
        ' The same merged and de-duplicated list as the select helpers, so insert targets line up
        ' with the selected source fields of the same alias.
        Dim ColumnasTabla As String() = pDataCarga.Split(",").Distinct.ToArray

        With pInsert
            For Each Col As String In ColumnasTabla
                ' The comparison is exact and case-sensitive; an empty identity name excludes
                ' nothing, because no name in the list is empty when the lists are filled.
                If Not Columnaidentity = Col Then
                    ' Each target column is filled from the field of the same name under
                    ' TablaAlias.
                    .Into(Col, New WELVAVEX.AccesoDatos.TField(TablaAlias, Col))
                End If
            Next

            ' A negative pUsuario, such as -1, means no user is recorded; 0 and above add a
            ' Usuario_Id value to every inserted row.
            If pUsuario > -1 Then
                .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuario))
            End If
        End With
    End Sub
    'PROPOSITO: Permite crear las columnas de la carga a insertar en la tabla temporal
    Private Sub Crear_Columnas_Insert_Alta_Masiva_Usuarios_Temp(ByVal pTabla As String, _
                                           ByVal pLlaveTabla As String, _
                                           ByVal pColumnasTabla As String, _
                                           ByRef pInsert As WELVAVEX.AccesoDatos.TInsert, _
                                           ByVal TablaAlias As String, _
                                           ByVal pUsuario As Integer)
        Dim Columnaidentity As String = Tabla_Contiene_Columna_Identity(pTabla)
        Dim pDataCarga As String = pLlaveTabla.Replace(" ", "") & "," & pColumnasTabla.Replace(" ", "")
        Dim ColumnasTabla As String() = pDataCarga.Split(",").Distinct.ToArray
        Dim Usuario As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        With pInsert
            For Each Col As String In ColumnasTabla
                ' Skips the same six name fragments as the matching select helper, so the insert
                ' columns and select fields stay paired.
                If Col.Contains("Emp_Id") Or Col.Contains("Suc_Id") Or Col.Contains("Cadena_Id") Or Col.Contains("Horario_Id") Or Col.Contains("Cliente_Id") Or Col.Contains("Vendedor_Id") Then
                Else
                    ' Within the columns that are kept, the identity column is still excluded.
                    If Not Columnaidentity = Col Then
                        .Into(Col, New WELVAVEX.AccesoDatos.TField(TablaAlias, Col))
                    End If
                End If
            Next

            If pUsuario > -1 Then
                .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuario))
            End If
        End With
    End Sub

    'PROPOSITO: Permite crear las columnas de la carga a insertar en la tabla temporal
    Private Sub Crear_Columnas_Insert_Temp_With_Null(ByVal pTabla As String, _
                                           ByVal pLlaveTabla As String, _
                                           ByVal pColumnasTabla As String, _
                                           ByRef pQuery As WELVAVEX.AccesoDatos.TQuery, _
                                           ByVal pAliasSelect As String, _
                                           ByVal pAliasWhere As String)
        ' Builds both the select and the filter of a query that takes columns from pAliasSelect,
        ' leaving out the identity column.
        Dim Columnaidentity As String = Tabla_Contiene_Columna_Identity(pTabla)
        Dim pDataCarga As String = pLlaveTabla.Replace(" ", "") & "," & pColumnasTabla.Replace(" ", "")
        Dim ColumnasTabla As String() = pDataCarga.Split(",").Distinct.ToArray

        With pQuery
            For Each Col As String In ColumnasTabla
                ' The identity column is left out here as in the insert helpers, so this select
                ' can feed an insert into the same table.
                If Not Columnaidentity = Col Then
                    .Selected(New WELVAVEX.AccesoDatos.TField(pAliasSelect, Col))
                End If
            Next
            ' The key list is split without removing spaces, so a list like "A, B" produces the
            ' key " B" with a leading space.
            Dim LlavesTabla As String() = pLlaveTabla.Split(",")
            For Each Llave As String In LlavesTabla
                ' Every key under pAliasWhere must be null. Only rows that found no counterpart
                ' under that alias are returned, which are the rows still to be inserted.
                .Where(New WELVAVEX.AccesoDatos.TField(pAliasWhere, Llave), WELVAVEX.AccesoDatos.OperadoresFiltros.Es_Nulo, New WELVAVEX.AccesoDatos.TValue("NULL"))
            Next
        End With

    End Sub

    ''' <summary>
    ''' Fills a TUpdate that copies the non-key columns from pAliasSelect, where the keys of
    ''' pAliasSelect equal those of pAliasWhere, and can also stamp an update date and a user.
    ''' </summary>
    Private Sub Crear_Columnas_Update(ByVal pTabla As String, _
                                           ByVal pLlaveTabla As String, _
                                           ByVal pColumnasTabla As String, _
                                           ByRef pUpdate As WELVAVEX.AccesoDatos.TUpdate, _
                                           ByVal pAliasSelect As String, _
                                           ByVal pAliasWhere As String, _
                                           ByVal pNombreFecActualizacion As String, _
                                           ByVal pUsuario As Integer)
        Dim Columnaidentity As String = Tabla_Contiene_Columna_Identity(pTabla)
        ' Only pColumnasTabla is assigned; the keys serve as match conditions. A key that also
        ' appears in the column list is set to itself.
        Dim ColumnasTabla As String() = pColumnasTabla.Replace(" ", "").Split(",")

        With pUpdate
            For Each Col As String In ColumnasTabla
                If Not Columnaidentity = Col Then
                    .SetValue(Col, New WELVAVEX.AccesoDatos.TField(pAliasSelect, Col))
                End If
            Next

            If Not String.IsNullOrEmpty(pNombreFecActualizacion) Then
                ' The date column receives the GETDATE() expression as a field, so the server's
                ' current time is written rather than a literal string.
                pUpdate.SetValue(pNombreFecActualizacion, New WELVAVEX.AccesoDatos.TField("GETDATE()"))
            End If

            ' Same convention as the insert helpers: -1 leaves Usuario_Id untouched.
            If pUsuario > -1 Then
                pUpdate.SetValue("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(pUsuario))
            End If

            Dim LlavesTabla As String() = pLlaveTabla.Split(",")
            For Each Llave As String In LlavesTabla
                ' Each key adds an equality between the two aliases; all of them must hold for a
                ' row to be updated.
                .Where(New WELVAVEX.AccesoDatos.TField(pAliasSelect, Llave), New WELVAVEX.AccesoDatos.TField(pAliasWhere, Llave))
            Next

        End With
    End Sub

    ''' <summary>
    ''' Finds active titular records in pTabla that share every key with a titular row of the
    ''' temporary table but differ in afiliado_identificacion. It then deactivates them in
    ''' Aseguradora_Poliza_Afiliado.
    ''' </summary>
    Private Function Validar_Parentesco_Poliza_Afiliado(ByVal pTabla As String, _
                                                        ByVal pTablaTemp As String, _
                                                        ByVal pLlaveTabla As String) As String

        Dim Msj As String = ""
        ' The keys are lowercased so that the comparison with "afiliado_identificacion" below does
        ' not depend on how the list is cased.
        Dim llavetabla As String() = pLlaveTabla.ToLower.Split(",")

        Dim join As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, pTablaTemp, "tmp")

        With join
            For Each Field As String In llavetabla

                If Field = "afiliado_identificacion" Then
                    ' Only the identification key uses "different", so a match means the same
                    ' policy and certificate now belong to another titular person.
                    .Where(New WELVAVEX.AccesoDatos.TField("tmp", Field), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TField("A", Field))
                Else
                    .Where(New WELVAVEX.AccesoDatos.TField("tmp", Field), New WELVAVEX.AccesoDatos.TField("A", Field))
                End If

            Next
            ' Both sides must be titulars (Parentesco_Id 1) and the existing record must be
            ' active. Inactive or dependent records are left alone.
            .Where(New WELVAVEX.AccesoDatos.TField("tmp", "Parentesco_Id"), New WELVAVEX.AccesoDatos.TValue(1))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Parentesco_Id"), New WELVAVEX.AccesoDatos.TValue(1))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Afiliado_Activo"), New WELVAVEX.AccesoDatos.TValue(1))
        End With

        Dim LimpiarAsocioPoliza As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With LimpiarAsocioPoliza
            ' The join puts all keys into one field text. For keys
            ' "aseguradora_poliza_id,afiliado_numero_certificado" this gives
            ' "tmp.aseguradora_poliza_id , tmp.afiliado_numero_certificado".
            .Selected(New WELVAVEX.AccesoDatos.TField("tmp", String.Join(" , tmp.", llavetabla)))
            .Selected(New WELVAVEX.AccesoDatos.TField("tmp", "linea"))
            .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
            .From(join)
            .OrdenBy(New WELVAVEX.AccesoDatos.TField("tmp", "linea"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If .Open Then
                If .RowCount > 0 Then
                    ' Each row is read below by aseguradora_poliza_id and
                    ' afiliado_numero_certificado, so the key list must contain both names.
                    For Each row As DataRow In .Data.Rows
                        Dim UpdatePolizaAfiliado As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                        With UpdatePolizaAfiliado
                            .Table = "Aseguradora_Poliza_Afiliado"
                            ' The existing titular is only marked inactive (Afiliado_Activo = 0),
                            ' which makes room for the incoming one.
                            .SetValue("Afiliado_Activo", New WELVAVEX.AccesoDatos.TValue(0))
                            .Where(New WELVAVEX.AccesoDatos.TField("Aseguradora_Poliza_Id"), New WELVAVEX.AccesoDatos.TValue(row.Item("aseguradora_poliza_id")))
                            .Where(New WELVAVEX.AccesoDatos.TField("Afiliado_Numero_Certificado"), New WELVAVEX.AccesoDatos.TValue(row.Item("afiliado_numero_certificado")))
                            .Where(New WELVAVEX.AccesoDatos.TField("Parentesco_Id"), New WELVAVEX.AccesoDatos.TValue(1))

                            If Not .Execute Then
                                ' The first update that fails stops the loop with its error; rows
                                ' updated before it have already been changed.
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    Next
                End If
            Else
                ' A failed lookup is raised as an exception instead of being returned as a
                ' message.
                Throw New Exception(.MSG_Error)
            End If
        End With

        Return Msj
    End Function

    ''' <summary>
    ''' Rejects titular rows of the temporary table whose convenio and carné already belong to a
    ''' titular in pTabla.
    ''' </summary>
    Private Function Validar_Parentesco_Convenio_Afiliado(ByVal pTabla As String, _
                                                          ByVal pTablaTemp As String, _
                                                          ByVal pLlaveTabla As String) As String

        ' The incoming key list is replaced, so this check always matches on Convenio_Id and
        ' Afiliado_Numero_Carne, whatever the caller passes.
        pLlaveTabla = "Convenio_Id,Afiliado_Numero_Carne"
        Dim Msj As String = ""
        Dim llavetabla As String() = pLlaveTabla.ToLower.Split(",")

        Dim join As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, pTablaTemp, "tmp")

        With join
            For Each Field As String In llavetabla
                .Where(New WELVAVEX.AccesoDatos.TField("tmp", Field), New WELVAVEX.AccesoDatos.TField("A", Field))
            Next
            ' Both the incoming row and the existing record must be titulars (Parentesco_Id 1) for
            ' a conflict to be reported.
            .Where(New WELVAVEX.AccesoDatos.TField("tmp", "Parentesco_Id"), New WELVAVEX.AccesoDatos.TValue(1))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Parentesco_Id"), New WELVAVEX.AccesoDatos.TValue(1))
        End With

        Dim LimpiarAsocioPoliza As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With LimpiarAsocioPoliza
            .Selected(New WELVAVEX.AccesoDatos.TField("tmp", String.Join(" , tmp.", llavetabla)))
            .Selected(New WELVAVEX.AccesoDatos.TField("tmp", "linea"))
            .Selected(New WELVAVEX.AccesoDatos.TField("tmp", "afiliado_nombre"))
            .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
            .From(join)
            .OrdenBy(New WELVAVEX.AccesoDatos.TField("tmp", "linea"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

            If .Open Then
                If .RowCount > 0 Then

                    ' The temporary table is dropped before the messages are returned. If that
                    ' fails, a note asking for manual removal is placed at the front of the
                    ' messages.
                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTablaTemp) Then
                        Msj = Msj & "Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTemp & " se debe eliminar dicha tabla de forma manual."
                    End If

                    ' Each conflicting row gives one message that starts with the
                    ' Catalogos.Resources.Lineas text and the line number and ends with "|".
                    ' Distinct removes repeated messages, such as those caused by several matching
                    ' existing records.
                    Return Msj & String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) Catalogos.Resources.Lineas & A.item("linea") & _
                                                                           ". El afiliado " & A.item("afiliado_nombre") & " no se puede cargar, ya que es Parentesco titular y este ya está asociado a la combinación del convenio y Carné del convenio.|").Distinct.ToArray)
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' With no conflicts the result is "", which signals that the load may go on.
        Return Msj
    End Function

    ''' <summary>
    ''' Rejects the load when any article in the temporary table is a service article
    ''' (Articulo_Servicio_Externo = 1) of the company found in the file.
    ''' </summary>
    Private Function Validar_Tipo_Articulo(ByVal pTablaTemp As String) As String
        Dim Emp_Id As Integer = -1

        Dim Encabezado As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With Encabezado
            ' The company is taken from the first row only; "top(1) emp_id" is passed as field
            ' text so that the query returns at most one row.
            .Selected(New WELVAVEX.AccesoDatos.TField("top(1) emp_id"))
            .From(New WELVAVEX.AccesoDatos.TFrom(pTablaTemp))
            If .Open Then
                If .RowCount > 0 Then
                    Emp_Id = .Data.Rows(0).Item("emp_id")
                Else
                    ' An empty temporary table cannot supply a company, so the validation stops
                    ' with an error.
                    Throw New Exception("Se produjo un error obteniendo el valor de la empresa para la carga de datos. No se cargaron datos en la tabla temporal para obtener la empresa.")
                End If
            Else
                Throw New Exception("Se produjo un error obteniendo el valor de la empresa para la carga de datos. " & .MSG_Error)
            End If
        End With

        Dim join As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Articulo", "B")
        With join
            ' The join matches on company and article, so temporary rows for other companies never
            ' match once B.Emp_Id is fixed to Emp_Id below.
            .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
        End With

        Dim ValidaTipoArticulo As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With ValidaTipoArticulo
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "articulo_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "linea"))
            .From(New WELVAVEX.AccesoDatos.TFrom(pTablaTemp, "A"))
            .From(join)
            .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), New WELVAVEX.AccesoDatos.TValue(Emp_Id))
            .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Servicio_Externo"), New WELVAVEX.AccesoDatos.TValue(1))

            If .Open Then
                If .RowCount > 0 Then
                    ' Every offending line is reported in one exception, as "Linea:n. …|" entries
                    ' with duplicates removed, instead of stopping at the first one.
                    Throw New Exception(String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) "Linea:" & A.item("linea") & ". El valor " & A.item("articulo_id") & " no se puede cargar, ya que es de tipo servicio.|").Distinct.ToArray))
                End If
            Else
                Throw New Exception("Se produjo un error validando el tipo de artículos para la carga masiva.")
            End If
        End With

        ' Reaching this point means no service articles were found; failures are reported only by
        ' exceptions.
        Return ""
    End Function

    ''' <summary>
    ''' Checks the maximum amounts: a titular may not have a negative amount, and any other relation
    ''' may not have a positive one.
    ''' </summary>
    Private Function Validar_Convenios_Afiliado(ByVal ptablaTemp As String) As String
        Dim ValidaMontoTitular As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With ValidaMontoTitular
            .Selected(New WELVAVEX.AccesoDatos.TField("linea"))
            .Selected(New WELVAVEX.AccesoDatos.TField("afiliado_nombre"))
            .From(New WELVAVEX.AccesoDatos.TFrom(ptablaTemp))
            .Where(New WELVAVEX.AccesoDatos.TField("parentesco_id"), New WELVAVEX.AccesoDatos.TValue(1))
            ' The amount is converted to money on the server before it is compared. A titular with
            ' -5 is rejected, while a titular with 0 passes.
            .Where(New WELVAVEX.AccesoDatos.TField("convert(money, afiliado_monto_maximo)"), WELVAVEX.AccesoDatos.OperadoresFiltros.Menor, New WELVAVEX.AccesoDatos.TValue(0))

            If .Open Then
                If .RowCount > 0 Then
                    ' All rejected titular lines are joined into one exception, so the second
                    ' check runs only when the first finds nothing.
                    Throw New Exception(String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) "Linea:" & A.item("linea") & ". El afiliado " & A.item("afiliado_nombre") & " no se puede cargar, ya que el monto máximo no puede ser menor a 0.|").Distinct.ToArray))
                End If
            Else
                Throw New Exception("Se produjo un error validando que los afiliado de parentesco titular no tengas montos menores a 0. " & .MSG_Error)
            End If
        End With

        Dim ValidaMontoOtros As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With ValidaMontoOtros
            .Selected(New WELVAVEX.AccesoDatos.TField("linea"))
            .Selected(New WELVAVEX.AccesoDatos.TField("afiliado_nombre"))
            .From(New WELVAVEX.AccesoDatos.TFrom(ptablaTemp))
            ' Non-titular rows follow the opposite rule. A dependent with 10 is rejected, while a
            ' dependent with 0 passes.
            .Where(New WELVAVEX.AccesoDatos.TField("parentesco_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(1))
            .Where(New WELVAVEX.AccesoDatos.TField("convert(money, afiliado_monto_maximo)"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))

            If .Open Then
                If .RowCount > 0 Then
                    ' Messages follow the same "Linea:n. …|" format as the other validations, so
                    ' one caller can split any of them on "|".
                    Throw New Exception(String.Join("", .Data.Rows.Cast(Of Object).Select(Function(A) "Linea:" & A.item("linea") & ". El afiliado " & A.item("afiliado_nombre") & " no se puede cargar, ya que el monto máximo no puede ser mayor a 0.|").Distinct.ToArray))
                End If
            Else
                Throw New Exception("Se produjo un error validando que los afiliado de parentesco titular no tengas montos menores a 0. " & .MSG_Error)
            End If
        End With

        ' An empty result means both amount rules held for every row of the temporary table.
        Return ""
    End Function

#End Region

End Class
