' Builds a report of sales with discounts, per branch and per discount. Generar_Query chains the
' branch, invoice header, invoice detail and per-line discount tables through equality filters. It
' limits them to the company, the chosen branches, the chosen discounts and a date range taken
' from _Param, and it sums discount amounts together with invoice expenses and services.
' LlenarDataSet then receives the query's result table and adds a copy named VentasConDescuento to
' the inherited _Datos set.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasConDescuento
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("F", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("F", "Factura_Cliente", "Factura_Cliente"))
            .Selected(New TField("D", "Descuento_Id", "Descuento_Id"))

            .Selected(New TField("D", "Descuento_Nombre", "Descuento_Nombre"))
            ' Each discount row adds its amount times the line quantity, so a discount of 5 on a
            ' line with quantity 3 adds 15 to Monto_Total.
            .Selected(New TSum(New TExpOperation(New TField("D", "Descuento_Monto"), OperacionExp.Mult, New TField("Detalle_Cantidad")), "Monto_Total"))

            'Agregando los servicios y los gastos puestos directamente a la cuenta
            .Selected(New TSum(New TField("F", "Factura_Gasto", ""), "Factura_Gasto"))
            ' The result column is named Factura_Servicio, without the final s of the source
            ' column.
            .Selected(New TSum(New TField("F", "Factura_Servicios", ""), "Factura_Servicio"))


            'FROM Sucursal S INNER JOIN Factura_Encabezado F ON F.Emp_Id = S.Emp_Id AND F.Suc_Id = S.Suc_Id INNER JOIN Factura_Detalle FD ON FD.Emp_Id = F.Emp_Id AND FD.TipoDoc_Id = F.TipoDoc_Id AND FD.Suc_Id = F.Suc_Id AND FD.Factura_Id = F.Factura_Id 
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Encabezado", "F", True))
            .From(New TFrom("Factura_Detalle", "FD", True))

            .From(New TFrom("Factura_Detalle_Descuento", "D", True))

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            ' Only invoices whose TipoDoc_id is above zero are counted, so zero or negative
            ' document types drop out.
            .Where(New TField("F", "TipoDoc_id"), OperadoresFiltros.Mayor, New TValue(0))

            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Invoice dates are compared as yyyyMMdd strings, so Fecha_Inicio and Fecha_Fin must
            ' use that form, and the range includes both ends.
            .Where(New TDateTOString(New TField("F", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("F", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))


            .Where(New TField("FD", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("FD", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("F", "TipoDoc_id"))
            .Where(New TField("FD", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
            ' Detail lines match their header on Caja_Id as well as on the keys in the comment
            ' above.
            .Where(New TField("FD", "Caja_Id"), OperadoresFiltros.Igual, New TField("F", "Caja_Id"))
            .Where(New TField("FD", "Factura_Id"), OperadoresFiltros.Igual, New TField("F", "Factura_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            .Where(New TField("D", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Id"))
            .Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Id"))
            .Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            ' Matching on Articulo_Id ties each discount row to one article line of the invoice,
            ' not to the whole invoice.
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("FD", "Articulo_Id"))
            .Where(New TField("D", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Param.Descuentos))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtEncabezado As New DataTable("VentasConDescuento")
        Dt.TableName = "VentasConDescuento"
        ' The copy takes its name from Dt, which is renamed just before Copy.
        DtEncabezado = Dt.Copy
        Return DtEncabezado
    End Function
End Class
