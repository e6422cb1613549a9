' Validates the text columns of a staging table in SQL, writing a "Fila: n. Columna: x" message
' into MsgError for the first rule each row breaks. Each method runs a fixed series of UPDATE
' statements on the table pTabla. Every statement filters on MsgError = '', so rows already
' flagged are skipped and later steps only see values that earlier steps accepted. Each numeric
' method first flags non-numeric text, then converts or range-checks the remaining values, then
' applies optional list or range limits taken from pValoresXDefecto. A TUpdate that fails throws
' an exception carrying its MSG_Error.
Imports WELVAVEX.AccesoDatos

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "                                 Validaciones "

    ''' <summary>
    ''' Handles money and decimal columns. pTipo selects which promotion cross-column rule runs, and
    ''' only when pColumna names that rule's column. For example, pTipo 1 runs its rule only when
    ''' pColumna is Promocion_Cupon_Porcentaje.
    ''' </summary>
    Private Sub Validar_Money_Decimal(ByVal pColumna As String, ByVal pLargo As Integer, ByVal pValoresXDefecto As String, ByVal pTabla As String, ByVal pTipoDato As String, ByVal pTipo As Integer)
        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser un valor numérico.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' ISNUMERIC returns 0 for text SQL Server cannot read as a number. Those rows get
            ' their error here, before any CONVERT touches them.
            .Where(New TField("ISNUMERIC(" & pColumna & ")"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser un valor numérico.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' This second pass flags rows that the Parecido filter matches against the "E" term.
            ' These are values that passed ISNUMERIC in the step above.
            .Where(New TField(pColumna), OperadoresFiltros.Parecido, New TField("", "E"))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            ' Rewrites the still-clean values as pTipoDato with thousands commas removed, so
            ' '1,250.50' becomes 1250.50. This must run after both flagging passes, because a
            ' single unconvertible value would make the whole UPDATE fail.
            .SetValue(pColumna, New TField("CONVERT(" & pTipoDato & ", REPLACE(" & pColumna & ", ',', ''))"))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        If Not String.IsNullOrEmpty(pValoresXDefecto) Then
            Dim ColumnaCast As String = "CONVERT(" & pTipoDato & "," & pColumna & ")"
            With New TUpdate(_Transaccion.Conexion)
                .Table = pTabla
                ' A "(" means pValoresXDefecto is an IN-style list, for example "(1,2,3)", and any
                ' value outside it is flagged. Otherwise the text is read as a two-bound range.
                If pValoresXDefecto.IndexOf("(") > -1 Then
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser alguno de los siguientes " & pValoresXDefecto.Replace("'", "''") & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField(ColumnaCast), OperadoresFiltros.No_En, New TConjunto(pValoresXDefecto))
                Else
                    ' "[0,100]" becomes {"0","100"}. pValores(0) is the lower bound and
                    ' pValores(1) is the upper bound, and both bounds themselves are accepted.
                    Dim pValores() As String = pValoresXDefecto.Replace("[", "").Replace("]", "").Split(",")
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser mayor a " & pValores(0) & " y menor a " & pValores(1) & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    ' The right-hand field carries the second comparison, so the filter reads
                    ' CONVERT(...) < low OR CONVERT(...) > high. With "[0,100]", 150 and -5 are
                    ' flagged.
                    .Where(New TField(ColumnaCast), OperadoresFiltros.Menor, New TField(CDec(pValores(0)) & " OR " & ColumnaCast & " > " & CDec(pValores(1))))
                End If
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With
        End If
        If pColumna = "Promocion_Cupon_Porcentaje" And pTipo = 1 Then
            ' The statement runs on a new SqlConnection opened from the same connection string,
            ' not through _Transaccion.
            Using miConexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' Flags rows where discount plus percentage is over 100 or at most 0. For example,
                ' 60 + 50 = 110 is flagged, 0 + 0 = 0 is flagged, and 30 + 20 = 50 passes.
                Dim miComando As New SqlClient.SqlCommand(" Update " & pTabla &
                      " Set  MsgError = CONCAT(MsgError, 'Fila: ', Linea, ' .Columna ',Promocion_Cupon_Descuento, ' La suma de los campos Cupon descuento y Cupon porcentaje no pueden ser mayores a 100 ni menores a 0.|') WHERE MsgError = '' AND   (( CONVERT(MONEY,Promocion_Cupon_Descuento) + CONVERT(MONEY,Promocion_Cupon_Porcentaje)) > 100 or ( CONVERT(MONEY,Promocion_Cupon_Descuento) + CONVERT(MONEY,Promocion_Cupon_Porcentaje)) <= 0)", miConexion)

                miComando.Connection.Open()

                miComando.ExecuteNonQuery()
            End Using
        End If
        If pColumna = "Promocion_Cupon_Piezas_Base" And pTipo = 3 Then
            Using miConexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' Flags rows where the base pieces are fewer than the unpaid pieces, or the unpaid
                ' pieces are zero. For example, base 2 with unpaid 3 is flagged, and base 3 with
                ' unpaid 1 passes.
                Dim miComando As New SqlClient.SqlCommand(" Update " & pTabla &
                      " Set  MsgError = CONCAT(MsgError, 'Fila: ', Linea, ' .Columna ',Promocion_Cupon_Piezas_Base, ' La pieza base no puede ser menor a las piezas no cobradas.Y la pieza no cobrada no puede ser igual a cero.|') WHERE MsgError = '' AND    (CONVERT(decimal,Promocion_Cupon_Piezas_Base) < CONVERT(decimal,Promocion_Cupon_Piezas_Nocobradas) or CONVERT(decimal,Promocion_Cupon_Piezas_Nocobradas)=0)", miConexion)

                miComando.Connection.Open()

                miComando.ExecuteNonQuery()
            End Using
        End If
        If pColumna = "Promocion_Cupon_Monto" And pTipo = 2 Then
            Using miConexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' Flags any coupon amount of 0 or less.
                Dim miComando As New SqlClient.SqlCommand(" Update " & pTabla &
                      " Set  MsgError = CONCAT(MsgError, 'Fila: ', Linea, ' .Columna ',Promocion_Cupon_Monto, ' El monto debe ser mayor a cero.|') WHERE MsgError = '' AND    CONVERT(decimal,Promocion_Cupon_Monto) <= 0 ", miConexion)

                miComando.Connection.Open()

                miComando.ExecuteNonQuery()
            End Using
        End If

        'Validación para los precios de los 6 niveles
        Select Case pColumna
            ' The six price-level columns accept zero but reject negatives. This runs after the
            ' conversion step, so only clean, already-converted values are compared.
            Case "Detalle_Precio1", "Detalle_Precio2", "Detalle_Precio3", "Detalle_Precio4", "Detalle_Precio5", "Detalle_Precio6"
                With New TUpdate(_Transaccion.Conexion)
                    .Table = pTabla
                    .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor no puede ser negativo.|"), " "), " "))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField("CONVERT(" & pTipoDato & "," & pColumna & ")"), OperadoresFiltros.Menor, New TValue(0))
                    If Not .Execute Then Throw New Exception(.MSG_Error)
                End With
        End Select

    End Sub

    ''' <summary>
    ''' Follows the same numeric, convert and limit steps as Validar_Money_Decimal, without the "E"
    ''' pass, the promotion cross-column rules or the price check.
    ''' </summary>
    Private Sub Validar_Float(ByVal pColumna As String, ByVal pLargo As Integer, ByVal pValoresXDefecto As String, ByVal pTabla As String, ByVal pTipoDato As String)

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser un valor numérico.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            .Where(New TField("ISNUMERIC(" & pColumna & ")"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            ' Runs only after the ISNUMERIC pass, so every row still clean is known to be numeric
            ' text that CONVERT can parse.
            .SetValue(pColumna, New TField("CONVERT(" & pTipoDato & ", REPLACE(" & pColumna & ", ',', ''))"))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        If Not String.IsNullOrEmpty(pValoresXDefecto) Then
            Dim ColumnaCast As String = "CONVERT(" & pTipoDato & "," & pColumna & ")"
            With New TUpdate(_Transaccion.Conexion)
                .Table = pTabla
                If pValoresXDefecto.IndexOf("(") > -1 Then
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser alguno de los siguientes " & pValoresXDefecto.Replace("'", "''") & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField(ColumnaCast), OperadoresFiltros.No_En, New TConjunto(pValoresXDefecto))
                Else
                    Dim pValores() As String = pValoresXDefecto.Replace("[", "").Replace("]", "").Split(",")
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser mayor a " & pValores(0) & " y menor a " & pValores(1) & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField(ColumnaCast), OperadoresFiltros.Menor, New TField(CDec(pValores(0)) & " OR " & ColumnaCast & " > " & CDec(pValores(1))))
                End If
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Integer columns are never rewritten here, only checked. The range checks go in a set order,
    ''' so that each later CONVERT to pTipoDato only sees values that fit.
    ''' </summary>
    Private Sub Validar_Smallint_Int(ByVal pColumna As String, ByVal pLargo As Integer, ByVal pValoresXDefecto As String, ByVal pTabla As String, ByVal pTipoDato As String)
        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser numérico.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            .Where(New TField("ISNUMERIC(" & pColumna & ")"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla

            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser numérico no mayor a " & IIf(pTipoDato.ToLower = "smallint", "32,767", "2,147,483,647") & ".|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Compares as float after stripping commas, so oversized text such as '40,000' for
            ' smallint gets a message instead of overflowing. Only the upper limit is checked at
            ' this step.
            .Where(New TField("CONVERT(float, REPLACE(" & pColumna & ", ',', ''))"), OperadoresFiltros.Mayor, New TValue(IIf(pTipoDato.ToLower = "smallint", 32767, Integer.MaxValue)))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        With New TUpdate(_Transaccion.Conexion)
            .Table = pTabla
            .SetValue("MsgError", New TConcat(New TValue("Fila: "), New TConcat(New TField("Linea"), New TValue(". Columna: " & pColumna & ". El valor debe ser numérico mayor o igual a 0.|"), " "), " "))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Negatives are caught here. This is safe to CONVERT to pTipoDato because overflowing
            ' values were already flagged one step earlier.
            .Where(New TField("CONVERT(" & pTipoDato & ", " & pColumna & ")"), OperadoresFiltros.Menor, New TValue(0))
            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        If Not String.IsNullOrEmpty(pValoresXDefecto) Then
            Dim ColumnaCast As String = "CONVERT(" & pTipoDato & "," & pColumna & ")"
            With New TUpdate(_Transaccion.Conexion)
                .Table = pTabla
                If pValoresXDefecto.IndexOf("(") > -1 Then
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser alguno de los siguientes " & pValoresXDefecto.Replace("'", "''") & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    .Where(New TField(ColumnaCast), OperadoresFiltros.No_En, New TConjunto(pValoresXDefecto))
                Else
                    Dim pValores() As String = pValoresXDefecto.Replace("[", "").Replace("]", "").Split(",")
                    .SetValue("MsgError", New TField("CONCAT(MsgError, 'Fila: ', Linea, ' .Columna '," & pColumna & ", ' El valor ingresado debe ser mayor a " & pValores(0) & " y menor a " & pValores(1) & ".|')"))
                    .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                    ' Here the bounds are parsed with CInt, so "[1,5]" flags 0 and 6 while 1
                    ' through 5 pass.
                    .Where(New TField(ColumnaCast), OperadoresFiltros.Menor, New TField(CInt(pValores(0)) & " OR " & ColumnaCast & " > " & CInt(pValores(1))))
                End If
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With
        End If
    End Sub
#End Region

End Class
