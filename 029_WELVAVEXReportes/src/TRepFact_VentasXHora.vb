' Builds an hour-by-hour sales summary from invoice headers joined to their branches, then stores
' the returned table in the report dataset. Generar_Query fills the inherited _Query with the
' selected columns, the joins, the filters taken from _Param, and the ordering. LlenarDataSet
' receives the resulting DataTable and adds it to _Datos under a fixed name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXHora
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Funciones"
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("E", "Emp_Id", "Emp_ID"))
            .Selected(New TField("E", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

            ' Takes the hour of each invoice timestamp, so rows are reported by hour of day
            ' whatever the date; the same hour expression is repeated in the ordering at the end.
            .Selected(New TDatePart(New TField("E", "Factura_Fecha"), PartOfDate.HH, "Ventas_Hora"))
            .Selected(New TCount(New TField("Distinct E", "Caja_Id"), "Ventas_Cajas"))
            .Selected(New TCount(New TField("E", "Cliente_Id "), "Ventas_Cliente"))
            .Selected(New TSum(New TField("E", "Factura_articulos"), "Ventas_Articulos"))
            .Selected(New TSum(New TField("E", "Factura_Gravado"), "Factura_Gravado"))
            .Selected(New TSum(New TField("E", "Factura_Exento"), "Factura_Exento"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            ' Leaves out invoice headers whose document type id is 0.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The upper bound is exclusive and one day past Fecha_Fin, so invoices timed at any
            ' point of the last day still qualify. If Fecha_Fin is day 10 at midnight, anything
            ' before day 11 at 00:00 is accepted.
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            .OrdenBy("E", "Emp_Id", TipoOrden.Ascendente)
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy(New TDatePart(New TField("E", "Factura_Fecha"), PartOfDate.HH, ""), TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' The table is named before it is added, so it can be found in _Datos by that name. It
            ' is added as is, not copied, and a null result adds nothing.
            Dt.TableName = "VentaXHora"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
#End Region

End Class
