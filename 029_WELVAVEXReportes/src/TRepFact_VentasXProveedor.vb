' Builds a sales-by-supplier query over daily supplier statistics, joined to company, branch and
' supplier. The rows are limited to the parameters' company, branches, suppliers and date range.
' Generar_Query composes a running arithmetic expression for total sales and fills _Query.
' LlenarDataSet sends the returned table through GenerarEncabezado, which renames and copies it,
' and adds the copy to _Datos. No date column is selected or ordered, only branch and supplier.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXProveedor
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Funciones"
    Protected Overrides Sub Generar_Query()
        Dim LPrecio_Exento As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"),
                                                OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))

        Dim LPrecio_Exento_2 As New TExpOperation(LPrecio_Exento, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim LPrecio_Exento_3 As New TExpOperation(LPrecio_Exento_2, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        ' Chains exento + gravado - descuento + gasto + impuesto; with 50, 150, 20, 10 and 15 the
        ' summed Venta_Total is 205.
        Dim LPrecio_Exento_4 As New TExpOperation(LPrecio_Exento_3, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))
        With _Query
            .Selected(New TField("E", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Codigo"))

            .Selected(New TField("P", "Prov_Nombre", "Nombre"))

            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))

            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))

            .Selected(New TSum(LPrecio_Exento_4, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas", ""), "Cantidad"))

            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Proveedor", "E", True))
            .From(New TFrom("Proveedor", "P", True))

            ' The company filter applies to the statistics rows, and EM and S are tied to it
            ' through the joins below.
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))

            ' Fecha_ID is compared as a YYYYMMdd string against both date parameters, inclusive at
            ' both ends.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))

            ' Suppliers are restricted to the requested set and matched to the statistics row by
            ' company and supplier id.
            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            .Where(New TField("P", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.Igual, New TField("E", "Prov_ID"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)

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
        ' Copy carries the Ventas name just set on Dt and yields a table outside any DataSet,
        ' which _Datos.Tables.Add requires.
        DtF = Dt.Copy()

        Return DtF
    End Function


#End Region

End Class
