Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_VentasXDepartamentoDeta
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Total_Bruto is Exento + Gravado. Example: 100 + 200 = 300.
        Dim ExpPrecExent As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        ' Venta_Neta is Total_Bruto minus Descuento, e.g. 300 - 30 = 270.
        Dim ExpVentaBruta As New TExpOperation(ExpPrecExent, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim ExpVtaBrutaGasto As New TExpOperation(ExpVentaBruta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        ' Venta_Total adds Gasto and Impuesto to Venta_Neta, e.g. 270 + 10 + 26 = 306.
        Dim ExpVtaNetasImp As New TExpOperation(ExpVtaBrutaGasto, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))


        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' The article's main code is output under the name Articulo_Id, while the joins below
            ' use A.Articulo_Id.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("D", "Depto_Id", "Depto_Id"))
            .Selected(New TField("D", "Depto_Nombre", "Depto_Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Estadistica_Precio"))
            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas"), "Estadistica_Cantidad_Lineas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento"), "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado"), "Estadistica_Precio_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            .Selected(New TSum(ExpPrecExent, "Total_Bruto"))
            .Selected(New TSum(ExpVentaBruta, "Venta_Neta"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))
            .Selected(New TSum(ExpVtaNetasImp, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Estadistica_Gasto"))


            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Departamento", "D", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))


            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The department filter applies to the article's own department, and D is reached
            ' through the article, not through the statistics rows.
            .Where(New TField("A", "Depto_Id"), OperadoresFiltros.En, New TConjunto(_Param.Departamentos))


            ' Emp_Id is matched on every join so articles and departments of another company are
            ' not paired.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Depto_Id"), OperadoresFiltros.Igual, New TField("A", "Depto_Id"))


            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' The sort order gives branch, then department, then article, which the detail report
            ' relies on for nesting.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("D", "Depto_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dt.TableName = "VentasXDepartamentoDeta"
        Dim DTEncabezado As New DataTable("VentasXDepartamentoDeta")
        ' The copy belongs to no DataSet, so it can be added to _Datos. It keeps the name
        ' "VentasXDepartamentoDeta" set on Dt.
        DTEncabezado = Dt.Copy()
        Return DTEncabezado
    End Function
End Class
