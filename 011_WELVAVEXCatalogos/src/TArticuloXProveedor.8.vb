' Keeps per-agency copies of a supplier's article data and discounts in step with the
' article-supplier values held in _Cols. Every query runs on the shared _Transaccion connection.
' Actualizar_Agencias copies the current values to each agency of the supplier, updating rows that
' exist and inserting those that do not. Obtener_Agencias builds a one-column table of agency Ids,
' either for all of a supplier's agencies or for one given agency. Guardar_Descuento writes a
' discount percentage at supplier level and then once per agency Id in a passed table. Each method
' reports success as a Boolean and leaves the failure text in _MsgError.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXProveedor
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Variables"

#End Region

#Region "Metodos Privados"
    ''' <summary>
    ''' Copies Parte, cost, discounts, availability, packing factor, taxes, stowage, bonus and
    ''' maximum price from _Cols into Articulo_x_Proveedor_Agencia for every agency that the
    ''' supplier listing returns for _Cols.Emp_Id and _Cols.Prov_Id.
    ''' </summary>
    Private Function Actualizar_Agencias() As Boolean
        ' The result starts True and only a failed write clears it. A supplier with no agencies,
        ' or a failed listing, therefore returns True without writing anything.
        Actualizar_Agencias = True
        Dim dt As DataSet = Nothing
        Dim oAgencia As New TProveedorAgencia(_Transaccion.Conexion)
        Dim lps As New AccesoTablas.ParamFilter
        lps.Empresa = _Cols.Emp_Id
        lps.Proveedor = _Cols.Prov_Id
        lps.TipoFiltro = TParam.Full

        ' Data is read only when List succeeds. Otherwise dt stays Nothing and the nested checks
        ' below skip the whole loop.
        If oAgencia.List(lps) Then dt = oAgencia.Data
        If Not IsNothing(dt) Then
            If Not IsNothing(dt.Tables(0)) Then
                If dt.Tables(0).Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Tables(0).Rows
                        ' EstaArticuloEnAgencia decides per agency whether a row already exists,
                        ' so each agency ends up with exactly one write: an update or an insert.
                        ' dr("Id") is used as the agency key in both branches.
                        If EstaArticuloEnAgencia(CInt(dr("Id")), _Cols.Articulo_Id) Then
                            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
                            oUpdate.Table = "Articulo_x_Proveedor_Agencia"
                            oUpdate.SetValue("AxPA_Parte", New TValue(_Cols.Parte))
                            oUpdate.SetValue("AxPA_Costo", New TValue(_Cols.costo))
                            oUpdate.SetValue("AxPA_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
                            oUpdate.SetValue("AxPA_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
                            oUpdate.SetValue("AxPA_Disponible", New TValue(_Cols.Disponible))
                            oUpdate.SetValue("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            oUpdate.SetValue("AxPA_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
                            oUpdate.SetValue("AxPA_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
                            oUpdate.SetValue("AxPA_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
                            oUpdate.SetValue("AxPA_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
                            ' The update timestamp comes from the local clock at the moment each
                            ' row is written, so rows for different agencies can differ slightly.
                            oUpdate.SetValue("AxPA_Fec_Actualizacion", New TValue(Now))

                            ' The four conditions cover company, supplier, agency and article, so
                            ' the update touches only this article's row for the current agency.
                            oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            oUpdate.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            oUpdate.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(dr("Id")))
                            oUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                            ' A failure does not leave the loop. The remaining agencies are still
                            ' processed, and _MsgError ends up holding the message of the last
                            ' failed write.
                            If Not oUpdate.Execute() Then
                                Actualizar_Agencias = False
                                _MsgError = oUpdate.MSG_Error
                                Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Actualizar_Agencias")
                            End If
                        Else
                            ' The insert carries the four key columns plus the same value set the
                            ' update branch writes, so both branches leave the row in the same
                            ' state.
                            Dim oInsert As New TInsert(_Transaccion.Conexion)
                            oInsert.Table = "Articulo_x_Proveedor_Agencia"
                            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            oInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                            oInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            oInsert.Into("Agencia_Id", New TValue(dr("Id")))
                            oInsert.Into("AxPA_Parte", New TValue(_Cols.Parte))
                            oInsert.Into("AxPA_Costo", New TValue(_Cols.costo))
                            oInsert.Into("AxPA_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
                            oInsert.Into("AxPA_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
                            oInsert.Into("AxPA_Disponible", New TValue(_Cols.Disponible))
                            oInsert.Into("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
                            oInsert.Into("AxPA_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
                            oInsert.Into("AxPA_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
                            oInsert.Into("AxPA_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
                            oInsert.Into("AxPa_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
                            oInsert.Into("AxPA_Fec_Actualizacion", New TValue(Now))

                            If Not oInsert.Execute Then
                                Metodos.Save_Msg(Me, oInsert.MSG_Error, "Actualizar_Agencias")
                                _MsgError = oInsert.MSG_Error
                                Actualizar_Agencias = False
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a DataTable named Agencias with one Int32 column Id. The table is empty when nothing
    ''' is found or the lookup reports an error.
    ''' </summary>
    Private Function Obtener_Agencias(ByVal pProveedor As Integer, ByVal pAgencia As Integer) As DataTable
        Dim dt As DataSet
        Dim dttmp As New DataTable
        Dim dt2 As New DataTable
        dt2.TableName = "Agencias"
        dt2.Columns.Add("Id", Type.GetType("System.Int32"))
        Dim oProveedorAgencia As TProveedorAgencia
        Dim lps As New AccesoTablas.ParamFilter

        ' An agency of 0 means all agencies of the supplier. Any other value looks up that single
        ' agency by key.
        If pAgencia = 0 Then
            oProveedorAgencia = New TProveedorAgencia(_Transaccion.Conexion)
            lps.TipoFiltro = TParam.Reducido
            lps.Empresa = _Cols.Emp_Id
            lps.Nombre = String.Empty
            lps.Proveedor = pProveedor

            If oProveedorAgencia.List(lps) Then
                dt = oProveedorAgencia.Data
                ' A DataSet named Errores marks a failed listing. The rows are then skipped, so
                ' the caller gets an empty table and no error.
                If dt.DataSetName <> "Errores" Then
                    dttmp = dt.Tables(0)
                    For Each dr As DataRow In dttmp.Rows
                        Dim dr2 As DataRow = dt2.NewRow
                        ' The first column is copied by position, not by name, so the reduced
                        ' listing must return the agency id first.
                        dr2("Id") = dr(0)
                        dt2.Rows.Add(dr2)
                    Next
                End If
            End If
        Else
            ' The key lookup is driven by the Col values of company, supplier and agency, not by
            ' lps. It only confirms that the agency exists before its Id is returned.
            Dim oProveedorAgencia1 As New TProveedorAgencia(_Transaccion.Conexion)
            oProveedorAgencia1.Col.Emp_Id = _Cols.Emp_Id
            oProveedorAgencia1.Col.Prov_Id = pProveedor
            oProveedorAgencia1.Col.Agencia_Id = pAgencia
            lps.TipoFiltro = TParam.Reducido
            If oProveedorAgencia1.ListKey Then
                dt = oProveedorAgencia1.Data
                If dt.DataSetName <> "Errores" Then
                    dttmp = dt.Tables(0)
                    Dim dr2 As DataRow = dt2.NewRow
                    ' Only the first row's Agencia_Id is used, so at most one Id is added on this
                    ' path.
                    dr2("Id") = dt.Tables(0).Rows(0)("Agencia_Id")
                    dt2.Rows.Add(dr2)
                End If
            End If
        End If
        Return dt2
    End Function

    ''' <summary>
    ''' Writes one discount definition pDesc_id for an article, first to Articulo_Prov_Descuento and
    ''' then to Articulo_Prov_Agencia_Descuento once for every agency row in pDt. Dates are stored
    ''' as text in year/month/day form with slashes.
    ''' </summary>
    Private Function Guardar_Descuento(ByVal pEmp_id As Integer, ByVal pProv_id As Int32, ByVal pArticulo_id As String, ByVal pDesc_id As Integer, ByVal pPorDescuento As Double, ByVal pFecIni As Date, ByVal pFecFin As Date, ByVal pDt As DataTable) As Boolean
        Try
            ' When the article has an equivalent code, that code replaces pArticulo_id for every
            ' query and write below, at both supplier and agency level.
            Dim codartequi As String = Determina_Equivalente(pEmp_id, pArticulo_id)
            If Not codartequi.Equals(String.Empty) Then pArticulo_id = codartequi

            Dim oq1 As New TQuery(_Transaccion.Conexion)
            With oq1
                .Selected(New TField("Detalle_Porcentaje"))
                .From(New TFrom("Articulo_Prov_Descuento", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDesc_id))
                ' If Open fails, the supplier-level step is skipped without setting _MsgError. The
                ' agency loop still runs and the method can still return True.
                If .Open Then
                    ' The row count chooses between insert and update or delete. The key is
                    ' company, supplier, article and discount definition.
                    If .RowCount = 0 Then
                        ' With no existing row, a percentage of zero or less writes nothing. For
                        ' example, 0 with no row leaves the table unchanged.
                        If pPorDescuento > 0 Then
                            Dim oInsert As New TInsert(_Transaccion.Conexion)
                            With oInsert
                                .Table = "Articulo_Prov_Descuento"
                                .Into("Emp_Id", New TValue(pEmp_id))
                                .Into("Prov_Id", New TValue(pProv_id))
                                .Into("Articulo_Id", New TValue(pArticulo_id))
                                .Into("DefDesc_Id", New TValue(pDesc_id))
                                .Into("Detalle_Porcentaje", New TValue(pPorDescuento))
                                .Into("Detalle_Fecha_Inicial", New TValue(Format(pFecIni, "yyyy/MM/dd")))
                                .Into("Detalle_Fecha_Final", New TValue(Format(pFecFin, "yyyy/MM/dd")))
                                .Into("Detalle_Fec_Actualizacion", New TValue(Now))
                                If .Execute Then
                                    ' Clear runs only after a successful execute. The builder is
                                    ' local and not reused afterwards.
                                    .Clear()
                                Else
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        End If
                    Else
                        ' An existing row with a positive percentage is updated in place, along
                        ' with its dates and timestamp.
                        If pPorDescuento > 0 Then
                            Dim oud As New TUpdate(_Transaccion.Conexion)
                            With oud
                                .Table = "Articulo_Prov_Descuento"
                                .SetValue("Detalle_Porcentaje", New TValue(pPorDescuento))
                                .SetValue("Detalle_Fecha_Inicial", New TValue(Format(pFecIni, "yyyy/MM/dd")))
                                .SetValue("Detalle_Fecha_Final", New TValue(Format(pFecFin, "yyyy/MM/dd")))
                                .SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                                .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDesc_id))
                                If .Execute() Then
                                    .Clear()
                                Else
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        Else
                            ' A percentage of zero or less deletes the existing supplier-level
                            ' row. For example, pPorDescuento = 0 with a stored 5.5 removes that
                            ' discount.
                            Dim oDelete As New TDelete(_Transaccion.Conexion)
                            With oDelete
                                .Table = "Articulo_Prov_Descuento"
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                                .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDesc_id))
                                If .Execute Then
                                    .Clear()
                                Else
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        End If
                    End If
                End If
            End With
            ' Each row of pDt must have an ID column. DataRow lookup by name is case-insensitive,
            ' so the Id column built by Obtener_Agencias also matches.
            For Each dr2 As DataRow In pDt.Rows
                Dim oq2 As New TQuery(_Transaccion.Conexion)
                With oq2
                    .Selected(New TField("Detalle_Porcentaje"))
                    .From(New TFrom("Articulo_Prov_Agencia_Descuento", True))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                    .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(dr2("ID")))
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                    .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDesc_id))
                    If .Open Then
                        ' Unlike the supplier level, agency rows are inserted or updated whatever
                        ' the percentage. A value of 0 is stored as 0 for each agency rather than
                        ' deleted.
                        If .RowCount = 0 Then
                            Dim oInsert As New TInsert(_Transaccion.Conexion)
                            With oInsert
                                .Table = "Articulo_Prov_Agencia_Descuento"
                                .Into("Emp_Id", New TValue(pEmp_id))
                                .Into("Prov_Id", New TValue(pProv_id))
                                .Into("Agencia_Id", New TValue(dr2("ID")))
                                .Into("Articulo_Id", New TValue(pArticulo_id))
                                .Into("DefDesc_Id", New TValue(pDesc_id))
                                .Into("Detalle_Porcentaje", New TValue(pPorDescuento))
                                .Into("Detalle_Fecha_Inicial", New TValue(Format(pFecIni, "yyyy/MM/dd")))
                                .Into("Detalle_Fecha_Final", New TValue(Format(pFecFin, "yyyy/MM/dd")))
                                .Into("Detalle_Fec_Actualizacion", New TValue(Now))
                                If .Execute Then
                                    .Clear()
                                Else
                                    _MsgError = .MSG_Error
                                    ' The first failed agency write ends the method. Rows already
                                    ' written for earlier agencies and at supplier level are not
                                    ' undone here.
                                    Return False
                                End If
                            End With
                        Else
                            Dim oud As New TUpdate(_Transaccion.Conexion)
                            With oud
                                .Table = "Articulo_Prov_Agencia_Descuento"
                                .SetValue("Detalle_Porcentaje", New TValue(pPorDescuento))
                                .SetValue("Detalle_Fecha_Inicial", New TValue(Format(pFecIni, "yyyy/MM/dd")))
                                .SetValue("Detalle_Fecha_Final", New TValue(Format(pFecFin, "yyyy/MM/dd")))
                                .SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                                .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                                .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(dr2("ID")))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                                .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDesc_id))
                                If .Execute() Then
                                    .Clear()
                                Else
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        End If
                    End If
                End With
            Next
            ' True is also returned when pDt has no rows or when a query could not be opened.
            Return True
        Catch ex As Exception
            ' Any exception, including a missing ID column in pDt, is turned into a False result,
            ' and its message is kept in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
