' Builds a department-level sales summary for each branch, labelled as the chart variant. It joins
' branch, department and the daily per-department statistics, and filters by company, branch set,
' department set and date range. Unlike the detail report, it reads Estadistica_Vta_Dia_Depto and
' has no article columns or cost filter. Generar_Query fills _Query, and LlenarDataSet adds a copy
' named VentasXDepartamentoGraf to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXDepartamentoGraf
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' This is the same nested chain as the detail report. With exento 100, gravado 50,
        ' descuento 10, gasto 5 and impuesto 15, it gives 150, 140, 145 and 160 in turn.
        Dim ExpPrecExent As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        Dim ExpVentaBruta As New TExpOperation(ExpPrecExent, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim ExpVtaBrutaGasto As New TExpOperation(ExpVentaBruta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim ExpVtaNetasImp As New TExpOperation(ExpVtaBrutaGasto, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Depto_Id", "Depto_Id"))
            .Selected(New TField("D", "Depto_Nombre", "Depto_Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento"), "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado"), "Estadistica_Precio_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))

            ' The column names differ from the detail report. Exento plus gravado is Venta_Brutas
            ' here, and Venta_Neta holds the whole chain including gasto and impuesto (160 in the
            ' example) rather than the 140 left after the discount.
            .Selected(New TSum(ExpPrecExent, "Venta_Brutas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            .Selected(New TSum(ExpVtaNetasImp, "Venta_Neta"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Estadistica_Gasto"))


            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Departamento", "D", True))
            .From(New TFrom("Estadistica_Vta_Dia_Depto", "E", True))


            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Dates compare as YYYYMMdd strings, so the parameters must be in that same form for
            ' the range to hold.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The department filter applies directly to D because the statistics table joins on
            ' its own Depto_Id.
            .Where(New TField("D", "Depto_Id"), OperadoresFiltros.En, New TConjunto(_Param.Departamentos))


            ' Equality joins keep department and statistic rows inside the branch's company and
            ' tie each statistic row to its branch and its department.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("D", "Depto_Nombre", TipoOrden.Ascendente)
        End With


    End Sub
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' The name is set on the input and again on the copy, so the table added to _Datos is
    ''' VentasXDepartamentoGraf.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DTEncabezado As New DataTable()
        Dt.TableName = "VentasXDepartamentoGraf"
        DTEncabezado = Dt.Copy()
        DTEncabezado.TableName = "VentasXDepartamentoGraf"
        Return DTEncabezado
    End Function
End Class
