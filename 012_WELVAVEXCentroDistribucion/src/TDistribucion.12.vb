' Builds and runs the database reads and updates for a distribution between a distribution center
' and its branches. All of it runs on the shared _Transaccion.Conexion connection. Some members
' take their filters from a ParamFilter argument, others from the _Cols key values. The functions
' return suggested quantities from a stored procedure, a distribution header, and the article and
' branch tables used for a spreadsheet, and they set a local ticket's state. None of them throw to
' the caller: on error each writes the message to _MsgError, logs it through Save_Msg, and returns
' Nothing or False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TDistribucion
    Inherits TManagerTable

    ''' <summary>
    ''' Looks up the calculation id on the historical exterior ticket header for the given company,
    ''' branch, warehouse and ticket, then runs the distribution calculation procedure with it. The
    ''' id is also handed back through pCalculo_Id.
    ''' </summary>
    Private Function Cargar_Sugerido_BoletaExtHist(pParam As ParamFilter, ByRef pCalculo_Id As Integer) As DataTable
        Try
            Dim mSQL As New TQuery(_Transaccion.Conexion)

            mSQL.Clear()
            mSQL.Selected(New TField("A", "Calculo_Id"))
            mSQL.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            mSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            mSQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            mSQL.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            mSQL.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))

            If Not mSQL.Open Then
                Throw New Exception(mSQL.MSG_Error)
            Else
                ' A null Calculo_Id becomes -1 and is still passed to the procedure. If no header
                ' row matches, Rows(0) throws, the catch runs, and the function returns Nothing.
                pCalculo_Id = IIf(IsDBNull(mSQL.Data.Rows(0).Item("Calculo_Id")), -1, mSQL.Data.Rows(0).Item("Calculo_Id"))

                Dim mSp As New TStoreProcedure(_Transaccion.Conexion)
                mSp.ResultData = True
                mSp.SpName = "Inv_Calculo_Exterior_Distribucion"

                ' The procedure receives its parameters by position in this order: company,
                ' branch, calculation id.
                mSp.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
                mSp.Param(New TValue(pParam.Sucursal), TTipoParamSP.Input)
                mSp.Param(New TValue(pCalculo_Id), TTipoParamSP.Input)

                If mSp.Execute Then
                    ' Callers find the result under the table name "Sugerido" with the column
                    ' "Cantidad". If the procedure returns no Cantidad_Distribuir column, the
                    ' rename throws and the catch returns Nothing.
                    mSp.Data.TableName = "Sugerido"
                    mSp.Data.Columns.Item("Cantidad_Distribuir").ColumnName = "Cantidad"

                    Return mSp.Data
                Else
                    Throw New Exception(mSp.MSG_Error)
                End If
            End If
        Catch mEx As Exception
            _MsgError = mEx.Message

            Save_Msg(Me, _MsgError, "Cargar_Sugerido")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the distribution header that matches the company, branch and distribution id in _Cols,
    ''' and appends the result table to the caller's DataSet.
    ''' </summary>
    Public Function ListDist(ByRef pDatos As DataSet) As Boolean
        Try
            Dim mSQL As New TQuery(_Transaccion.Conexion)

            mSQL.Selected(New TField("A", "Emp_id"))
            mSQL.Selected(New TField("A", "Suc_id"))
            mSQL.Selected(New TField("A", "Dist_id"))
            mSQL.Selected(New TField("A", "Dist_Estado"))
            mSQL.Selected(New TField("A", "Dist_Estado"))
            mSQL.Selected(New TField("A", "Boleta_id"))
            mSQL.From(New TFrom("Inv_Dist_Encabezado", "A", True))

            mSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            mSQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            mSQL.Where(New TField("A", "Dist_id"), OperadoresFiltros.Igual, New TValue(_Cols.Dist_id))

            If mSQL.Open Then

                ' Zero rows returns False without setting _MsgError, so callers can tell "not
                ' found" from a query failure by checking the message.
                If mSQL.RowCount > 0 Then
                    pDatos.Tables.Add(mSQL.Data)
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, mSQL.MSG_Error, "ListDist")
                _MsgError = mSQL.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets a local ticket to state "AP", but only when its document type is "DI". The lookup key
    ''' is _Cols plus the given ticket id. The warehouse comes from the branch parameter.
    ''' </summary>
    Private Function Actualizar_Estado_Boleta(ByVal pBoleta_Id As Long) As Boolean
        Try
            Dim mBol As New TBoletaLocal(_Transaccion.Conexion)

            mBol.Col.Emp_Id = _Cols.Emp_id
            mBol.Col.Suc_Id = _Cols.Suc_id
            ' The warehouse is 0 unless the branch parameter below is found.
            mBol.Col.Bodega_Id = 0
            mBol.Col.Boleta_Id = pBoleta_Id

            Dim mPar As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            If mPar.ObtieneParametroSucursal(_Cols.Emp_id, _Cols.Suc_id, "Bodega_RecepcionMercaderia") Then
                ' When ObtieneParametroSucursal succeeds, the parameter value is read from
                ' MSG_Error and converted with CInt. A value that is not numeric throws, and the
                ' function returns False.
                mBol.Col.Bodega_Id = CInt(mPar.MSG_Error)
            End If

            Dim mTipo_Doc As String = ""
            ' ListBoleta fills mTipo_Doc by reference. If it returns False, or the type is not
            ' "DI", nothing is updated and the function still returns True.
            If mBol.ListBoleta(mTipo_Doc) Then
                If mTipo_Doc = "DI" Then
                    Dim mSql As New TUpdate(_Transaccion.Conexion)

                    mSql.Table = "Boleta_Local_Encabezado_Hist"
                    mSql.SetValue("Boleta_Estado", New TValue("AP"))
                    mSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(mBol.Col.Emp_Id))
                    mSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(mBol.Col.Suc_Id))
                    mSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(mBol.Col.Bodega_Id))
                    mSql.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(mBol.Col.Boleta_Id))

                    If Not mSql.Execute Then
                        Throw New Exception(mSql.MSG_Error)
                    End If
                End If
            End If

            Return True
        Catch mEx As Exception
            Save_Msg(Me, mEx.Message, "Actualizar_Estado_Boleta")
            _MsgError = mEx.Message

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the article list for the articles in the temporary table pTabla. Stock comes from the
    ''' center warehouse in pParam.BodegaCEDI, price from the branch record, and a combined sales
    ''' tax from a subquery.
    ''' </summary>
    Private Function Cargar_Articulos_Excel(ByVal pTabla As String, ByVal pParam As ParamFilter) As DataTable
        Try
            Dim mJoin_Art As TJoin = New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            mJoin_Art.Where(New TField("Tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mJoin_Art.Where(New TField("Tmp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim mJoin_AxB As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "AxB", True)
            mJoin_AxB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            mJoin_AxB.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))

            Dim mJoin_AxS As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            mJoin_AxS.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            mJoin_AxS.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
            mJoin_AxS.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))

            ' Only taxes marked as applying to sales at pParam.Sucursal are joined, so other taxes
            ' never reach the summed percentage.
            Dim mJoin_Imp_Art As TJoin = New TJoin(TTipoJoin.Inner, "Impuesto_Articulo", "IA", True)
            mJoin_Imp_Art.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("IA", "Emp_Id"))
            mJoin_Imp_Art.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("IA", "Articulo_Id"))

            Dim mJoin_Imp_Suc As TJoin = New TJoin(TTipoJoin.Inner, "Impuesto_Sucursal", "ISU", True)
            mJoin_Imp_Suc.Where(New TField("IA", "Emp_Id"), OperadoresFiltros.Igual, New TField("ISU", "Emp_Id"))
            mJoin_Imp_Suc.Where(New TField("IA", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("ISU", "Impuesto_Id"))
            mJoin_Imp_Suc.Where(New TField("ISU", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            mJoin_Imp_Suc.Where(New TField("ISU", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

            Dim mSQL_ImpArt As New TQuery(_Transaccion.Conexion)

            mSQL_ImpArt.Selected(New TField("IA", "Emp_Id"))
            mSQL_ImpArt.Selected(New TField("IA", "Articulo_Id"))
            ' The percentages are summed, so an article with taxes of 13 and 2 gets 15.
            mSQL_ImpArt.Selected(New TSum(New TField("ISU", "Impuesto_Porcentaje"), "Impuesto_Porcentaje"))
            mSQL_ImpArt.From(New TFrom(pTabla, "I", True))
            mSQL_ImpArt.From(mJoin_Imp_Art)
            mSQL_ImpArt.From(mJoin_Imp_Suc)

            ' The tax subquery is left-joined so articles with no sales tax still appear. Their
            ' null percentage becomes 0 through the IsNull below.
            Dim mJoin_ImpArt As TJoin = New TJoin(TTipoJoin.Left, mSQL_ImpArt, "IA")
            mJoin_ImpArt.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("IA", "Emp_Id"))
            mJoin_ImpArt.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("IA", "Articulo_Id"))

            Dim mSQL As New TQuery(_Transaccion.Conexion)
            mSQL.Selected(New TField("A", "Articulo_Id"))
            mSQL.Selected(New TField("A", "Articulo_Nombre"))
            ' Cantidad_Scaneo and Cantidad_Disponible are both computed as existence minus
            ' committed. For example, 50 in stock with 8 committed gives 42 in each column.
            mSQL.Selected(New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.Resta, New TField("AxB", "AxB_Comprometido"), "Cantidad_Scaneo"))
            ' Cantidad_Distribuir and Cantidad_Sugerida start at 0 as columns for later steps to
            ' fill.
            mSQL.Selected(New TValue(0, "Cantidad_Distribuir"))
            mSQL.Selected(New TField("A", "Articulo_Decimales", "Articulo_Decimales"))
            mSQL.Selected(New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.Resta, New TField("AxB", "AxB_Comprometido"), "Cantidad_Disponible"))
            mSQL.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
            mSQL.Selected(New TIsNull(New TField("IA", "Impuesto_Porcentaje"), New TValue(0), "Impuesto"))
            ' Indice numbers the rows 1, 2, 3 and so on, in the same name order as the ORDER BY
            ' below.
            mSQL.Selected(New TField("", "Row_Number() Over(Order By A.Articulo_Nombre Asc)", "Indice"))
            mSQL.Selected(New TValue(0, "Cantidad_Sugerida"))

            mSQL.From(New TFrom(pTabla, "Tmp", True))
            mSQL.From(mJoin_Art)
            mSQL.From(mJoin_AxB)
            mSQL.From(mJoin_AxS)
            mSQL.From(mJoin_ImpArt)

            mSQL.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            mSQL.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))

            mSQL.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            If mSQL.Open Then
                mSQL.Data.TableName = "Articulos"
                Return mSQL.Data
            Else
                Throw New Exception("Cargar_Articulos_Excel: " & mSQL.MSG_Error)
            End If
        Catch mEx As Exception
            Save_Msg(Me, mEx.Message, "Cargar_Articulos_Excel")
            _MsgError = mEx.Message

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one row per branch and article. The branches are those linked to the center given by
    ''' pParam.Sucursal, and the articles are those in pTabla that have an active purchase record in
    ''' the center warehouse.
    ''' </summary>
    Private Function Cargar_Sucursales_Excel(ByVal pTabla As String, ByVal pParam As ParamFilter) As DataTable
        Try
            Dim mJoin_SCdi As TJoin = New TJoin(TTipoJoin.Inner, "Sucursal_x_Cedi", "SC", True)
            ' Temporary rows are matched to branch links by company only. The center is narrowed
            ' down by the Cedi_Id filter in the WHERE clause.
            mJoin_SCdi.Where(New TField("Tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("SC", "Emp_Id"))

            Dim mJoin_Sucursal As TJoin = New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
            mJoin_Sucursal.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            mJoin_Sucursal.Where(New TField("SC", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            Dim mJoin_Art_x_Compra As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_x_Compra", "AxC", True)
            mJoin_Art_x_Compra.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
            mJoin_Art_x_Compra.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxC", "Suc_Id"))
            mJoin_Art_x_Compra.Where(New TField("Tmp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxC", "Articulo_Id"))

            Dim mSQL As New TQuery(_Transaccion.Conexion)
            ' The branch id is cast to Int and exposed as "ID". Cantidad starts at 0 for the
            ' distributed quantity.
            mSQL.Selected(New TCast(New TField("S", "Suc_Id"), TypeField.Int, "ID"))
            mSQL.Selected(New TField("S", "Suc_Nombre", "Nombre"))
            mSQL.Selected(New TField("AxC", "Articulo_Id", "Articulo"))
            mSQL.Selected(New TValue(0, "Cantidad"))
            ' Existencia sums the purchase-record totals within each branch and article group, or
            ' gives 0 when the sum is null. Transito takes the largest transit value in the group.
            mSQL.Selected(New TIsNull(New TSum(New TField("AxC", "AxC_Existencia_Total")), New TValue(0), "Existencia"))
            mSQL.Selected(New TMax(New TField("AxC", "AxC_Transito"), "Transito"))
            ' Indice restarts at 1 for each article. An article available to three branches gets
            ' 1, 2 and 3.
            mSQL.Selected(New TField("", "Row_Number() Over(Partition By AxC.Articulo_Id Order By AxC.Articulo_Id Asc)", "Indice"))

            mSQL.From(New TFrom(pTabla, "Tmp", True))
            mSQL.From(mJoin_SCdi)
            mSQL.From(mJoin_Sucursal)
            mSQL.From(mJoin_Art_x_Compra)

            mSQL.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            mSQL.Where(New TField("SC", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            mSQL.Where(New TField("AxC", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))
            mSQL.Where(New TField("AxC", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(True))

            ' Grouping by branch id, branch name and article is what lets the Sum and Max above
            ' combine the purchase records for the same branch and article.
            mSQL.GroupBy("S", "Suc_Id")
            mSQL.GroupBy("S", "Suc_Nombre")
            mSQL.GroupBy("AxC", "Articulo_Id")

            mSQL.OrdenBy(New TField("AxC", "Articulo_Id"), TipoOrden.Ascendente)
            mSQL.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)

            If mSQL.Open Then
                mSQL.Data.TableName = "Sucursales"
                Return mSQL.Data
            Else
                ' This message text carries the prefix "Cargar_Sucursales_Articulos", while the
                ' log call below uses "Cargar_Sucursales_Excel". Searching for either name finds
                ' this failure.
                Throw New Exception("Cargar_Sucursales_Articulos: " & mSQL.MSG_Error)
            End If
        Catch mEx As Exception
            Save_Msg(Me, mEx.Message, "Cargar_Sucursales_Excel")
            _MsgError = mEx.Message

            Return Nothing
        End Try
    End Function
End Class
