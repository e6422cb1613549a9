' Writes the detail lines of a directed purchase to Inv_Compra_Dirigida_Detalle. Every query and
' write goes through the shared _Transaccion.Conexion and is scoped by the header key
' _Cols.Emp_Id, Suc_Id and CDirigida_Id. One path inserts every row of _Data.Tables("Detalle") in
' one pass. Another reconciles _Cols.Detalle against stored lines: each article is updated if
' present, otherwise inserted with the next Detalle_Id taken as MAX+1. Failures are logged with
' Save_Msg and copied to _MsgError, then reported as False; Esta_Articulo_Detalle is the one that
' rethrows instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoTablas.HParametros
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TCompraDirigida
    Inherits TManagerTable

    ''' <summary>
    ''' Bulk insert of the working detail table. Only inserted rows get a number, so Detalle_Id runs
    ''' 1, 2, 3… with no gaps. For example, rows with Cantidad 5, 0 (Bonifica 0) and 2 become
    ''' Detalle_Id 1 and 2. Numbering starts at 1 whatever is already stored for this header, unlike
    ''' Insertar_Articulo. The first failed insert ends the loop and returns False, leaving earlier
    ''' rows inserted on the transaction connection.
    ''' </summary>
    Private Function CDirigida_Insertar_Detalle() As Boolean
        Dim pInsert As TInsert
        Dim pRows As DataRow
        Dim vDet As Integer

        Try
            ' One TInsert is reused for every row; its column list is reset after each successful
            ' Execute.
            pInsert = New TInsert(_Transaccion.Conexion)

            vDet = 1
            For Each pRows In _Data.Tables("Detalle").Rows
                ' A row is written when either quantity or bonus is positive. A row with Cantidad
                ' 0 and Bonifica 3 is still inserted, but one with both at 0 is skipped.
                If pRows("Detalle_Cantidad") > 0 Or pRows("Detalle_Bonifica") > 0 Then
                    pInsert.Table = "Inv_Compra_Dirigida_Detalle"
                    pInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    pInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    pInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
                    pInsert.Into("Detalle_Id", New TValue(vDet))

                    pInsert.Into("Articulo_Id", New TValue(pRows("Articulo_Id")))
                    pInsert.Into("Detalle_Existencia", New TValue(pRows("Detalle_Existencia")))
                    pInsert.Into("Detalle_Transito", New TValue(pRows("Detalle_Transito")))
                    pInsert.Into("Detalle_Minimo", New TValue(pRows("Detalle_Minimo")))
                    pInsert.Into("Detalle_Maximo", New TValue(pRows("Detalle_Maximo")))
                    pInsert.Into("Detalle_Rotacion_Dias", New TValue(pRows("Detalle_Rotacion_Dias")))
                    pInsert.Into("Detalle_PVD", New TValue(pRows("Detalle_PVD")))
                    pInsert.Into("Detalle_Sugerido", New TValue(pRows("Detalle_Sugerido")))
                    pInsert.Into("Detalle_Factor_Unitario", New TValue(pRows("Detalle_Factor_Unitario")))
                    pInsert.Into("Detalle_Factor_Empaque", New TValue(pRows("Detalle_Factor_Empaque")))
                    pInsert.Into("Detalle_Cantidad", New TValue(pRows("Detalle_Cantidad")))
                    pInsert.Into("Detalle_Bonifica", New TValue(pRows("Detalle_Bonifica")))
                    pInsert.Into("Detalle_Costo_Bruto", New TValue(pRows("Detalle_Costo_Bruto")))
                    pInsert.Into("Detalle_Porc_Descuento", New TValue(pRows("Detalle_Porc_Descuento")))
                    pInsert.Into("Detalle_Descuento", New TValue(pRows("Detalle_Descuento")))
                    pInsert.Into("Detalle_Porc_Impuesto", New TValue(pRows("Detalle_Porc_Impuesto")))
                    pInsert.Into("Detalle_Impuesto", New TValue(pRows("Detalle_Impuesto")))
                    pInsert.Into("Detalle_Gasto", New TValue(pRows("Detalle_Gasto")))
                    pInsert.Into("Detalle_Bonificacion_Monto", New TValue(pRows("Detalle_Bonificacion_Monto")))
                    ' State "GU" and the current time are stamped by the code, not taken from the
                    ' row.
                    pInsert.Into("Detalle_Estado", New TValue("GU"))
                    pInsert.Into("Detalle_Fecha", New TValue(Now))

                    If pInsert.Execute() Then
                        ' Clears the columns just added so the next row's Into calls start from an
                        ' empty list.
                        pInsert.Clear()
                    Else
                        Save_Msg(Me, pInsert.MSG_Error, "Insertar_Detalle")
                        _MsgError = pInsert.MSG_Error
                        Return False
                    End If
                    ' Advanced only inside the If, so skipped rows consume no number.
                    vDet += 1
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a single line for prow, with the same columns as the bulk insert but without the
    ''' quantity/bonus filter. Its Detalle_Id comes from Determinar_Detalle_Id, one past the highest
    ''' already stored for this header. Verificar_Detalle calls it for articles that have no line
    ''' yet.
    ''' </summary>
    Private Function Insertar_Articulo(ByVal prow As DataRow) As Boolean
        Dim pInsert As TInsert

        Try
            pInsert = New TInsert(_Transaccion.Conexion)

            pInsert.Table = "Inv_Compra_Dirigida_Detalle"
            pInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            pInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            pInsert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
            pInsert.Into("Detalle_Id", New TValue(Determinar_Detalle_Id()))

            pInsert.Into("Articulo_Id", New TValue(prow("Articulo_Id")))
            pInsert.Into("Detalle_Existencia", New TValue(prow("Detalle_Existencia")))
            pInsert.Into("Detalle_Transito", New TValue(prow("Detalle_Transito")))
            pInsert.Into("Detalle_Minimo", New TValue(prow("Detalle_Minimo")))
            pInsert.Into("Detalle_Maximo", New TValue(prow("Detalle_Maximo")))
            pInsert.Into("Detalle_Rotacion_Dias", New TValue(prow("Detalle_Rotacion_Dias")))
            pInsert.Into("Detalle_PVD", New TValue(prow("Detalle_PVD")))
            pInsert.Into("Detalle_Sugerido", New TValue(prow("Detalle_Sugerido")))
            pInsert.Into("Detalle_Factor_Unitario", New TValue(prow("Detalle_Factor_Unitario")))
            pInsert.Into("Detalle_Factor_Empaque", New TValue(prow("Detalle_Factor_Empaque")))
            pInsert.Into("Detalle_Cantidad", New TValue(prow("Detalle_Cantidad")))
            pInsert.Into("Detalle_Bonifica", New TValue(prow("Detalle_Bonifica")))
            pInsert.Into("Detalle_Costo_Bruto", New TValue(prow("Detalle_Costo_Bruto")))
            pInsert.Into("Detalle_Porc_Descuento", New TValue(prow("Detalle_Porc_Descuento")))
            pInsert.Into("Detalle_Descuento", New TValue(prow("Detalle_Descuento")))
            pInsert.Into("Detalle_Porc_Impuesto", New TValue(prow("Detalle_Porc_Impuesto")))
            pInsert.Into("Detalle_Impuesto", New TValue(prow("Detalle_Impuesto")))
            pInsert.Into("Detalle_Gasto", New TValue(prow("Detalle_Gasto")))
            pInsert.Into("Detalle_Bonificacion_Monto", New TValue(prow("Detalle_Bonificacion_Monto")))
            pInsert.Into("Detalle_Estado", New TValue("GU"))
            pInsert.Into("Detalle_Fecha", New TValue(Now))

            If Not pInsert.Execute() Then
                Save_Msg(Me, pInsert.MSG_Error, "Insertar_Detalle")
                _MsgError = pInsert.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Exceptions are logged under the same "Insertar_Detalle" tag as a failed Execute.
            Save_Msg(Me, ex.Message, "Insertar_Detalle")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Consultar_Detalle_Compra() As DataSet
        Return Nothing
    End Function

    ''' <summary>
    ''' Next line number for this header: MAX(Detalle_Id) + 1. With stored ids 1, 2 and 5 it returns
    ''' 6. With no stored lines MAX is NULL and it returns 1. If the query does not open it also
    ''' returns 1.
    ''' </summary>
    Private Function Determinar_Detalle_Id() As Integer
        Dim pQry As TQuery

        pQry = New TQuery(_Transaccion.Conexion)

        pQry.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        pQry.From(New TFrom("Inv_Compra_Dirigida_Detalle", "A", True))
        pQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQry.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
        If pQry.Open Then

            ' An aggregate with no GROUP BY yields one row even when nothing matches, so Rows(0)
            ' exists and holds NULL in that case.
            If IsDBNull(pQry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0)("Maximo") + 1
            End If

        End If

        Return 1

    End Function

    ''' <summary>
    ''' Same MAX+1 rule as Determinar_Detalle_Id, applied to Inv_Compra_Dirigida_Detalle_Imp for the
    ''' same header.
    ''' </summary>
    Private Function Determinar_Detalle_Id_Imp() As Integer
        Dim pQry As TQuery

        pQry = New TQuery(_Transaccion.Conexion)

        pQry.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        pQry.From(New TFrom("Inv_Compra_Dirigida_Detalle_Imp", "A", True))
        pQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQry.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
        If pQry.Open Then

            If IsDBNull(pQry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0)("Maximo") + 1
            End If

        End If

        Return 1

    End Function

    ''' <summary>
    ''' Same MAX+1 rule, applied to Inv_Compra_Dirigida_Detalle_Desc for the same header.
    ''' </summary>
    Private Function Determinar_Detalle_Id_Desc() As Integer
        Dim pQry As TQuery

        pQry = New TQuery(_Transaccion.Conexion)

        pQry.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        pQry.From(New TFrom("Inv_Compra_Dirigida_Detalle_Desc", "A", True))
        pQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQry.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
        If pQry.Open Then

            If IsDBNull(pQry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0)("Maximo") + 1
            End If

        End If

        Return 1

    End Function

    ''' <summary>
    ''' Refreshes the amounts of an existing line: quantity, gross cost, discount, tax, expense,
    ''' bonus amount and date. Stock figures, min/max, rotation, PVD, suggested, factors, Bonifica
    ''' and state stay as stored. The match is the header key plus Articulo_Id, so every line of
    ''' that article in the header is changed.
    ''' </summary>
    Private Function Actualizar_Articulo(ByVal prow As DataRow) As Boolean
        Dim pUpdate As TUpdate

        Try
            pUpdate = New TUpdate(_Transaccion.Conexion)

            pUpdate.Table = "Inv_Compra_Dirigida_Detalle"
            pUpdate.SetValue("Detalle_Cantidad", New TValue(prow("Detalle_Cantidad")))
            pUpdate.SetValue("Detalle_Costo_Bruto", New TValue(prow("Detalle_Costo_Bruto")))
            pUpdate.SetValue("Detalle_Porc_Descuento", New TValue(prow("Detalle_Porc_Descuento")))
            pUpdate.SetValue("Detalle_Descuento", New TValue(prow("Detalle_Descuento")))
            pUpdate.SetValue("Detalle_Porc_Impuesto", New TValue(prow("Detalle_Porc_Impuesto")))
            pUpdate.SetValue("Detalle_Impuesto", New TValue(prow("Detalle_Impuesto")))
            pUpdate.SetValue("Detalle_Gasto", New TValue(prow("Detalle_Gasto")))
            pUpdate.SetValue("Detalle_Bonificacion_Monto", New TValue(prow("Detalle_Bonificacion_Monto")))
            pUpdate.SetValue("Detalle_Fecha", New TValue(Now))

            pUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            pUpdate.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
            pUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(prow("Articulo_Id")))

            If pUpdate.Execute Then
                Return True
            Else
                ' A failed Execute is turned into an exception so it shares the catch's logging
                ' and returns False.
                Throw New Exception(pUpdate.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_Articulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the header already has a line for the article. It reads
    ''' ISNULL(MAX(Detalle_Id), 0): with no matching lines MAX is NULL, becomes 0, and the result is
    ''' False. After logging, a failed query is rethrown rather than returned as False.
    ''' </summary>
    Private Function Esta_Articulo_Detalle(ByVal pArticulo_Id As String) As Boolean
        Dim pQry As TQuery

        Try
            pQry = New TQuery(_Transaccion.Conexion)

            pQry.Selected(New TIsNull(New TMax(New TField("A", "Detalle_Id")), New TValue(0), "Detalle_Id"))
            pQry.From(New TFrom("Inv_Compra_Dirigida_Detalle", "A", True))
            pQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            pQry.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
            pQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            If pQry.Open Then
                If pQry.RowCount > 0 Then
                    ' Any nonzero Detalle_Id counts as present; a stored id of 0 reads the same as
                    ' no line.
                    If pQry.Data.Rows(0)("Detalle_Id") <> 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Else
                Throw New Exception(pQry.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Esta_Articulo_Detalle")
            _MsgError = ex.Message
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reconciles the first table of _Cols.Detalle with the stored lines, one article at a time. If
    ''' _Cols.Detalle is Nothing, it fails with a message. Each helper's False is turned into an
    ''' exception carrying _MsgError, so the loop stops at the first failing article and the catch
    ''' logs it under "Verificar_Detalle".
    ''' </summary>
    Private Function Verificar_Detalle() As Boolean
        Dim pRows As DataRow

        Try
            If IsNothing(_Cols.Detalle) Then
                Throw New Exception("No hay detalle para verificar.")
            End If

            ' Only Tables(0) of the DataSet is read.
            For Each pRows In _Cols.Detalle.Tables(0).Rows

                ' A failed lookup in Esta_Articulo_Detalle throws, so False here means "no line yet".
                If Esta_Articulo_Detalle(pRows("Articulo_Id")) Then
                    If Not Actualizar_Articulo(pRows) Then Throw New Exception(_MsgError)
                Else
                    If Not Insertar_Articulo(pRows) Then Throw New Exception(_MsgError)
                    ' Insertar_Descuentos and Insertar_Impuestos run only for newly inserted
                    ' articles, after their line exists; updated articles never reach them.
                    If Not Insertar_Descuentos() Then Throw New Exception(_MsgError)
                    If Not Insertar_Impuestos() Then Throw New Exception(_MsgError)
                End If

            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Verificar_Detalle")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
