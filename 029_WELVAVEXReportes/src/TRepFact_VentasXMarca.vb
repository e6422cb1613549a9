' Builds a sales-by-brand query over daily brand statistics, joined to company, branch and brand.
' The rows are limited to the parameters' company, branches, brands and date range, and a copy of
' the result is placed in the report dataset. Generar_Query composes running arithmetic
' expressions for gross and total sales before filling _Query. LlenarDataSet passes the returned
' table through GenerarEncabezado, which renames and copies it, and adds the copy to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXMarca
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Funciones"
    Protected Overrides Sub Generar_Query()
        ' Each expression wraps the previous one, building exento + gravado - descuento + gasto +
        ' impuesto step by step; only the first and the last are summed below.
        Dim LPrecio_Exento As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"),
                                                OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))

        Dim LPrecio_Exento_2 As New TExpOperation(LPrecio_Exento, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim LPrecio_Exento_3 As New TExpOperation(LPrecio_Exento_2, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim LPrecio_Exento_4 As New TExpOperation(LPrecio_Exento_3, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))
        With _Query
            .Selected(New TField("Emp", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("Emp", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("E", "Fecha_Id", "Fecha_Id"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("M", "Marca_Id", "Codigo"))

            .Selected(New TField("M", "Marca_Nombre", "Nombre"))

            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))

            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            .Selected(New TSum(LPrecio_Exento, "Venta_Bruta"))
            ' Venta_Bruta sums exempt plus taxed sales, and Venta_Total sums the full chain. A row
            ' with 100 exempt, 200 taxed, 10 discount, 5 expense and 30 tax gives 300 and 325.
            .Selected(New TSum(LPrecio_Exento_4, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas", ""), "Cantidad"))

            .From(New TFrom("Empresa", "Emp", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Marca", "E", True))
            .From(New TFrom("Marca", "M", True))

            .Where(New TField("Emp", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("Emp", "Emp_id"))


            ' Fecha_Id is turned into a YYYYMMdd string before it is compared with the start and
            ' end parameters, and both bounds are inclusive.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("M", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            .Where(New TField("M", "Marca_id"), OperadoresFiltros.Igual, New TField("E", "Marca_id"))
            ' The brand must match the statistics row within the same company and must be in the
            ' requested brand set.
            .Where(New TField("M", "Marca_id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))


            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Fecha_Id", TipoOrden.Ascendente)
            .OrdenBy("M", "Marca_Nombre", TipoOrden.Ascendente)


        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtF As New DataTable("Ventas")
        Dt.TableName = "Ventas"
        ' Copy keeps the Ventas name just set on Dt and returns a table that no DataSet owns. A
        ' DataTable that already belongs to one cannot be added to _Datos.
        DtF = Dt.Copy()

        Return DtF
    End Function


#End Region

End Class
