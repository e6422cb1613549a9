' Partial class TSugerido, built on TManagerTable, holds three database routines for Sugerido
' records. Each routine composes its SQL with the TQuery, TInsert, TDelete and TUpdate builders on
' the connection of the shared _Transaccion. One rebuilds the discount lines of a single article
' and writes its cost and total discount back to the detail row, all in one transaction. Another
' checks whether a branch order still has an entry in the distribution queue. The third creates a
' new header flagged as loaded from Excel, taking its ID and purchasing centre from queries and
' the rest from _Cols. All three report failure by returning False with the message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TSugerido
    Inherits TManagerTable

    ''' <summary>
    ''' Rebuilds the Sugerido_Descuento rows of one article and supplier from the supplier's
    ''' configured discounts, then stamps the current supplier cost and the summed discount
    ''' percentage on the matching Sugerido_Detalle row. Every step runs in one transaction. Any
    ''' failed builder call is turned into an exception, so the catch rolls everything back, logs
    ''' through Save_Msg and returns False.
    ''' </summary>
    Public Function Actualizar_Descuento_Articulo_Sugerido(ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pProv_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try
            Dim Dts As DataRow
            _Transaccion.BeginTransaction()
            Dim LTotalDesc As Double = 0
            Dim LDelete As New TDelete(_Transaccion.Conexion)
            Dim LQuery As New TQuery(_Transaccion.Conexion)
            Dim LInsert As New TInsert(_Transaccion.Conexion)
            Dim LQueryCosto As New TQuery(_Transaccion.Conexion)
            Dim LUpdate As New TUpdate(_Transaccion.Conexion)

            ' Deleting the existing discount rows first makes the method repeatable. Calling it
            ' twice replaces the lines instead of duplicating them, and an article whose discounts
            ' were removed ends with no rows.
            With LDelete
                .Table = "Sugerido_Descuento"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(pSugerido_Id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            With LQuery
                ' Joins the article's supplier discounts (A) with the supplier-article link (B) on
                ' company, supplier and article, so each discount row also carries the supplier
                ' cost used for its amount.
                .Selected(New TField("A", "DefDesc_Id", "Id"))
                .Selected(New TField("A", "Detalle_Porcentaje", "Porcentaje"))
                ' The amount of each discount is the supplier's cost * porcentaje / 100.
                .Selected(New TExpOperation(New TField("B", "Prov_Costo"), OperacionExp.Mult, New TExpOperation(New TField("A", "Detalle_Porcentaje"), OperacionExp.Div, New TValue(100)), "Monto"))
                .From(New TFrom("Articulo_Prov_Descuento", "A", True))
                .From(New TFrom("Articulo_x_Proveedor", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' With no discount rows nothing is inserted and LTotalDesc stays 0, so the detail row
            ' gets Descuento 0.
            If LQuery.RowCount > 0 Then
                For Each Dts In LQuery.Data.Rows
                    ' The total adds percentages, not amounts. With a cost of 200 and discounts of
                    ' 5 and 10, the inserted amounts are 10 and 20 but Descuento is written as 15.
                    LTotalDesc += Dts("Porcentaje")
                    With LInsert
                        .Table = "Sugerido_Descuento"
                        .Into("Emp_Id", New TValue(pEmp_Id))
                        .Into("Sugerido_Id", New TValue(pSugerido_Id))
                        .Into("Prov_Id", New TValue(pProv_Id))
                        .Into("Articulo_Id", New TValue(pArticulo_Id))
                        .Into("DefDesc_Id", New TValue(Dts("Id")))
                        .Into("Detalle_Desc_Porc", New TValue(Dts("Porcentaje")))
                        .Into("Detalle_Desc_Monto", New TValue(Dts("Monto")))
                        If Not .Execute() Then
                            Throw New Exception(.MSG_Error)
                        End If
                        ' The same TInsert is reused for every row; clearing it keeps the previous
                        ' row's Into values from carrying over.
                        .Clear()
                    End With
                Next
            End If

            ' The cost is read separately so it is still available when the article has no
            ' discounts and the join above returned nothing.
            With LQueryCosto
                .Selected(New TField("A", "Prov_Costo", "Costo"))
                .From(New TFrom("Articulo_x_Proveedor", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            With LUpdate
                .Table = "Sugerido_Detalle"
                ' Only the first row is used. If the supplier-article link is missing, Rows(0)
                ' throws and the catch rolls back the deleted and inserted rows.
                .SetValue("Costo", New TValue(LQueryCosto.Data.Rows(0)("Costo")))
                .SetValue("Descuento", New TValue(LTotalDesc))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(pSugerido_Id))
                ' Sugerido_Detalle names the supplier column Proveedor_Id, unlike the Prov_Id used
                ' in the discount tables.
                .Where(New TField("Proveedor_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Actualizar_Descuento_Articulo_Sugerido")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no queued distribution exists for the given branch and order under
    ''' the company and purchasing centre from _Cols. A match in both Sugerido_Monitor_Distribucion
    ''' and Inv_Cola_SugeridoDistribuido (same company, centre, warehouse and Boleta) returns False
    ''' with _MsgError set to "COLA". Callers must check that marker to tell a pending queue from a
    ''' query error. No transaction is begun here; it only reads over _Transaccion.Conexion.
    ''' </summary>
    Public Function Consultar_Cola_Sugerido(ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long) As Boolean
        Try
            Dim LQuery As New TQuery(_Transaccion.Conexion)
            With LQuery
                .Selected(New TField("A", "Sugerido_Id"))
                .From(New TFrom("Sugerido_Monitor_Distribucion", "A", True))
                .From(New TFrom("Inv_Cola_SugeridoDistribuido", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Compras))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
                If Not .Open Then
                    Save_Msg(Me, .MSG_Error, "Consultar_Cola_Sugerido")
                    _MsgError = .MSG_Error
                    Return False
                Else
                    If .RowCount > 0 Then
                        _MsgError = "COLA"
                        Return False
                    Else
                        Return True
                    End If
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a Sugerido_Encabezado row marked as an Excel load and leaves the new ID in
    ''' _SugeridoId and the centre in _CCId. It neither begins nor commits a transaction, and its
    ''' catch only sets _MsgError without calling Save_Msg.
    ''' </summary>
    Public Function InsertEncabezadoExcel() As Boolean
        Try
            Dim Lquery As New TQuery(_Transaccion.Conexion)
            With Lquery
                ' The next ID is the company's highest Sugerido_ID plus one, with IsNull covering
                ' a company that has no headers. A maximum of 41 gives 42; no headers gives 1.
                .Selected(New TExpOperation(New TIsNull(New TMax(New TField("Sugerido_ID")), New TValue(0)), OperacionExp.Suma, New TValue(1), "Sugerido_ID"))
                .From(New TFrom("Sugerido_Encabezado", True))
                .Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                If .Open Then
                    If .RowCount > 0 Then _SugeridoId = .Data.Rows(0)("Sugerido_ID")
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Lquery = New TQuery(_Transaccion.Conexion)
            With Lquery
                ' The company's lowest CC_ID becomes the purchasing centre; if no row comes back,
                ' _CCId keeps its previous value.
                .Selected(New TMin(New TField("CC_ID"), "CC_ID"))
                .From(New TFrom("CentroCompras_Encabezado", True))
                .Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                If .Open Then
                    If .RowCount > 0 Then _CCId = .Data.Rows(0)("CC_ID")
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With


            Dim LInsert As New TInsert(_Transaccion.Conexion)

            With LInsert
                .Table = "Sugerido_Encabezado"
                .Into("Emp_ID", New TValue(_Cols.Emp_ID))
                .Into("Sugerido_ID", New TValue(_SugeridoId))
                .Into("Sugerido_Tipo", New TValue(_Cols.TipoProveedor))
                .Into("Centro_Compras", New TValue(_CCId))
                ' Consignment, rounding, totals and line count start at 0 and the state at "GU";
                ' Sugerido_Carga_Excel = 1 marks the Excel origin.
                .Into("Sugerido_Consignacion", New TValue(0))
                .Into("Sugerido_Redondeo_Dum14", New TValue(0))
                .Into("Sugerido_Total", New TValue(0))
                .Into("Sugerido_Lineas", New TValue(0))
                .Into("Sugerido_Estado", New TValue("GU"))
                .Into("Sugerido_Parametros", New TValue(_Cols.Parametros))
                .Into("Sugerido_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
                .Into("Sugerido_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
                ' The calculation user and date are filled from the Aplica values of _Cols, the
                ' same values written to the apply columns.
                .Into("Sugerido_Usuario_Calcula", New TValue(_Cols.Usuario_Aplica))
                .Into("Sugerido_Fecha_Calcula", New TValue(_Cols.Fecha_Aplica))
                .Into("Sugerido_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
                .Into("Sugerido_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
                .Into("Sugerido_Usuario_Anula", New TValue(_Cols.Usuario_Anula))
                .Into("Sugerido_Fecha_Anula", New TValue(_Cols.Fecha_Anula))
                .Into("Sugerido_Recibe_CEDI", New TValue(_Cols.CEDI_Id_Recibe))
                .Into("Sugerido_Tipo_PVD", New TValue(0))
                .Into("Sugerido_Incluye_Demanda", New TValue(0))
                .Into("Sugerido_Incluye_Pedido_Esp", New TValue(0))
                .Into("Sugerido_Carga_Excel", New TValue(1))
                If .Execute() Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
