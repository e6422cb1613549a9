' Builds a per-article sales report classified by the AxC_ABC value that Articulo_X_Compra stores
' for each branch. The query joins branch, article, that per-branch article record and the daily
' per-article statistics. It is limited to the requested company, branches, ABC classes, optional
' article list and date range. Statistic rows match the record on branch, warehouse and article,
' which ties each sale to one classification. Generar_Query fills _Query, and LlenarDataSet adds a
' copy named VentaABC to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_VentasXExistenciaABC
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub


    Protected Overrides Sub Generar_Query()

        ' Five expressions are built from two bases. Take a row with exento 100, gravado 50, costo
        ' 90, descuento 10, gasto 5 and impuesto 15: ExpPrecExent gives 150, ExpVentaBruta (minus
        ' cost) 60, ExpDescuentos (minus discount) 140, ExpVtaBrutaGasto 145 and ExpVtaNetaImp
        ' 160.
        Dim ExpPrecExent As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        Dim ExpVentaBruta As New TExpOperation(ExpPrecExent, OperacionExp.Resta, New TField("E", "Estadistica_Costo"))
        Dim ExpDescuentos As New TExpOperation(ExpPrecExent, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim ExpVtaBrutaGasto As New TExpOperation(ExpDescuentos, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim ExpVtaNetaImp As New TExpOperation(ExpVtaBrutaGasto, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))


            ' In the example, Venta_Bruta is 150, Venta_Neta 140, Utilidad_Bruta 60 and
            ' Venta_Total 160. ExpVentaBruta feeds Utilidad_Bruta, while Venta_Bruta comes from
            ' ExpPrecExent.
            .Selected(New TSum(ExpPrecExent, "Venta_Bruta"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Estadistica_Costo"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Estadistica_Gasto"))
            .Selected(New TSum(ExpDescuentos, "Venta_Neta"))
            .Selected(New TSum(ExpVentaBruta, "Utilidad_Bruta"))
            .Selected(New TSum(ExpVtaNetaImp, "Venta_Total"))
            ' AxC_ABC is a plain column among the sums; the same value drives the class filter and
            ' the ordering below.
            .Selected(New TField("AxC", "AxC_ABC", "AxC_ABC"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Articulo_X_Compra", "AXC", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))


            ' The company and branch parameters restrict S, and the equalities after them keep the
            ' article and its per-branch record in that company and branch.
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("AXC", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("AXC", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Only articles whose ABC value is in the Rotaciones parameter set are kept.
            .Where(New TField("AXC", "AxC_ABC"), OperadoresFiltros.En, New TConjunto(_Param.Rotaciones))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXC", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXC", "Articulo_Id"))
            ' The article list filter is added only when Articulos is not an empty string;
            ' otherwise every article passing the other filters is included.
            If _Param.Articulos <> "" Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            ' The date bounds compare YYYYMMdd strings, so Fecha_Inicio and Fecha_Fin must use
            ' that form.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Statistic rows join the per-branch record by company, branch, warehouse and article.
            ' Sales in a warehouse with no matching Articulo_X_Compra row are therefore dropped.
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("AXC", "Emp_ID"))
            .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("AXC", "Suc_id"))
            .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AXC", "Bodega_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXC", "Articulo_Id"))

            ' Rows are ordered by branch, then ABC class, then article name, so each class forms a
            ' block within its branch.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("AXC", "AxC_ABC", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    ''' <summary>
    ''' When the query returns Nothing, _Datos gets no VentaABC table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Renames the input before copying so the copy is named VentaABC; Dt keeps the new name as
    ''' well.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dt.TableName = "VentaABC"
        Dim DTEncabezado As New DataTable("VentaABC")
        DTEncabezado = Dt.Copy()
        Return DTEncabezado
    End Function
End Class
