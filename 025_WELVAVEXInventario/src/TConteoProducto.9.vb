' Queues the rows of an applied inventory movement for stock and lot processing, and loads
' physical-count data into the inherited data set for printing and listing. Every query runs on
' the connection of _Transaccion and is scoped by the company, branch and warehouse held in _Cols.
' The two queue methods copy detail rows straight from the database into queue tables, tagged with
' document type "MIN" and the movement id. Imprimir and ListaXFechas replace _Data with their
' result and set _Eof. ContarRegistros only returns a count. On failure every method except
' ContarRegistros returns False and leaves the reason in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Copies each Mov_Inventario_Detalle row of movement pMov_Id into INV_Cola_Existencias as a
    ''' single INSERT ... SELECT, giving one queue row per detail row. Discount, prompt-payment and
    ''' tax columns are fixed at zero. Documento_Tipo "MIN" plus pMov_Id ties each queue row back to
    ''' the movement, matching the lot queue written by Aplicar_Insertar_Cola_Inventario_Lote.
    ''' </summary>
    Private Function Aplicar_Insertar_Cola_Inventario(ByVal pMov_Id As Integer) As Boolean
        Try
            Dim Q1 As New TInsert(Me._Transaccion.Conexion)
            Q1.Table = "INV_Cola_Existencias"
            Q1.Into("Emp_id", New TField("A", "Emp_id"))
            Q1.Into("Suc_id", New TField("A", "Suc_id"))
            Q1.Into("Bodega_id", New TField("A", "bodega_Id"))
            Q1.Into("Caja_Id", New TValue(0))
            Q1.Into("Articulo_id", New TField("A", "Articulo_Id"))
            ' Now is evaluated once, while the statement is built, so every row inserted by this
            ' call carries the same queue timestamp.
            Q1.Into("Cola_Fecha", New TValue(Now))
            Q1.Into("Tipo_Operacion", New TValue(WELVAVEX.AccesoTablas.TTipo_Operacion.Nuevo))
            Q1.Into("Cola_Cantidad", New TField("A", "Detalle_Cantidad"))
            Q1.Into("Cola_Costo_Bruto", New TField("A", "Detalle_Costo_Unitario"))
            Q1.Into("Cola_Descuento", New TValue(0))
            Q1.Into("Cola_Porc_Descuento", New TValue(0))
            Q1.Into("Cola_Pronto_Pago", New TValue(0))
            Q1.Into("Cola_Porc_Pronto_Pago", New TValue(0))
            Q1.Into("Cola_Costo_Neto", New TField("A", "Detalle_Costo_Unitario"))
            Q1.Into("Cola_Impuesto", New TValue(0))
            Q1.Into("Cola_Porc_Impuesto", New TValue(0))
            ' Gross cost, net cost and total all take Detalle_Costo_Unitario unchanged; the total
            ' is not multiplied by the quantity.
            Q1.Into("Cola_Total", New TField("A", "Detalle_Costo_Unitario"))
            Q1.Into("Prov_id", New TValue(0))
            Q1.Into("Documento_Tipo", New TValue("MIN"))
            Q1.Into("Documento_id", New TValue(pMov_Id))
            Q1.Into("Suc_Id_Relacion", New TValue(0))
            Q1.Into("Bodega_Id_Relacion", New TValue(0))
            Q1.Into("Cola_Costo_Neto_Dolar", New TField("A", "Detalle_Costo_Unitario_Dolar"))
            ' One exchange rate is read from _Moneda_Tipo_Cambio when the call is made and stamped
            ' on every row, so that object must already hold the rate to apply.
            Q1.Into("Cola_Tipo_Cambio", New TValue(Me._Moneda_Tipo_Cambio.Col.Monto))
            Q1.Into("Cliente_Id", New TValue(0))
            Q1.From(New TFrom("Mov_Inventario_Detalle", "A", True))
            ' These filters restrict the copy to the current _Cols key and the given movement;
            ' detail rows of other warehouses that share the Mov_Id are not queued.
            Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_id))
            Q1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_id))
            Q1.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(pMov_Id))

            ' A failed Execute is turned into an exception so one Catch handles every error;
            ' ex.ToString stores the full exception text in _MsgError, not just the message.
            If Not Q1.Execute Then
                Throw New Exception(Q1.MSG_Error)
            End If

            Q1 = Nothing
            Return True

        Catch ex As Exception
            Me._MsgError = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the lot-level version of the queue insert. It reads Mov_Inventario_Detalle_lote and
    ''' writes INV_Cola_Existencias_lote, carrying the lot number, lot quantity, expiry date and the
    ''' user who applied it instead of any cost columns. It uses the same scope filters and "MIN"
    ''' document tag as the plain queue.
    ''' </summary>
    Private Function Aplicar_Insertar_Cola_Inventario_Lote(ByVal pMov_Id As Integer) As Boolean
        Try
            Dim Q1 As New TInsert(Me._Transaccion.Conexion)
            Q1.Table = "INV_Cola_Existencias_lote"
            Q1.Into("Emp_id", New TField("A", "Emp_id"))
            Q1.Into("Suc_id", New TField("A", "Suc_id"))
            Q1.Into("Bodega_id", New TField("A", "bodega_Id"))
            Q1.Into("Lote_Numero", New TField("A", "Lote_Numero"))
            Q1.Into("Articulo_id", New TField("A", "Articulo_Id"))
            Q1.Into("Cola_Fecha", New TValue(Now))
            Q1.Into("Tipo_Operacion", New TValue(WELVAVEX.AccesoTablas.TTipo_Operacion.Nuevo))
            Q1.Into("Cola_Cantidad", New TField("A", "Lote_Cantidad"))
            Q1.Into("Articulo_Fecha_Vence", New TField("A", "Lote_Fecha_Vencimiento"))
            Q1.Into("Prov_id", New TValue(0))
            Q1.Into("Agencia_Id", New TValue(0))
            Q1.Into("Cliente_id", New TValue(0))
            Q1.Into("Afiliado_id", New TValue(0))
            Q1.Into("Documento_Tipo", New TValue("MIN"))
            Q1.Into("Documento_Id", New TValue(pMov_Id))
            Q1.Into("Caja_id", New TValue(0))
            Q1.Into("Suc_Id_Relacion", New TValue(0))
            Q1.Into("Bodega_Id_Relacion", New TValue(0))
            Q1.Into("Usuario_Id_Aplica", New TField("A", "Usuario_Id"))
            Q1.From(New TFrom("Mov_Inventario_Detalle_lote", "A", True))
            Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_id))
            Q1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_id))
            Q1.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(pMov_Id))

            If Not Q1.Execute Then
                Throw New Exception(Q1.MSG_Error)
            End If

            Q1 = Nothing
            Return True

        Catch ex As Exception
            Me._MsgError = ex.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing and returns False, without setting _MsgError, unless ListKey() succeeds.
    ''' Otherwise it loads the detail lines of the count named by _Cols Conteo_id and Tipo that are
    ''' in state "GU", adding each article's name and its three warehouse positions.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try
            If Me.ListKey() Then

                Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                Q1.Selected(New TField("A", "Emp_id"))
                Q1.Selected(New TField("A", "Suc_id"))
                Q1.Selected(New TField("A", "Bodega_id"))
                Q1.Selected(New TField("A", "Conteo_id"))
                Q1.Selected(New TField("A", "Articulo_id"))
                Q1.Selected(New TField("B", "Articulo_Nombre"))
                Q1.Selected(New TField("A", "Detalle_Existencia_Inicio"))
                Q1.Selected(New TField("A", "Detalle_Existencia_Conteo"))
                Q1.Selected(New TField("A", "Detalle_Existencia_Final"))
                Q1.Selected(New TField("A", "Detalle_Estado"))
                Q1.Selected(New TField("A", "Mov_id"))
                Q1.Selected(New TField("A", "Conteo_Tipo"))
                Q1.Selected(New TField("C", "AxB_Posicion_A1"))
                Q1.Selected(New TField("C", "AxB_Posicion_A2"))
                Q1.Selected(New TField("C", "AxB_Posicion_A3"))

                Q1.From(New TFrom("Articulo_Info", "B", True))
                Q1.From(New TFrom("INV_Conteo_Detalle", "A", True))
                Q1.From(New TFrom("Articulo_X_Bodega", "C", True))

                ' Articulo_Info is filtered by company and joined to the detail on Emp_id and
                ' Articulo_id through WHERE conditions, so a detail line with no article record is
                ' left out.
                Q1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
                Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_id))
                Q1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_id))
                Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo))
                Q1.Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Conteo_id))
                Q1.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                Q1.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))

                ' Articulo_X_Bodega is joined on the detail's company, branch and warehouse; an
                ' article with no position row in that warehouse drops out of the printout.
                Q1.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                Q1.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                Q1.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TField("A", "Bodega_id"))
                Q1.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' The sort by positions A1, A2, A3 and then name lays the sheet out in warehouse
                ' location order.
                Q1.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
                Q1.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
                Q1.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
                Q1.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)


                If Q1.Open Then
                    Me._Eof = (Q1.RowCount <= 0)
                    ' Clear runs before the new table is added, so _Data holds only this result
                    ' when the method returns True.
                    Me.Clear()
                    Me._Data.Tables.Add(Q1.Data)
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    ' Query failures are logged through Save_Msg with the method name as the
                    ' source. Exceptions in the Catch below use ex.Source instead.
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Imprimir")
                    Me._MsgError = Q1.MSG_Error
                    Return False

                End If

            Else
                Return False

            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the count headers of the current company and branch that are in state pEstado and
    ''' dated strictly before pFecha. pTipo is compared case-insensitively, so "Distribuida" selects
    ''' Conteo_Tipo 0 with Conteo_Tipo_TF 2. Any other text, including an empty string, falls
    ''' through to type 0 with TF 1. There is no Try, so a Nothing pTipo or a connection error
    ''' reaches the caller.
    ''' </summary>
    Public Function ContarRegistros(ByVal pTipo As String, ByVal pEstado As String, ByVal pFecha As String) As Integer
        Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        Q1.Selected(New TCount(New TField("A", "Conteo_id"), "Total"))

        Q1.From(New TFrom("INV_Conteo_Encabezado", "A", True))

        Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
        Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_id))
        Q1.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, New TValue(pEstado))
        Q1.Where(New TField("A", "Conteo_Fecha"), OperadoresFiltros.Menor, New TValue(pFecha))

        If pTipo.ToUpper = "BOLETAJE" Then
            Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(1))
        ElseIf pTipo.ToUpper = "DISTRIBUIDA" Then
            Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(0))
            Q1.Where(New TField("A", "Conteo_Tipo_TF"), OperadoresFiltros.Igual, New TValue(2))
        Else
            Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(0))
            Q1.Where(New TField("A", "Conteo_Tipo_TF"), OperadoresFiltros.Igual, New TValue(1))
        End If

        If Q1.Open Then
            ' A COUNT aggregate returns one row, so Rows(0) is read directly; DBNull is still
            ' mapped to 0.
            If IsDBNull(Q1.Data.Rows(0)(0)) Then
                Return 0
            Else
                Return CInt(Q1.Data.Rows(0)(0))
            End If
        Else
            ' A failed query also returns 0 and leaves _MsgError untouched, so callers cannot tell
            ' failure from no matching headers.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Lists the count headers of the current company and branch dated from pFechaDesde to
    ''' pFechaHasta, with each warehouse name joined in from Bodega. Columns come back with the
    ''' aliases Id, Fecha, Conteo_Tipo and Estado.
    ''' </summary>
    Public Function ListaXFechas(ByVal pTipo As String, ByVal pFechaDesde As Date, ByVal pFechaHasta As Date) As Boolean
        Try

            Dim Q1 As New TQuery(Me._Transaccion.Conexion)

            Q1.Selected(New TField("A", "Bodega_id"))
            Q1.Selected(New TField("B", "Bodega_Nombre"))
            Q1.Selected(New TField("A", "Conteo_id", "Id"))
            Q1.Selected(New TField("A", "Conteo_Fecha", "Fecha"))
            Q1.Selected(New TField("A", "Conteo_Tipo", "Conteo_Tipo"))
            Q1.Selected(New TField("A", "Conteo_Estado", "Estado"))

            Q1.From(New TFrom("Bodega", "B", True))
            Q1.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            Q1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Q1.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_id))


            Q1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            Q1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            Q1.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))

            ' Both ends are inclusive. If pFechaHasta has no time part and Conteo_Fecha stores
            ' times, counts later on that last day fall outside the range.
            Q1.Where(New TField("A", "Conteo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
            Q1.Where(New TField("A", "Conteo_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))

            ' "BOLETAJE" selects type 1 and everything else selects type 0. Unlike
            ' ContarRegistros, Conteo_Tipo_TF is not filtered, so every type-0 count appears
            ' regardless of its TF value.
            If pTipo.ToUpper = "BOLETAJE" Then
                Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(1))
            Else
                Q1.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(0))
            End If

            ' Rows are ordered by count id first; the date only orders rows that share an id.
            Q1.OrdenBy("A", "Conteo_id", TipoOrden.Ascendente)
            Q1.OrdenBy("A", "Conteo_Fecha", TipoOrden.Ascendente)

            If Q1.Open Then
                ' _Eof is set from the row count, so an empty list reads as end of data.
                Me._Eof = (Q1.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Q1.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True

            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ListaXFechas")
                Me._MsgError = Q1.MSG_Error
                Return False

            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
