' Copies an applied directed purchase from the Inv_Compra_Dirigida tables into a new local order,
' writing Orden_Local_Encabezado and Orden_Local_Detalle rows over the shared _Transaccion
' connection. The header method must run first, because it fills _Cols with Emp_Id, Suc_Id and a
' fresh Orden_Id, and the detail method reads those _Cols values instead of taking them as
' parameters. Both methods compute net cost as gross minus discount plus tax and convert it to
' dollars through _Moneda_Tipo_Cambio after Cargar_Moneda. On failure they log with Save_Msg, set
' _MsgError and return False; neither commits nor rolls back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenLocal
    Inherits TManagerTable
#Region "Variables"



#End Region
#Region "Propiedades"

#End Region
#Region "Metodos Privados"

    ''' <summary>
    ''' Returns True when the source query opens, even if it finds no rows and inserts nothing. If
    ''' Open fails, no Return is reached, so the function yields the Boolean default, False, without
    ''' setting _MsgError.
    ''' </summary>
    Private Function Insertar_Encabezado_Boleta_Local_Compra_Dirigida(pEmp_Id As Integer, pSuc_Id As Integer, pCd_Id As Integer) As Boolean
        Try

            ' Reads the directed purchase header that matches company, branch and directed
            ' purchase id.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Bodega_Id"))
            Query.Selected(New TField("A", "Prov_Id"))
            Query.Selected(New TField("A", "Agencia_Id"))
            Query.Selected(New TField("A", "CDirigida_Descuento_Global"))
            Query.Selected(New TField("A", "CDirigida_Observacion"))
            Query.Selected(New TField("A", "CDirigida_Costo_Bruto"))
            Query.Selected(New TField("A", "CDirigida_Descuento"))
            Query.Selected(New TField("A", "CDirigida_Impuesto"))
            Query.Selected(New TField("A", "CDirigida_Gasto"))
            Query.Selected(New TField("A", "CDirigida_Bonificacion_Monto"))
            Query.Selected(New TField("A", "CDirigida_Fecha_Aplica"))
            Query.Selected(New TField("A", "CDirigida_Usuario_Aplica"))


            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Query.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(pCd_Id))


            ' The open check guards both the loop and the final Return True, so a failed read
            ' never counts as success.
            If Query.Open Then

                If Query.Data.Rows.Count > 0 Then

                    ' Each matching header row becomes its own local order. If several rows match,
                    ' _Cols.Orden_Id keeps only the last id, and the detail method attaches all
                    ' lines to that one.
                    For Each DATO As DataRow In Query.Data.Rows

                        Dim Query_Insert As New TInsert(_Transaccion.Conexion)
                        Dim _Orden_Tipo_Cambio As New TMonedaCambio(_Transaccion.Conexion)
                        ' These _Cols assignments are shared state:
                        ' Insertar_Detalle_Boleta_Local_Compra_Dirigida later takes Emp_Id, Suc_Id
                        ' and Orden_Id from here.
                        _Cols.Emp_Id = pEmp_Id
                        _Cols.Suc_Id = pSuc_Id
                        _Cols.Bodega_Id = DATO.Item("Bodega_Id")
                        _Cols.Numero_Compra_Dirigida = pCd_Id
                        ' A new order id is requested for every header row before anything is
                        ' inserted, so the header and its detail lines share this id.
                        _Cols.Orden_Id = Me.GetNext_Identity()
                        ' Loads the exchange data into _Moneda_Tipo_Cambio, which the dollar
                        ' conversion below reads. It must run before the insert is built.
                        Me.Cargar_Moneda()


                        Query_Insert.Table = "Orden_Local_Encabezado"
                        Query_Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        Query_Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        Query_Insert.Into("Orden_Id", New TValue(_Cols.Orden_Id))
                        Query_Insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        Query_Insert.Into("Prov_Id", New TValue(DATO.Item("Prov_Id")))
                        Query_Insert.Into("Agencia_Id", New TValue(DATO.Item("Agencia_Id")))
                        Query_Insert.Into("Orden_Descuento_Global", New TValue(DATO.Item("CDirigida_Descuento_Global")))
                        Query_Insert.Into("Orden_Observacion", New TValue(DATO.Item("CDirigida_Observacion")))
                        Query_Insert.Into("Orden_Costo_Bruto", New TValue(DATO.Item("CDirigida_Costo_Bruto")))
                        Query_Insert.Into("Orden_Descuento", New TValue(DATO.Item("CDirigida_Descuento")))
                        Query_Insert.Into("Orden_Impuesto", New TValue(DATO.Item("CDirigida_Impuesto")))
                        Query_Insert.Into("Orden_Gasto", New TValue(DATO.Item("CDirigida_Gasto")))
                        Query_Insert.Into("Orden_Bonificacion_Monto", New TValue(DATO.Item("CDirigida_Bonificacion_Monto")))
                        ' Net cost leaves out Gasto and Bonificacion_Monto. For example, gross
                        ' 100, discount 10 and tax 13 give 100 - 10 + 13 = 103.
                        Query_Insert.Into("Orden_Costo_Neto", New TValue(DATO.Item("CDirigida_Costo_Bruto") - DATO.Item("CDirigida_Descuento") + DATO.Item("CDirigida_Impuesto")))
                        ' New orders start in state "GU", and the detail lines are written with
                        ' the same state.
                        Query_Insert.Into("Orden_Estado", New TValue("GU"))
                        Query_Insert.Into("Orden_Consignacion", New TValue(0))
                        ' Creation date and user come from the directed purchase's apply date and
                        ' user, not from the current clock or session.
                        Query_Insert.Into("Orden_Fecha_Crea", New TValue(DATO.Item("CDirigida_Fecha_Aplica")))
                        Query_Insert.Into("Orden_Usuario_Crea", New TValue(DATO.Item("CDirigida_Usuario_Aplica")))
                        ' Converts the same net amount from local currency to dollars, using the
                        ' company parameters and the rate in _Moneda_Tipo_Cambio.Col.Monto that
                        ' Cargar_Moneda loaded.
                        Query_Insert.Into("Orden_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, DATO.Item("CDirigida_Costo_Bruto") - DATO.Item("CDirigida_Descuento") + DATO.Item("CDirigida_Impuesto"))))
                        Query_Insert.Into("Orden_Compra_Dirigida_Id", New TValue(pCd_Id))
                        Query_Insert.Into("Orden_Tipo_Transito", New TValue(1))


                        ' The first failed insert ends the loop. Rows already inserted stay on the
                        ' connection for the transaction owner to keep or undo.
                        If Not Query_Insert.Execute Then
                            Save_Msg(Me, Query_Insert.MSG_Error, "Insertar_Encabezado_Boleta_Local_CD")
                            Me._MsgError = Query_Insert.MSG_Error
                            Return False
                        End If

                    Next
                End If
                Return True
            End If

        Catch ex As Exception
            ' Any exception while reading rows, computing amounts or inserting is logged and
            ' turned into False with _MsgError set.
            Save_Msg(Me, ex.Message, "Insertar_Encabezado")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies every line of the directed purchase into Orden_Local_Detalle under the order id left
    ''' in _Cols by the header method. Calling it before the header method would use stale or unset
    ''' _Cols values. The return rules are the same as the header method's: True on a successful
    ''' open, even with no lines.
    ''' </summary>
    Private Function Insertar_Detalle_Boleta_Local_Compra_Dirigida(pCd_Id As Integer) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.From(New TFrom("Inv_Compra_Dirigida_Detalle", "A", True))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Detalle_Id"))
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("A", "Detalle_Transito"))
            Query.Selected(New TField("A", "Detalle_Factor_Empaque"))
            Query.Selected(New TField("A", "Detalle_Cantidad"))
            Query.Selected(New TField("A", "Detalle_Sugerido"))
            Query.Selected(New TField("A", "Detalle_Bonifica"))
            Query.Selected(New TField("A", "Detalle_Factor_Unitario"))
            Query.Selected(New TField("A", "Detalle_Costo_Bruto"))
            Query.Selected(New TField("A", "Detalle_Porc_Descuento"))
            Query.Selected(New TField("A", "Detalle_Descuento"))
            Query.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            Query.Selected(New TField("A", "Detalle_Impuesto"))
            Query.Selected(New TField("A", "Detalle_Gasto"))
            Query.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            Query.Selected(New TField("A", "Detalle_Existencia"))

            ' Company and branch filters come from _Cols, not from parameters, so they match the
            ' header just inserted.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(pCd_Id))


            If Query.Open Then

                If Query.Data.Rows.Count > 0 Then

                    For Each DATO As DataRow In Query.Data.Rows

                        Dim Query_Insert As New TInsert(_Transaccion.Conexion)
                        Dim _Orden_Tipo_Cambio As New TMonedaCambio(_Transaccion.Conexion)


                        ' Called for each line so that _Moneda_Tipo_Cambio is loaded before the
                        ' conversion and the stored rate below.
                        Me.Cargar_Moneda()


                        Query_Insert.Table = "Orden_Local_Detalle"
                        Query_Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        Query_Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        Query_Insert.Into("Orden_Id", New TValue(_Cols.Orden_Id))
                        Query_Insert.Into("Detalle_Id", New TValue(DATO.Item("Detalle_Id")))
                        Query_Insert.Into("Articulo_Id", New TValue(DATO.Item("Articulo_Id")))
                        ' Line date is the local clock at insert time, unlike the header, which
                        ' copies the purchase's apply date.
                        Query_Insert.Into("Detalle_Fecha", New TValue(Now))
                        Query_Insert.Into("Detalle_Factor_Empaque", New TValue(DATO.Item("Detalle_Factor_Empaque")))
                        Query_Insert.Into("Detalle_Cantidad", New TValue(DATO.Item("Detalle_Cantidad")))
                        ' Cancelled and received quantities start at zero because nothing has been
                        ' received against the new order yet.
                        Query_Insert.Into("Detalle_Cancelado", New TValue(0))
                        Query_Insert.Into("Detalle_Recibido", New TValue(0))
                        Query_Insert.Into("Detalle_Sugerido", New TValue(DATO.Item("Detalle_Sugerido")))
                        Query_Insert.Into("Detalle_Bonifica", New TValue(DATO.Item("Detalle_Bonifica")))
                        Query_Insert.Into("Detalle_Factor_Unitario", New TValue(DATO.Item("Detalle_Factor_Unitario")))
                        Query_Insert.Into("Detalle_Costo_Bruto", New TValue(DATO.Item("Detalle_Costo_Bruto")))
                        Query_Insert.Into("Detalle_Porc_Descuento", New TValue(DATO.Item("Detalle_Porc_Descuento")))
                        Query_Insert.Into("Detalle_Descuento", New TValue(DATO.Item("Detalle_Descuento")))
                        Query_Insert.Into("Detalle_Porc_Impuesto", New TValue(DATO.Item("Detalle_Porc_Impuesto")))
                        Query_Insert.Into("Detalle_Impuesto", New TValue(DATO.Item("Detalle_Impuesto")))
                        ' Unit net cost uses the header's formula. With gross 20, discount 2 and
                        ' tax 2.34, net is 20.34.
                        Query_Insert.Into("Detalle_Costo_Neto", New TValue(DATO.Item("Detalle_Costo_Bruto") - DATO.Item("Detalle_Descuento") + DATO.Item("Detalle_Impuesto")))
                        Query_Insert.Into("Detalle_Gasto", New TValue(DATO.Item("Detalle_Gasto")))
                        Query_Insert.Into("Detalle_Bonificacion_Monto", New TValue(DATO.Item("Detalle_Bonificacion_Monto")))
                        ' Gross subtotal is unit gross times quantity. With gross 20 and quantity
                        ' 5, it is 100.
                        Query_Insert.Into("Detalle_SubTotal_Bruto", New TValue(DATO.Item("Detalle_Costo_Bruto") * DATO.Item("Detalle_Cantidad")))
                        Query_Insert.Into("Detalle_SubTotal_Neto", New TValue((DATO.Item("Detalle_Costo_Bruto") - DATO.Item("Detalle_Descuento") + DATO.Item("Detalle_Impuesto")) * DATO.Item("Detalle_Cantidad")))
                        ' Detalle_Total is the same value as Detalle_SubTotal_Neto. With net 20.34
                        ' and quantity 5, both are 101.70, and Gasto is not added.
                        Query_Insert.Into("Detalle_Total", New TValue((DATO.Item("Detalle_Costo_Bruto") - DATO.Item("Detalle_Descuento") + DATO.Item("Detalle_Impuesto")) * DATO.Item("Detalle_Cantidad")))
                        Query_Insert.Into("Detalle_Estado", New TValue("GU"))
                        Query_Insert.Into("Detalle_Existencia", New TValue(DATO.Item("Detalle_Existencia")))
                        ' The dollar value is per unit (unit net cost converted), not per line
                        ' total.
                        Query_Insert.Into("Detalle_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, DATO.Item("Detalle_Costo_Bruto") - DATO.Item("Detalle_Descuento") + DATO.Item("Detalle_Impuesto"))))
                        ' Stores the same rate used in the conversion above, so the saved rate
                        ' matches the saved dollar cost.
                        Query_Insert.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                        ' The source's Detalle_Transito is selected but not copied; every new line
                        ' gets 1.
                        Query_Insert.Into("Detalle_Transito", New TValue(1))

                        ' A failed line insert stops the remaining lines; lines inserted before it
                        ' remain on the connection.
                        If Not Query_Insert.Execute Then
                            Save_Msg(Me, Query_Insert.MSG_Error, "Inv_Compra_Dirigida_Detalle")
                            Me._MsgError = Query_Insert.MSG_Error
                            Return False
                        End If

                    Next
                End If
                Return True
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Inv_Compra_Dirigida_Detalle")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the equivalent code most recently updated for the item, or an empty string when it
    ''' has none or the query fails (the failure is logged).
    ''' </summary>
    Private Function Obtener_Equivalente(pEmp_Id As Integer, pArticulo_Id As String) As String
        Dim cQuery As New TQuery(_Transaccion.Conexion)
        ' Top 1 combined with the descending order on Articulo_Fec_Actualizacion keeps only the
        ' most recently updated equivalent row.
        cQuery.Top = 1
        cQuery.Selected(New TField("A", "Equivalente_Id"))
        cQuery.From(New TFrom("Articulo_Equivalente", "A", True))
        cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        cQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
        cQuery.OrdenBy("A", "Articulo_Fec_Actualizacion", TipoOrden.Descendente)

        ' On a failed open, only Save_Msg is called, and _MsgError is left as it was, unlike in
        ' the insert methods.
        If cQuery.Open Then


            If cQuery.Data.Rows.Count > 0 Then
                ' Only the first row is read. Ties on the update date are resolved by whatever
                ' order the query returns.
                Return CType(cQuery.Data.Rows(0)("Equivalente_Id"), String)
            Else
                Return ""
            End If


        Else
            Save_Msg(Me, cQuery.MSG_Error, "Obtener_Equivalente")
            Return ""
        End If

    End Function

#End Region
#Region "Metodos Publicos"

#End Region

End Class
