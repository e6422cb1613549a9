' Validates uploaded spreadsheet rows held in a temporary table, then merges the valid ones into a
' base table. Validation runs as a chain of UPDATE statements that write a "Fila: …. Columna: ….|"
' text into each bad row's MsgError column. Later steps act only on rows whose MsgError is still
' empty. Each merge routine first checks that key and column configuration is present. Action 0
' clears or deactivates existing data before loading; any other action updates rows whose keys
' already exist and inserts the rest. Query shapes come from the shared Crear_Columnas_* helpers,
' and every statement runs on the connection of the current _Transaccion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TCargaXTabla
    Inherits TManagerTable

    ''' <summary>
    ''' Checks that pColumna in the temp table pTabla holds a non-negative whole number within the
    ''' bigint limit and, optionally, one of a set of allowed values or a value inside a range.
    ''' Problems are reported by writing to MsgError, not by throwing. Exceptions are raised only
    ''' when a statement fails to execute.
    ''' </summary>
    Private Sub Validar_BigInt(pColumna As String, pLargo As Integer, pValoresXDefecto As String,
                                pTabla As String, pTipoDato As String)
        ' Each of the first three updates filters on MsgError = '', so a row keeps the first
        ' message it receives and later checks skip it.
        Dim upd As New TUpdate(_Transaccion.Conexion)
        With upd
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"), New TValue(". Columna: " &
                                                                           pColumna & ". El valor debe ser numérico.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' The SQL expression ANDs two ISNUMERIC results bitwise and is 0 when either result is
            ' 0. Appending '.0e0' makes any text that already has a decimal point or exponent
            ' invalid. For example, '12' becomes '12.0e0' (1 & 1 = 1, passes), while '1.5' becomes
            ' '1.5.0e0' (1 & 0 = 0, flagged).
            .Where(New TField("ISNUMERIC(" & pColumna & ") & ISNUMERIC(" & pColumna & " + '.0e0')"), OperadoresFiltros.Igual, New TValue(0))


            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        upd = New TUpdate(_Transaccion.Conexion)
        With upd
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"), New TValue(". Columna: " &
                                                                                            pColumna & ". El valor debe numérico no mayor a 9,223,372,036,854,775,807.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' The value is compared as float against the bigint maximum, so an over-long digit
            ' string is flagged here instead of failing a bigint conversion.
            .Where(New TField("CONVERT(float, " & pColumna & ")"), OperadoresFiltros.Mayor, New TValue(9223372036854775807L))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With


        upd = New TUpdate(_Transaccion.Conexion)
        With upd
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "),
                                              New TConcat(New TField("Linea"), New TValue(". Columna: " &
                                                                                          pColumna & ". El valor debe ser un valor numérico mayor o igual a 0.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Negatives are detected after converting to the caller's pTipoDato, the same type
            ' used by the allowed-values check below.
            .Where(New TField("CONVERT(" & pTipoDato & ", " & pColumna & ")"), OperadoresFiltros.Menor, New TValue(0))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' An empty or Nothing pValoresXDefecto means no extra restriction on the column.
        If Not String.IsNullOrEmpty(pValoresXDefecto) Then
            Dim lcCampoNum = "CONVERT(" & pTipoDato & "," & pColumna & ")"

            upd = New TUpdate(_Transaccion.Conexion)
            With upd
                .Table = pTabla
                ' Text containing "(" is treated as a literal SQL list such as "(1,2,3)" and
                ' passed directly to a NOT IN filter. Any other text is read as a bracketed range.
                If pValoresXDefecto.IndexOf("(") > -1 Then
                    ' This message is built with SQL CONCAT over the existing MsgError instead of
                    ' replacing it, and the SQL fragment embeds pColumna and pValoresXDefecto as
                    ' given.
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna &
                                                 ", ' El valor ingresado debe ser alguno de los siguientes " & pValoresXDefecto & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField(lcCampoNum), OperadoresFiltros.No_En, New TConjunto(pValoresXDefecto))
                Else
                    ' For a range written as "[1,100]", the brackets are removed and the text is
                    ' split on the comma, giving "1" and "100". Fewer than two parts raises an
                    ' index error.
                    Dim lcValoresVector = pValoresXDefecto.Replace("[", "").Replace("]", "").Split(",")
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna &
                                                  ", ' El valor ingresado debe ser mayor a " &
                                                  lcValoresVector(0) & " y menor a " & lcValoresVector(1) & ".|')"))

                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    ' The second comparison is embedded in the right-hand field text. With
                    ' "[1,100]" the filter reads CONVERT(type,col) < 1 OR CONVERT(type,col) > 100.
                    ' CLng throws if either bound is not a whole number.
                    .Where(New TField(lcCampoNum), OperadoresFiltros.Menor,
                           New TField(CLng(lcValoresVector(0)) & " OR " & lcCampoNum &
                                      " > " & CLng(lcValoresVector(1))))
                End If

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        End If
    End Sub


    ''' <summary>
    ''' Loads promotion-coupon articles from pTablaTemp into pTablaBase. Returns True on success and
    ''' throws on any failure, so the boolean is never False.
    ''' </summary>
    Private Function Ejecutar_Acciones_Sobre_Excel_PromoCupon_Articulo(pBD As Integer, pTabla As Integer, pTablaBase As String, pTablaTemp As String,
                                                                    pAcccion As Integer, pEmp_Id As Integer,
                                                                    pPromoCupon_Id As Integer, pLlaveTabla As String, pColumnasTabla As String,
                                                                    pUsuario As Integer) As Boolean

        ' Key and column lists come from configuration, and every join and column list below
        ' depends on them, so empty values stop the load before anything is changed.
        If pLlaveTabla = "" Then
            Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        If pColumnasTabla = "" Then
            Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        ' The key may be composite, such as "Emp_Id,Promocion_Id,Articulo_Id". Each part becomes
        ' one equality between temp alias A and base alias B.
        Dim lcLlaveTabla = pLlaveTabla.Split(",")

        ' Action 0 replaces the promotion's article list: the existing list is deleted, then every
        ' valid uploaded row is inserted.
        If pAcccion = 0 Then
            Dim lTPromo_Art As TPromocionPatrocinadorCuponArticulo
            lTPromo_Art = New TPromocionPatrocinadorCuponArticulo(_Transaccion.Conexion)
            lTPromo_Art.Col.Emp_Id = pEmp_Id
            lTPromo_Art.Col.Promocion_Id = pPromoCupon_Id
            ' The delete is scoped to pEmp_Id and pPromoCupon_Id, so articles of other promotions
            ' remain.
            If Not lTPromo_Art.Eliminar_Articulos_X_Promocion Then
                Throw New Exception(lTPromo_Art.MSG_Error)
            End If

            ' The left join keeps every temp row even when no base row matches, which the insert
            ' needs after the delete above.
            Dim lJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoin.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next
            Dim lSelectNewRows = New TQuery(_Transaccion.Conexion)
            Crear_Columnas_Seleccion_Query_Insert_Temp(pLlaveTabla, pColumnasTabla, lSelectNewRows, "A")
            With lSelectNewRows
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoin)
                ' Only rows that passed validation (empty MsgError) reach the insert.
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With
            Dim lInsert As New TInsert(_Transaccion.Conexion)
            ' The insert reads from the select above wrapped as the derived table "Tmp". pUsuario
            ' is passed to the column helper along with the configured columns.
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, lInsert, "Tmp", pUsuario)

            With lInsert
                .Table = pTablaBase
                .From(New TFrom(lSelectNewRows, "Tmp"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Else
            ' Any other action merges: existing keys are updated first, then missing keys are
            ' inserted. Running the update first means it reaches only rows that existed before
            ' this load.
            Dim lJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoin.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next

            Dim upd = New TUpdate(_Transaccion.Conexion)
            ' The helper is told whether this configured table has an update-date column, via
            ' Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla).
            Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, upd, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
            With upd
                .Table = pTablaBase
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoin)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' A new left join is built for the insert step because the inner join above only
            ' matches rows that already exist.
            Dim lJoinNewRows = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoinNewRows.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next
            Dim lSelectNewRows = New TQuery(_Transaccion.Conexion)
            ' This helper receives both aliases, A and B, while the action-0 path uses
            ' Crear_Columnas_Seleccion_Query_Insert_Temp with only alias A.
            Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, lSelectNewRows, "A", "B")

            With lSelectNewRows
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoinNewRows)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With

            Dim lInsert As New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, lInsert, "Tmp", pUsuario)

            With lInsert
                .Table = pTablaBase
                .From(New TFrom(lSelectNewRows, "Tmp"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        End If

        Return True
    End Function

    ''' <summary>
    ''' Works the same way as the promotion-coupon loader, but for discount articles. The replace
    ''' step deletes the articles of pDescuento_Id for pEmp_Id.
    ''' </summary>
    Private Function Ejecutar_Acciones_Sobre_Excel_Descuento_Articulo(pBD As Integer, pTabla As Integer, pTablaBase As String, pTablaTemp As String,
                                                                    pAcccion As Integer, pEmp_Id As Integer,
                                                                    pDescuento_Id As Integer, pLlaveTabla As String, pColumnasTabla As String,
                                                                   pUsuario As Integer) As Boolean

        If pLlaveTabla = "" Then
            Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        If pColumnasTabla = "" Then
            Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim lcLlaveTabla = pLlaveTabla.Split(",")

        ' Action 0 clears the discount's current article list before reloading it from the valid
        ' temp rows.
        If pAcccion = 0 Then
            Dim lTDescuento_Art As TDescuentoVentaArticulo
            lTDescuento_Art = New TDescuentoVentaArticulo(_Transaccion.Conexion)
            lTDescuento_Art.Col.Emp_Id = pEmp_Id
            lTDescuento_Art.Col.Descuento_Id = pDescuento_Id
            If Not lTDescuento_Art.Eliminar_Articulos_X_Descuento Then
                Throw New Exception(lTDescuento_Art.MSG_Error)
            End If

            Dim lJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoin.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next
            Dim lSelectNewRows = New TQuery(_Transaccion.Conexion)
            Crear_Columnas_Seleccion_Query_Insert_Temp(pLlaveTabla, pColumnasTabla, lSelectNewRows, "A")
            With lSelectNewRows
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoin)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With
            Dim lInsert As New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, lInsert, "Tmp", pUsuario)

            With lInsert
                .Table = pTablaBase
                .From(New TFrom(lSelectNewRows, "Tmp"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Else
            ' The merge path updates matched keys through an inner join, then inserts unmatched
            ' keys through a left join.
            Dim lJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoin.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next

            Dim upd = New TUpdate(_Transaccion.Conexion)
            Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, upd, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
            With upd
                .Table = pTablaBase
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoin)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Dim lJoinNewRows = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)

            For Each lcLlave As String In lcLlaveTabla
                lJoinNewRows.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
            Next
            Dim lSelectNewRows = New TQuery(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, lSelectNewRows, "A", "B")

            With lSelectNewRows
                .From(New TFrom(pTablaTemp, "A", True))
                .From(lJoinNewRows)
                .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
            End With

            Dim lInsert As New TInsert(_Transaccion.Conexion)
            Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, lInsert, "Tmp", pUsuario)

            With lInsert
                .Table = pTablaBase
                .From(New TFrom(lSelectNewRows, "Tmp"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads policy affiliates. Unlike the article loaders, both actions run the update-then-insert
    ''' merge. Action 0 only adds an earlier deactivation step.
    ''' </summary>
    Private Function Ejecutar_Acciones_Sobre_Excel_Poliza_Afiliado(pBD As Integer, pTabla As Integer, pTablaBase As String, pTablaTemp As String,
                                                                   pAcccion As Integer, pLlaveTabla As String,
                                                                   pColumnasTabla As String, pUsuario As Integer) As Boolean

        If pLlaveTabla = "" Then
            Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        If pColumnasTabla = "" Then
            Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim lcLlaveTabla = pLlaveTabla.Split(",")

        If pAcccion = 0 Then
            Dim lQueryPoliza = New TQuery(_Transaccion.Conexion)
            With lQueryPoliza
                ' Only one Aseguradora_Poliza_Id is read: the first row returned by top(1) from
                ' the temp table. The whole upload is treated as belonging to that policy.
                .Selected(New TField("top(1) Aseguradora_Poliza_Id"))
                .From(New TFrom(pTablaTemp, True))
                If Not .Open Then Throw New Exception(.MSG_Error)
                ' An empty temp table skips the deactivation and leaves existing affiliates
                ' unchanged.
                If .RowCount > 0 Then
                    Dim lUpdPoliza = New TUpdate(_Transaccion.Conexion)
                    lUpdPoliza.Table = "Aseguradora_Poliza_Afiliado"
                    lUpdPoliza.SetValue("Afiliado_Activo", New TValue(0))
                    ' Every affiliate of that policy in Aseguradora_Poliza_Afiliado gets
                    ' Afiliado_Activo = 0 before the merge below rewrites the uploaded rows.
                    lUpdPoliza.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(.Data.Rows(0)("Aseguradora_Poliza_Id")))
                    If Not lUpdPoliza.Execute Then
                        Throw New Exception(lUpdPoliza.MSG_Error)
                    End If
                End If
            End With
        End If

        ' This merge runs for every action value, so in action 0 it follows the deactivation
        ' above.
        Dim lJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)

        For Each lcLlave As String In lcLlaveTabla
            lJoin.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
        Next

        Dim upd = New TUpdate(_Transaccion.Conexion)
        Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, upd, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With upd
            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(lJoin)
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' The left join finds the temp rows still absent from the base table after the update, and
        ' those rows are inserted.
        Dim lJoinNewRows = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)

        For Each lcLlave As String In lcLlaveTabla
            lJoinNewRows.Where(New TField("A", lcLlave), OperadoresFiltros.Igual, New TField("B", lcLlave))
        Next
        Dim lSelectNewRows = New TQuery(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, lSelectNewRows, "A", "B")

        With lSelectNewRows
            .From(New TFrom(pTablaTemp, "A", True))
            .From(lJoinNewRows)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
        End With

        Dim lInsert As New TInsert(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, lInsert, "Tmp", pUsuario)

        With lInsert
            .Table = pTablaBase
            .From(New TFrom(lSelectNewRows, "Tmp"))

            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' Reaching this line means the deactivation, update and insert statements all executed
        ' without error.
        Return True
    End Function


End Class
