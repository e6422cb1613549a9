' Works out which laboratory discounts, sales discounts and coupons apply to an invoice line. The
' public method queries laboratory discount rows for one article that are active, inside their
' date and hour window and enabled for a weekday, and returns a detached table or Nothing. The two
' private methods take an already loaded table of discounts or coupons by reference and narrow it
' to the rows the customer qualifies for, by client id or client type, and for discounts also by
' commercial brand. They overwrite the caller's table only at the very end, so a failed lookup
' logs, returns False and leaves the table as it was. All queries run on the connection of the
' shared _Transaccion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports NReco.PdfGenerator


Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' pDia picks which weekday flag column must equal 1: values 1 to 6 map to Laboratorio_Dia1 to
    ''' Laboratorio_Dia6, and any other value, including 0 or negatives, falls to Laboratorio_Dia7.
    ''' The method returns Nothing for no rows, a failed Open or any exception, so a caller cannot
    ''' tell an error from no discount.
    ''' </summary>
    Public Function Determina_DescuentosLaboratorio(ByVal pAXS As TRegArticuloXSucursal, ByVal pDia As Integer) As DataTable
        Try
            Dim QDescuentos As New TQuery(_Transaccion.Conexion)

            ' When Laboratorio_Global is 1 the percentage comes from the article row in B; when it
            ' is 0 it comes from Laboratorio_Monto on the header. Either way the column is exposed
            ' as Laboratorio_Porcentaje.
            Dim casePorcentaje As New TCase(New TField("A", "Laboratorio_Global"), "Laboratorio_Porcentaje")
            casePorcentaje.AddWhen(New TValue(1), New TField("B", "Laboratorio_Porcentaje"))
            casePorcentaje.AddWhen(New TValue(0), New TField("A", "Laboratorio_Monto"))

            ' Both joins are inner, so a discount is returned only if it has at least one article
            ' row and at least one chain row. Each matching chain row produces its own result row,
            ' so one discount can appear once per Cliente_Id in C.
            Dim ArticulosVenta As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Laboratorio_Descuento_Venta_Articulo", "B", True)
            ArticulosVenta.Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("B", "Laboratorio_Descuento_Venta_Id"))

            Dim CadenasVenta As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Laboratorio_Descuento_Venta_Cadena", "C", True)
            CadenasVenta.Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("C", "Laboratorio_Descuento_Venta_Id"))

            QDescuentos.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            QDescuentos.Selected(New TField("A", "Laboratorio_Nombre"))
            QDescuentos.Selected(New TField("B", "Articulo_Id"))
            QDescuentos.Selected(casePorcentaje)
            QDescuentos.Selected(New TField("A", "Laboratorio_AcumulaMonedero"))
            QDescuentos.Selected(New TField("A", "Laboratorio_RequiereRequisitos"))
            QDescuentos.Selected(New TField("C", "Cliente_Id"))
            QDescuentos.From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
            QDescuentos.From(ArticulosVenta)
            QDescuentos.From(CadenasVenta)


            ' Only article rows for the requested article survive; the other filters below apply
            ' to the discount header in A.
            QDescuentos.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))
            ' Dates are compared as fixed-width yyyymmdd strings (style 112), which sort in the
            ' same order as the dates themselves and ignore the time of day. Both the start and
            ' the end day are inclusive.
            QDescuentos.Where(New TConvertToString(New TField("A", "Laboratorio_Fecha_Inicio"), "112", "Laboratorio_Fecha_Inicio", 8), OperadoresFiltros.MenorOIgual, New TConvertToString(New TValue(Now), "112", "Laboratorio_Fecha_Inicio", 8))
            QDescuentos.Where(New TConvertToString(New TField("A", "Laboratorio_Fecha_Final"), "112", "Laboratorio_Fecha_Final", 8), OperadoresFiltros.MayorOIgual, New TConvertToString(New TValue(Now), "112", "Laboratorio_Fecha_Final", 8))
            ' Hours are compared separately as 8-character hh:mm:ss strings (style 108), both
            ' bounds inclusive. The window therefore repeats on each day of the date range rather
            ' than spanning from the start date-time to the end date-time. A start hour later than
            ' the end hour can never match.
            QDescuentos.Where(New TConvertToString(New TField("A", "Laboratorio_Hora_Inicio"), "108", "Laboratorio_Hora_Inicio", 8), OperadoresFiltros.MenorOIgual, New TConvertToString(New TConvertToDatetime(New TValue(Now), "112"), "108", "Laboratorio_Hora_Inicio", 8))
            QDescuentos.Where(New TConvertToString(New TField("A", "Laboratorio_Hora_Final"), "108", "Laboratorio_Hora_Final", 8), OperadoresFiltros.MayorOIgual, New TConvertToString(New TConvertToDatetime(New TValue(Now), "112"), "108", "Laboratorio_Hora_Final", 8))
            ' Inactive discounts are excluded even when every date, hour and day filter matches.
            QDescuentos.Where(New TField("A", "Laboratorio_Activo"), OperadoresFiltros.Igual, New TValue(True))

            Select Case pDia
                Case 1
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia1"), OperadoresFiltros.Igual, New TValue(1))
                Case 2
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia2"), OperadoresFiltros.Igual, New TValue(1))
                Case 3
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia3"), OperadoresFiltros.Igual, New TValue(1))
                Case 4
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia4"), OperadoresFiltros.Igual, New TValue(1))
                Case 5
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia5"), OperadoresFiltros.Igual, New TValue(1))
                Case 6
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia6"), OperadoresFiltros.Igual, New TValue(1))
                Case Else
                    QDescuentos.Where(New TField("A", "Laboratorio_Dia7"), OperadoresFiltros.Igual, New TValue(1))
            End Select

            ' A failed Open is treated the same as an empty result.
            If QDescuentos.Open Then
                If QDescuentos.Data.Rows.Count > 0 Then
                    ' The caller receives its own copy named DescuentosLaboratorio, separate from
                    ' the query's table.
                    QDescuentos.Data.TableName = "DescuentosLaboratorio"
                    Dim dt As DataTable = QDescuentos.Data.Copy
                    Return dt
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects rows with Descuento_Id and the flags Descuento_Aplica_Cliente,
    ''' Descuento_Aplica_Tipo_Cliente and Descuento_Aplica_Marca_Comercial. A row flagged for both
    ''' client and client type matches none of the branches and is dropped. Example: row A is
    ''' client-only with a matching client row, row B is type-only with no matching type row, and
    ''' row C has no flags. The client stage keeps A and C. With brand 5, and A flagged for brand
    ''' with no row for brand 5, only C is returned.
    ''' </summary>
    Private Function Determina_Descuentos_Cliente(ByRef pDtDescuentos As DataTable, ByVal pEmp_Id As Integer, ByVal pCliente As TRegCliente, ByVal pMarcaComercial_Id As Int64) As Boolean
        Dim bDescuentos As Boolean = False
        Try
            ' Clone copies only the schema, so dtCliente starts empty and collects the rows that
            ' pass.
            Dim dtCliente As DataTable = pDtDescuentos.Clone
            ' One query object serves every lookup, so each use starts with Clear to drop the
            ' previous selection and filters.
            Dim QEvalua As New TQuery(_Transaccion.Conexion)
            Dim drDesc As DataRow = Nothing
            'Verificamos si hay descuentos que aplican a cliente o tipo de cliente
            For Each drDesc In pDtDescuentos.Rows
                ' A client-only discount is kept only if Descuento_Venta_Cliente has a row for
                ' this company, discount and client.
                If CBool(drDesc("Descuento_Aplica_Cliente")) And Not CBool(drDesc("Descuento_Aplica_Tipo_Cliente")) Then
                    With QEvalua
                        .Clear()
                        .Selected(New TField("A", "Cliente_Id"))
                        .From(New TFrom("Descuento_Venta_Cliente", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                        .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(drDesc("Descuento_Id")))
                        .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))


                        If .Open Then
                            If .RowCount > 0 Then 'El Cliente aplica a descuento
                                dtCliente.ImportRow(drDesc)
                            End If
                        Else
                            ' Any failed lookup aborts the whole filter; the Catch below logs it
                            ' and returns False.
                            Throw New Exception(.MSG_Error)
                        End If
                    End With

                ElseIf Not CBool(drDesc("Descuento_Aplica_Cliente")) And CBool(drDesc("Descuento_Aplica_Tipo_Cliente")) Then
                    ' A type-only discount is kept only if the customer's Tipo_Id is listed for it
                    ' in Descuento_Venta_Tipo_Cliente.
                    With QEvalua
                        .Clear()
                        .Selected(New TField("A", "Tipo_Cliente_Id"))
                        .From(New TFrom("Descuento_Venta_Tipo_Cliente", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                        .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(drDesc("Descuento_Id")))
                        .Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))


                        If .Open Then
                            If .RowCount > 0 Then 'El Cliente aplica a descuento
                                dtCliente.ImportRow(drDesc)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                ElseIf Not CBool(drDesc("Descuento_Aplica_Cliente")) And Not CBool(drDesc("Descuento_Aplica_Tipo_Cliente")) Then
                    ' Discounts restricted to neither client nor client type apply to every
                    ' customer.
                    dtCliente.ImportRow(drDesc)
                End If
            Next

            ' The brand stage runs only for a positive brand id; otherwise the client stage result
            ' is the final answer.
            If pMarcaComercial_Id > 0 Then
                Dim dtMarca As DataTable = pDtDescuentos.Clone
                ' If no discount passed the client stage, dtMarca stays empty and the caller gets
                ' an empty table.
                If dtCliente.Rows.Count > 0 Then
                    'Verificamos si hay descuentos que aplican a la marca comercial
                    For Each drDesc In dtCliente.Rows
                        ' Brand-flagged discounts need a matching row in
                        ' Descuento_Venta_Marca_Comercial; unflagged ones pass through unchanged.
                        If CBool(drDesc("Descuento_Aplica_Marca_Comercial")) Then
                            With QEvalua
                                .Clear()
                                .Selected(New TField("A", "Marca_Comercial_Id"))
                                .From(New TFrom("Descuento_Venta_Marca_Comercial", "A", True))
                                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(drDesc("Descuento_Id")))
                                .Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(pMarcaComercial_Id))
                                If .Open Then
                                    If .RowCount > 0 Then 'La marca comercial aplica a descuento
                                        dtMarca.ImportRow(drDesc)
                                    End If
                                Else
                                    Throw New Exception(.MSG_Error)
                                End If
                            End With
                        Else
                            dtMarca.ImportRow(drDesc)
                        End If
                    Next
                End If
                ' The ByRef parameter is replaced here, after all lookups succeeded, with a copy
                ' of the filtered rows.
                pDtDescuentos = dtMarca.Copy
            Else
                pDtDescuentos = dtCliente.Copy
            End If


            bDescuentos = True
        Catch ex As Exception
            ' The error is saved against this object and the method name. pDtDescuentos keeps its
            ' original rows because the assignment is never reached.
            Metodos.Save_Msg(Me, ex.Message, "Determina_Descuentos_Cliente")
            bDescuentos = False
        End Try
        Return bDescuentos
    End Function
    ''' <summary>
    ''' Applies the same client and client-type rules as the discount filter, but to coupon rows
    ''' keyed by Promocion_Cupon_Id, and has no brand stage. A row flagged for both client and
    ''' client type is dropped.
    ''' </summary>
    Private Function Determina_Cupones_Cliente(ByRef pDtDescuentos As DataTable, ByVal pEmp_Id As Integer, ByVal pCliente As TRegCliente) As Boolean
        Dim bDescuentos As Boolean = False
        Try
            Dim dtCliente As DataTable = pDtDescuentos.Clone
            Dim QEvalua As New TQuery(_Transaccion.Conexion)
            Dim drDesc As DataRow = Nothing
            'Verificamos si hay cupones que aplican a cliente o tipo de cliente
            For Each drDesc In pDtDescuentos.Rows
                ' A client-only coupon needs a row in Promocion_Cupon_Cliente for this company,
                ' coupon and client.
                If CBool(drDesc("Promocion_Aplica_Cliente")) And Not CBool(drDesc("Promocion_Aplica_Tipo_Cliente")) Then
                    With QEvalua
                        .Clear()
                        .Selected(New TField("A", "Cliente_Id"))
                        .From(New TFrom("Promocion_Cupon_Cliente", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                        .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(drDesc("Promocion_Cupon_Id")))
                        .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))


                        If .Open Then
                            If .RowCount > 0 Then 'El Cliente aplica al cupon
                                dtCliente.ImportRow(drDesc)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    End With

                ElseIf Not CBool(drDesc("Promocion_Aplica_Cliente")) And CBool(drDesc("Promocion_Aplica_Tipo_Cliente")) Then
                    ' A type-only coupon needs the customer's Tipo_Id listed in
                    ' Promocion_Cupon_Tipo_Cliente.
                    With QEvalua
                        .Clear()
                        .Selected(New TField("A", "Tipo_Cliente_Id"))
                        .From(New TFrom("Promocion_Cupon_Tipo_Cliente", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                        .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(drDesc("Promocion_Cupon_Id")))
                        .Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Tipo_Id))


                        If .Open Then
                            If .RowCount > 0 Then 'El Cliente aplica al cupon
                                dtCliente.ImportRow(drDesc)
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If
                    End With
                ElseIf Not CBool(drDesc("Promocion_Aplica_Cliente")) And Not CBool(drDesc("Promocion_Aplica_Tipo_Cliente")) Then
                    ' Coupons with neither restriction are kept for every customer.
                    dtCliente.ImportRow(drDesc)
                End If
            Next


            ' The caller's table is replaced only after every lookup succeeded.
            pDtDescuentos = dtCliente.Copy

            bDescuentos = True
        Catch ex As Exception
            ' On failure the message is logged, False is returned and the original coupon table is
            ' left untouched.
            Metodos.Save_Msg(Me, ex.Message, "Determina_Cupones_Cliente")
            bDescuentos = False
        End Try
        Return bDescuentos
    End Function

End Class
