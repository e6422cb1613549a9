' Builds the query and result table for a report of exterior orders at detail-line level. Each row
' carries the order header fields, the line's quantities and costs, the article code and name, and
' the names of the branch, supplier, customs, warehouse, incoterm, currency, country and
' transport. Generar_Query fills the inherited _Query from the inherited _Param, and every table
' in it is joined by equality conditions scoped to the same company. LlenarDataSet takes the table
' produced for that query and adds a copy of it to the inherited _Datos.
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_OrdenExteriorDetalle
    Inherits TReporteBase

    ''' <summary>
    ''' Hands the report parameters and the dataset name "DsReportes" to the base report.
    ''' </summary>
    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Fills _Query with the columns, tables, join conditions, parameter filters and sort order.
    ''' Any column added here must also exist on the table aliased in its TField.
    ''' </summary>
    Protected Overrides Sub Generar_Query()


        ' Each header key is selected next to the name from its lookup table, so the report shows
        ' both the id and its description.
        _Query.Selected(New TField("OrdExt", "Suc_Id"))
        _Query.Selected(New TField("S", "Suc_Nombre"))

        _Query.Selected(New TField("OrdExt", "Prov_Id"))
        _Query.Selected(New TField("P", "Prov_Nombre"))

        _Query.Selected(New TField("OrdExt", "Aduana_Id"))
        _Query.Selected(New TField("AD", "Aduana_Nombre"))

        _Query.Selected(New TField("OrdExt", "Bodega_Id"))
        _Query.Selected(New TField("BOD", "Bodega_Nombre"))

        _Query.Selected(New TField("OrdExt", "Incoterm_Id"))
        _Query.Selected(New TField("INC", "Incoterm_Nombre"))

        _Query.Selected(New TField("OrdExt", "Moneda_Id"))
        _Query.Selected(New TField("MOD", "Moneda_Nombre"))

        _Query.Selected(New TField("OrdExt", "Pais_Id"))
        _Query.Selected(New TField("PAIS", "Pais_Nombre"))

        _Query.Selected(New TField("OrdExt", "Transporte_Id"))
        _Query.Selected(New TField("TRANS", "Transporte_Nombre"))

        _Query.Selected(New TField("OrdExt", "Orden_Id"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Crea"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Aplica"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Anula"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Confirmacion"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Embarque"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Arribo"))
        _Query.Selected(New TField("OrdExt", "Orden_Fecha_Entrega"))

        _Query.Selected(New TField("OrdExt", "Orden_Comentario"))
        _Query.Selected(New TField("OrdExt", "Orden_Tipo_Transito"))
        _Query.Selected(New TField("OrdExt", "Orden_Costo_Bruto"))
        _Query.Selected(New TField("OrdExt", "Orden_Descuento"))
        _Query.Selected(New TField("OrdExt", "Orden_ProntoPago"))
        _Query.Selected(New TField("OrdExt", "Orden_Impuesto"))
        _Query.Selected(New TField("OrdExt", "Orden_Costo_Neto"))
        _Query.Selected(New TField("OrdExt", "Orden_Estado"))

        _Query.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
        _Query.Selected(New TField("A", "Articulo_Nombre"))


        ' Per-line figures come from the detail alias, so the query returns one row per detail
        ' line rather than one per order.
        _Query.Selected(New TField("OrdExtDet", "Detalle_Sugerido"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Cantidad"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Bonifica"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Costo_Bruto"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Descuento"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_ProntoPago"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Costo_Neto"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Impuesto"))
        _Query.Selected(New TField("OrdExtDet", "Detalle_Total"))


        ' Tables are only listed here, with no join syntax. They are tied together by the
        ' field-to-field conditions below, so adding a table without matching conditions would
        ' multiply the rows.
        _Query.From(New TFrom("Orden_Exterior_Encabezado", "OrdExt"))
        _Query.From(New TFrom("Orden_Exterior_Detalle", "OrdExtDet"))
        _Query.From(New TFrom("Sucursal", "S"))
        _Query.From(New TFrom("Proveedor", "P"))

        _Query.From(New TFrom("Articulo_Info", "A"))

        _Query.From(New TFrom("Aduana", "AD"))
        _Query.From(New TFrom("Bodega", "BOD"))
        _Query.From(New TFrom("Incoterm", "INC"))
        _Query.From(New TFrom("Moneda", "MOD"))
        _Query.From(New TFrom("Pais", "PAIS"))
        _Query.From(New TFrom("Transporte", "TRANS"))


        ' Only the requested company is read, and each joined table's Emp_Id is later matched to
        ' this header value.
        _Query.Where(New TField("OrdExt", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        _Query.Where(New TField("OrdExtDet", "Emp_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_Id"))

        ' A non-empty branch list is used as a set; otherwise the single current branch is used,
        ' still through the set operator.
        If _Param.Sucursales <> "" Then
            _Query.Where(New TField("OrdExt", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        Else
            _Query.Where(New TField("OrdExt", "Suc_Id"), OperadoresFiltros.En, New TValue(_Param.Sucursal))
        End If

        ' Detail lines are joined to their header by company, branch and order number together,
        ' because an order number alone is not matched across branches here.
        _Query.Where(New TField("OrdExtDet", "Suc_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Suc_Id"))
        _Query.Where(New TField("OrdExtDet", "Orden_Id"), OperadoresFiltros.En, New TField("OrdExt", "Orden_Id"))


        ' When not all articles are requested, only lines whose article is in the parameter list
        ' remain, which also drops orders with no matching line.
        If Not _Param.TodosArticulos Then
            'filtar por Articulos
            _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
        End If

        ' The article info row is matched on both company and article id of the detail line.
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TField("OrdExt", "Emp_Id"))
        _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TField("OrdExtDet", "Articulo_Id"))

        ' The branch and supplier lookups give the names selected above; a header whose branch or
        ' supplier has no matching row is excluded by these conditions.
        _Query.Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Suc_ID"))
        _Query.Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Prov_Id"))

        ' Only orders in exactly the requested state are returned, using the state value as it was
        ' given.
        _Query.Where(New TField("OrdExt", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

        ' Each lookup below is matched by company plus its own key, and the warehouse also by
        ' branch.
        _Query.Where(New TField("AD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("AD", "Aduana_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Aduana_Id"))

        _Query.Where(New TField("BOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("BOD", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Suc_ID"))
        _Query.Where(New TField("BOD", "Bodega_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Bodega_Id"))

        _Query.Where(New TField("INC", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("INC", "Incoterm_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Incoterm_Id"))

        _Query.Where(New TField("MOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("MOD", "Moneda_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Moneda_Id"))

        _Query.Where(New TField("PAIS", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("PAIS", "Pais_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Pais_Id"))

        _Query.Where(New TField("TRANS", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
        _Query.Where(New TField("TRANS", "Transporte_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Transporte_Id"))

        ' The date column used for the range depends on the state, compared case-insensitively
        ' here. Both bounds are inclusive and are compared against the date converted to
        ' year-month-day text, so the parameters must use that same eight-digit form for the text
        ' order to match date order.
        Select Case _Param.Estado.ToUpper
            Case "RE"
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' For this state the creation date bounds the range instead of the applied date.
            Case "GU"
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' These two states share the applied-date range.
            Case "AP", "TE"
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' For this state the annulment date bounds the range.
            Case "AN"
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' For this state the fiscal date bounds the range; that column is filtered on but not
            ' selected.
            Case "AF"
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                _Query.Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Any other state adds no date condition, so all dates for that state are returned.
            Case Else

        End Select

        ' Rows are sorted by branch name and then by order number, keeping each order's lines
        ' together within its branch.
        _Query.OrdenBy("S", "Suc_Nombre")
        _Query.OrdenBy("OrdExt", "Orden_Id")

    End Sub
    ''' <summary>
    ''' Does nothing when no table is given; otherwise names the table and adds a copy to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If (Not IsNothing(Dt)) Then
            ' The name is set before copying, so the copy added to the dataset carries this name.
            Dt.TableName = "Orden_Local_DE"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Returns Dt.Copy, which holds Dt's structure, rows and table name, so later changes to Dt do
    ''' not affect the table stored in _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim D As New DataTable("Orden_Exterior_RE")
        D = Dt.Copy
        Return D
    End Function

End Class
