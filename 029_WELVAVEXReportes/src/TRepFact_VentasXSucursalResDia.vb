' Builds and runs a daily sales summary per branch over an inclusive date range for one company
' and a chosen set of branches. Generar_Query fills the inherited _Query, using the inherited
' _Param, with sums of the daily branch statistics and several derived totals. LlenarDataSet then
' adds a renamed copy of the result to _Datos. When no table is returned, nothing is added.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros
Imports Newtonsoft.Json

Public Class TRepFact_VentasXSucursalResDia
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
    Protected Overrides Sub Generar_Query()
        ' The running chain gives gross, net and total. For example, 100 exempt, 200 taxed, 30
        ' discount, 10 expense, 5 service and 26 tax give Venta_Bruta 300, Venta_Neta 270 and
        ' Venta_Total 311.
        Dim OperUno As TExpOperation = New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        Dim OperDos As TExpOperation = New TExpOperation(OperUno, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim OperTres As TExpOperation = New TExpOperation(OperDos, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim OperCuatro As TExpOperation = New TExpOperation(OperTres, OperacionExp.Suma, New TField("E", "Estadistica_Servicio"))
        Dim OperCinco As TExpOperation = New TExpOperation(OperCuatro, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Fecha_Id", "Fecha_Id"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado"), "Estadistica_Precio_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento"), "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Articulos"), "Estadistica_Articulos"))
            .Selected(New TSum(New TField("E", "Estadistica_Clientes"), "Estadistica_Clientes"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            ' Venta_Bruta and Venta_Neta reuse the intermediate steps of the chain, so changing
            ' OperUno or OperDos also changes Venta_Total.
            .Selected(New TSum(OperUno, "Venta_Bruta"))
            .Selected(New TSum(OperDos, "Venta_Neta"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))
            .Selected(New TSum(OperCinco, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Estadistica_Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Servicio"), "Estadistica_Servicio"))

            .From(New TFrom("Sucursal", "S"))
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Both date bounds are inclusive and are compared against Fecha_Id rendered as
            ' year-month-day text.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Mayoroigual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Menoroigual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Rows are sorted by branch name, then by date, so each branch's days appear
            ' consecutively.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Fecha_Id", TipoOrden.Ascendente)
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub
    ''' <summary>
    ''' The name VentasXSucursalRes is set on the copy explicitly, and on the caller's table too.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtRet As New DataTable
        Dt.TableName = "VentasXSucursalRes"
        DtRet = Dt.Copy
        DtRet.TableName = "VentasXSucursalRes"
        Return DtRet

    End Function
End Class
