' Builds one total per branch over a date range, in local amounts with no exchange-rate conversion
' and no per-day breakdown. Generar_Query fills the base class's _Query. LlenarDataSet receives
' the resulting table and adds a copy named "VentaXSucursal" to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports System.Data

Public Class TRepFact_VentasxSucursalEstGraf
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            Dim Neta As TExpOperation
            Dim _Bruta As TExpOperation

            ' Neta is exento+gravado and _Bruta subtracts the discount; _Bruta is what is
            ' published as Venta_Neta. The total adds gasto and impuesto but not
            ' Estadistica_Servicio. Example: exento 100, gravado 400, descuento 50, gasto 10,
            ' impuesto 64 give Neta 500, _Bruta 450, total 524.
            Neta = New TExpOperation(New TField("E", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
            _Bruta = New TExpOperation(Neta, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))

            Dim E As New TExpOperation(_Bruta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))

            Dim _Total As New TExpOperation(E, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' Only the branch id and name are selected outside a sum, and no date column is, so
            ' totals span the whole range rather than each day.
            .Selected(New TSum(New TField("E", "Estadistica_Articulos"), "Cantidad_Articulos"))
            .Selected(New TSum(New TField("E", "Estadistica_Clientes"), "Cantidad_Clientes"))
            .Selected(New TSum(_Total, "Venta_Total"))
            .Selected(New TSum(_Bruta, "Venta_Neta"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Dates are compared as YYYYMMDD text, inclusive at both ends, so the bounds need that
            ' same form.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))


            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table is skipped.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim _NDt As New DataTable
        ' The copy belongs to no DataSet, so it can be added to _Datos, where it keeps this name.
        Dt.TableName = "VentaXSucursal"
        _NDt = Dt.Copy
        _NDt.TableName = "VentaXSucursal"
        Return _NDt

    End Function

End Class
