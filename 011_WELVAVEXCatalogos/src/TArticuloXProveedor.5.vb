' Writes a supplier's article links and that article's discount rows to the database, always
' through `_Transaccion.Conexion`. Asociar_Nuevo_Articulo inserts the base article–supplier row
' and then hands off to Asociar_Nuevo_Articulo_Agencia, which adds a matching row for every branch
' where the supplier is registered. Salvar_Descuentos and Salvar_Descuentos_Agencia walk the
' discount rows in `_Data.Tables(0)`. For each discount definition they insert, update or delete
' the stored row, depending on whether it already exists and whether the incoming percentage is
' positive. All keys come from the shared `_Cols` (Emp_Id, Prov_Id, Articulo_Id), so these must be
' filled before any call. Every failure is reported by a False result, with the reason left in
' `_MsgError`.
Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable

    ''' <summary>
    ''' Copies a newly linked article into Articulo_x_Proveedor_Agencia, once for each branch listed
    ''' in Proveedor_Agencia for the current company and supplier. pDrArticulo must carry the
    ''' columns Articulo, Parte, Costo and Factor. Each new branch row starts with zero financial
    ''' and commercial discounts, Disponible set to True and the current time as its update date.
    ''' </summary>
    Private Function Asociar_Nuevo_Articulo_Agencia(pDrArticulo As DataRow) As Boolean
        Try
            ' One insert builder serves every branch row, so it is cleared after each successful
            ' insert before the next branch fills it again.
            Dim locManInsert As New TInsert(_Transaccion.Conexion)
            Dim locQry As New TQuery(_Transaccion.Conexion)
            ' Builds a query for the Agencia_Id column of Proveedor_Agencia, filtered on the
            ' company and supplier held in `_Cols`.
            locQry.Selected(New TField("Agencia_Id"))
            locQry.From(New TFrom("Proveedor_Agencia", True))
            locQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            locQry.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            If locQry.Open() Then
                ' Returns True also when the supplier is in no branch; a failed lookup or insert,
                ' or an exception, makes this function return False.
                If locQry.RowCount > 0 Then
                    For Each locDr As DataRow In locQry.Data.Rows
                        'La Inserta en cada agencia que tenga al proveedor
                        locManInsert.Table = "Articulo_x_Proveedor_Agencia"
                        locManInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        locManInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                        ' Only this branch id changes from one iteration to the next; the article
                        ' data is the same for every branch.
                        locManInsert.Into("Agencia_Id", New TValue(locDr("Agencia_Id")))
                        locManInsert.Into("Articulo_Id", New TValue(pDrArticulo.Item("Articulo")))
                        locManInsert.Into("AxPA_Parte", New TValue(pDrArticulo.Item("Parte")))
                        locManInsert.Into("AxPA_Costo", New TValue(pDrArticulo.Item("Costo")))
                        locManInsert.Into("AxPA_Desc_Financiero", New TValue(0))
                        locManInsert.Into("AxPA_Desc_Comercial", New TValue(0))
                        locManInsert.Into("AxPA_Disponible", New TValue(True))
                        locManInsert.Into("AxPA_Factor_Empaque", New TValue(pDrArticulo.Item("Factor")))
                        locManInsert.Into("AxPA_Fec_Actualizacion", New TValue(Now))
                        ' The first failing insert ends the loop. Rows already inserted for
                        ' earlier branches are not removed by this method.
                        If locManInsert.Execute() Then
                            locManInsert.Clear()
                        Else
                            _MsgError = locManInsert.MSG_Error
                            Return False
                        End If
                    Next
                End If
            Else
                _MsgError = locQry.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links a new article to the current supplier. It inserts the base Articulo_x_Proveedor row,
    ''' marked as not the principal supplier and with zero discounts, and then creates the
    ''' per-branch rows. The result is True only when both steps succeed.
    ''' </summary>
    Private Function Asociar_Nuevo_Articulo(pDrArticulo As DataRow) As Boolean
        Try
            Dim locManInsert As New TInsert(_Transaccion.Conexion)
            locManInsert.Table = "Articulo_x_Proveedor"
            locManInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            locManInsert.Into("Articulo_Id", New TValue(pDrArticulo.Item("Articulo")))
            locManInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            locManInsert.Into("Prov_Parte", New TValue(pDrArticulo.Item("Parte")))
            locManInsert.Into("Prov_Principal", New TValue(False))
            locManInsert.Into("Prov_costo", New TValue(pDrArticulo.Item("Costo")))
            locManInsert.Into("Prov_Desc_Financiero", New TValue(0))
            locManInsert.Into("Prov_Desc_Comercial", New TValue(0))
            locManInsert.Into("Prov_Disponible", New TValue(True))
            locManInsert.Into("Prov_Factor_Empaque", New TValue(pDrArticulo.Item("Factor")))
            locManInsert.Into("Prov_Fec_Actualizacion", New TValue(Now))

            ' A failed base insert returns at once, so no branch rows are attempted.
            If Not locManInsert.Execute() Then
                _MsgError = locManInsert.MSG_Error
                Return False
            End If

            '--- Verifica si existe el proveedor en alguna agencia, para asociar ese articulo ---------
            Return Asociar_Nuevo_Articulo_Agencia(pDrArticulo)
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Synchronizes the article's discounts in each branch of the supplier. Unlike
    ''' Salvar_Descuentos, a failed statement does not stop the work: locRet turns False, the loops
    ''' go on, and `_MsgError` keeps the message of the last failure.
    ''' </summary>
    Private Function Salvar_Descuentos_Agencia() As Boolean
        Try
            Dim locRet As Boolean = True
            Dim locProvAgencia As New TProveedorAgencia(_Transaccion.Conexion)
            Dim locFiltro As New ParamFilter
            locFiltro.Empresa = _Cols.Emp_Id
            locFiltro.Proveedor = _Cols.Prov_Id
            locFiltro.TipoFiltro = TParam.ProveedorAgencia
            Dim locData As DataSet = Nothing
            ' If List fails, locData stays Nothing, no branch is processed and the method returns
            ' True.
            If locProvAgencia.List(locFiltro) Then
                locData = locProvAgencia.Data
            End If
            If Not IsNothing(locData) Then
                If Not IsNothing(locData.Tables(0)) Then
                    If locData.Tables(0).Rows.Count > 0 Then
                        For Each locDr As DataRow In locData.Tables(0).Rows
                            '--- Verifca si el articulo esta en esta agencia ---------------------------
                            If EstaArticuloEnAgencia(locDr("Id"), _Cols.Articulo_Id) Then
                                If Not IsNothing(_Data) Then
                                    '------ Crea y actualiza los descuentos ---------------------------
                                    Dim locPorcentaje As Double = 0
                                    ' These builders are created once per branch and reused for
                                    ' every discount row of that branch.
                                    Dim locManInsert As New TInsert(_Transaccion.Conexion)
                                    Dim locManUpdate As New TUpdate(_Transaccion.Conexion)
                                    Dim locManDelete As New TDelete(_Transaccion.Conexion)
                                    For Each locDrD As DataRow In _Data.Tables(0).Rows
                                        ' locPorcentaje receives the stored percentage only when a
                                        ' row is found. It is read only in the Else branch, where
                                        ' that call has just set it.
                                        If Not Existe_Descuento_Agencia(locDr("Id"), locDrD("DefDesc_Id"), locPorcentaje) Then
                                            ' A discount with no stored row is inserted only when
                                            ' its percentage is positive; zero or a negative value
                                            ' writes nothing.
                                            If locDrD("Porcentaje") > 0 Then
                                                'Inserta el detalle de descuento en cada agencia
                                                locManInsert.Table = "Articulo_Prov_Agencia_Descuento"
                                                locManInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                                                locManInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                                                locManInsert.Into("Agencia_Id", New TValue(locDr("Id")))
                                                locManInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                                                locManInsert.Into("DefDesc_Id", New TValue(locDrD("DefDesc_Id")))
                                                locManInsert.Into("Detalle_Porcentaje", New TValue(locDrD("Porcentaje")))
                                                locManInsert.Into("Detalle_Fecha_Inicial", New TValue(locDrD("Inicio")))
                                                locManInsert.Into("Detalle_Fecha_Final", New TValue(locDrD("Fin")))
                                                locManInsert.Into("Detalle_Fec_Actualizacion", New TValue(Now))
                                                If locManInsert.Execute() Then
                                                    locManInsert.Clear()
                                                Else
                                                    _MsgError = locManInsert.MSG_Error
                                                    locRet = False
                                                    ' The builder is also cleared after a failure, so
                                                    ' the next discount row can still be processed.
                                                    locManInsert.Clear()
                                                End If
                                            End If
                                        Else
                                            '------ El detalle existe en la agencia y se verifica si tengo que actualizarlo ---
                                            If locDrD("Porcentaje") <> locPorcentaje OrElse locDrD("Porcentaje") > 0 Then
                                                If locDrD("Porcentaje") > 0 Then
                                                    locManUpdate.Table = "Articulo_Prov_Agencia_Descuento"
                                                    locManUpdate.SetValue("Detalle_Porcentaje", New TValue(locDrD("Porcentaje")))
                                                    locManUpdate.SetValue("Detalle_Fecha_Inicial", New TValue(locDrD("Inicio")))
                                                    locManUpdate.SetValue("Detalle_Fecha_Final", New TValue(locDrD("Fin")))
                                                    locManUpdate.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                                                    ' The Where clause matches the full key (company,
                                                    ' supplier, branch, article and definition), so only
                                                    ' one discount row is affected.
                                                    locManUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                                    locManUpdate.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                                                    locManUpdate.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(locDr("Id")))
                                                    locManUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                                    locManUpdate.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(locDrD("DefDesc_Id")))
                                                    If locManUpdate.Execute() Then
                                                        locManUpdate.Clear()
                                                    Else
                                                        _MsgError = locManUpdate.MSG_Error
                                                        locRet = False
                                                        locManUpdate.Clear()
                                                    End If
                                                Else
                                                    ' A percentage that is no longer positive removes
                                                    ' the stored branch discount instead of saving a
                                                    ' zero.
                                                    locManDelete.Table = "Articulo_Prov_Agencia_Descuento"
                                                    locManDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                                    locManDelete.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                                                    locManDelete.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(locDr("Id")))
                                                    locManDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                                    locManDelete.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(locDrD("DefDesc_Id")))
                                                    If locManDelete.Execute() Then
                                                        locManDelete.Clear()
                                                    Else
                                                        _MsgError = locManDelete.MSG_Error
                                                        locRet = False
                                                        locManDelete.Clear()
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            Return locRet
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the same insert/update/delete rules to the company-level table
    ''' Articulo_Prov_Descuento, keyed by company, supplier, article and discount definition. It
    ''' stops and returns False at the first failed statement.
    ''' </summary>
    Private Function Salvar_Descuentos() As Boolean
        Try
            ' When `_Data` is Nothing, no Return statement is reached, so the function yields
            ' Boolean's default, False, without setting `_MsgError`.
            If Not IsNothing(_Data) Then
                Dim locPorcentaje As Double = 0
                Dim locManInsert As New TInsert(_Transaccion.Conexion)
                Dim locManUpdate As New TUpdate(_Transaccion.Conexion)
                Dim locManDelete As New TDelete(_Transaccion.Conexion)
                ' The same three builders are reused for every discount row and cleared after each
                ' successful statement.
                For Each locDr As DataRow In _Data.Tables(0).Rows
                    '------ Crea y actualiza los descuentos ---------------------------
                    If Not Existe_Descuento(locDr("DefDesc_Id"), locPorcentaje) Then
                        ' A positive percentage with no stored row is inserted; e.g. an incoming 0
                        ' for a new definition writes nothing.
                        If locDr("Porcentaje") > 0 Then
                            locManInsert.Table = "Articulo_Prov_Descuento"
                            locManInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            locManInsert.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            locManInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                            locManInsert.Into("DefDesc_Id", New TValue(locDr("DefDesc_Id")))
                            locManInsert.Into("Detalle_Porcentaje", New TValue(locDr("Porcentaje")))
                            locManInsert.Into("Detalle_Fecha_Inicial", New TValue(locDr("Inicio")))
                            locManInsert.Into("Detalle_Fecha_Final", New TValue(locDr("Fin")))
                            locManInsert.Into("Detalle_Fec_Actualizacion", New TValue(Now))
                            If locManInsert.Execute() Then
                                locManInsert.Clear()
                            Else
                                _MsgError = locManInsert.MSG_Error
                                Return False
                            End If
                        End If
                    Else
                        '------ El detalle existe y se verifica si tengo que actualizarlo ---
                        If locDr("Porcentaje") > 0 Then
                            locManUpdate.Table = "Articulo_Prov_Descuento"
                            locManUpdate.SetValue("Detalle_Porcentaje", New TValue(locDr("Porcentaje")))
                            locManUpdate.SetValue("Detalle_Fecha_Inicial", New TValue(locDr("Inicio")))
                            locManUpdate.SetValue("Detalle_Fecha_Final", New TValue(locDr("Fin")))
                            locManUpdate.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                            locManUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            locManUpdate.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            locManUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                            locManUpdate.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(locDr("DefDesc_Id")))
                            If locManUpdate.Execute() Then
                                locManUpdate.Clear()
                            Else
                                _MsgError = locManUpdate.MSG_Error
                                Return False
                            End If
                        Else
                            ' A stored discount whose incoming percentage is zero or negative is
                            ' deleted; e.g. stored 10 and incoming 0 removes the row.
                            locManDelete.Table = "Articulo_Prov_Descuento"
                            locManDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            locManDelete.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            locManDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                            locManDelete.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(locDr("DefDesc_Id")))
                            If locManDelete.Execute() Then
                                locManDelete.Clear()
                            Else
                                _MsgError = locManDelete.MSG_Error
                                Return False
                            End If
                        End If
                    End If
                Next
                ' Reached only after every discount row was handled without a failure.
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    'True -> Existe
    'False -> No existe
    Private Function Existe_Descuento_Agencia(pAgencia_Id As Int32, pDefDesc_Id As Int32, ByRef pPorcentaje As Double) As Boolean
        Try
            Dim locQry As New TQuery(_Transaccion.Conexion)
            locQry.Selected(New TField("Detalle_Porcentaje"))
            locQry.From(New TFrom("Articulo_Prov_Agencia_Descuento", True))
            locQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            locQry.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            locQry.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgencia_Id))
            locQry.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' The five filters form the full key of the branch discount row, so at most one match
            ' is expected.
            locQry.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDefDesc_Id))
            '-- Lo abre y verifica si existe almenos uno ------------------
            If locQry.Open() Then
                If locQry.RowCount > 0 Then
                    ' When several rows match, only the first row's percentage is taken.
                    pPorcentaje = locQry.Data.Rows(0)("Detalle_Porcentaje")
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = locQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
