' Validates and applies bulk creation and removal of users that were first loaded into a temporary
' table. Each validator reads the dependency list for a database and table id from
' cx_tabla_dependencia, left-joins the temporary table to each dependent table on the listed key
' columns, and builds "|"-separated error messages naming the offending "linea". On the first
' dependency that yields errors, it drops the temporary table through
' Drop_Tabla_Temporal_Carga_Masiva and stops checking. VerificaContraseña checks password
' composition row by row. The two Ejecutar methods pass the DataTable to TSegUsuario only when the
' action is 0.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Torverix
Imports System.Text.RegularExpressions


Partial Public Class TCargaXTabla
    Inherits TManagerTable


    ''' <summary>
    ''' Returns an empty string when every dependency passes. Otherwise it returns the error text
    ''' for the first failing dependency, plus a note if the temporary table could not be dropped.
    ''' Any failed query raises an exception carrying its MSG_Error.
    ''' </summary>
    Private Function Validar_Dependencias_Alta_Masiva_Usuarios(ByVal pBDId As Integer, ByVal pTablaId As Integer, ByVal pTablaTemp As String) As String
        Dim Resp As String = ""
        Dim vQry0 As New TQuery(_Transaccion.Conexion)

        With vQry0
            .Selected(New TField("a", "tabla_dep_nombre", "Tabla"))
            .Selected(New TField("a", "tabla_dep_llave", "Llave"))'Evaluar fucion DICCIONARIO 
            .From(New TFrom("cx_tabla_dependencia", "a", True))
            .Where(New TField("a", "bd_id"), OperadoresFiltros.Igual, New TValue(pBDId))
            .Where(New TField("a", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTablaId))

            If .Open Then
                If .RowCount > 0 Then
                    Dim vEvaluar As Boolean = True
                    For Each vDr As DataRow In .Data.Rows
                        ' Llave is split on commas only, with no trimming. For example,
                        ' "Cliente_Id,Suc_Id" gives two keys, and each becomes an A.key = B.key
                        ' join condition.
                        Dim vLlaves As String() = CStr(vDr("Llave")).Split(","c)
                        Dim vTablaDependencia As String = vDr("Tabla")
                        vEvaluar = True
                        If vEvaluar = True Then
                            ' The left join keeps every temporary row. A row whose key values have
                            ' no match in the dependent table gets nulls in every B column, and
                            ' the null filters below rely on that.
                            Dim vJoin As New TJoin(TTipoJoin.Left, vDr("Tabla"), "B", True)
                            For Each p In vLlaves
                                vJoin.Where(New TField("A", p), OperadoresFiltros.Igual, New TField("B", p))
                            Next
                            Dim vQueryExistencia As New TQuery(_Transaccion.Conexion)
                            With vQueryExistencia
                                .Selected(New TField("A", "linea"))
                                ' For keys X and Y, the joined name is "X , A.Y". Together with
                                ' the A alias, this lists every key column in a single field.
                                .Selected(New TField("A", String.Join(" , A.", vLlaves)))
                                .From(New TFrom(pTablaTemp, "A", True))
                                .From(vJoin)
                                For Each p In vLlaves
                                    ' For the Seg_Usuario login the filter is NoNulo instead of
                                    ' Nulo, and the message below drops the "no", so a hit on
                                    ' this key is reported as a login that already exists rather
                                    ' than a missing one.
                                    If vDr("Tabla") = "Seg_Usuario" And p = "Usuario_Login" Then
                                        .Where(New TField("B", p), OperadoresFiltros.No_Es_Nulo, New TValue("NULL"))
                                    Else
                                        ' With the left join, B.key being null selects exactly the
                                        ' temporary lines whose key combination is missing from
                                        ' the dependency table.
                                        .Where(New TField("B", p), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                                    End If
                                Next

                                If .Open Then
                                    If .RowCount > 0 Then
                                        Resp &= String.Join("", (From vRow In .Data.Rows Select "Error Dependencia. Linea: " & vRow("linea") & ". El valor para " & String.Join(",", vLlaves) & IIf(vDr("Tabla") = "Seg_Usuario", "", " no") & " existe(n) en la tabla " & vDr("Tabla") & ".|").ToArray)

                                        ' The temporary table is dropped as soon as errors are
                                        ' found. If the drop reports failure, a message asking for
                                        ' manual removal is appended instead.
                                        If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTablaTemp)) Then
                                            Resp &= "Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTemp & " se debe eliminar dicha tabla de forma manual.|"
                                        End If
                                        ' This leaves the loop over dependency rows, so later
                                        ' dependencies and the inactive check for this dependency
                                        ' are not run once the table has been dropped.
                                        Exit For

                                    End If

                                Else
                                    ' When the query fails, the exception is thrown without
                                    ' dropping the temporary table.
                                    Throw New Exception(.MSG_Error)
                                End If

                            End With


                            ' Only these three tables get the second check, which finds keys that
                            ' exist but point to an inactive record.
                            If vDr("Tabla") = "Sucursal" Or vDr("Tabla") = "Cliente" Or vDr("Tabla") = "Vendedor" Then

                                Dim vJoinActivo As New TJoin(TTipoJoin.Left, vDr("Tabla"), "B", True)
                                For Each p In vLlaves
                                    vJoinActivo.Where(New TField("A", p), OperadoresFiltros.Igual, New TField("B", p))
                                Next

                                Dim vQueryActivo As New TQuery(_Transaccion.Conexion)

                                With vQueryActivo
                                    .Selected(New TField("A", "linea"))
                                    .Selected(New TField("A", String.Join(" , A.", vLlaves)))
                                    .From(New TFrom(pTablaTemp, "A", True))
                                    ' The activity filter compares a B column to False. Lines with
                                    ' no match carry null there and fail that comparison, so only
                                    ' matched, inactive records are reported.
                                    .From(vJoinActivo)

                                    If vDr("Tabla") = "Sucursal" Then
                                        ' Each table has its own activity column: Suc_Activo,
                                        ' Cliente_Activo or Vendedor_Activo.
                                        .Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(False))

                                    ElseIf vDr("Tabla") = "Cliente" Then
                                        .Where(New TField("B", "Cliente_Activo"), OperadoresFiltros.Igual, New TValue(False))

                                    ElseIf vDr("Tabla") = "Vendedor" Then
                                        .Where(New TField("B", "Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(False))
                                    End If

                                    If .Open Then

                                        If .RowCount > 0 Then

                                            ' Same message format as the existence check, ending
                                            ' in "esta inactivo en la tabla" plus the table name.
                                            Resp &= String.Join("", (From vRow In .Data.Rows Select "Error Dependencia. Linea: " & vRow("linea") & ". El valor para " & String.Join(",", vLlaves) & " esta inactivo en la tabla " & vDr("Tabla") & ".|").ToArray)

                                            If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTablaTemp)) Then
                                                Resp &= "Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTemp & " se debe eliminar dicha tabla de forma manual.|"
                                            End If
                                            ' As in the existence check, this ends the loop over
                                            ' all dependencies after the table is dropped.
                                            Exit For

                                        End If

                                    Else
                                        Throw New Exception(.MSG_Error)
                                    End If
                                End With

                            End If


                        End If
                    Next
                End If
            Else
                ' This is raised when the query on cx_tabla_dependencia itself fails. When that
                ' query returns no rows, the method returns an empty string.
                Throw New Exception(.MSG_Error)
            End If
        End With

        Return Resp

    End Function

    ''' <summary>
    ''' Performs the same existence check as the creation validator but without the inactive check.
    ''' Here every key, including Usuario_Login, uses the null filter, so a line is reported when
    ''' its values are absent from the dependent table.
    ''' </summary>
    Private Function Validar_Dependencias_Baja_Masiva_Usuarios(ByVal pBDId As Integer, ByVal pTablaId As Integer, ByVal pTablaTemp As String) As String
        Dim Resp As String = ""

        Dim vRegParamGen As New TRegParamGenerales

        ' Only table id 62 loads the general parameters. If Load returns False, vRegParamGen stays
        ' a fresh TRegParamGenerales.
        If pTablaId = 62 Then

            Dim vParametro As New TParametrosGeneral(_Transaccion.Conexion)

            If vParametro.Load() Then
                vRegParamGen = vParametro.Param
            End If

        End If


        Dim vQry0 As New TQuery(_Transaccion.Conexion)

        With vQry0
            .Selected(New TField("a", "tabla_dep_nombre", "Tabla"))
            .Selected(New TField("a", "tabla_dep_llave", "Llave"))   'Evaluar fucion DICCIONARIO 
            .From(New TFrom("cx_tabla_dependencia", "a", True))
            .Where(New TField("a", "bd_id"), OperadoresFiltros.Igual, New TValue(pBDId))
            .Where(New TField("a", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTablaId))

            If .Open Then
                If .RowCount > 0 Then
                    Dim vEvaluar As Boolean = True
                    For Each vDr As DataRow In .Data.Rows
                        Dim vLlaves As String() = CStr(vDr("Llave")).Split(","c)
                        Dim vTablaDependencia As String = vDr("Tabla")
                        vEvaluar = True
                        If vEvaluar = True Then
                            Dim vJoin As New TJoin(TTipoJoin.Left, vDr("Tabla"), "B", True)
                            For Each p In vLlaves
                                vJoin.Where(New TField("A", p), OperadoresFiltros.Igual, New TField("B", p))
                            Next
                            Dim vQueryExistencia As New TQuery(_Transaccion.Conexion)
                            With vQueryExistencia
                                .Selected(New TField("A", "linea"))
                                .Selected(New TField("A", String.Join(" , A.", vLlaves)))
                                .From(New TFrom(pTablaTemp, "A", True))
                                .From(vJoin)
                                For Each p In vLlaves
                                    ' Both branches apply Es_Nulo, so Seg_Usuario logins are
                                    ' treated like any other key.
                                    If vDr("Tabla") = "Seg_Usuario" And p = "Usuario_Login" Then
                                        .Where(New TField("B", p), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                                    Else
                                        .Where(New TField("B", p), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                                    End If
                                Next

                                If .Open Then
                                    If .RowCount > 0 Then
                                        ' The message always says "no existe(n)", unlike the
                                        ' creation validator.
                                        Resp &= String.Join("", (From vRow In .Data.Rows Select "Error Dependencia. Linea: " & vRow("linea") & ". El valor para " & String.Join(",", vLlaves) & " no existe(n) en la tabla " & vDr("Tabla") & ".|").ToArray)

                                        If Not (Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTablaTemp)) Then
                                            Resp &= "Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTemp & " se debe eliminar dicha tabla de forma manual.|"
                                        End If
                                        ' This stops at the first failing dependency, after the
                                        ' temporary table has been dropped.
                                        Exit For

                                    End If

                                Else
                                    Throw New Exception(.MSG_Error)
                                End If

                            End With

                        End If
                    Next
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With

        Return Resp

    End Function

    ''' <summary>
    ''' Counts uppercase letters, lowercase letters and digits in Usuario_Password with ASCII regex
    ''' classes, requiring at least one of each. Every row is processed, so all failing rows get a
    ''' message, and the result is False if any row fails. For example, "abcdefg1" has no uppercase
    ''' letter and fails, while "Abcdefg1" passes.
    ''' </summary>
    Private Function VerificaContraseña(ByVal pDt As DataTable) As Boolean
        Dim Resp As Boolean = True

        Dim pLongitudMinima = 8
        Dim pCantidadMayus = 1
        Dim pCantidadMinus = 1
        Dim pCantidadNumeros = 1
        Dim pCantidadEspeciales = 0

        Dim Cumple_Minuscula As Boolean = True
        Dim Cumple_Mayuscula As Boolean = True
        Dim Cumple_Nume As Boolean = True

        ' These classes match only ASCII characters, so an accented letter such as "Ñ" counts
        ' toward neither the uppercase nor the lowercase total.
        Dim RegexMayus As New Regex("[A-Z]")
        Dim RegexMinus As New Regex("[a-z]")
        Dim RegexNumer As New Regex("[0-9]")
        Dim RegexEspecial As New Regex("[^a-zA-Z0-9]")

        For Each dr As DataRow In pDt.Rows
            ' The flags are reset for each row so that one row's failure does not mark the next
            ' row.
            Cumple_Minuscula = True
            Cumple_Mayuscula = True
            Cumple_Nume = True
            If RegexMayus.Matches(dr.Item("Usuario_Password")).Count < pCantidadMayus Then
                Cumple_Mayuscula = False
            End If

            If RegexMinus.Matches(dr.Item("Usuario_Password")).Count < pCantidadMinus Then
                Cumple_Minuscula = False
            End If

            If RegexNumer.Matches(dr.Item("Usuario_Password")).Count < pCantidadNumeros Then
                Cumple_Nume = False
            End If

            ' Passing rows get an empty MsgError, so the table must already have a MsgError
            ' column.
            dr.Item("MsgError") = IIf(Cumple_Mayuscula = False Or Cumple_Minuscula = False Or Cumple_Nume = False, "La contraseña debe contener al menos una minúscula, una mayúscula y un número", "")
            ' AcceptChanges marks the row as unchanged after MsgError is written, so the edit does
            ' not appear as a pending modification.
            dr.AcceptChanges()
            ' Once Resp is False it stays False for the remaining rows.
            If Resp = True And (Cumple_Mayuscula = False Or Cumple_Minuscula = False Or Cumple_Nume = False) Then
                Resp = False
            End If

        Next

        Return Resp
    End Function

    ''' <summary>
    ''' Only action 0 does anything; any other value returns True without acting. False means
    ''' TSegUsuario returned a non-empty string, and that text is discarded here.
    ''' </summary>
    Private Function Ejecutar_Acciones_Sobre_Excel_Alta_Masiva_Usuarios(ByVal pDt As DataTable, ByVal pAcccion As Short) As Boolean

        If pAcccion = 0 Then

            Dim m_Usuario As New TSegUsuario(_Transaccion.Conexion)
            Dim Resp = m_Usuario.Seg_Usuario_Alta_Masiva_Usuarios(pDt)
            If Resp <> "" Then
                Return False
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Same pattern as the creation method. pConexion is passed through to
    ''' Seg_Usuario_Baja_Masiva_Usuarios, and a non-empty result becomes False.
    ''' </summary>
    Private Function Ejecutar_Acciones_Sobre_Excel_Baja_Masiva_Usuarios(ByVal pConexion As String, ByVal pDt As DataTable, ByVal pAcccion As Short) As Boolean

        If pAcccion = 0 Then
            Dim m_Usuario As New TSegUsuario(_Transaccion.Conexion)
            Dim Resp = m_Usuario.Seg_Usuario_Baja_Masiva_Usuarios(pConexion, pDt)
            If Resp <> "" Then
                Return False
            End If
        End If

        Return True
    End Function

End Class
