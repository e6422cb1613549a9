' Validation steps for bulk loads check a staging table whose name the caller passes in, using
' queries and updates on the shared `_Transaccion.Conexion`. Some steps stop the load by throwing
' one exception whose text joins pipe-terminated per-line messages. Others stamp a message into
' each bad row's `MsgError` column, and only stamp rows whose `MsgError` is still empty, so the
' first failing check decides a row's message. The user duplicate checks return their messages as
' a string instead, and drop the staging table once duplicates are found.
Imports System.IO.Compression
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Seguridad.Biz

Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Two checks run in order, and the first failure throws. The empty return at the end is
    ''' reached only when both checks pass.
    ''' </summary>
    Private Function Validar_Convenios_Afiliado_Carne(ByVal ptablaTemp As String) As String
        Dim ldtCartera As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtCartera
            ' The grouped query can only select aggregates, so `max` gives one representative line
            ' and name for each duplicated group. If three rows share a carné and parentesco, only
            ' the highest line number is reported.
            .Selected(New AccesoDatos.TField("max(B.linea) linea"))
            .Selected(New AccesoDatos.TField("max(B.afiliado_nombre) afiliado_nombre"))
            .From(New AccesoDatos.TFrom(ptablaTemp, "B", True))
            ' `String.Join` over a one-element array returns that element unchanged, so the
            ' grouping is just carné number plus parentesco id, with `HAVING COUNT(*) > 1`
            ' appended to keep repeated pairs only.
            .GroupBy("B", String.Join(" ,B.", {" B.afiliado_numero_carne ,B.parentesco_id "}) & " HAVING COUNT(*) > 1")

            If Not .Open() Then
                Throw New Exception("Se produjo un error validando que los afiliados no tengan el número de carné y parentesco duplicados. " & .MSG_Error)
            End If

            If .RowCount > 0 Then
                Dim lstrMensajesError As String = ""

                ' `Distinct` drops identical messages, and joining with an empty separator works
                ' because each message already ends in `|`.
                lstrMensajesError = String.Join("", (From A In .Data.Rows Select "Linea:" & A("linea") & ". El afiliado " & A("afiliado_nombre") & " no se puede cargar, ya que el número de carné y parentesco se encuentran duplicados.|").Distinct.ToArray)
                Throw New Exception(lstrMensajesError)
            End If
        End With


        Dim ldtAfiliado As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtAfiliado
            .Selected(New AccesoDatos.TField("linea"))
            .Selected(New AccesoDatos.TField("afiliado_nombre"))
            .From(New AccesoDatos.TFrom(ptablaTemp, True))
            ' Only rows with `parentesco_id` above 1 are checked for a negative maximum amount.
            ' The amount column is converted to money inside SQL, so a value SQL Server cannot
            ' convert makes `Open` fail and the error text lands in the thrown exception.
            .Where(New AccesoDatos.TField("parentesco_id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(1))
            .Where(New AccesoDatos.TField("convert(money, afiliado_monto_maximo)"), AccesoDatos.OperadoresFiltros.Menor, New AccesoDatos.TValue(0))
            If Not .Open() Then
                Throw New Exception("Se produjo un error validando que los afiliado de parentesco titular no tengas montos menores a 0. " & .MSG_Error)
            End If

            If .RowCount > 0 Then
                Dim lstrMensajesError As String = ""

                lstrMensajesError = String.Join("", (From A In .Data.Rows Select "Linea:" & A("linea") & ". El afiliado " & A("afiliado_nombre") & " no se puede cargar, ya que el monto máximo no puede ser menor a 0.|").Distinct.ToArray)
                Throw New Exception(lstrMensajesError)
            End If
        End With

        Return ""
    End Function

    ''' <summary>
    ''' Marks rows instead of throwing. Every row sharing an insurer and policy number pair gets the
    ''' message, not only the later copies. Example: two rows with insurer 3 and policy 100 are both
    ''' marked, while policy 100 under insurers 3 and 4 is left alone.
    ''' </summary>
    Private Sub Validar_Numero_Poliza_X_Aseguradora(ByVal ptablaTemp As String)

        Dim ldtUpd As New AccesoDatos.TUpdate(_Transaccion.Conexion)

        With ldtUpd
            .Table = ptablaTemp
            .SetValue("MsgError", New AccesoDatos.TField("CONCAT('Fila: ', linea, '. El número de poliza ', Poliza_Numero, ' no se puede repetir dentro de la misma aseguradora.|')"))
            .Where(New AccesoDatos.TField("MsgError"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(""))
            ' The subquery returns every Aseguradora_Id and Poliza_Numero pair that appears more than
            ' once. The outer IN then compares on the insurer and number together.
            .Where(New AccesoDatos.TField("CONCAT(Aseguradora_Id, '|', Poliza_Numero)"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TField("Select CONCAT(Aseguradora_Id, '|', Poliza_Numero) from  " & ptablaTemp & " group by Aseguradora_Id, Poliza_Numero having    COUNT(Poliza_Numero) > 1"))

            If Not .Execute() Then
                Throw New Exception(.MSG_Error)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Runs two marking passes. Because the period pass runs first and both passes skip rows whose
    ''' `MsgError` is already set, a row with a bad period keeps that message even if it is also
    ''' duplicated.
    ''' </summary>
    Private Sub Validar_Sucursal_Meta(ByVal ptablaTemp As String, pLlaveTabla As String)

        Dim ldtUpd As New AccesoDatos.TUpdate(_Transaccion.Conexion)

        With ldtUpd
            .Table = ptablaTemp
            .SetValue("MsgError", New AccesoDatos.TField("CONCAT('Fila: ', linea, '. El periodo ', Periodo, ' no es válido. Debe tener el formato AñoMes en números (AAAAMM).|')"))
            .Where(New AccesoDatos.TField("MsgError"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(""))
            ' `isnumeric` only rejects non-numeric text. Any numeric value passes this check,
            ' whatever its length.
            .Where(New AccesoDatos.TField("isnumeric(Periodo)"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))

            If Not .Execute() Then
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' The key is a comma-separated list of column names, lowercased and split without
        ' trimming. Example: "Suc_Id,Periodo" gives {"suc_id","periodo"}, which yields a grouping
        ' of "suc_id ,B.periodo" followed by `HAVING COUNT(*) > 1`.
        Dim lstrValoresLlave() = pLlaveTabla.ToLower.Split(",")
        Dim ldtDupl As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtDupl
            .Selected(New AccesoDatos.TField(String.Join(" , B.", lstrValoresLlave)))
            .From(New AccesoDatos.TFrom(ptablaTemp, "B", True))
            .GroupBy("B", String.Join(" ,B.", lstrValoresLlave) & " HAVING COUNT(*) > 1")
        End With

        ' The grouped duplicate keys become a derived table aliased `tmp`. The loop below adds an
        ' equality on every key column, so the inner join keeps only staging rows whose full key
        ' repeats.
        Dim ldtDuplJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, ldtDupl, "tmp")

        With ldtDuplJoin
            For Each i In lstrValoresLlave
                .Where(New AccesoDatos.TField("tmp", i), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", i))
            Next
        End With

        ' The update reads the staging table as `A` joined to `tmp`, so only rows in a duplicated
        ' key group are stamped, and every copy in the group is stamped.
        Dim ldupd_Duplicado As New AccesoDatos.TUpdate(_Transaccion.Conexion)

        With ldupd_Duplicado
            .Table = ptablaTemp
            .SetValue("MsgError", New AccesoDatos.TField("CONCAT('Fila: ', linea, '. El valor se encuentra duplicado.|')"))
            .From(New AccesoDatos.TFrom(ptablaTemp, "A", True))
            .From(ldtDuplJoin)
            .Where(New AccesoDatos.TField("MsgError"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(""))

            If Not .Execute() Then
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Three checks run in order, each throwing on the first failure. The numeric `suc_id` and
    ''' non-null `Articulo_Id` checks come before the join, so the join only compares usable values.
    ''' The empty return means all rows passed.
    ''' </summary>
    Private Function Validar_Articulo_Sucursal_Existe(ByVal pTablaTemp As String) As String

        Dim ldtQueryTmp As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtQueryTmp
            .Selected(New AccesoDatos.TField("linea"))
            .From(New AccesoDatos.TFrom(pTablaTemp, True))
            .Where(New AccesoDatos.TField("isnumeric(suc_id)"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))

            If Not .Open() Then
                Throw New Exception("Se produjo un error validando la existencia de artículos en la sucursal para la carga masiva.")
            End If

            If .RowCount > 0 Then
                Dim lstrMensajesError As String = ""

                lstrMensajesError = String.Join("", (From A In .Data.Rows Select "Fila: " & A("linea") & ". Columna: Suc_Id. El valor debe ser un dato numérico.|").Distinct.ToArray)

                Throw New Exception(lstrMensajesError)
            End If
        End With

        Dim ldtQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtQuery
            .Selected(New AccesoDatos.TField("A", "linea"))
            .Selected(New AccesoDatos.TField("A", "articulo_id"))
            .From(New AccesoDatos.TFrom(pTablaTemp, "A", True))
            ' `Es_Nulo` with the "NULL" value selects rows where `Articulo_Id` is null. Empty
            ' strings are not caught by this test.
            .Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Es_Nulo, New AccesoDatos.TValue("NULL"))

            If Not .Open() Then
                Throw New Exception("Se produjo un error validando la existencia de artículos en la sucursal para la carga masiva.")
            End If

            If .RowCount > 0 Then
                Dim lstrMensajesError As String = ""

                lstrMensajesError = String.Join("", (From A In .Data.Rows Select "Fila: " & A("linea") & ". Columna: Articulo_Id. El valor no puede estar en blanco.|").Distinct.ToArray)

                Throw New Exception(lstrMensajesError)
            End If
        End With

        ' The left join matches each staging row to `Articulo_x_Sucursal` on company, branch and
        ' article. Filtering on a null `B.Articulo_Id` below keeps only staging rows with no
        ' match, which are the articles not registered in that branch.
        Dim ldtJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Articulo_x_Sucursal", "B", True)

        With ldtJoin
            .Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Suc_Id"))
            .Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))
        End With

        Dim ldtLeft As New AccesoDatos.TQuery(_Transaccion.Conexion)
        With ldtLeft
            .Selected(New AccesoDatos.TField("A", "articulo_id"))
            .Selected(New AccesoDatos.TField("A", "suc_id"))
            .Selected(New AccesoDatos.TField("A", "linea"))
            .From(New AccesoDatos.TFrom(pTablaTemp, "A", True))
            .From(ldtJoin)
            .Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Es_Nulo, New AccesoDatos.TValue("NULL"))

            If Not .Open() Then
                Throw New Exception("Se produjo un error validando la existencia de artículos en la sucursal para la carga masiva.")
            End If

            If .RowCount > 0 Then
                Dim lstrMensajesError As String = ""

                ' A row is reported by line, article and branch. Identical messages collapse
                ' through `Distinct`.
                lstrMensajesError = String.Join("", (From A In .Data.Rows Select "Linea: " & A("linea") & ". El artículo " & A("articulo_id") & " no se encuentra registrado en la Sucursal " & A("suc_id") & ".|").Distinct.ToArray)

                Throw New Exception(lstrMensajesError)
            End If
        End With

        Return ""

    End Function


#Region "Validar_Duplicados_Alta_Usuario_XML"

    ''' <summary>
    ''' Unlike the other checks, this one returns messages instead of throwing, except when the
    ''' query itself fails. When duplicates exist, it drops the staging table before returning, so
    ''' the caller must not use `pTabla` after a non-empty result. With no duplicates, it returns an
    ''' empty string and the table stays.
    ''' </summary>
    Private Function Validar_Duplicados_Alta_Masiva_Usuario(ByVal pTabla As String, pLlaveTabla As String) As String

        Dim lstrError As String = ""
        Dim lstrValoresLlave() = pLlaveTabla.ToLower.Split(",")

        Dim ldtDupl As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtDupl
            .Selected(New AccesoDatos.TField(String.Join(" , B.", lstrValoresLlave)))
            .From(New AccesoDatos.TFrom(pTabla, "B", True))
            .GroupBy("B", String.Join(" ,B.", lstrValoresLlave) & " HAVING COUNT(*) > 1")
        End With

        Dim ldtDuplJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, ldtDupl, "tmp")

        With ldtDuplJoin
            For Each i In lstrValoresLlave
                .Where(New AccesoDatos.TField("tmp", i), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", i))
            Next
        End With

        Dim ldtSel_Duplicado As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtSel_Duplicado
            ' Only the `tmp` key columns and `linea` are selected, so the key list has to include
            ' `usr_id` for the `A("usr_id")` lookup in the message to find a column.
            .Selected(New AccesoDatos.TField("tmp", String.Join(" , tmp.", lstrValoresLlave)))
            .Selected(New AccesoDatos.TField("A", "linea"))
            .From(New AccesoDatos.TFrom(pTabla, "A", True))
            .From(ldtDuplJoin)
            ' Ordering by line keeps the messages in file order, since `Distinct` keeps the first
            ' occurrence of each.
            .OrdenBy(New AccesoDatos.TField("A", "linea"), AccesoDatos.TipoOrden.Ascendente)

            If .Open Then
                If .RowCount > 0 Then
                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTabla) Then
                        ' The drop-failure notice is placed before the duplicate messages. It has
                        ' no `|` terminator, so it runs straight into the first duplicate message.
                        lstrError = lstrError & "Se produjo un error al eliminar la estructura de la tabla temporal " & pTabla & " se debe eliminar dicha tabla de forma manual."
                    End If

                    Return lstrError & String.Join("", (From A In .Data.Rows Select "El usuario: " & A("usr_id") & " en la linea: " & A("linea") & " se encuentra duplicado.|").Distinct.ToArray)

                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With

        Return lstrError

    End Function

    ''' <summary>
    ''' Same logic as the alta check: it groups on the key columns, joins back to list every
    ''' duplicated row by line, drops the staging table when any duplicate is found, and returns the
    ''' joined messages or an empty string.
    ''' </summary>
    Private Function Validar_Duplicados_Baja_Masiva_Usuario(ByVal pTabla As String, pLlaveTabla As String) As String

        Dim lstrError As String = ""
        Dim lstrValoresLlave() = pLlaveTabla.ToLower.Split(",")

        Dim ldtDupl As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtDupl
            .Selected(New AccesoDatos.TField(String.Join(" , B.", lstrValoresLlave)))
            .From(New AccesoDatos.TFrom(pTabla, "B", True))
            .GroupBy("B", String.Join(" ,B.", lstrValoresLlave) & " HAVING COUNT(*) > 1")
        End With

        Dim ldtDuplJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, ldtDupl, "tmp")

        With ldtDuplJoin
            For Each i In lstrValoresLlave
                .Where(New AccesoDatos.TField("tmp", i), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", i))
            Next
        End With

        Dim ldtSel_Duplicado As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With ldtSel_Duplicado
            ' As in the alta check, the message below reads `usr_id` from these selected key
            ' columns, so the key list must contain it.
            .Selected(New AccesoDatos.TField("tmp", String.Join(" , tmp.", lstrValoresLlave)))
            .Selected(New AccesoDatos.TField("A", "linea"))
            .From(New AccesoDatos.TFrom(pTabla, "A", True))
            .From(ldtDuplJoin)
            .OrdenBy(New AccesoDatos.TField("A", "linea"), AccesoDatos.TipoOrden.Ascendente)

            If .Open Then
                If .RowCount > 0 Then
                    ' The table is dropped before the messages are built. This is harmless because
                    ' the messages come from rows already loaded by `Open`.
                    If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTabla) Then
                        lstrError = lstrError & "Se produjo un error al eliminar la estructura de la tabla temporal " & pTabla & " se debe eliminar dicha tabla de forma manual."
                    End If

                    Return lstrError & String.Join("", (From A In .Data.Rows Select "El usuario: " & A("usr_id") & " en la linea: " & A("linea") & " se encuentra duplicado.|").Distinct.ToArray)

                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With

        ' An empty string here means no key repeated and the staging table was left in place.
        Return lstrError

    End Function

#End Region

End Class
