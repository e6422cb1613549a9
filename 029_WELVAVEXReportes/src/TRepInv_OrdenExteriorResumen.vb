' Builds a summary of foreign order headers for one company. Each header is matched to its branch,
' supplier, customs office, warehouse, incoterm, currency, country and transport rows by equality
' filters. The constructor hands the parameter object and a dataset name to the base class.
' Generar_Query fills the inherited _Query with columns, tables, filters and ordering, all driven
' by _Param. LlenarDataSet takes a DataTable and stores it in the inherited _Datos under a fixed
' table name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_OrdenExteriorResumen
    Inherits TReporteBase

    ''' <summary>
    ''' The only setup here is passing the report parameters and the dataset name "DsReportes" to
    ''' the base constructor.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' All conditions that link the header to its lookup tables are written as Where equalities
    ''' rather than inside the From entries. Adding a table in From therefore also needs its
    ''' matching Where lines, or its rows would not be tied to the header.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Query
            ' The third argument repeats the column name each time, so the output columns keep the
            ' database column names.
            .Selected(New TField("OrdExt", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("OrdExt", "Prov_Id", "Prov_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Prov_Nombre"))
            .Selected(New TField("OrdExt", "Aduana_Id", "Aduana_Id"))
            .Selected(New TField("AD", "Aduana_Nombre", "Aduana_Nombre"))
            .Selected(New TField("OrdExt", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("BOD", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("OrdExt", "Incoterm_Id", "Incoterm_Id"))
            .Selected(New TField("INC", "Incoterm_Nombre", "Incoterm_Nombre"))
            .Selected(New TField("OrdExt", "Moneda_Id", "Moneda_Id"))
            .Selected(New TField("MOD", "Moneda_Nombre", "Moneda_Nombre"))
            .Selected(New TField("OrdExt", "Pais_Id", "Pais_Id"))
            .Selected(New TField("PAIS", "Pais_Nombre", "Pais_Nombre"))
            .Selected(New TField("OrdExt", "Transporte_Id", "Transporte_Id"))
            .Selected(New TField("TRANS", "Transporte_Nombre", "Transporte_Nombre"))
            .Selected(New TField("OrdExt", "Orden_Id", "Orden_Id"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Crea", "Orden_Fecha_Crea"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Aplica", "Orden_Fecha_Aplica"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Anula", "Orden_Fecha_Anula"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Confirmacion", "Orden_Fecha_Confirmacion"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Embarque", "Orden_Fecha_Embarque"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Arribo", "Orden_Fecha_Arribo"))
            .Selected(New TField("OrdExt", "Orden_Fecha_Entrega", "Orden_Fecha_Entrega"))
            .Selected(New TField("OrdExt", "Orden_Comentario", "Orden_Comentario"))
            .Selected(New TField("OrdExt", "Orden_Tipo_Transito", "Orden_Tipo_Transito"))
            .Selected(New TField("OrdExt", "Orden_Costo_Bruto", "Orden_Costo_Bruto"))
            .Selected(New TField("OrdExt", "Orden_Descuento", "Orden_Descuento"))
            .Selected(New TField("OrdExt", "Orden_ProntoPago", "Orden_ProntoPago"))
            .Selected(New TField("OrdExt", "Orden_Impuesto", "Orden_Impuesto"))
            .Selected(New TField("OrdExt", "Orden_Costo_Neto", "Orden_Costo_Neto"))
            .Selected(New TField("OrdExt", "Orden_Estado", "Orden_Estado"))

            ' The short aliases given here (OrdExt, S, P, AD, BOD, INC, MOD, PAIS, TRANS) are the
            ' ones every Selected, Where and OrdenBy call refers to, so they must match exactly.
            .From(New TFrom("Orden_Exterior_Encabezado", "OrdExt", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Aduana", "AD", True))
            .From(New TFrom("Bodega", "BOD", True))
            .From(New TFrom("Incoterm", "INC", True))
            .From(New TFrom("Moneda", "MOD", True))
            .From(New TFrom("Pais", "PAIS", True))
            .From(New TFrom("Transporte", "TRANS", True))

            ' The company filter is added unconditionally; the lookup-table conditions below then
            ' tie each lookup row to the same company through OrdExt.Emp_ID.
            .Where(New TField("OrdExt", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' A non-empty Sucursales list is passed as a set to the En operator. When it is empty
            ' the single Sucursal value is used with the same operator, so the query then covers
            ' just that branch.
            If _Param.Sucursales <> "" Then
                .Where(New TField("OrdExt", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            Else
                .Where(New TField("OrdExt", "Suc_Id"), OperadoresFiltros.En, New TValue(_Param.Sucursal))
            End If
            ' Branch rows are matched on company and branch; the warehouse is matched on company,
            ' branch and warehouse id, so a warehouse id is only meaningful within its branch.
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Suc_ID"))
            .Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Prov_Id"))

            ' The same Estado value is also used below to choose which date column the period
            ' filter applies to.
            .Where(New TField("OrdExt", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

            .Where(New TField("AD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("AD", "Aduana_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Aduana_Id"))
            .Where(New TField("BOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("BOD", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Suc_ID"))
            .Where(New TField("BOD", "Bodega_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Bodega_Id"))
            .Where(New TField("INC", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("INC", "Incoterm_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Incoterm_Id"))
            .Where(New TField("MOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("MOD", "Moneda_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Moneda_Id"))
            .Where(New TField("PAIS", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("PAIS", "Pais_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Pais_Id"))
            .Where(New TField("TRANS", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdExt", "Emp_ID"))
            .Where(New TField("TRANS", "Transporte_Id"), OperadoresFiltros.Igual, New TField("OrdExt", "Transporte_Id"))

            ' Estado is uppercased only for choosing the date column. RE, AP and TE filter on the
            ' apply date, GU on creation, AN on annulment and AF on Orden_Fecha_Fiscal. Any other
            ' value adds no date filter, so orders of every date in that state are returned. Dates
            ' are turned into YYYYMMdd text and compared with Fecha_Inicio and Fecha_Fin
            ' inclusively. The bounds must use the same eight-digit form, because fixed-width
            ' year-month-day text sorts in date order.
            Select Case _Param.Estado.ToUpper
                Case "RE"
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "GU"
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AP", "TE"
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AN"
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AF"
                    ' Orden_Fecha_Fiscal is only filtered on here; it is not among the selected
                    ' columns.
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdExt", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            End Select
            ' Sorting by branch name first and then by order id keeps each branch's orders
            ' together in ascending id order.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("OrdExt", "Orden_Id", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table is ignored, leaving _Datos unchanged. Otherwise it is renamed
    ''' "Orden_Exterior_RE" whatever Estado was, so readers of _Datos find it under that one name
    ''' for every state.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Orden_Exterior_RE"
            Me._Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
