' Recalculates the branch selling prices and margins for the articles listed in a temporary table
' that the caller supplies, all inside one transaction. The temporary table first gets each row's
' summed sale-tax percentage. Next, the six prices are set by removing that tax from the entered
' values. The margins are then recomputed from those new prices against current cost. Last, the
' results are copied to child articles flagged to inherit price. Each step is a separate UPDATE
' run in order on the transaction's connection, because later steps read columns written by
' earlier ones.
Imports WELVAVEX.AccesoDatos

Partial Public Class TArticuloXSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region " Metodos Privados "

    ''' <summary>
    ''' Precondition: pTablaTemporal must already hold Emp_Id, Suc_Id, Articulo_Id, Porc_Impuesto,
    ''' Valor1..Valor6, Precio1_Ant..Precio6_Ant and Margen1_Ant..Margen6_Ant. Returns True after
    ''' commit, or False with the error stored in _MsgError.
    ''' </summary>
    Private Function Utilizar_Formula_PrecioFijo(ByVal pTablaTemporal As String) As Boolean
        Try

            ' Every update below uses this transaction's connection, so all steps commit together
            ' or are rolled back together in the Catch.
            Me._Transaccion.BeginTransaction()

            Dim _Join_Impuesto As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "ISU", True)
            With _Join_Impuesto
                .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("ISU", "Emp_Id"))
                .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("ISU", "Suc_Id"))
                ' Only branch taxes flagged as applying to sales are joined. Being a LEFT join, a
                ' temp row with no such tax still appears, with null tax columns.
                .Where(New TField("ISU", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' LEFT join, so a missing per-article tax row drops nothing from the result.
            Dim _Join_Imp_Art As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "IA", True)
            With _Join_Imp_Art
                .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("IA", "Emp_Id"))
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("IA", "Articulo_Id"))
                .Where(New TField("ISU", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("IA", "Impuesto_Id"))
            End With

            ' Derived table giving one tax percentage per company, branch and article, joined back
            ' to the temp table as IMP.
            Dim _Q_Temp_Estructura_Porc_Imp As New TQuery(Me._Transaccion.Conexion)
            With _Q_Temp_Estructura_Porc_Imp
                .Selected(New TField("TMP", "Emp_Id"))
                .Selected(New TField("TMP", "Suc_Id"))
                .Selected(New TField("TMP", "Articulo_Id"))
                ' Null percentages count as 0.0, so an article with no matching tax ends with 0
                ' and the later divisions by (1 + 0/100) leave prices unchanged.
                .Selected(New TSum(New TIsNull(New TField("ISU", "Impuesto_Porcentaje"), New TValue(0.0)), "Impuesto_Porcentaje"))

                .From(New TFrom(pTablaTemporal, "TMP", True))
                .From(_Join_Impuesto)
                .From(_Join_Imp_Art)
            End With

            ' LEFT join on the three key columns, so every temp row keeps its place even when the
            ' derived table has no match for it.
            Dim _Join_Temp As New TJoin(TTipoJoin.Left, _Q_Temp_Estructura_Porc_Imp, "IMP")
            With _Join_Temp
                .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("IMP", "Emp_Id"))
                .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("IMP", "Suc_Id"))
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("IMP", "Articulo_Id"))
            End With

            ' Written back into the temporary table so the later UPDATE statements can read
            ' TMP.Porc_Impuesto directly instead of repeating the tax join.
            Dim _Update_Temp As New TUpdate(Me._Transaccion.Conexion)
            With _Update_Temp
                .Table = pTablaTemporal
                .SetValue("Porc_Impuesto", New TField("IMP", "Impuesto_Porcentaje"))
                .From(New TFrom(pTablaTemporal, "TMP", True))
                .From(_Join_Temp)
                ' Porc_Impuesto is written for every row, because the price steps for prices 1 to 6
                ' and the margin step all read that value.
                If Not .Execute() Then Throw New Exception(.MSG_Error)
            End With

            Dim _Case_Precio1 As New TCase(New TField, New TField("TMP", "Precio1_Ant"))
            ' A non-zero Valor1 is treated as tax-inclusive and divided back to a net price; a
            ' zero Valor1 keeps Precio1_Ant. Example: Valor1 = 121 with Porc_Impuesto = 21 gives
            ' Round(121 / 1.21, 4) = 100. Cases 2 to 6 follow the same pattern for their own
            ' columns.
            _Case_Precio1.AddWhen(New TField("TMP", "Valor1"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor1 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            Dim _Case_Precio2 As New TCase(New TField, New TField("TMP", "Precio2_Ant"))
            _Case_Precio2.AddWhen(New TField("TMP", "Valor2"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor2 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            Dim _Case_Precio3 As New TCase(New TField, New TField("TMP", "Precio3_Ant"))
            _Case_Precio3.AddWhen(New TField("TMP", "Valor3"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor3 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            Dim _Case_Precio4 As New TCase(New TField, New TField("TMP", "Precio4_Ant"))
            _Case_Precio4.AddWhen(New TField("TMP", "Valor4"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor4 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            Dim _Case_Precio5 As New TCase(New TField, New TField("TMP", "Precio5_Ant"))
            _Case_Precio5.AddWhen(New TField("TMP", "Valor5"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor5 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            Dim _Case_Precio6 As New TCase(New TField, New TField("TMP", "Precio6_Ant"))
            _Case_Precio6.AddWhen(New TField("TMP", "Valor6"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((TMP.Valor6 / (1 + (TMP.Porc_Impuesto / 100))), 4)"))

            ' Joins the branch table to the temp rows on company, branch and article. It is reused
            ' by the margin update.
            Dim _Join_Imp_Art_2 As New TJoin(TTipoJoin.Left, pTablaTemporal, "TMP", True)
            With _Join_Imp_Art_2
                .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMP", "Emp_Id"))
                .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("TMP", "Suc_Id"))
                .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
            End With

            Dim _Update_AxS As New TUpdate(Me._Transaccion.Conexion)
            With _Update_AxS
                .Table = "Articulo_x_Sucursal"
                .SetValue("AxS_Precio1", _Case_Precio1)
                .SetValue("AxS_Precio2", _Case_Precio2)
                .SetValue("AxS_Precio3", _Case_Precio3)
                .SetValue("AxS_Precio4", _Case_Precio4)
                .SetValue("AxS_Precio5", _Case_Precio5)
                .SetValue("AxS_Precio6", _Case_Precio6)

                ' Every updated row is stamped with the instance's _Formula value in
                ' AxS_Precio_Fijo and with the server's current time.
                .SetValue("AxS_Precio_Fijo", New TValue(_Formula))
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()"))

                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(_Join_Imp_Art_2)
                ' Requiring TMP.Articulo_Id to equal the branch row's article discards unmatched
                ' LEFT-join rows, so only articles present in the temp table are touched.
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Dim _Case_Margen1 As New TCase(New TField, New TField("TMP", "Margen1_Ant"))
            ' Margin = Round(((price / (1 + tax/100)) / cost - 1) * 100, 4), reading the price
            ' just written above. Example with tax 0: Precio1 = 100 and cost 80 give (100 / 80 -
            ' 1) * 100 = 25. A zero cost keeps Margen1_Ant instead of dividing by zero.
            _Case_Margen1.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio1 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))

            Dim _Case_Margen2 As New TCase(New TField, New TField("TMP", "Margen2_Ant"))
            _Case_Margen2.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio2 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))

            Dim _Case_Margen3 As New TCase(New TField, New TField("TMP", "Margen3_Ant"))
            _Case_Margen3.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio3 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))

            Dim _Case_Margen4 As New TCase(New TField, New TField("TMP", "Margen4_Ant"))
            _Case_Margen4.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio4 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))

            Dim _Case_Margen5 As New TCase(New TField, New TField("TMP", "Margen5_Ant"))
            _Case_Margen5.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio5 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))


            Dim _Case_Margen6 As New TCase(New TField, New TField("TMP", "Margen6_Ant"))
            _Case_Margen6.AddWhen(New TField("AxS", "AxS_Costo_Actual"), OperadoresFiltros.Diferente, New TValue(0), New TField("", "Round((((AxS.AxS_Precio6 / (1 + (TMP.Porc_Impuesto / 100))) / AXS.AxS_Costo_Actual) - 1) * 100, 4)"))

            ' Kept as a separate statement after the price update. Within a single UPDATE, the
            ' AxS_Precio columns on the right side would still hold their old values.
            Dim _Update_Margenes As New TUpdate(Me._Transaccion.Conexion)
            With _Update_Margenes
                .Table = "Articulo_x_Sucursal"

                .SetValue("AxS_Margen1", _Case_Margen1)
                .SetValue("AxS_Margen2", _Case_Margen2)
                .SetValue("AxS_Margen3", _Case_Margen3)
                .SetValue("AxS_Margen4", _Case_Margen4)
                .SetValue("AxS_Margen5", _Case_Margen5)
                .SetValue("AxS_Margen6", _Case_Margen6)

                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(_Join_Imp_Art_2)
                ' The same filter as the price update, so margins change only for the branch rows
                ' whose prices were just set.
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' -- Actualizo a todos los articulos hijos heredados sus precios y margenes 
            Dim _Case_Factor As New TCase(New TField("A", "Articulo_Factor_Unitario"), New TField("A", "Articulo_Factor_Unitario"), "Factor_Unitario")
            With _Case_Factor
                ' A unit factor of 0 is replaced by 1. A zero factor therefore copies the parent
                ' price unchanged instead of dividing by zero. Any other factor is used as is.
                .AddWhen(New TValue(0), New TValue(1))
            End With

            ' Starts from the Articulo table. Parents missing from the temp table get null TMP
            ' keys here, so they match no branch row in the final update.
            Dim _Join_Articulo As New TJoin(TTipoJoin.Left, pTablaTemporal, "TMP", True)
            With _Join_Articulo
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMP", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
            End With
            ' Links each parent to the article named in its Articulo_Codigo_Hijo column. Only this
            ' single parent-to-child level is covered in this pass.
            Dim _Join_Articulo_Hijos As New TJoin(TTipoJoin.Left, "Articulo", "AH", True)
            With _Join_Articulo_Hijos
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AH", "Emp_Id"))
                .Where(New TField("A", "Articulo_Codigo_Hijo"), OperadoresFiltros.Igual, New TField("AH", "Articulo_Id"))
            End With
            Dim _Join_AXS As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "AxS", True)
            With _Join_AXS
                .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
                .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            End With
            ' One row per parent and inheriting child, carrying the parent's freshly updated
            ' branch margins, fixed-price value and prices for that temp row's company and branch.
            Dim _Q_Pre_Art_Hijos As New TQuery(Me._Transaccion.Conexion)
            With _Q_Pre_Art_Hijos
                .Selected(New TField("TMP", "Emp_Id"))
                .Selected(New TField("TMP", "Suc_Id"))
                .Selected(New TField("AxS", "AxS_Precio_Fijo"))
                .Selected(New TField("AH", "Articulo_Id", "Articulo_Hijo"))
                .Selected(New TField("AxS", "AxS_Margen1"))
                .Selected(New TField("AxS", "AxS_Margen2"))
                .Selected(New TField("AxS", "AxS_Margen3"))
                .Selected(New TField("AxS", "AxS_Margen4"))
                .Selected(New TField("AxS", "AxS_Margen5"))
                .Selected(New TField("AxS", "AxS_Margen6"))
                ' The child's price is the parent's price divided by the parent's unit factor.
                ' Example: a parent price of 120 with factor 12 gives a child price of 10.
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio1"), OperacionExp.Div, _Case_Factor, "Precio1"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio2"), OperacionExp.Div, _Case_Factor, "Precio2"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio3"), OperacionExp.Div, _Case_Factor, "Precio3"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio4"), OperacionExp.Div, _Case_Factor, "Precio4"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio5"), OperacionExp.Div, _Case_Factor, "Precio5"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio6"), OperacionExp.Div, _Case_Factor, "Precio6"))

                .From(New TFrom("Articulo", "A", True))
                .From(_Join_Articulo)
                .From(_Join_Articulo_Hijos)
                .From(_Join_AXS)
                ' Filtering on the child's flag in WHERE turns the child LEFT join into a match
                ' requirement, so children that do not inherit price are left out.
                .Where(New TField("AH", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' Matches each derived row to the child's own branch row by company, branch and child
            ' article id.
            Dim _Join_TempAux As New TJoin(TTipoJoin.Left, _Q_Pre_Art_Hijos, "TMPAux")
            With _Join_TempAux
                .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Emp_Id"))
                .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Suc_Id"))
                .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Articulo_Hijo"))
            End With
            Dim _Update_Hijos As New TUpdate(Me._Transaccion.Conexion)
            With _Update_Hijos
                .Table = "Articulo_x_Sucursal"

                ' Margins are copied from the parent unchanged, while prices are the divided
                ' values.
                .SetValue("AxS_Margen1", New TField("TMPAux", "AxS_Margen1"))
                .SetValue("AxS_Margen2", New TField("TMPAux", "AxS_Margen2"))
                .SetValue("AxS_Margen3", New TField("TMPAux", "AxS_Margen3"))
                .SetValue("AxS_Margen4", New TField("TMPAux", "AxS_Margen4"))
                .SetValue("AxS_Margen5", New TField("TMPAux", "AxS_Margen5"))
                .SetValue("AxS_Margen6", New TField("TMPAux", "AxS_Margen6"))

                .SetValue("AxS_Precio1", New TField("TMPAux", "Precio1"))
                .SetValue("AxS_Precio2", New TField("TMPAux", "Precio2"))
                .SetValue("AxS_Precio3", New TField("TMPAux", "Precio3"))
                .SetValue("AxS_Precio4", New TField("TMPAux", "Precio4"))
                .SetValue("AxS_Precio5", New TField("TMPAux", "Precio5"))
                .SetValue("AxS_Precio6", New TField("TMPAux", "Precio6"))

                .SetValue("AxS_Precio_Fijo", New TField("TMPAux", "AxS_Precio_Fijo"))
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()"))

                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(_Join_TempAux)
                ' Limits the update to child branch rows that found a parent row in the derived
                ' table. Other branch rows keep their values.
                .Where(New TField("TMPAux", "Articulo_Hijo"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            ' Reached only when all four UPDATE statements succeeded. Any failed Execute throws
            ' before this point.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Undoes every update made so far, including the Porc_Impuesto column written to the
            ' temporary table.
            Me._Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' The message is stored on the instance so callers can read why the method returned
            ' False.
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function
#End Region

End Class
