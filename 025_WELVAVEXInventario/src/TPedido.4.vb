' Extends the order table manager with several operations: CEDI stock calculation, a bulk refresh
' of each order line's CEDI stock, two order listings, a call to the suggestion procedure, and
' applying an order. Every query and procedure runs on the connection of the shared _Transaccion.
' The listing and suggestion methods clear the manager and add their result table to _Data. On
' failure the public methods log through MENSAJES.Save_Msg, set _MsgError and return False.
' Devuelve_Existencias_Padre_Hijo instead records the message and rethrows.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos

Partial Public Class TPedido
    Inherits TManagerTable


    ''' <summary>
    ''' Returns the item's CEDI stock net of committed quantity, counted through its parent and
    ''' child packaging. Any failure is recorded and passed on to the caller.
    ''' </summary>
    Private Function Devuelve_Existencias_Padre_Hijo(pParam As ParamFilter, pRow As DataRow) As Double
        ' One TQuery is reused for up to four lookups. Each new query must be preceded by Clear so
        ' that earlier fields, tables and filters do not carry over. Existencia_Padre adds up the
        ' parent and child contributions.
        Dim Mysql As New TQuery(Me._Transaccion.Conexion), Existencia_Padre As Double = 0, Factor_Articulo As Double = 0
        Try
            '1.  Buscar la existencia del articulo hijo a partir de los datos del articulo del cursor actual
            '2.  Buscar la existencia del articulo padre
            '3.  Calcular la existencia de acuerdo al factor unitario del articulo
            If pRow("Articulo_Codigo_Padre").ToString <> "" Then
                '1.  Buscar la existencia del articulo padre
                Mysql.Selected(New TField("A", "Articulo_Factor_Unitario"))
                ' The factor read here belongs to the parent article, not to the current row's
                ' article.
                Mysql.From(New TFrom("Articulo", "A", True))
                Mysql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                Mysql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Padre")))
                If Mysql.Open() Then
                    If Mysql.RowCount > 0 Then
                        ' If the parent article is not found, the warehouse lookup is skipped and
                        ' the parent contributes nothing.
                        Factor_Articulo = Mysql.Data.Rows(0)("Articulo_Factor_Unitario")
                        Mysql.Clear()
                        Mysql.Selected(New TField("A", "AxB_Existencia"))
                        Mysql.Selected(New TField("A", "AxB_Comprometido"))
                        Mysql.From(New TFrom("Articulo_X_Bodega", "A", True))
                        Mysql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                        Mysql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.CEDI))
                        Mysql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))
                        Mysql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Padre")))
                        If Mysql.Open() Then
                            If Mysql.RowCount > 0 Then
                                ' Parent packs are converted to units by multiplying by the
                                ' parent's factor. For example, existence 10, committed 2 and
                                ' factor 12 give 120 - 24 = 96 units.
                                Existencia_Padre += ((Mysql.Data.Rows(0)("AxB_Existencia") * Factor_Articulo) - (Mysql.Data.Rows(0)("AxB_Comprometido") * Factor_Articulo))
                            End If
                        End If
                    End If
                End If
            End If
            ' This branch runs independently of the parent branch, so a row with both codes gets
            ' both contributions. The Clear call is needed because the query may still hold the
            ' parent lookup.
            If pRow("Articulo_Codigo_Hijo").ToString <> "" Then
                '1.  Buscar la existencia del articulo hijo
                Mysql.Clear()
                Mysql.Selected(New TField("A", "Articulo_Factor_Unitario"))
                Mysql.From(New TFrom("Articulo", "A", True))
                Mysql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                ' The factor comes from the row's own Articulo_Id, but the stock read below is
                ' that of Articulo_Codigo_Hijo.
                Mysql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Id")))
                If Mysql.Open() Then
                    If Mysql.RowCount > 0 Then
                        Factor_Articulo = Mysql.Data.Rows(0)("Articulo_Factor_Unitario")
                        Mysql.Clear()
                        Mysql.Selected(New TField("A", "AxB_Existencia"))
                        Mysql.Selected(New TField("A", "AxB_Comprometido"))
                        Mysql.From(New TFrom("Articulo_X_Bodega", "A", True))
                        Mysql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                        Mysql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.CEDI))
                        Mysql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))
                        Mysql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pRow("Articulo_Codigo_Hijo")))
                        If Mysql.Open() Then
                            If Mysql.RowCount > 0 Then
                                ' Child stock is divided by the factor to express it in the
                                ' current article's packs. For example, existence 48, committed 6
                                ' and factor 12 give 4 - 0.5 = 3.5.
                                Existencia_Padre += ((Mysql.Data.Rows(0)("AxB_Existencia") / Factor_Articulo) - (Mysql.Data.Rows(0)("AxB_Comprometido") / Factor_Articulo))
                            End If
                        End If
                    End If
                End If
            End If
            ' Returns 0 when neither code is set or when no matching rows are found.
            Return Existencia_Padre
        Catch ex As Exception
            ' The message is kept in _MsgError before rethrowing, so callers that catch the
            ' exception can still read it.
            _MsgError = ex.Message
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets each line of the order to the CEDI warehouse's existence minus committed, in raw
    ''' units with no factor conversion. Lines with no Articulo_x_Bodega row for Param.CEDI and
    ''' Param.BodegaCEDI are left as they were.
    ''' </summary>
    Public Function Actualizar_Existencia_Cedi(Param As ParamFilter) As Boolean
        Try
            Dim MyUpdate As New TUpdate(Me._Transaccion.Conexion)

            MyUpdate.Table = "Pedido_Detalle"
            ' The value is computed in the database for each matched row, from the joined
            ' Articulo_x_Bodega row aliased AxB.
            MyUpdate.SetValue("Detalle_Existencia_CEDI", New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.Resta, New TField("AxB", "AxB_Comprometido")))

            ' The updated table is listed again under alias A so the join conditions below can
            ' refer to its columns.
            MyUpdate.From(New TFrom("Pedido_Detalle", "A", True))
            MyUpdate.From(New TFrom("Articulo_x_Bodega", "AxB", True))

            MyUpdate.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            MyUpdate.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Restricts the update to the lines of a single order, identified by company, branch
            ' and order id.
            MyUpdate.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))

            ' Stock is taken from the CEDI branch and warehouse in Param, not from the order's own
            ' branch.
            MyUpdate.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            MyUpdate.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.BodegaCEDI))
            ' These two conditions pair each order line with the warehouse row for the same
            ' article and company.
            MyUpdate.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            MyUpdate.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            If MyUpdate.Execute() Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, MyUpdate.MSG_Error, "Actualizar_Existencia_Cedi")
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the order headers of one company and branch, newest Pedido_Id first. Each header
    ''' carries its CEDI warehouse name and the summed Detalle_Cantidad of its lines. Both joins are
    ''' left joins, so an order with no lines or no matching warehouse still appears. The sum or
    ''' name is then empty for that order.
    ''' </summary>
    Public Function ListaDashboardInvWeb(pParam As ParamFilter) As Boolean
        Try

            'realizar dos joins uno con Pedido_Detalle y otro con Bodega
            Dim Join As New TJoin(TTipoJoin.Left, "Pedido_Detalle", "D", True), JoinB As New TJoin(TTipoJoin.Left, "Bodega", "B", True)

            Join.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Join.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Join.Where(New TField("D", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))

            JoinB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The warehouse's Suc_Id is matched against the order's Cedi_Id, not its own Suc_Id,
            ' because Bodega_Cedi belongs to the CEDI branch.
            JoinB.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
            ' The warehouse is looked up under the order's Cedi_Id, as in
            ' ConsultarPedidos_X_Fechas.
            JoinB.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Cedi"))

            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            MyQuery.Selected(New TField("A", "Pedido_Id"))
            MyQuery.Selected(New TField("A", "CEDI_id"))
            MyQuery.Selected(New TField("A", "Bodega_Cedi"))
            MyQuery.Selected(New TField("B", "Bodega_Nombre"))
            MyQuery.Selected(New TField("A", "Pedido_Fecha_Crea", "Fecha"))
            MyQuery.Selected(New TSum(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"), "Detalle_Cantidad"))
            MyQuery.From(New TFrom("Pedido_Encabezado", "A", True))
            MyQuery.From(Join)
            MyQuery.From(JoinB)
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

            ' The state "TO" disables the state filter, so orders in every state are listed.
            If pParam.Estado <> "TO" Then
                MyQuery.Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(pParam.Estado))
            End If

            MyQuery.OrdenBy("A", "Pedido_Id", TipoOrden.Descendente)

            If MyQuery.Open() Then
                ' _Eof is true when the query returned no rows, so callers can tell an empty
                ' listing apart from a failure.
                _Eof = MyQuery.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(MyQuery.Data)
                Me._MsgError = ""
                ' _Cols is reinitialized only after the new table is in _Data.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, MyQuery.MSG_Error, "ListaDashboardInvWeb")
                Me._MsgError = MyQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the order headers of one company and branch whose creation date lies between
    ''' FechaDesde and FechaHasta, inclusive on both ends. Each header carries its state and CEDI
    ''' warehouse. As in ListaDashboardInvWeb, "TO" lists every state and results are newest
    ''' Pedido_Id first.
    ''' </summary>
    Public Function ConsultarPedidos_X_Fechas(pParam As ParamFilter) As Boolean
        Try


            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            MyQuery.Selected(New TField("A", "Emp_Id"))
            MyQuery.Selected(New TField("A", "Suc_Id"))
            MyQuery.Selected(New TField("A", "Pedido_Id", "Id"))
            MyQuery.Selected(New TField("B", "Bodega_Id"))
            MyQuery.Selected(New TField("B", "Bodega_Nombre"))
            MyQuery.Selected(New TField("A", "Pedido_Fecha_Crea", "Fecha"))
            MyQuery.Selected(New TField("A", "Pedido_Estado"))
            MyQuery.From(New TFrom("Pedido_Encabezado", "A", True))
            ' Bodega is joined through WHERE conditions, which makes it an inner join. Orders
            ' whose CEDI warehouse has no Bodega row are left out, unlike in the dashboard
            ' listing.
            MyQuery.From(New TFrom("Bodega", "B", True))
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

            If pParam.Estado <> "TO" Then
                MyQuery.Where(New TField("A", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(pParam.Estado))
            End If
            ' Both date bounds are compared against Pedido_Fecha_Crea as given, with no
            ' adjustment.
            MyQuery.Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            MyQuery.Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))
            MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
            MyQuery.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Cedi"))

            MyQuery.OrdenBy("A", "Pedido_Id", TipoOrden.Descendente)

            If MyQuery.Open() Then
                _Eof = MyQuery.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(MyQuery.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, MyQuery.MSG_Error, "ConsultarPedidos_X_Fechas")
                Me._MsgError = MyQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs Com_Sugerido_Sucursal and stores its result set as the table "Sugerido". Parameters are
    ''' positional, so their order must match the procedure's parameter list.
    ''' </summary>
    Public Function SugerirArticulos(pParam As ParamFilter) As Boolean
        Try
            Dim MySp As New TStoreProcedure(Me._Transaccion.Conexion)
            ' ResultData makes the procedure's rows available in MySp.Data, which is added to
            ' _Data below.
            MySp.ResultData = True
            MySp.SpName = "Com_Sugerido_Sucursal"
            MySp.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
            ' This constant and the two zeros further down fill fixed positions in the parameter
            ' list.
            MySp.Param(New TValue(1), TTipoParamSP.Input)
            ' Casas and Departamentos are passed as sets through TConjuntoString rather than as
            ' single values.
            MySp.Param(New TConjuntoString(pParam.Casas), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.Sucursal), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.Bodega), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.CEDI), TTipoParamSP.Input)
            MySp.Param(New TValue(0), TTipoParamSP.Input)
            MySp.Param(New TValue(0), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.DiasPromVta), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.TipoSugerido), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.IncluirPedEspecial), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.IncluirDemanda), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.Bonificacion_Cubre_Sugerido), TTipoParamSP.Input)
            MySp.Param(New TValue(pParam.TipoArticulo), TTipoParamSP.Input)
            MySp.Param(New TConjuntoString(pParam.Departamentos), TTipoParamSP.Input)
            If MySp.Execute Then
                Me.Clear()
                ' The table is named "Sugerido" so that callers can find it by name in _Data.
                MySp.Data.TableName = "Sugerido"
                Me._Data.Tables.Add(MySp.Data)
                Return True
            Else
                MENSAJES.Save_Msg(Me, MySp.MSG_Error, "SugerirArticulos")
                _MsgError = MySp.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the current order by calling Inv_Pedido_Aplicar with the key fields of the current
    ''' row in _Cols. It runs only when Modify is true. Otherwise it returns False without logging
    ''' or setting _MsgError.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try
            If Me.Modify Then
                Dim ProcedureSP As New TStoreProcedure(Me._Transaccion.Conexion)

                ProcedureSP.SpName = "Inv_Pedido_Aplicar"

                ' The five values must stay in this order: company, branch, CEDI, CEDI warehouse,
                ' order id.
                ProcedureSP.Param(New TValue(Me._Cols.Emp_Id))
                ProcedureSP.Param(New TValue(Me._Cols.Suc_Id))
                ProcedureSP.Param(New TValue(Me._Cols.CEDI_Id))
                ProcedureSP.Param(New TValue(Me._Cols.Bodega_Cedi))
                ProcedureSP.Param(New TValue(Me._Cols.Pedido_Id))

                If Not ProcedureSP.Execute() Then
                    MENSAJES.Save_Msg(Me, ProcedureSP.MSG_Error, "Aplicar") : Me._MsgError = ProcedureSP.MSG_Error : Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' The message is logged under "Aplicar" instead of ex.Source, matching the failure
            ' message above.
            MENSAJES.Save_Msg(Me, ex.Message, "Aplicar") : Me._MsgError = ex.Message : Return False
        End Try
    End Function

End Class
