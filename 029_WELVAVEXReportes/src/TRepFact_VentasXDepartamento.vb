' Queries daily department sales statistics for the selected company, branches, departments and
' date range, grouped with a sum of each amount column and a derived total. Generar_Query builds
' the query in the inherited _Query. LlenarDataSet then adds a renamed copy of the result table to
' the inherited _Datos.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXDepartamento
    Inherits TReporteBase


    Sub New(ByVal pParamRep As TParamRep)

        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query
            ' Builds Venta_Total as ((Exento + Gravado) - Descuento + Gasto) + Impuesto for each
            ' statistics row before summing. Example: exempt 100, taxed 200, discount 30, expense
            ' 10 and tax 26 give 306.
            Dim OpeN As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
            Dim OpeN1 As New TExpOperation(OpeN, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
            Dim OpeN2 As New TExpOperation(OpeN1, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
            Dim OpeN3 As New TExpOperation(OpeN2, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

            .Selected(New TField("S", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("E", "Depto_ID", "Codigo"))
            .Selected(New TField("SB", "Depto_Nombre", "Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            .Selected(New TSum(OpeN3, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas", ""), "Cantidad"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Depto", "E", True))
            .From(New TFrom("Departamento", "SB", True))

            ' Branches are limited to the selected company and branch set. Statistics rows must
            ' match a branch on Emp_Id and Suc_Id, and their Fecha_ID, turned into year-month-day
            ' digits, must fall within both bounds inclusive.
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            ' Departments are limited to _Param.Departamentos and joined to the statistics on
            ' Emp_Id and Depto_ID.
            .Where(New TField("SB", "Depto_ID"), OperadoresFiltros.En, New TConjunto(_Param.Departamentos))
            .Where(New TField("SB", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("SB", "Depto_ID"), OperadoresFiltros.Igual, New TField("E", "Depto_ID"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("SB", "Depto_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    ''' <summary>
    ''' Nothing is added to _Datos when the result table is missing.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' The rename comes before Copy, so the copy added to _Datos carries the name "Ventas".
        Dt.TableName = "Ventas"
        Dim NEWDT As New DataTable("Ventas")
        NEWDT = Dt.Copy
        Return NEWDT
    End Function

End Class
