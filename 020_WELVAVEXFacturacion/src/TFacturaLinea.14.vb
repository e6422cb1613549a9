' Looks up, for one article on an invoice line, the data that prices and completes it: the daily
' promotion for the branch, the taxes that apply to a sale, discount coupons, substitute articles,
' the loose-unit article and the wallet behind a card. Each method builds a TQuery on the current
' transaction's connection, joins tables through field-to-field Where filters, opens it and reads
' the rows. Some methods return their result; others write into the shared _Cols state, so callers
' must read _Cols after the call. Failures are handled unevenly: taxes throw, loose-unit and
' wallet lookups log and continue, and the rest quietly return Nothing or an empty table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the first daily promotion active now for the company and branch, or Nothing when
    ''' none matches or the query fails (no log is written).
    ''' </summary>
    Protected Function Determina_Promociones_Generales(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Double) As TRegFacturaPromocion
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        vQuery.Selected(New TField("P", "Promocion_id"))
        vQuery.Selected(New TField("P", "Promocion_Nombre"))
        vQuery.Selected(New TField("P", "Promocion_Precio"))
        vQuery.From(New TFrom("Promocion_Diaria", "P", True))
        vQuery.From(New TFrom("Promocion_Diaria_Sucursal", "S", True))
        'Cargamos los filtros
        vQuery.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        vQuery.Where(New TField("P", "Promocion_id"), OperadoresFiltros.Mayor, New TValue(0))
        vQuery.Where(New TField("P", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
        vQuery.Where(New TField("P", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
        vQuery.Where(New TField("P", "Promocion_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
        vQuery.Where(New TField("P", "Promocion_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
        ' Picks the weekday flag column. DayOfWeek numbers Monday as 1 through Saturday as 6, so
        ' Monday gives Promocion_Dia1; Sunday is 0 and is mapped to 7, giving Promocion_Dia7.
        vQuery.Where(New TField("P", "Promocion_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))
        vQuery.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("P", "Emp_id"))
        vQuery.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        vQuery.Where(New TField("S", "Promocion_id"), OperadoresFiltros.Igual, New TField("P", "Promocion_id"))
        If vQuery.Open Then
            If vQuery.RowCount > 0 Then
                Dim vReg As New TRegFacturaPromocion
                ' Only the first row is read, and the query has no ordering, so when several
                ' promotions match, the database's row order decides which one applies.
                vReg.ID = CInt(vQuery.Data.Rows(0)("Promocion_Id"))
                vReg.Nombre = CStr(vQuery.Data.Rows(0)("Promocion_Nombre"))
                vReg.Precio = CInt(vQuery.Data.Rows(0)("Promocion_Precio"))
                ' Promocion_Precio is a 1-based price level used as an index into _Cols.Precio: a
                ' stored 3 reads _Cols.Precio(2). _Cols.Precio must already be filled, and a
                ' stored 0 gives index -1.
                vReg.Precio_Monto = _Cols.Precio(vReg.Precio - 1)
                vReg.Tipo = 2
                Return vReg
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the tax ids and percentages the branch applies on sale for the article, one row per
    ''' tax.
    ''' </summary>
    Protected Function Determina_Impuestos(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCliente As TRegCliente) As DataTable
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        Dim aImpuestos As New DataTable("Impuestos")
        aImpuestos.Columns.Add("Impuesto_Id")
        aImpuestos.Columns.Add("Impuesto_Monto")
        vQuery.Selected(New TField("A", "Impuesto_Id"))
        ' The percentage is aliased as Impuesto_Monto so the result has the same column names as
        ' the empty aImpuestos table returned when no rows match.
        vQuery.Selected(New TField("B", "Impuesto_Porcentaje", "Impuesto_Monto"))
        vQuery.From(New TFrom("Impuesto_Articulo", "A", True))
        vQuery.From(New TFrom("Impuesto_Sucursal", "B", True))
        'Cargamos los filtros
        vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        vQuery.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Mayor, New TValue(0))
        vQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
        vQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        vQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        vQuery.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))
        ' Taxes configured for the article but not flagged for sale at this branch are left out by
        ' this join.
        vQuery.Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
        ' An empty table is returned on no rows, never Nothing, so callers can always iterate the
        ' result; a failed query is logged and raised.
        If vQuery.Open Then
            If vQuery.RowCount > 0 Then
                vQuery.Data.TableName = "Impuestos"
                Return vQuery.Data
            Else
                Return aImpuestos
            End If
        Else
            Metodos.Save_Msg(Me, vQuery.MSG_Error, "Determina_Impuestos")
            Throw New Exception(vQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Finds discount coupons valid now and on the given weekday for the branch and article, lets
    ''' the customer filter narrow them, and records the first remaining coupon in
    ''' _Cols.Promociones.
    ''' </summary>
    Protected Function Determina_Cupones_Descuento(ByVal pEmp_id As Integer, ByVal pSuc_Id As Integer, ByVal pArt_id As String, ByVal pDia As Integer, ByVal pCliente As TRegCliente) As DataTable
        Dim aCupones As New DataTable("CuponesDescuento")
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        vQuery.Selected(New TField("A", "Promocion_Cupon_Id"))
        vQuery.Selected(New TField("A", "Promocion_Nombre"))
        vQuery.Selected(New TField("A", "Promocion_Cupon_Tipo"))
        vQuery.Selected(New TField("C", "Articulo_Id"))
        vQuery.Selected(New TField("C", "Promocion_Cupon_Descuento"))
        vQuery.Selected(New TField("C", "Promocion_Cupon_Porcentaje"))
        vQuery.Selected(New TField("C", "Promocion_Cupon_Monto"))
        vQuery.Selected(New TField("C", "Promocion_Cupon_Piezas_Base"))
        vQuery.Selected(New TField("C", "Promocion_Cupon_Piezas_Nocobradas"))
        vQuery.Selected(New TField("A", "Promocion_Aplica_Cliente"))
        vQuery.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
        ' Adds a constant column named Aplicar, 0 in every row, which the customer filter can work
        ' with.
        vQuery.Selected(New TValue(0, "Aplicar"))
        vQuery.From(New TFrom("Promocion_Cupon", "A", True))
        vQuery.From(New TFrom("Promocion_Cupon_Sucursal", "B", True))
        vQuery.From(New TFrom("Promocion_Cupon_Articulo", "C", True))
        'Cargamos los filtros
        vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        vQuery.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Mayor, New TValue(0))
        ' Both sides go through the same string conversion, style and length, so the validity
        ' window is compared as formatted text rather than as raw datetimes.
        vQuery.Where(New TConvertToString(New TField("A", "Promocion_Fecha_Inicio"), "112", "Promocion_Fecha_Inicio", 8), OperadoresFiltros.MenorOIgual, New TConvertToString(New TValue(Now), "112", "Promocion_Fecha_Inicio", 8))
        vQuery.Where(New TConvertToString(New TField("A", "Promocion_Fecha_Final"), "112", "Promocion_Fecha_Final", 8), OperadoresFiltros.MayorOIgual, New TConvertToString(New TValue(Now), "112", "Promocion_Fecha_Final", 8))
        vQuery.Where(New TConvertToString(New TField("A", "Promocion_Hora_Inicio"), "108", "Promocion_Hora_Inicio", 8), OperadoresFiltros.MenorOIgual, New TConvertToString(New TConvertToDatetime(New TValue(Now), "112"), "108", "Promocion_Hora_Inicio", 8))
        vQuery.Where(New TConvertToString(New TField("A", "Promocion_Hora_Final"), "108", "Promocion_Hora_Final", 8), OperadoresFiltros.MayorOIgual, New TConvertToString(New TConvertToDatetime(New TValue(Now), "112"), "108", "Promocion_Hora_Final", 8))
        ' pDia is matched against DayOfWeek values: Monday (1) to Saturday (6) pick Promocion_Dia1
        ' to Dia6, and Sunday (0) or any other value falls to Promocion_Dia7. Here the flag must
        ' equal 1, not just be nonzero as in the general promotion lookup.
        Select Case pDia
            Case DayOfWeek.Monday
                vQuery.Where(New TField("A", "Promocion_Dia1"), OperadoresFiltros.Igual, New TValue(1))
            Case DayOfWeek.Tuesday
                vQuery.Where(New TField("A", "Promocion_Dia2"), OperadoresFiltros.Igual, New TValue(1))
            Case DayOfWeek.Wednesday
                vQuery.Where(New TField("A", "Promocion_Dia3"), OperadoresFiltros.Igual, New TValue(1))
            Case DayOfWeek.Thursday
                vQuery.Where(New TField("A", "Promocion_Dia4"), OperadoresFiltros.Igual, New TValue(1))
            Case DayOfWeek.Friday
                vQuery.Where(New TField("A", "Promocion_Dia5"), OperadoresFiltros.Igual, New TValue(1))
            Case DayOfWeek.Saturday
                vQuery.Where(New TField("A", "Promocion_Dia6"), OperadoresFiltros.Igual, New TValue(1))
            Case Else 'DayOfWeek.Sunday
                vQuery.Where(New TField("A", "Promocion_Dia7"), OperadoresFiltros.Igual, New TValue(1))
        End Select
        vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        vQuery.Where(New TField("B", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("A", "Promocion_Cupon_Id"))
        vQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        vQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        vQuery.Where(New TField("C", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("A", "Promocion_Cupon_Id"))
        vQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
        ' The ascending order makes the first row kept after filtering the coupon with the lowest
        ' id.
        vQuery.OrdenBy(New TField("A", "Promocion_Cupon_Id"), TipoOrden.Ascendente)
        If vQuery.Open Then
            If vQuery.RowCount > 0 Then
                vQuery.Data.TableName = "CuponesDescuento"
                ' _Cols.Promociones is replaced as soon as any coupon matches, even if the
                ' customer filter then removes every row. With no rows or a failed query it keeps
                ' its earlier value.
                _Cols.Promociones = New TRegFacturaPromocion
                ' Filtering works on a copy with rows; Clone in the fallback branches returns only
                ' the schema, so callers get an empty table with the full coupon columns.
                Dim aTmp As DataTable = vQuery.Data.Copy
                ' Determina_Cupones_Cliente receives the copy and the customer; only when it
                ' returns True are the remaining rows used.
                If Determina_Cupones_Cliente(aTmp, pEmp_id, pCliente) Then
                    If aTmp.Rows.Count > 0 Then
                        _Cols.Promociones.ID = CInt(aTmp.Rows(0)("Promocion_Cupon_Id"))
                        _Cols.Promociones.Nombre = CStr(aTmp.Rows(0)("Promocion_Nombre"))
                        _Cols.Promociones.Precio_Monto = CDbl(aTmp.Rows(0)("Promocion_Cupon_Monto"))
                        Return aTmp
                    Else
                        Return vQuery.Data.Clone
                    End If
                Else
                    Return vQuery.Data.Clone
                End If
            Else
                ' Unlike the Clone results, aCupones has no columns, so callers should test the
                ' row count before reading fields.
                Return aCupones
            End If
        Else
            Return aCupones
        End If
    End Function

    ''' <summary>
    ''' Returns the suggested substitutes for the article with their names, sorted by name, or an
    ''' empty two-column table when there are none or the query fails.
    ''' </summary>
    Protected Function Determina_Sustitutos(ByVal pEmp_id As Integer, ByVal pArt_id As String) As DataTable
        Dim aSustitutos As New DataTable("Sustitutos")
        aSustitutos.Columns.Add("Sustituto_Id")
        aSustitutos.Columns.Add("Articulo_Nombre")
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        vQuery.Selected(New TField("A", "Sustituto_Id"))
        vQuery.Selected(New TField("B", "Articulo_Nombre"))
        vQuery.From(New TFrom("Articulo_Info", "B", True))
        vQuery.From(New TFrom("Articulo_Sugerido", "A", True))
        vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        vQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
        ' Sustituto_Id is joined to Articulo_Id in Articulo_Info to fetch each substitute's own
        ' name rather than the requested article's.
        vQuery.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
        vQuery.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)
        If vQuery.Open Then
            If vQuery.RowCount > 0 Then
                vQuery.Data.TableName = "Sustitutos"
                Return vQuery.Data
            Else
                Return aSustitutos
            End If
        Else
            Return aSustitutos
        End If
    End Function

    ''' <summary>
    ''' Finds the article whose parent code is pArt_id and stores its id and name in _Cols. Nothing
    ''' is returned; callers read _Cols afterwards.
    ''' </summary>
    Protected Sub Determinar_Sueltos(ByVal pEmp_id As Integer, ByVal pArt_id As String)
        Try
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            vQuery.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            vQuery.From(New TFrom("Articulo_Info", "A", True))
            ' The filters carry no table alias, which works because Articulo_Info is the only
            ' table in the query.
            vQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            vQuery.Where(New TField("Articulo_Codigo_Padre"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If vQuery.Open Then
                If vQuery.RowCount > 0 Then
                    ' With no matching child, the _Cols loose-unit fields keep whatever values
                    ' they held before. With several, the first row in database order wins.
                    _Cols.Art_id_Suelto = CStr(vQuery.Data.Rows(0)("Id"))
                    _Cols.Art_Nombre_Suelto = CStr(vQuery.Data.Rows(0)("Nombre"))
                End If
            Else
                Metodos.Save_Msg(Me, vQuery.MSG_Error, "Determinar_Sueltos")
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a failure looks to the caller like "no loose
            ' article".
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a wallet card id to its Monedero_Id for the company, returning 0 whenever no id can be
    ''' found.
    ''' </summary>
    Private Function Determina_Monedero(pEmp_Id As Integer, pMonederoTarj_Id As String) As Integer
        Dim vValueRet As Integer = 0
        Try
            ' An empty card id skips the query entirely and leaves the result at 0.
            If Not pMonederoTarj_Id = "" Then
                Dim vQuery As New TQuery(_Transaccion.Conexion)
                vQuery.Selected(New TField("A", "Monedero_Id"))
                vQuery.From(New TFrom("Monedero_Tarjetas", "A", True))
                vQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                vQuery.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_Id))
                If vQuery.Open Then
                    If vQuery.RowCount > 0 Then
                        vValueRet = CInt(vQuery.Data.Rows(0)("Monedero_Id"))
                    End If
                Else
                    Metodos.Save_Msg(Me, vQuery.MSG_Error, "Determinar_Monedero")
                End If
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
        End Try
        ' 0 is returned for an empty card, an unknown card, a failed query or an exception, so
        ' callers cannot tell these cases apart from the value alone.
        Return vValueRet
    End Function

End Class
