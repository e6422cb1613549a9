' Recalculates the money totals on one Inv_Compra_Dirigida_Encabezado row from its lines in
' Inv_Compra_Dirigida_Detalle, then writes the five sums back. The query and the update both run
' on the _Transaccion connection and filter on the same Emp_Id, Suc_Id and CDirigida_Id from
' _Cols, so the totals land on the header of the lines they came from. Errors are logged, stored
' in _MsgError and returned as False instead of propagating.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Partial Public Class TCompraDirigida
    Inherits TManagerTable


    Private Function Actualizar_Encabezado() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Dim Sql As New TUpdate(Me._Transaccion.Conexion)

            ' Each column sums the per-unit amount times Detalle_Cantidad, with 0 as the IsNull
            ' default; lines costing 10 x 3 and 5 x 2 give Costo_Bruto 40.
            Qry.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("Detalle_Cantidad"))), New TValue(0), "Costo_Bruto"))
            Qry.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Descuento"), OperacionExp.Mult, New TField("Detalle_Cantidad"))), New TValue(0), "Descuento"))
            Qry.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Impuesto"), OperacionExp.Mult, New TField("Detalle_Cantidad"))), New TValue(0), "Impuesto"))
            Qry.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Gasto"), OperacionExp.Mult, New TField("Detalle_Cantidad"))), New TValue(0), "Gasto"))
            Qry.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Bonificacion_Monto"), OperacionExp.Mult, New TField("Detalle_Cantidad"))), New TValue(0), "Bono"))
            Qry.From(New TFrom("Inv_Compra_Dirigida_Detalle", True))
            ' These three filters must stay identical to the update's filters below, or totals
            ' would be written to a different header.
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Qry.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CDirigida_Id))

            If (Qry.Open) Then
                ' With no row returned, the header is left untouched and the method still reports
                ' success.
                If (Qry.RowCount > 0) Then
                    Sql.Table = "Inv_Compra_Dirigida_Encabezado"
                    Sql.SetValue("CDirigida_Costo_Bruto", New TValue(Qry.Data.Rows(0).Item("Costo_Bruto")))
                    Sql.SetValue("CDirigida_Descuento", New TValue(Qry.Data.Rows(0).Item("Descuento")))
                    Sql.SetValue("CDirigida_Impuesto", New TValue(Qry.Data.Rows(0).Item("Impuesto")))
                    Sql.SetValue("CDirigida_Gasto", New TValue(Qry.Data.Rows(0).Item("Gasto")))
                    Sql.SetValue("CDirigida_Bonificacion_Monto", New TValue(Qry.Data.Rows(0).Item("Bono")))
                    Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                    Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                    Sql.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CDirigida_Id))

                    ' Throwing here sends update failures through the same logging path as query
                    ' failures.
                    If Not Sql.Execute() Then Throw New Exception(Sql.MSG_Error)
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If

            Return (True)
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Actualizar_Encabezado")
            Me._MsgError = ex.Message
            Return (False)
        End Try
    End Function

End Class
