' Builds the "Ventas por Cajas" report: Generar_Query fills the inherited _Query with totals per
' branch and cash register from invoice headers, split by payment method. The query covers one
' company, a set of branches and a date range. LlenarDataSet adds a copy of the result, named
' "VentasXCajas", to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports System.Data

''' <summary>
''' Clase que genera el reporte de "Ventas por Cajas"
''' </summary>
Public Class TRepFact_VentasXCajas
    Inherits TReporteBase
    Private Const _NombreDataSet As String = "DsReportes"

    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, _NombreDataSet)
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim WhenExp As TCase
        ' The CASE takes Factura_Total only when Tipo_Id is 3 and 0 otherwise. Summing it gives
        ' Factura_Devoluciones; for example, rows of type 3 with total 50 and type 1 with total 80
        ' give 50.
        WhenExp = New TCase(New TField("E", "Tipo_Id"), New TValue(0))
        With WhenExp
            .AddWhen(New TValue(3), New TField("E", "Factura_Total"))
        End With
        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TSum(New TField("E", "Factura_SubTotal"), "Ventas_Brutas"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Factura_Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Redondeo"), "Factura_Redondeo"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_FP_NotaCredito"), "Factura_NotaCredito"))
            .Selected(New TSum(WhenExp, "Factura_Devoluciones"))
            .Selected(New TSum(New TField("E", "Factura_FP_Efectivo"), "Factura_Efectivo"))
            .Selected(New TSum(New TField("E", "Factura_FP_Tarjeta"), "Factura_Tarjeta"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cheque"), "Factura_Cheque"))
            .Selected(New TSum(New TField("E", "Factura_FP_Monedero"), "Factura_Monedero"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cupon"), "Factura_Cupones"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Invoice headers whose document type id is 0 are left out of every sum.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            ' Factura_Fecha is compared as year-month-day text, so the date parameters must use
            ' that same layout.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Output is ordered by branch name, then register name, both ascending.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Caja_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing, leaving _Datos without "VentasXCajas".
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Copy gives a table that belongs to no DataSet, which Tables.Add needs. The name is set on
    ''' both the source and the copy so the added table is "VentasXCajas".
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As System.Data.DataTable
        Dim DtResultado As New DataTable()
        Dt.TableName = "VentasXCajas"
        DtResultado = Dt.Copy()
        DtResultado.TableName = "VentasXCajas"
        Return DtResultado
    End Function

End Class
