' Handles two jobs for inventory movements: it records the receipt of a movement, and it runs
' article lookups and checks against stock. Aplicar_Recibir can insert the header first. It then
' copies the header keys into _Cols, inserts the detail at the destination branch and warehouse,
' and rewrites the stored header from the in-memory row. Determina_Equivalente maps a code to its
' base article, and both consultation methods use it before calling a stored procedure whose
' result they add to _Data as "Articulos". Verificar_CantidadesAjuste appends any line that would
' leave stock negative to _dtExistenciasNegativas. Most failures come back as False, with the
' message passed to Save_Msg and, in most paths, kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros


Partial Public Class TMovimiento
    Inherits WELVAVEX.AccesoTablas.TManagerTable



    ''' <summary>
    ''' The steps run in a fixed order: an optional header insert, then the detail insert, then the
    ''' header update. If any step fails, the method stops and returns False, and nothing later
    ''' runs.
    ''' </summary>
    Public Function Aplicar_Recibir(pEsNuevo As Boolean) As Boolean

        Try

            If pEsNuevo = True Then
                If Insertar_Encabezado() = False Then
                    Return False
                End If
            End If

            ' The whole method works only on the first header row. If the Encabezado table has no
            ' rows, Rows(0) throws, and the Catch block turns that into False with the exception
            ' message, not "No hay Encabezado".
            If Not IsNothing(_Data.Tables("Encabezado").Rows(0)) Then
                With _Data.Tables("Encabezado").Rows(0)
                    ' These four keys are stored in _Cols so the WHERE clause of the final update
                    ' can find the same header row the in-memory data describes.
                    _Cols.Emp_Id = .Item("Emp_Id")
                    _Cols.Suc_Id = .Item("Suc_Id")
                    _Cols.Bodega_Id = .Item("Bodega_Id")
                    _Cols.Mov_Id = .Item("Mov_Id")
                    _Cols.Tipo_Ajuste = .Item("Mov_Tipo_Ajuste")
                    _Cols.Tipo_Id = .Item("Tipo_Id")

                    Cargar_Moneda()

                    ' Only the exact text "SI" turns cost-per-branch on. Any other value, such as
                    ' "si" or "NO", gives False.
                    Dim Costo_X_Sucursal As Boolean = IIf(New WELVAVEX.Parametros.TParametrosEmpresa(_Transaccion.Conexion).ParametroValor(_Cols.Emp_Id, "Costo_X_Sucursal") = "SI", True, False)

                    ' The detail is applied at the header's destination branch and warehouse. If
                    ' this insert returns False, the method returns False without updating the
                    ' header and without setting _MsgError here.
                    If Insertar_Detalle_Aplicado_Recibido(.Item("Suc_Destino"), .Item("Bodega_Destino"), Costo_X_Sucursal) = True Then
                        ' Every listed header column is overwritten with its current in-memory
                        ' value. The four key columns are used only in the WHERE clause and are
                        ' not set.
                        Dim SqlUp As New TUpdate(_Transaccion.Conexion)
                        SqlUp.Table = "Mov_Inventario_Encabezado"
                        SqlUp.SetValue("Tipo_Id", New TValue(.Item("Tipo_Id")))
                        SqlUp.SetValue("Usuario_Id", New TValue(.Item("Usuario_Id")))
                        SqlUp.SetValue("Suc_Destino", New TValue(.Item("Suc_Destino")))
                        SqlUp.SetValue("Bodega_Destino", New TValue(.Item("Bodega_Destino")))
                        SqlUp.SetValue("Mov_Tipo_Ajuste", New TValue(.Item("Mov_Tipo_Ajuste")))
                        SqlUp.SetValue("Mov_Fecha", New TValue(.Item("Mov_Fecha")))
                        SqlUp.SetValue("Mov_Fecha_Aplicado", New TValue(.Item("Mov_Fecha_Aplicado")))
                        SqlUp.SetValue("Mov_Subtotal", New TValue(.Item("Mov_Subtotal")))
                        SqlUp.SetValue("Mov_Total", New TValue(.Item("Mov_Total")))
                        SqlUp.SetValue("Mov_Precio_Total", New TValue(.Item("Mov_Precio_Total")))
                        SqlUp.SetValue("Mov_Comentario", New TValue(.Item("Mov_Comentario")))
                        SqlUp.SetValue("Mov_Fecha_Recibido", New TValue(.Item("Mov_Fecha_Recibido")))
                        SqlUp.SetValue("Mov_Estado", New TValue(.Item("Mov_Estado")))

                        SqlUp.SetValue("Mov_Usuario_Recibe", New TValue(.Item("Mov_Usuario_Recibe")))
                        SqlUp.SetValue("Mov_Utilizado", New TValue(.Item("Mov_Utilizado")))
                        SqlUp.SetValue("Mov_Interbodega", New TValue(.Item("Mov_Interbodega")))
                        SqlUp.SetValue("Mov_Aplicar_Consignacion", New TValue(.Item("Mov_Aplicar_Consignacion")))
                        SqlUp.SetValue("Mov_Usuario_Aplica", New TValue(.Item("Mov_Usuario_Aplica")))

                        SqlUp.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                        SqlUp.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                        SqlUp.Where(New TField("Bodega_Id"), OperadoresFiltros.igual, New TValue(_Cols.Bodega_Id))
                        SqlUp.Where(New TField("Mov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Mov_Id))

                        ' A successful header update is the only path that returns True.
                        If SqlUp.Execute = True Then
                            Return True
                        Else
                            ' The update's own error message is logged and kept, so the caller
                            ' sees why the header could not be saved.
                            Save_Msg(Me, SqlUp.MSG_Error, "Aplicar_Recibir")
                            _MsgError = SqlUp.MSG_Error
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End With

            Else
                Save_Msg(Me, "No hay Encabezado", "Aplicar_Recibir")
                _MsgError = "No hay Encabezado"
                Return False
            End If

        Catch ex As Exception
            ' The exception source, not the method name, is passed to Save_Msg as the location.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lookup order is first Articulo_Equivalente, then Dum14, then the input itself. For example,
    ''' if "X" appears as an Equivalente_Id, its Articulo_Id is returned. Otherwise, if "X" appears
    ''' as a Dum_Id, that row's Articulo_Id is returned. Otherwise "X" comes back unchanged. Query
    ''' errors and exceptions also return the input, so the caller can tell a failure apart only
    ''' through _MsgError.
    ''' </summary>
    Public Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            ' Buscar Equivalente
            Sql.Selected(New TField("A", "Articulo_Id"))
            Sql.From(New TFrom("Articulo_Equivalente", "A", True))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_id))
            Sql.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.igual, New TValue(pArt_id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' If more than one equivalent row matches, only the first returned row is
                    ' used.
                    Return (Sql.Data.Rows(0).Item("Articulo_Id"))
                Else
                    ' The query object is reset so it can be reused for the second lookup against
                    ' Dum14.
                    Sql.Clear()
                    'Buscar si pArt_id es un Dum
                    Sql.Selected(New TField("A", "Articulo_Id"))
                    Sql.From(New TFrom("Dum14", "A", True))
                    Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_id))
                    Sql.Where(New TField("A", "Dum_Id"), OperadoresFiltros.igual, New TValue(pArt_id))

                    If Sql.Open Then
                        If Sql.RowCount > 0 Then
                            Return (Sql.Data.Rows(0).Item("Articulo_Id"))
                        Else
                            Return pArt_id
                        End If
                    Else
                        Save_Msg(Me, Sql.MSG_Error, "Determina_Equivalente")
                        _MsgError = Sql.MSG_Error
                        ' A failed second query still returns the original code, so callers carry
                        ' on with it.
                        Return pArt_id
                    End If
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "Determina_Equivalente")
                _MsgError = Sql.MSG_Error
                Return pArt_id
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try

    End Function

    ''' <summary>
    ''' The article code is resolved to its base article and must exist before the stored procedure
    ''' runs. On success, the result set is added to _Data under the name "Articulos".
    ''' </summary>
    Public Function ConsultaMovimientos(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim mRet As Boolean = False
            Dim artic_c As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

            artic_c.Col.Emp_Id = pParam.Empresa
            ' An equivalent or Dum code is replaced here, so both the existence check and the
            ' stored procedure use the base article.
            artic_c.Col.Articulo_Id = Determina_Equivalente(pParam.Empresa, pParam.Articulo)

            ' If ListKey fails, the method returns straight away with "Articulo no Existe", and
            ' _Data is left untouched.
            If artic_c.ListKey = True Then
                ' Both bounds are cut back to midnight. A start value of 15:30 becomes 00:00 of
                ' the same day, so only the calendar day is passed on. The new values are also
                ' written back into pParam.
                pParam.FechaDesde = New DateTime(pParam.FechaDesde.Year, pParam.FechaDesde.Month, pParam.FechaDesde.Day)
                pParam.FechaHasta = New DateTime(pParam.FechaHasta.Year, pParam.FechaHasta.Month, pParam.FechaHasta.Day)

                Dim sql As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

                sql.ResultData = True
                sql.SpName = "Inv_Consulta_Movimiento_Inventario"

                ' Seven parameters are added in sequence. The branch and the resolved article are
                ' each passed twice, and this order is what the procedure receives.
                sql.Param(New TValue(pParam.Empresa), TTipoParamSP.INPUT)
                sql.Param(New TValue(pParam.Sucursal), TTipoParamSP.INPUT)
                sql.Param(New TValue(pParam.Sucursal), TTipoParamSP.INPUT)
                sql.Param(New TValue(pParam.FechaDesde), TTipoParamSP.INPUT)
                sql.Param(New TValue(pParam.FechaHasta), TTipoParamSP.INPUT)
                sql.Param(New TValue(artic_c.Col.Articulo_Id), TTipoParamSP.INPUT)
                sql.Param(New TValue(artic_c.Col.Articulo_Id), TTipoParamSP.INPUT)

                If sql.Execute = False Then
                    Save_Msg(Me, sql.MSG_Error, "ConsultaMovimientos")
                    _MsgError = sql.MSG_Error
                    mRet = False
                Else
                    ' Clear() is called before the result table is renamed and added, so callers
                    ' read the outcome from the table named "Articulos".
                    Clear()
                    sql.Data.TableName = "Articulos"
                    _Data.Tables.Add(sql.Data)
                    mRet = True
                End If
            Else
                Save_Msg(Me, "Articulo no Existe", "ConsultaMovimientos")
                _MsgError = "Articulo no Existe!"
                Return False
            End If

            Return mRet
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same resolve, check and execute pattern as ConsultaMovimientos, with no date
    ''' handling. The procedure gets the company, the resolved article and the lot number.
    ''' </summary>
    Public Function ConsultaTrazabilidad(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim mRet As Boolean = False
            Dim artic_c As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)

            artic_c.Col.Emp_Id = pParam.Empresa
            artic_c.Col.Articulo_Id = Determina_Equivalente(pParam.Empresa, pParam.Articulo)

            If artic_c.ListKey = True Then

                Dim sql As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

                sql.ResultData = True
                sql.SpName = "P_Consulta_Inv_Cola_Existencias_Lote"

                sql.Param(New TValue(pParam.Empresa), TTipoParamSP.INPUT)
                sql.Param(New TValue(artic_c.Col.Articulo_Id), TTipoParamSP.INPUT)
                sql.Param(New TValue(pParam.LoteNumero), TTipoParamSP.INPUT)

                If sql.Execute = False Then
                    Save_Msg(Me, sql.MSG_Error, "ConsultaTrazabilidad")
                    _MsgError = sql.MSG_Error
                    mRet = False
                Else
                    ' The result goes into the same "Articulos" table name that
                    ' ConsultaMovimientos uses.
                    Clear()
                    sql.Data.TableName = "Articulos"
                    _Data.Tables.Add(sql.Data)
                    mRet = True
                End If
            Else
                Save_Msg(Me, "Articulo no Existe", "ConsultaTrazabilidad")
                _MsgError = "Articulo no Existe!"
                Return False
            End If

            Return mRet
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each adjustment line is checked one query at a time. A line is recorded when available stock
    ''' minus the absolute adjusted quantity is below zero.
    ''' </summary>
    Function Verificar_CantidadesAjuste(dsAjuste As DataSet) As Boolean
        'Esta funcion validara si el articulo ajustado no llegara a ser negativo
        Dim sqlExistencia As New TQuery(_Transaccion.Conexion)

        ' Available stock is defined as existence minus committed. This aliased form is a select
        ' column, and the unaliased copy below is used inside the filter expression.
        Dim Existencia_Actual As New TExpOperation(New TField("A", "AxB_Existencia"), OperacionExp.Resta, New TField("A", "AxB_Comprometido"), "Existencia_Actual")
        Dim Existencia_Desc As New TExpOperation(New TField("A", "AxB_Existencia"), OperacionExp.Resta, New TField("A", "AxB_Comprometido"))

        For Each fila As DataRow In dsAjuste.Tables("Detalle").Rows
            ' The absolute value means a line subtracts its quantity whatever its sign. For
            ' example, existence 10, committed 3 and quantity -9 give 7 - 9 = -2, which is below
            ' 0, so the line is recorded.
            Dim ExistInit As New TExpOperation(Existencia_Desc, OperacionExp.Resta, New TAbs(New TValue(fila("Detalle_Cantidad"))))

            With sqlExistencia
                ' The header keys are copied into _Cols on every pass. The values are the same
                ' each time because they always come from the first header row.
                _Cols.Emp_Id = dsAjuste.Tables("Encabezado").Rows(0).Item("Emp_Id")
                _Cols.Suc_Id = dsAjuste.Tables("Encabezado").Rows(0).Item("Suc_Id")
                _Cols.Bodega_Id = dsAjuste.Tables("Encabezado").Rows(0).Item("Bodega_Id")
                _Cols.Mov_Id = dsAjuste.Tables("Encabezado").Rows(0).Item("Mov_Id")

                .Selected(New TField("I", "Emp_Id"))
                .Selected(New TField("I", "Suc_Id"))
                .Selected(New TField("I", "Bodega_Id"))
                .Selected(New TField("I", "Mov_Id"))
                .Selected(New TField("I", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(Existencia_Actual)
                .Selected(New TField("I", "Detalle_Cantidad", "Cantidad_Ajuste"))

                ' The three tables are joined through the equalities below. The movement detail is
                ' matched to its article-by-warehouse stock row and to the article row for its
                ' name.
                .From(New TFrom("Mov_Inventario_Detalle", "I", True))
                .From(New TFrom("Articulo_x_Bodega", "A", True))
                .From(New TFrom("Articulo", "B", True))

                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("I", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("I", "Bodega_Id"), OperadoresFiltros.igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("I", "Mov_Id"), OperadoresFiltros.igual, New TValue(_Cols.Mov_Id))
                .Where(New TField("I", "Articulo_Id"), OperadoresFiltros.igual, New TValue(fila("Articulo_Id")))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("I", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TField("I", "Suc_Id"))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.igual, New TField("I", "Bodega_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("I", "Articulo_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("I", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.igual, New TField("I", "Articulo_Id"))
                ' The query returns a row only when the adjusted line would push available stock
                ' below zero.
                .Where(ExistInit, OperadoresFiltros.Menor, New TValue(0))

                If .Open = True Then
                    If .Data.Rows.Count > 0 Then
                        ' Only the first matching row is copied. This method only appends to
                        ' _dtExistenciasNegativas and never empties it, so rows can build up
                        ' across calls.
                        Dim fFila As DataRow = _dtExistenciasNegativas.NewRow
                        fFila.Item("Emp_Id") = .Data.Rows(0).Item("Emp_Id")
                        fFila.Item("Suc_Id") = .Data.Rows(0).Item("Suc_Id")
                        fFila.Item("Bodega_Id") = .Data.Rows(0).Item("Bodega_Id")
                        fFila.Item("Mov_Id") = .Data.Rows(0).Item("Mov_Id")
                        fFila.Item("Articulo_Id") = .Data.Rows(0).Item("Articulo_Id")
                        fFila.Item("Articulo_Nombre") = .Data.Rows(0).Item("Articulo_Nombre")
                        fFila.Item("Existencia_Actual") = .Data.Rows(0).Item("Existencia_Actual")
                        fFila.Item("Cantidad_Ajuste") = .Data.Rows(0).Item("Cantidad_Ajuste")

                        _dtExistenciasNegativas.Rows.Add(fFila)

                        fFila = Nothing
                    End If
                Else
                    ' A failed query ends the check at once with False. Rows already added stay in
                    ' the table, and _MsgError is not set on this path.
                    Save_Msg(Me, .MSG_Error, "Verificar_CantidadesNegativas")
                    Return False
                End If

                ' The query is reset so the next detail line starts a new select, join and filter.
                .Clear()
            End With
        Next

        ' True means every line was checked, not that none went negative. Callers must look at
        ' _dtExistenciasNegativas for offending lines.
        Return True
    End Function


End Class
