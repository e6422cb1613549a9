' Looks up which promotion applies to an invoice line's article for a given company, branch,
' quantity and customer. Determina_Promociones reads the company's promotion rules in their
' configured order and asks each matching kind of promotion in turn, stopping at the first that
' yields a record. The volume path runs one joined query and then narrows its rows by customer or
' customer type through Determina_Promociones_Cliente. A separate function fetches
' sponsor-business promotion data for the article. Every query runs on _Transaccion.Conexion, so
' the shared transaction must be open before any of these functions is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion.TResultadosVenta

Partial Public Class TFacturaLinea
    Inherits TManagerTable

#Region "Clases Generales"

#End Region


#Region "Promocion Negocio Patrocinador"
    ''' <summary>
    ''' Determina si el Articulo de la Factura tiene Promocion Negocio Patrocinador
    ''' </summary>
    Protected Function Determina_Promocion_Patrocinador(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer,
                                                        ByVal pArt_id As String) As TRegPromocionPatrocinador
        ' The three tables are joined only through the Where conditions below. A promotion matches
        ' when it belongs to the company, is linked to the branch and lists the article.
        Dim _Qy As New TQuery(_Transaccion.Conexion)

        _Qy.Selected(New TField("P", "Promocion_Id"))
        _Qy.Selected(New TField("P", "Promocion_Nombre"))
        _Qy.Selected(New TField("P", "Promocion_Cantidad_Cupones"))
        _Qy.Selected(New TField("P", "Promocion_Min_Monto_Compra"))
        _Qy.Selected(New TField("P", "Promocion_Min_Patrocinadores"))
        _Qy.Selected(New TField("P", "Promocion_Limite_Cupones"))
        _Qy.Selected(New TField("P", "Promocion_Faltante_Patrocinadores"))
        _Qy.Selected(New TField("P", "Promocion_Hora_Inicio"))
        _Qy.Selected(New TField("P", "Promocion_Hora_Final"))
        _Qy.Selected(New TField("P", "Promocion_Dia1"))
        _Qy.Selected(New TField("P", "Promocion_Dia2"))
        _Qy.Selected(New TField("P", "Promocion_Dia3"))
        _Qy.Selected(New TField("P", "Promocion_Dia4"))
        _Qy.Selected(New TField("P", "Promocion_Dia5"))
        _Qy.Selected(New TField("P", "Promocion_Dia6"))
        _Qy.Selected(New TField("P", "Promocion_Dia7"))

        _Qy.From(New TFrom("Promocion_Patrocinador", "P"))
        _Qy.From(New TFrom("Promocion_Patrocinador_Sucursal", "S"))
        _Qy.From(New TFrom("Promocion_Patrocinador_Articulo", "A"))

        _Qy.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        ' The start date is compared against the full current moment. The end date is compared
        ' against Rutinas.GetDate(Now).
        _Qy.Where(New TField("P", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
        _Qy.Where(New TField("P", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))

        _Qy.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
        _Qy.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        _Qy.Where(New TField("S", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))

        _Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
        _Qy.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))
        _Qy.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

        ' A failed query returns Nothing without recording a message, and exceptions are not
        ' caught here.
        If _Qy.Open Then
            ' No ordering is applied, so when several sponsor promotions match, which row becomes
            ' row 0 depends on the database.
            If _Qy.RowCount > 0 Then
                Dim _Reg As New TRegPromocionPatrocinador
                With _Reg
                    .Emp_Id = pEmp_id
                    .Promocion_Id = _Qy.Data.Rows(0)("Promocion_Id")
                    .Nombre = _Qy.Data.Rows(0)("Promocion_Nombre")
                    .Cantidad_Cupones = _Qy.Data.Rows(0)("Promocion_Cantidad_Cupones")
                    .Min_Monto_Compra = _Qy.Data.Rows(0)("Promocion_Min_Monto_Compra")
                    .Min_Patrocinadores = _Qy.Data.Rows(0)("Promocion_Min_Patrocinadores")
                    .Limite_Cupones = _Qy.Data.Rows(0)("Promocion_Limite_Cupones")
                    .FaltantesPatrocinadores = _Qy.Data.Rows(0)("Promocion_Faltante_Patrocinadores")
                    ' The hour columns are stored as their text form. The day flags are assigned
                    ' straight from the columns.
                    .Hora_Inicio = _Qy.Data.Rows(0)("Promocion_Hora_Inicio").ToString
                    .Hora_Final = _Qy.Data.Rows(0)("Promocion_Hora_Final").ToString
                    .Dia1 = _Qy.Data.Rows(0)("Promocion_Dia1")
                    .Dia2 = _Qy.Data.Rows(0)("Promocion_Dia2")
                    .Dia3 = _Qy.Data.Rows(0)("Promocion_Dia3")
                    .Dia4 = _Qy.Data.Rows(0)("Promocion_Dia4")
                    .Dia5 = _Qy.Data.Rows(0)("Promocion_Dia5")
                    .Dia6 = _Qy.Data.Rows(0)("Promocion_Dia6")
                    .Dia7 = _Qy.Data.Rows(0)("Promocion_Dia7")
                End With
                Return _Reg
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
#End Region


#Region "Promociones"
    ''' <summary>
    ''' Walks the company's Promocion_Reglamento rows by ascending Promocion_Orden, and the first
    ''' rule that produces a record wins. For example, with Volumen ordered before General, a
    ''' matching volume promotion means the general check never runs. Rows whose id matches neither
    ''' case are skipped. Failures are recorded through Save_Msg and Nothing is returned.
    ''' </summary>
    Protected Function Determina_Promociones(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Double,
                                             ByVal pCliente_id As Integer, ByVal pCliente_Tipo As Integer) As TRegFacturaPromocion
        Try

            Dim _Qy As New TQuery(_Transaccion.Conexion)

            _Qy.Selected(New TField("R", "Promocion_Id"))

            _Qy.From(New TFrom("Promocion_Reglamento", "R"))

            _Qy.Where(New TField("R", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Qy.OrdenBy("R", "Promocion_Orden", TipoOrden.Ascendente)

            If _Qy.Open Then

                If _Qy.RowCount > 0 Then

                    Dim _Reg As TRegFacturaPromocion = Nothing
                    For Each _Row As DataRow In _Qy.Data.Rows
                        ' Promocion_Id in the rule table is compared with TipoPromocion values, so
                        ' each rule row names a kind of promotion rather than a single promotion.
                        Select Case _Row("Promocion_Id")
                            Case TipoPromocion.General
                                _Reg = Determina_Promociones_Generales(pEmp_id, pSuc_id, pArt_id, pCantidad)
                                If _Reg IsNot Nothing Then
                                    ' Precio_Monto is set to 0 on whatever record is returned.
                                    ' This replaces the amount Determina_Promociones_Volumen
                                    ' computes from the price level.
                                    _Reg.Precio_Monto = 0
                                    Exit For
                                End If
                            Case TipoPromocion.Volumen
                                _Reg = Determina_Promociones_Volumen(pEmp_id, pSuc_id, pArt_id, pCantidad, pCliente_id, pCliente_Tipo)
                                If _Reg IsNot Nothing Then
                                    _Reg.Precio_Monto = 0
                                    Exit For
                                End If
                        End Select
                    Next

                    ' If the loop ends without a match, _Reg holds the Nothing returned by the
                    ' last attempt, or Nothing if no row matched a case.
                    Return _Reg

                Else
                    Return Nothing
                End If

            Else
                ' Query failures are logged under this method's name, while exceptions are logged
                ' with ex.Source.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Qy.MSG_Error, "Determina_Promociones")
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds volume promotions for the article that pass all of these tests: active and not
    ''' express, within today's date and hour window, enabled for today's weekday, offered at the
    ''' branch, and with a quantity range containing pCantidad. Rows are sorted by Rango_Porcentaje
    ''' descending, so after customer filtering row 0 is the highest percentage. For example,
    ''' quantity 12 matching ranges 10–20 at 5% and 1–50 at 8% returns the 8% range.
    ''' </summary>
    Protected Function Determina_Promociones_Volumen(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Double,
                                                     ByVal pCliente_id As Integer, ByVal pCliente_Tipo As Integer) As TRegFacturaPromocion
        Dim _Qy As New TQuery(_Transaccion.Conexion)
        Dim _Join As New TJoin(TTipoJoin.Inner, "Promocion_Volumen_Sucursal", "S")
        With _Join
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("V", "Emp_id"))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            .Where(New TField("S", "Promocion_ID"), OperadoresFiltros.Igual, New TField("V", "Promocion_ID"))
        End With
        Dim _Join2 As New TJoin(TTipoJoin.Inner, "Promocion_Volumen_Rango", "R")
        With _Join2
            .Where(New TField("R", "Emp_id"), OperadoresFiltros.Igual, New TField("V", "Emp_id"))
            .Where(New TField("R", "Promocion_ID"), OperadoresFiltros.Igual, New TField("V", "Promocion_ID"))
            ' Both bounds are inclusive, so quantity 10 falls in both 1–10 and 10–20.
            .Where(New TField("R", "Rango_Cantidad"), OperadoresFiltros.MenorOIgual, New TValue(pCantidad))
            .Where(New TField("R", "Rango_Cantidad_Final"), OperadoresFiltros.MayorOIgual, New TValue(pCantidad))
        End With
        Dim _Join3 As New TJoin(TTipoJoin.Inner, "Promocion_Volumen_Articulo", "A")
        With _Join3
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("V", "Emp_id"))
            .Where(New TField("A", "Promocion_ID"), OperadoresFiltros.Igual, New TField("V", "Promocion_ID"))
            .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
        End With

        _Qy.Selected(New TField("V", "Promocion_Id"))
        _Qy.Selected(New TField("V", "Promocion_Nombre"))
        _Qy.Selected(New TField("V", "Promocion_Precio"))
        _Qy.Selected(New TField("V", "Promocion_Aplica_Cliente"))
        _Qy.Selected(New TField("V", "Promocion_Aplica_Express"))
        _Qy.Selected(New TField("V", "Promocion_Aplica_Tipo_Cliente"))
        _Qy.Selected(New TField("V", "Promocion_Aplica_Monedero"))
        _Qy.Selected(New TField("R", "Rango_Cantidad"))
        _Qy.Selected(New TField("R", "Rango_Cantidad_Final"))
        _Qy.Selected(New TField("R", "Rango_Porcentaje"))

        _Qy.From(New TFrom("Promocion_Volumen", "V"))
        _Qy.From(_Join)
        _Qy.From(_Join2)
        _Qy.From(_Join3)

        _Qy.Where(New TField("V", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        _Qy.Where(New TField("V", "Promocion_Activa"), OperadoresFiltros.Igual, New TValue(True))
        ' Only non-express promotions are selected, so AplicaExpress on the returned record is
        ' always False.
        _Qy.Where(New TField("V", "Promocion_Aplica_Express"), OperadoresFiltros.Igual, New TValue(False))

        _Qy.Where(New TField("V", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(Now)))
        _Qy.Where(New TField("V", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
        _Qy.Where(New TField("V", "Promocion_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(Now)))
        _Qy.Where(New TField("V", "Promocion_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(Now)))
        ' DayOfWeek numbers Sunday as 0 and Monday to Saturday as 1 to 6, and Sunday is remapped
        ' to 7. So Monday reads Promocion_Dia1 and Sunday reads Promocion_Dia7. A zero flag
        ' excludes the promotion on that day.
        _Qy.Where(New TField("V", "Promocion_Dia" & IIf(Now.DayOfWeek = DayOfWeek.Sunday, "7", Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))


        _Qy.OrdenBy(New TField("R", "Rango_Porcentaje"), TipoOrden.Descendente)

        If _Qy.Open Then
            If _Qy.RowCount > 0 Then

                Dim _Qy_Aux As New TQuery(_Transaccion.Conexion)

                Dim _Reg As New TRegFacturaPromocion
                Dim _Dt As DataTable
                ' A copy is used because the customer filter replaces the table it receives by
                ' reference, which leaves _Qy.Data untouched.
                _Dt = _Qy.Data.Copy

                ' If the customer filter fails or keeps no rows, Nothing is returned.
                If Determina_Promociones_Cliente(_Dt, pEmp_id, pCliente_id, pCliente_Tipo) Then
                    If _Dt.Rows.Count > 0 Then

                        _Reg.ID = _Dt.Rows(0)("Promocion_Id")
                        _Reg.Nombre = _Dt.Rows(0)("Promocion_Nombre")
                        _Reg.Precio = _Dt.Rows(0)("Promocion_Precio")
                        ' Promocion_Precio is treated as a 1-based price level. A value of 2 reads
                        ' _Cols.Precio(1).
                        _Reg.Precio_Monto = _Cols.Precio(_Reg.Precio - 1)
                        _Reg.Tipo = WELVAVEX.AccesoTablas.TipoPromocion.Volumen
                        _Reg.Cantidad = _Dt.Rows(0)("Rango_Cantidad")
                        _Reg.Cantidad_Final = _Dt.Rows(0)("Rango_Cantidad_Final")
                        _Reg.Porcentaje = _Dt.Rows(0)("Rango_Porcentaje")
                        _Reg.AplicaExpress = _Dt.Rows(0)("Promocion_Aplica_Express")
                        _Reg.AplicaMonedero = _Dt.Rows(0)("Promocion_Aplica_Monedero")

                        Return _Reg
                    End If
                End If

                Return Nothing

            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Rebuilds pDtPromoVolumen keeping only rows the customer may use, and returns True. On any
    ''' error it logs the message and returns False. In that case the caller's table is left as it
    ''' was, because the replacement happens only after every row is checked.
    ''' </summary>
    Private Function Determina_Promociones_Cliente(ByRef pDtPromoVolumen As DataTable, ByVal pEmp_id As Integer, ByVal pCliente_id As Integer, ByVal pCliente_Tipo As Integer) As Boolean
        Dim _resultado As Boolean = False
        Try
            ' Clone copies only the schema, so _dt_aux starts empty with the same columns.
            Dim _dt_aux As DataTable = pDtPromoVolumen.Clone
            Dim _qy As New TQuery(_Transaccion.Conexion)

            Dim _Row As DataRow = Nothing
            For Each _Row In pDtPromoVolumen.Rows

                ' There are four combinations. Customer-only promotions need a
                ' Promocion_Volumen_Cliente row for pCliente_id. Type-only promotions need a
                ' Promocion_Volumen_Tipo_Cliente row for pCliente_Tipo. Promotions with neither
                ' flag are kept. Rows with both flags set match no branch and are dropped. A null
                ' flag makes CBool throw, which ends in False.
                If CBool(_Row("Promocion_Aplica_Cliente")) And Not CBool(_Row("Promocion_Aplica_Tipo_Cliente")) Then
                    With _qy
                        ' The same query object is reused for every row, so Clear resets its
                        ' fields and filters before rebuilding.
                        .Clear()

                        .Selected(New TField("A", "Emp_Id"))
                        .Selected(New TField("A", "Promocion_Id"))
                        .Selected(New TField("A", "Cliente_Id"))

                        .From(New TFrom("Promocion_Volumen_Cliente", "A"))

                        .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                        .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Row("Promocion_Id")))
                        .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_id))

                        If .Open Then
                            If .RowCount > 0 Then
                                ' ImportRow appends rows in loop order, so the descending
                                ' percentage order from the caller survives the filter.
                                _dt_aux.ImportRow(_Row)
                            End If
                        Else
                            ' A failed lookup is thrown so the Catch logs it and returns False,
                            ' and the remaining rows are not examined.
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                ElseIf Not CBool(_Row("Promocion_Aplica_Cliente")) And CBool(_Row("Promocion_Aplica_Tipo_Cliente")) Then
                    With _qy
                        .Clear()

                        .Selected(New TField("A", "Emp_Id"))
                        .Selected(New TField("A", "Promocion_Id"))
                        .Selected(New TField("A", "Tipo_Cliente_Id"))

                        .From(New TFrom("Promocion_Volumen_Tipo_Cliente", "A"))

                        .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                        .Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Row("Promocion_Id")))
                        .Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Tipo))

                        If .Open Then
                            If .RowCount > 0 Then
                                _dt_aux.ImportRow(_Row)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                ElseIf Not CBool(_Row("Promocion_Aplica_Cliente")) And Not CBool(_Row("Promocion_Aplica_Tipo_Cliente")) Then
                    _dt_aux.ImportRow(_Row)
                End If
            Next

            ' The Copy is assigned to the ByRef parameter, which swaps the caller's variable to
            ' the filtered table.
            pDtPromoVolumen = _dt_aux.Copy
            _resultado = True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Determina_Promociones_Cliente")
            _resultado = False
        End Try
        ' The result is returned by assigning to the function name. It is True only when the loop
        ' completed and the table was replaced.
        Determina_Promociones_Cliente = _resultado
    End Function
#End Region

End Class
