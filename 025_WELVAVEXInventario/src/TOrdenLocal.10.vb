' Extends the order class with loaders that add per-article discount and tax tables to _Data, and
' with queries for special-order totals and for sales and cost statistics. The discount and tax
' loaders go through the articles of the loaded data and fetch rows for each article. They append
' those rows into one accumulator table named Descuentos or Impuestos and add a sorted or copied
' version of it to _Data. Cargar_Impuestos supplies the per-article tax rows for the
' suggested-article path. The three statistics methods replace _Data with one query result, return
' a Boolean, and put the query's error text in _MsgError when Open fails.
Imports WELVAVEX.AccesoDatos

Partial Public Class TOrdenLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Cargar"

    ''' <summary>
    ''' Builds the Descuentos table for the distinct articles of the Detalle table, merging the
    ''' provider discount list into the rows of pQueryData for each article; returns False at the
    ''' first article whose list cannot be loaded, leaving _Data unchanged.
    ''' </summary>
    Private Function Retorna_Desc_Faltantes(ByVal pQueryData As DataTable) As Boolean
        'Obteniendo los articulos de las ordenes
        Dim tblDescuentos As DataTable = Nothing
        Dim DvImpMaster As DataView = New DataView(pQueryData.Copy)
        Dim pk(0) As DataColumn
        Dim DvDetalle As DataView = New DataView(_Data.Tables("Detalle"))
        ' Passing True makes the result distinct, so an article repeated on several detail lines
        ' is looked up only once.
        Dim dtDet As DataTable = DvDetalle.ToTable(True, "Articulo_Id")
        For Each rw As DataRow In dtDet.Rows
            Dim ManDescx As New WELVAVEX.Catalogos.TProvDefDescuento(_Transaccion.Conexion)
            ' The cost argument is 0 here, unlike the suggested-article path, which passes each
            ' row's gross cost.
            If ManDescx.Lista_AXP_X_Fechas(_Cols.Emp_Id, _Cols.Prov_ID, _Cols.Agencia_Id, rw("Articulo_ID"), 0) Then
                DvImpMaster.RowFilter = "Articulo_Id = '" & rw("Articulo_ID") & "'"
                Dim tblDesc_Aux As DataTable = DvImpMaster.ToTable
                ' Keying on Id makes Merge match provider rows to the order's existing rows with
                ' the same Id instead of appending duplicates; preserveChanges True keeps the
                ' target's pending values on a match.
                pk(0) = tblDesc_Aux.Columns("Id")
                tblDesc_Aux.PrimaryKey = pk
                tblDesc_Aux.Merge(ManDescx.Data.Tables(0), True)
                ' The key is dropped before copying, so the accumulator has no key and rows from
                ' later articles are appended, not matched.
                tblDesc_Aux.PrimaryKey = Nothing
                If IsNothing(tblDescuentos) Then
                    tblDescuentos = tblDesc_Aux.Copy
                    tblDescuentos.TableName = "Descuentos"
                Else
                    tblDescuentos.Merge(tblDesc_Aux.Copy)
                End If
                ' Every accumulated row is rescanned for each article: a percentage with no amount
                ' is zeroed, e.g. Porcentaje 5 with Monto 0 becomes 0, while 5 with Monto 12.5 is
                ' kept.
                For Each Rw_Desc As DataRow In tblDescuentos.Rows
                    If Rw_Desc("Detalle_Porcentaje") > 0 And Rw_Desc("Detalle_Monto") = 0 Then
                        Rw_Desc("Detalle_Porcentaje") = 0
                    End If
                Next
            Else
                _MsgError = "Error cuando se cargaban los descuentos del artículo"
                Return False
            End If
        Next
        ' With no detail articles, an empty table with pQueryData's schema is used, so a
        ' successful call always adds a Descuentos table.
        If IsNothing(tblDescuentos) Then
            tblDescuentos = pQueryData.Clone
            tblDescuentos.TableName = "Descuentos"
        End If
        ' The added table is ordered by Id; ToTable keeps the name Descuentos.
        DvImpMaster = New DataView(tblDescuentos)
        DvImpMaster.Sort = "Id"
        _Data.Tables.Add(DvImpMaster.ToTable)
        Return True
    End Function

    ''' <summary>
    ''' Builds the Impuestos table for the distinct articles of Detalle from the rows of pQueryData,
    ''' one filtered slice per article; it always returns True.
    ''' </summary>
    Private Function Retorna_Imp_Faltantes(ByVal pQueryData As DataTable) As Boolean
        'Obteniendo los articulos de las ordenes
        Dim tblImpuestos As DataTable = Nothing
        Dim DvImpMaster As DataView = New DataView(pQueryData.Copy)
        Dim pk(0) As DataColumn
        Dim DvDetalle As DataView = New DataView(_Data.Tables("Detalle"))
        Dim dtDet As DataTable = DvDetalle.ToTable(True, "Articulo_Id")

        For Each rw As DataRow In dtDet.Rows
            ' tblAux refers to pQueryData itself, so Clear empties the caller's table; the filter
            ' view reads the copy taken at the start and still sees the original rows.
            Dim tblAux As DataTable = pQueryData
            tblAux.Clear()
            DvImpMaster.RowFilter = "Articulo_Id = '" & rw("Articulo_ID") & "'"
            Dim tblImp_Aux As DataTable = DvImpMaster.ToTable
            pk(0) = tblImp_Aux.Columns("Id")
            ' Keying on Id lets the merge match rows by Id; the key is removed again so the
            ' accumulator appends.
            tblImp_Aux.PrimaryKey = pk
            tblImp_Aux.Merge(tblAux, True)
            tblImp_Aux.PrimaryKey = Nothing

            If IsNothing(tblImpuestos) Then
                tblImpuestos = tblImp_Aux.Copy
                tblImpuestos.TableName = "Impuestos"
            Else
                tblImpuestos.Merge(tblImp_Aux.Copy)
            End If
        Next

        ' No articles in Detalle gives an empty Impuestos table with pQueryData's schema.
        If IsNothing(tblImpuestos) Then
            tblImpuestos = pQueryData.Clone
            tblImpuestos.TableName = "Impuestos"
        End If
        DvImpMaster = New DataView(tblImpuestos)
        DvImpMaster.Sort = "Id"
        _Data.Tables.Add(DvImpMaster.ToTable)
        Return True
    End Function

    ''' <summary>
    ''' Loads provider discounts for every row of the first table in _Data, using each row's gross
    ''' cost, and adds them as Descuentos; returns False without setting _MsgError if any lookup
    ''' fails.
    ''' </summary>
    Private Function Cargar_Desc_Art_Sug(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim tblDescuentos As DataSet = Nothing

        For Each rw As DataRow In _Data.Tables(0).Rows
            Dim ManDescx As New WELVAVEX.Catalogos.TProvDefDescuento(_Transaccion.Conexion)
            If ManDescx.Lista_AXP_X_Fechas(pParam.Empresa, pParam.Proveedor, pParam.Agencia, rw("Articulo_ID"), rw("Detalle_Costo_Bruto")) Then
                If IsNothing(tblDescuentos) Then
                    ManDescx.Data.Tables(0).TableName = "Descuentos"
                    ' The first article's DataSet is kept by reference and its table renamed;
                    ' later results are appended to it.
                    tblDescuentos = ManDescx.Data
                Else
                    tblDescuentos.Tables(0).Merge(ManDescx.Data.Tables(0).Copy)
                End If
            Else
                Return False
            End If
        Next

        ' An empty first table leaves tblDescuentos as Nothing, so nothing is added and the method
        ' still returns True.
        If Not IsNothing(tblDescuentos) Then
            ' A copy is added because the table already belongs to the provider object's DataSet,
            ' and a DataTable can belong to only one DataSet.
            _Data.Tables.Add(tblDescuentos.Tables(0).Copy)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects the purchase taxes of every row of the first table in _Data, using each row's gross
    ''' cost, into one Impuestos table added to _Data; it always returns True.
    ''' </summary>
    Private Function Cargar_Imp_Art_Sug(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim tblImpuestos As DataSet = Nothing
        Dim dt As DataTable = Nothing
        For Each rw As DataRow In _Data.Tables(0).Rows
            dt = Cargar_Impuestos(pParam.Empresa, pParam.Sucursal, rw("Articulo_ID"), rw("Detalle_Costo_Bruto"))
            If IsNothing(tblImpuestos) Then
                dt.TableName = "Impuestos"
                tblImpuestos = New DataSet("Impuestos")
                tblImpuestos.Tables.Add(dt)
            Else
                ' The merge has no primary key, so each article's tax rows are appended after the
                ' earlier ones.
                tblImpuestos.Tables(0).Merge(dt.Copy)
            End If
        Next

        If Not IsNothing(tblImpuestos) Then
            ' The copy is added because dt is owned by the local DataSet.
            _Data.Tables.Add(tblImpuestos.Tables(0).Copy())
        End If

        Return True
    End Function

#End Region

#Region "Funciones"

    ''' <summary>
    ''' Returns the tax rows of one article at one branch, with the tax amount computed from the
    ''' unit cost; returns Nothing and sets _MsgError if the query fails.
    ''' </summary>
    Private Function Cargar_Impuestos(ByVal pEmp_Id As Integer, pSucursal_Id As Integer, ByVal pArticulo_Id As String, ByVal pMonto_Unidad As Double) As DataTable
        Dim Qry As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ' Amount = (unit cost / 100) × tax percentage, e.g. unit cost 250 and percentage 12 give
        ' 2.5 × 12 = 30.
        Dim ExpressionMonto As WELVAVEX.AccesoDatos.TExpOperation = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TValue(pMonto_Unidad / 100), OperacionExp.Mult, New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Porcentaje"), "Detalle_Monto")
        ' Order keys and the discounted cost are not known here, so they are emitted as zeros cast
        ' to int or float; the tax id is returned as Id.
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0, "Emp_Id"), TypeField.Int, "Emp_Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0, "Suc_Id"), TypeField.Int, "Suc_Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0, "Orden_Id"), TypeField.Float, "Orden_Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0, "Detalle_Id"), TypeField.Int, "Detalle_Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Id", "Id"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0, "Detalle_CostoConDesc"), TypeField.Float, "Detalle_CostoConDesc"))

        ' A missing percentage is returned as 0.
        Qry.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Porcentaje", "Detalle_Impuesto_Porc"), New WELVAVEX.AccesoDatos.TValue(0), "Detalle_Impuesto_Porc"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(ExpressionMonto, TypeField.Float, "Detalle_Impuesto_Monto"))
        Qry.Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Float, "Detalle_Impuesto_Monto_Bonifica"))

        Qry.From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Articulo", "A", True))
        Qry.From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Sucursal", "B", True))

        ' Joins the article's tax links to the branch's tax settings on company and tax id,
        ' keeping tax ids above 0 and only taxes whose Impuesto_Aplica_Compra equals 1.
        Qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucursal_Id))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id"))
        Qry.Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Aplica_Compra"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))

        If Not Qry.Open Then
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Cargar_Impuestos")
            _MsgError = Qry.MSG_Error
            Return Nothing
        End If

        Return Qry.Data
    End Function

    ''' <summary>
    ''' Returns an empty Detalle table; Columns.Add with only a name creates String columns, so
    ''' every value, quantities and costs included, is stored as text.
    ''' </summary>
    Private Function ConstruirTablaDetalle() As DataTable
        Dim dt As DataTable = New DataTable("Detalle")
        With dt
            .Columns.Add("Articulo")
            .Columns.Add("Codigo_Parte")
            .Columns.Add("Articulo_Nombre")
            .Columns.Add("Cantidad")
            .Columns.Add("Bonificacion")
            .Columns.Add("CostoBruto")
            .Columns.Add("Descuento")
            .Columns.Add("Impuesto")
            .Columns.Add("CostoNeto")
            .Columns.Add("Pedido_Esp")
        End With

        Return dt
    End Function

    ''' <summary>
    ''' Lists, per customer and article, the summed special-order quantity of the order loaded in
    ''' Encabezado; the article column joins id and name with " - ".
    ''' </summary>
    Public Function ListKey_PedidoEsp() As DataTable
        Dim qry As TQuery

        Try

            qry = New TQuery(_Transaccion.Conexion)

            qry.Selected(New TField("C", "Cliente_Id"))
            qry.Selected(New TField("C", "Cliente_Nombre"))
            qry.Selected(New TConcat(New TField("Art", "Articulo_Id"), New TField("Art", "Articulo_Nombre"), "Articulo", " - "))
            qry.Selected(New TSum(New TField("A", "PedidoEsp_Cantidad"), "Cantidad"))

            qry.From(New TFrom("orden_local_pedido_esp", "A", True))
            qry.From(New TFrom("Cliente", "C", True))
            qry.From(New TFrom("Articulo_Info", "Art", True))

            ' Reads the keys from the first Encabezado row; if that table or row is missing, the
            ' exception is caught and Nothing is returned.
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Encabezado").Rows(0)("Emp_Id")))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Encabezado").Rows(0)("Suc_Id")))
            qry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Encabezado").Rows(0)("Orden_Id")))

            qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "PedidoEsp_Cliente"))

            qry.Where(New TField("Art", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qry.Where(New TField("Art", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


            ' Nothing covers a failed query, zero rows and an exception alike, so callers cannot
            ' tell these apart.
            If qry.Open Then
                If qry.RowCount > 0 Then
                    Return qry.Data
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
    ''' Loads monthly sales line counts and cost for one article at one branch from day 1 of the
    ''' current month two years back.
    ''' </summary>
    Public Function Estadistica_Venta(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Qry As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' Day 1 always exists, so the date is valid in every month; e.g. any day in month 7 of
            ' year Y gives day 1 of month 7 of Y-2.
            Dim Desde As Date = New Date(Now.Year - 2, Now.Month, 1)

            Qry.Selected(New TDatePart(New TField("Fecha_id"), PartOfDate.MM, "Mes"))
            Qry.Selected(New TDatePart(New TField("Fecha_id"), PartOfDate.YYYY, "Ano"))
            Qry.Selected(New TField("A", "Estadistica_Cantidad_Lineas", "Cantidad"))
            Qry.Selected(New TField("A", "Estadistica_Costo", "Costo"))

            Qry.From(New WELVAVEX.AccesoDatos.TFrom("Estadistica_Vta_Mes_Articulo", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Rows are not aggregated, so a month can appear more than once if several Bodega_Id
            ' values of 1 or more match.
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.MayorOIgual, New TValue(1))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Qry.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Desde))


            ' On success the result becomes the table in _Data after Clear, and _Eof is True when
            ' no row matched; an exception returns False without setting _MsgError.
            If Qry.Open Then
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Estadistica_Venta")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads daily sales line counts for one article at one branch between FechaDesde and
    ''' FechaHasta, both inclusive, with no warehouse filter.
    ''' </summary>
    Public Function Estadistica_Venta_Detalle(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Qry As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("Fecha_id"))
            Qry.Selected(New TField("A", "Estadistica_Cantidad_Lineas", "Cantidad"))

            Qry.From(New WELVAVEX.AccesoDatos.TFrom("Estadistica_Vta_Dia_Articulo", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Qry.Where(New TField("A", "Fecha_id"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Qry.Where(New TField("A", "Fecha_id"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            If Qry.Open Then
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Estadistica_Venta_Detalle")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads inventory valuation cost per period for one article at one branch from the same month
    ''' two years back, returned under the name Cantidad.
    ''' </summary>
    Public Function Estadistica_Costo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Qry As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' Builds a yyyyMM text, with the month padded to two digits (month 3 gives "03"); the
            ' fixed width makes the text comparison with Periodo_Id follow period order.
            Dim Periodo As String = (Now.Year - 2).ToString & Format(Now.Month, "00")

            ' Positions are 1-based: characters 5–6 of Periodo_Id are the month and characters 1–4
            ' the year.
            Qry.Selected(New TSubString(New TField("Periodo_Id"), 5, 2, "Mes"))
            Qry.Selected(New TSubString(New TField("Periodo_Id"), 1, 4, "Ano"))
            Qry.Selected(New TField("A", "Estadistica_Costo_Actual", "Cantidad"))

            Qry.From(New WELVAVEX.AccesoDatos.TFrom("Estadistica_Valuacion_Inventario", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.MayorOIgual, New TValue(1))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Qry.Where(New TField("A", "Periodo_Id"), OperadoresFiltros.MayorOIgual, New TValue(Periodo))

            If Qry.Open Then
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Estadistica_Costo")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region

End Class
