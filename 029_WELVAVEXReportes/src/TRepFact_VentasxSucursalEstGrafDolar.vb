' Builds and runs a per-branch sales total for one company, a set of branches and an inclusive
' date range. Each daily amount is first multiplied by that row's stored exchange rate, and only
' then is it summed. Generar_Query composes these converted amounts into a single Venta_Total next
' to article and customer counts. LlenarDataSet adds a renamed copy of the result to _Datos.
' Cargar_Moneda reads company parameters and an exchange-rate differential through the inherited
' transaction's connection.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros
Imports Newtonsoft.Json
Public Class TRepFact_VentasxSucursalEstGrafDolar
    Inherits TReporteBase
    ''' <summary>
    ''' These fields are assigned only in Cargar_Moneda.
    ''' </summary>
    Private _ParamEmpresa As TRegParamEmpresa
    Private _Moneda_Tipo_Cambio As TMonedaCambio
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Protected Overrides Sub Generar_Query()
        Dim Precio_Gravado_ByTipoCambio As TExpOperation = Nothing
        Dim VCase_Ventas_Gravadas As TCase
        Dim Precio_Exento_BY_TipoCambio As TExpOperation = Nothing
        Dim VCase_Ventas_Exentas As TCase
        Dim Descuento_ByTipocamnio As TExpOperation = Nothing
        Dim VCase_Descuentos As TCase
        Dim Impuesto_ByTipoCambio As TExpOperation = Nothing
        Dim VCase_Impuestos As TCase
        Dim Porc_IVA As Double = 0
        Dim Gasto_ByTipoCambio As TExpOperation = Nothing
        Dim VCase_Gastos As TCase

        ' Each component is multiplied by Estadistica_Tipo_Cambio row by row, so every day's
        ' figures use that day's own rate before they are added up. For example, 200 taxed at rate
        ' 7.5 becomes 1500.
        Precio_Gravado_ByTipoCambio = New TExpOperation(New TField("E", "Estadistica_Precio_Gravado"), OperacionExp.Mult, New TField("E", "Estadistica_Tipo_Cambio"))
        Precio_Exento_BY_TipoCambio = New TExpOperation(New TField("E", "Estadistica_Precio_Exento"), OperacionExp.Mult, New TField("E", "Estadistica_Tipo_Cambio"))
        Descuento_ByTipocamnio = New TExpOperation(New TField("E", "Estadistica_Descuento"), OperacionExp.Mult, New TField("E", "Estadistica_Tipo_Cambio"))
        Impuesto_ByTipoCambio = New TExpOperation(New TField("E", "Estadistica_Impuesto"), OperacionExp.Mult, New TField("E", "Estadistica_Tipo_Cambio"))
        Gasto_ByTipoCambio = New TExpOperation(New TField("E", "Estadistica_Gasto"), OperacionExp.Mult, New TField("E", "Estadistica_Tipo_Cambio"))

        ' Each TCase takes the exchange-rate column and the converted product, and adds a branch
        ' that maps a rate value of 0 to 0. All five components follow this same pattern.
        VCase_Ventas_Gravadas = New TCase(New TField("E", "Estadistica_Tipo_Cambio"), Precio_Gravado_ByTipoCambio)
        With VCase_Ventas_Gravadas
            .AddWhen(New TValue(0), New TValue(0))
        End With

        VCase_Ventas_Exentas = New TCase(New TField("E", "Estadistica_Tipo_Cambio"), Precio_Exento_BY_TipoCambio)
        With VCase_Ventas_Exentas
            .AddWhen(New TValue(0), New TValue(0))
        End With
        VCase_Descuentos = New TCase(New TField("E", "Estadistica_Tipo_Cambio"), Descuento_ByTipocamnio)
        With VCase_Descuentos
            .AddWhen(New TValue(0), New TValue(0))
        End With
        VCase_Impuestos = New TCase(New TField("E", "Estadistica_Tipo_Cambio"), Impuesto_ByTipoCambio)
        With VCase_Impuestos
            .AddWhen(New TValue(0), New TValue(0))
        End With
        VCase_Gastos = New TCase(New TField("E", "Estadistica_Tipo_Cambio"), Gasto_ByTipoCambio)
        With VCase_Gastos
            .AddWhen(New TValue(0), New TValue(0))
        End With
        ' The converted total is exempt plus taxed, minus discount, plus expense, plus tax. For
        ' example, converted values 750, 1500, 225, 75 and 195 give 2295.
        Dim VOp_Venta_Neta As TExpOperation = New TExpOperation(VCase_Ventas_Exentas, OperacionExp.Suma, VCase_Ventas_Gravadas)
        Dim VOp_Venta_Dsto As TExpOperation = New TExpOperation(VOp_Venta_Neta, OperacionExp.Resta, VCase_Descuentos)
        Dim VOp_Venta_Gasto As TExpOperation = New TExpOperation(VOp_Venta_Dsto, OperacionExp.Suma, VCase_Gastos)
        Dim VOp_VENTA_TOTAL As TExpOperation = New TExpOperation(VOp_Venta_Gasto, OperacionExp.Suma, VCase_Impuestos)

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Articulos"), "Cantidad_Articulos"))
            .Selected(New TSum(New TField("E", "Estadistica_Clientes"), "Cantidad_Clientes"))
            ' Only the combined converted total is returned; the individual converted components
            ' feed it but are not selected.
            .Selected(New TSum(VOp_VENTA_TOTAL, "Venta_Total"))

            .From(New TFrom("Sucursal", "S"))
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The date bounds are inclusive and are compared with Fecha_Id as year-month-day text.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Mayoroigual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Menoroigual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
        End With
    End Sub
    ''' <summary>
    ''' The copy and the caller's table both end up named VentaXSucursal.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtRet As New DataTable
        Dt.TableName = "VentaXSucursal"
        DtRet = Dt.Copy
        DtRet.TableName = "VentaXSucursal"
        Return DtRet

    End Function
    ''' <summary>
    ''' The company parameters are stored only when Param.Load returns True. The differential lookup
    ''' then uses that company, the current time and the company's Moneda_Dolar.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Dim BRet As Boolean
        Dim Param As TParametrosEmpresa

        Param = New TParametrosEmpresa(_Transaccion.Conexion)
        If Param.Load(_Param.Empresa) Then
            _ParamEmpresa = Param.Param

        End If
        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Param.Empresa, Now, _ParamEmpresa.Moneda_Dolar)

        Return BRet
    End Function
End Class
