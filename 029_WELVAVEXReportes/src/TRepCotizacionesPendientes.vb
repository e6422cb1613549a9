' Builds a quotation report as one grouped SQL query over order headers with status "C", joined to
' branch, detail lines, article, client, per-line tax and discount rows and, optionally,
' commercial brand. The rows are limited by company, a set of branches and a date range.
' Generar_Query fills _Query through the builder types TField, TCase, TJoin and TFrom.
' LlenarDataSet then takes the resulting table, renames it and adds a copy to _Datos. One loaded
' general parameter controls the brand column, its join and its grouping, so all three must change
' together.
Imports WELVAVEX.AccesoDatos

Public Class TRepCotizacionesPendientes
    Inherits TReporteBase
    Public Sub New(pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' The parameters load on the report transaction's connection, and
        ' Utiliza_Marcas_Comerciales is read three times below, for the brand column, the brand
        ' join and the brand grouping.
        Dim Param = New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        Param.Load()
        Dim Case1 As TCase
        Case1 = New TCase(New TField("ESDP", "Articulo_Id"), New TField("A", "Articulo_Codigo_Principal"), "Artículo")
        Dim Join1, Join2, Join3, Join4, Join5, Join6, Join7 As TJoin
        With Case1
            .AddWhen(New TField("A", "Articulo_Codigo_Principal"), New TField("ESDP", "Articulo_Id"))
        End With
        ' Joins the branch on company and billing branch, which supplies the name shown under
        ' Farmacia.
        Join1 = New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        With Join1
            .Where(New TField("EOEP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("EOEP", "Orden_Suc_Factura"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        ' Detail lines match on company, CC_Id and order only; the tax and discount joins below
        ' also match Suc_Id and Articulo_Id.
        Join2 = New TJoin(TTipoJoin.Left, "Exp_Suborden_Detalle_Par", "ESDP", True)
        With Join2
            .Where(New TField("EOEP", "Emp_Id"), OperadoresFiltros.Igual, New TField("ESDP", "Emp_Id"))
            .Where(New TField("EOEP", "CC_Id"), OperadoresFiltros.Igual, New TField("ESDP", "CC_Id"))
            .Where(New TField("EOEP", "Orden_Id"), OperadoresFiltros.Igual, New TField("ESDP", "Orden_Id"))
        End With

        Join3 = New TJoin(TTipoJoin.Left, "Articulo", "A", True)
        With Join3
            .Where(New TField("ESDP", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("ESDP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        End With

        Join4 = New TJoin(TTipoJoin.Left, "Cliente", "C", True)
        With Join4
            .Where(New TField("EOEP", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("EOEP", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
        End With

        ' Inner joins after left joins keep only rows that have both a tax row and a discount row,
        ' which also removes headers with no detail. Each tax row combined with each discount row
        ' yields one row per pair before grouping.
        Join5 = New TJoin(TTipoJoin.Inner, "Exp_Suborden_Detalle_Impuesto_Par", "ESDIP", True)
        With Join5
            .Where(New TField("ESDP", "Emp_Id"), OperadoresFiltros.Igual, New TField("ESDIP", "Emp_Id"))
            .Where(New TField("ESDP", "Suc_Id"), OperadoresFiltros.Igual, New TField("ESDIP", "Suc_Id"))
            .Where(New TField("ESDP", "Orden_Id"), OperadoresFiltros.Igual, New TField("ESDIP", "Orden_Id"))
            .Where(New TField("ESDP", "CC_Id"), OperadoresFiltros.Igual, New TField("ESDIP", "CC_Id"))
            .Where(New TField("ESDP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("ESDIP", "Articulo_Id"))
        End With
        Join6 = New TJoin(TTipoJoin.Inner, "Exp_Orden_Detalle_Descuento_Par", "EODDP", True)
        With Join6
            .Where(New TField("ESDP", "Emp_Id"), OperadoresFiltros.Igual, New TField("EODDP", "Emp_Id"))
            .Where(New TField("ESDP", "Suc_Id"), OperadoresFiltros.Igual, New TField("EODDP", "Suc_Id"))
            .Where(New TField("ESDP", "Orden_Id"), OperadoresFiltros.Igual, New TField("EODDP", "Orden_Id"))
            .Where(New TField("ESDP", "CC_Id"), OperadoresFiltros.Igual, New TField("EODDP", "CC_Id"))
            .Where(New TField("ESDP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("EODDP", "Articulo_Id"))
        End With
        Join7 = New TJoin(TTipoJoin.Inner, "Marca_Comercial", "MC", True)
        With Join7
            .Where(New TField("EOEP", "Emp_Id"), OperadoresFiltros.Igual, New TField("MC", "Emp_Id"))
            .Where(New TField("EOEP", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("MC", "Marca_Comercial_Id"))
        End With

        With _Query
            .Selected(New TField("EOEP", "Orden_Suc_Factura", "'Id Sucursal'"))
            .Selected(New TField("S", "Suc_Nombre", "Farmacia"))
            .Selected(Case1)
            .Selected(New TField("A", "Articulo_Nombre", "Descripción"))
            .Selected(New TField("ESDP", "Detalle_Facturar", "Cantidad"))
            ' Sums the discount percentages in the group, rounds to 2 and turns null into 0 before
            ' appending "%". For example, 5 and 2.5 sum to 7.5.
            .Selected(New TField("", "Convert(Varchar, IsNull(Round(Sum(EODDP.Descuento_Porcentaje), 2), 0)) + '%'", "Descuento"))
            ' Computes quantity times price, subtracts the summed discount amounts, then adds tax
            ' on the undiscounted amount. For example, quantity 2 at 10 with a discount of 3 and a
            ' tax of 16 gives 20 - 3 + 3.2 = 20.2.
            .Selected(New TField("", "Round((ESDP.Detalle_Facturar * ESDP.Detalle_Precio_Unit) - Sum(IsNull(EODDP.Descuento_Monto, 0)) + (ESDP.Detalle_Facturar * ESDP.Detalle_Precio_Unit) * Sum(IsNull(ESDIP.Impuesto_Porc, 0) / 100), 2)", "'Precio Total'"))
            .Selected(New TField("EOEP", "Orden_Ubicacion_Nombre", "Ubicación"))
            .Selected(New TField("EOEP", "Ubicacion_Id", "Teléfono"))
            .Selected(New TField("EOEP", "Orden_Nivel1_Nombre", "'Nivel 1'"))
            .Selected(New TValue("Cotización", "'Tipo Documento'"))
            If Param.Param.Utiliza_Marcas_Comerciales = True Then
                .Selected(New TField("MC", "Marca_Nombre", "'Marca Comercial'"))
            End If
            .Selected(New TField("EOEP", "MonederoTarj_id", "Monedero"))
            ' Converts the validity in days to minutes: 3 days is 4320. A quote registered 4000
            ' minutes ago is Vigente and one registered 4321 minutes ago is Vencida. A null
            ' Cliente_Plazo_Validez_Cotizacion makes the comparison not true, so it falls to
            ' Vencida.
            .Selected(New TField("", "Case When DateDiff(Minute, EOEP.Orden_Inicio_Registro, GetDate()) <= ((C.Cliente_Plazo_Validez_Cotizacion * 24) * 60) Then 'Vigente' Else 'Vencida' End", "Estado"))
            .Selected(New TField("EOEP", "Orden_Id", "'Número Cotización'"))
            ' Style 103 formats the date as dd/mm/yyyy.
            .Selected(New TField("", "Convert(Varchar, EOEP.Orden_Inicio_Registro, 103)", "'Fecha de Emisión'"))
            .Selected(New TField("C", "Cliente_Plazo_Validez_Cotizacion", "'Plazo de Vigencia (días)'"))

            ' The joins are added in this order because Join3, Join5 and Join6 refer to the ESDP
            ' alias that Join2 introduces.
            .From(New TFrom("Exp_Orden_Encabezado_Par", "EOEP", True))
            .From(Join1)
            .From(Join2)
            .From(Join3)
            .From(Join4)
            .From(Join5)
            .From(Join6)
            If Param.Param.Utiliza_Marcas_Comerciales = True Then
                .From(Join7)
            End If
            .Where(New TField("EOEP", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("EOEP", "Orden_Suc_Factura"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("EOEP", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("C"))
            ' Style 112 yields a yyyymmdd string, so both bounds are compared as text and are
            ' inclusive. Fecha_Inicio and Fecha_Fin must use the same form for the range to hold.
            .Where(New TField("Convert(Varchar(10), EOEP.Orden_Inicio_Registro, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(Varchar(10), EOEP.Orden_Inicio_Registro, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Every non-aggregated selected column is grouped, including the raw discount and tax
            ' columns. Each distinct discount or tax value therefore forms its own group, and the
            ' Sum calls only add within it.
            .GroupBy("EOEP", "Orden_Suc_Factura")
            .GroupBy("S", "Suc_Nombre")
            .GroupBy("ESDP", "Articulo_Id")
            .GroupBy("A", "Articulo_Codigo_Principal")
            .GroupBy("A", "Articulo_Nombre")
            .GroupBy("EODDP", "Descuento_Porcentaje")
            .GroupBy("ESDP", "Detalle_Facturar")
            .GroupBy("ESDP", "Detalle_Precio_Unit")
            .GroupBy("EODDP", "Descuento_Monto")
            .GroupBy("ESDIP", "Impuesto_Porc")
            .GroupBy("EOEP", "Orden_Ubicacion_Nombre")
            .GroupBy("EOEP", "Ubicacion_Id")
            .GroupBy("EOEP", "Orden_Nivel1_Nombre")
            If Param.Param.Utiliza_Marcas_Comerciales = True Then
                .GroupBy("MC", "Marca_Nombre")
            End If
            .GroupBy("EOEP", "MonederoTarj_id")
            .GroupBy("EOEP", "Orden_Inicio_Registro")
            .GroupBy("EOEP", "Orden_Id")
            .GroupBy("C", "Cliente_Plazo_Validez_Cotizacion")

            ' Sorts by branch, then by article id and code, then by quotation number.
            .OrdenBy(New TField("EOEP", "Orden_Suc_Factura"), TipoOrden.Ascendente)
            .OrdenBy(New TField("ESDP", "Articulo_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("A", "Articulo_Codigo_Principal"), TipoOrden.Ascendente)
            .OrdenBy(New TField("EOEP", "Orden_Id"), TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A null table is ignored. Otherwise the table is renamed before copying, so the copy placed
    ''' in _Datos carries the name Exp_Orden_Repartidor.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Exp_Orden_Repartidor"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' The table created on the next line is replaced by Dt.Copy, which carries over Dt's schema,
    ''' rows and name. The table added to _Datos is this copy, and Dt itself is never added.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim lDt As New DataTable("Exp_Orden_Repartidor")
        lDt = Dt.Copy
        Return lDt
    End Function

End Class
