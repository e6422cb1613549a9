' Builds a per-branch, per-day sales summary in which each monetary column of the daily branch
' statistics is divided by the exchange rate stored on that row. Generar_Query assembles the query
' through the base class's _Query builder. LlenarDataSet receives the resulting table and adds a
' copy under a fixed name to _Datos. Cargar_Moneda reads the company parameters into
' _ParamEmpresa, then asks TMonedaCambio for the differential of the company's dollar currency.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports System.Data
Imports Welvavex.Parametros


Public Class TRepFact_VentasXSucursalResDiaDolar
    Inherits TReporteBase

    ''' <summary>
    ''' Company parameters filled by Cargar_Moneda; stays Nothing until that runs and Load returns
    ''' True.
    ''' </summary>
    Dim _ParamEmpresa As TRegParamEmpresa
    Dim _Moneda_Tipo_Cambio As TMonedaCambio


    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub


    ''' <summary>
    ''' When Dt is Nothing no table is added, so _Datos holds nothing for this report.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function Cargar_Moneda() As Boolean
        Dim _paramEmp As New TParametrosEmpresa(_Transaccion.Conexion)
        If _paramEmp.Load(_Param.Empresa) = True Then
            _ParamEmpresa = _paramEmp.Param
        End If
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        ' The date passed is Now, the moment of the call, not any date from the report's range.
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Param.Empresa, Now, _ParamEmpresa.Moneda_Dolar)

    End Function

    Protected Overrides Sub Generar_Query()

        Dim E1 As TExpOperation = Nothing
        Dim E2 As TExpOperation = Nothing
        Dim E3 As TExpOperation = Nothing
        Dim E4 As TExpOperation = Nothing
        Dim E5 As TExpOperation = Nothing
        Dim E6 As TExpOperation = Nothing


        ' Each amount is divided by the rate stored on its own statistics row, so every day
        ' converts at its own rate: a gravado of 1000 at rate 20 becomes 50.
        E1 = New TExpOperation(New TField("E", "Estadistica_Precio_Gravado"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))
        E2 = New TExpOperation(New TField("E", "Estadistica_Precio_Exento"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))
        E3 = New TExpOperation(New TField("E", "Estadistica_Descuento"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))

        E4 = New TExpOperation(New TField("E", "Estadistica_Impuesto"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))
        E5 = New TExpOperation(New TField("E", "Estadistica_Gasto"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))
        E6 = New TExpOperation(New TField("E", "Estadistica_Servicio"), OperacionExp.Div, New TField("E", "Estadistica_Tipo_Cambio"))


        ' The CASE on the rate yields 0 when the rate is 0 and the quotient otherwise, so a row
        ' with no rate adds zero instead of dividing by zero; C2 to C6 apply the same guard to the
        ' other columns.
        Dim C1 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E1)
        C1.AddWhen(New TValue(0), New TValue(0))

        Dim C2 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E2)
        C2.AddWhen(New TValue(0), New TValue(0))

        Dim C3 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E3)
        C3.AddWhen(New TValue(0), New TValue(0))

        Dim C4 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E4)
        C4.AddWhen(New TValue(0), New TValue(0))

        Dim C5 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E5)
        C5.AddWhen(New TValue(0), New TValue(0))

        Dim C6 As New TCase(New TField("E", "Estadistica_Tipo_Cambio"), E6)
        C6.AddWhen(New TValue(0), New TValue(0))

        ' Running totals of converted amounts: E11 is exento+gravado (Venta_Bruta), E12 subtracts
        ' descuento (Venta_Neta), then gasto, servicio and impuesto are added (Venta_Total). With
        ' gravado 50, exento 10, descuento 5, gasto 2, servicio 3, impuesto 8: bruta 60, neta 55,
        ' total 68.
        Dim E11 As New TExpOperation(C2, OperacionExp.Suma, C1)
        Dim E12 As New TExpOperation(E11, OperacionExp.Resta, C3)
        Dim E13 As New TExpOperation(E12, OperacionExp.Suma, C5)
        Dim E14 As New TExpOperation(E13, OperacionExp.Suma, C6)
        Dim E15 As New TExpOperation(E14, OperacionExp.Suma, C4)


        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre")) 'campos que voy a pedir
            .Selected(New TField("E", "Fecha_Id", "Fecha_Id"))
            ' Articulos and Clientes are counts and are summed unconverted; every other sum uses
            ' the guarded quotients.
            .Selected(New TSum(C1, "Estadistica_Precio_Gravado"))
            .Selected(New TSum(C2, "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Articulos"), "Estadistica_Articulos"))
            .Selected(New TSum(New TField("E", "Estadistica_Clientes"), "Estadistica_Clientes"))
            .Selected(New TSum(C3, "Estadistica_Descuento"))
            .Selected(New TSum(E11, "Venta_Bruta"))
            .Selected(New TSum(E12, "Venta_Neta"))
            .Selected(New TSum(C4, "Estadistica_Impuesto"))
            .Selected(New TSum(E15, "Venta_Total"))
            .Selected(New TSum(C5, "Estadistica_Gasto"))
            .Selected(New TSum(C6, "Estadistica_Servicio"))

            ' The two tables are joined through the Emp_Id and Suc_Id equalities below, not by a
            ' JOIN clause.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Fecha_Id is turned into YYYYMMDD text and compared with the bounds as text,
            ' inclusive at both ends, so the bounds order correctly only in the same eight-digit
            ' form.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' Rows come out by branch name, then in date order within each branch.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Fecha_Id", TipoOrden.Ascendente)

        End With
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim _NDt As New DataTable
        ' Both the incoming table and the copy get the name; Dt.Copy yields a new table with
        ' schema and rows that belongs to no DataSet, so it can be added to _Datos.
        Dt.TableName = "VentasXSucursalRes"
        _NDt = Dt.Copy
        _NDt.TableName = "VentasXSucursalRes"
        Return _NDt

    End Function

End Class
