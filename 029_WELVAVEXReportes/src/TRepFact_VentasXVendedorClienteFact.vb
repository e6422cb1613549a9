' Lists invoice detail lines for one company with their branch, vendor, document type and per-line
' amounts, oldest invoice first. The rows are filtered by branch, vendor and date, and optionally
' by client and article. Three inner joins tie header E to its detail, branch and vendor rows,
' while the document type table is matched through plain Where conditions. LlenarDataSet stores
' the result in _Datos as Venta_Factura_Cliente.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXVendedorClienteFact
    Inherits TReporteBase

    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' A detail line belongs to a header only when all five key fields match. Because these are
        ' inner joins, a header with no detail, branch or vendor row drops out of the result.
        Dim jDet As New TJoin(TTipoJoin.Inner, "Factura_Detalle", "D", True)
        With jDet
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("D", "TipoDoc_id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("D", "Caja_Id"))
            .Where(New TField("E", "Factura_Id"), OperadoresFiltros.Igual, New TField("D", "Factura_Id"))
        End With

        Dim jSuc As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
        With jSuc
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        Dim jVen As New TJoin(TTipoJoin.Inner, "Vendedor", "V", True)
        With jVen
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
            .Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
        End With

        ' Builds a readable invoice number from the branch, register and invoice ids cast to text
        ' and joined with hyphens; for example branch 2, register 5 and invoice 1234 give
        ' 2-5-1234, returned as column Factura.
        Dim Cncat As New TConcat(New TCast(New TField("E", "Suc_Id"), TypeField.Varchar), New TCast(New TField("E", "Caja_Id"), TypeField.Varchar), "-")
        Dim Cncat1 As New TConcat(Cncat, New TCast(New TField("E", "Factura_Id"), TypeField.Varchar), "Factura", "-")

        With _Query

            .Selected(New TField("E", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("E", "Caja_Id"))
            .Selected(New TField("E", "Factura_Id"))
            .Selected(New TField("E", "TipoDoc_Id"))
            .Selected(New TField("G", "Tipo_Nombre"))
            .Selected(New TField("E", "Factura_Fecha"))
            .Selected(New TField("E", "Vendedor_Id"))
            .Selected(New TField("V", "Vendedor_Nombre"))
            .Selected(Cncat1)
            .Selected(New TField("E", "Cliente_Id"))
            .Selected(New TField("E", "Factura_Cliente"))
            .Selected(New TField("D", "Articulo_Id"))
            .Selected(New TField("D", "Detalle_Articulo_Nombre"))
            .Selected(New TField("D", "Detalle_Cantidad"))
            ' Each amount is the line quantity times a per-unit field of the detail; for example
            ' quantity 3 at unit price 10 gives Venta_Bruta 30.
            .Selected(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TField("D", "Detalle_Precio_Unitario"), "Venta_Bruta"))
            .Selected(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TField("D", "Detalle_Impuesto_Monto"), "Impuesto"))
            .Selected(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TField("D", "Detalle_Descuento_Monto"), "Descuento"))
            .Selected(New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TField("D", "Detalle_Total"), "Venta_Neta"))

            .From(New TFrom("Factura_Encabezado", "E", True))
            .From(jDet)
            .From(jSuc)
            .From(jVen)
            .From(New TFrom("Tipo_Documento", "G", True))


            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' Only these four document type ids are included.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto("1,4,3,5"))

            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))

            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The end bound is the day after Fecha_Fin, compared with a strict less-than. Invoices
            ' stamped at any time on the Fecha_Fin day, such as 23:59, are therefore still
            ' included.
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            ' Tipo_Documento is joined here by condition rather than by a TJoin, matching both the
            ' type and the company.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("G", "Tipo_id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_id"))

            .OrdenBy("E", "Factura_Fecha", TipoOrden.Ascendente)

            ' When all clients or all articles are chosen, no filter is added; otherwise only the
            ' listed client ids and article ids are kept.
            If Not _Param.TodosClientes Then .Where(New TField("E", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(_Param.Clientes))
            If Not _Param.TodosArticulos Then .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' When the table is Nothing, nothing is added to _Datos.
            Dt.TableName = "Venta_Factura_Cliente"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
