' Builds a sales-by-service report from two detail-level queries, one over invoice service lines
' and one over ticket service lines, joined with their document headers, the service catalog and
' the branch table. Generar_Query fills _Union with both queries as a UNION ALL, and LlenarDataSet
' receives the resulting DataTable, names it and stores it in _Datos. Both queries apply the same
' company, branch set, date range and service set taken from _Param. They must keep identical
' column order and types, because SQL matches union columns by position.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient


#Region " Reportes TPaqueteFacturas_Venta_Detalle "
''' <summary>
''' Report of invoice and ticket service-line amounts per service and branch; the query built here
''' is run by TReporteBase.
''' </summary>
Public Class TRepFact_VentaTipoServicio : Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)

        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        ' Clears _Query, since this report builds its result through _Union instead of a single
        ' query.
        _Query = Nothing

        Dim Qry As New TQuery(_Transaccion.Conexion)
        Dim Qry2 As New TQuery(_Transaccion.Conexion)

        ' UNION ALL keeps every row from both queries, so an invoice line and a ticket line with
        ' identical values both appear, and no duplicate-removal sort is paid for.
        _Union.Aplicar_Union_All = True

        With Qry

            ' These eleven columns must stay in the same order as Qry2's select list, or the union
            ' will mismatch or fail.
            .Selected(New TField("C", "Servicio_id"))
            .Selected(New TField("C", "Servicio_Nombre"))


            .Selected(New TField("B", "Factura_Fecha"))
            .Selected(New TField("A", "TipoDoc_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "factura_Id"))

            .Selected(New TField("A", "Detalle_Monto"))
            .Selected(New TField("A", "Detalle_Impuesto"))
            .Selected(New TField("A", "Detalle_Total"))

            .Selected(New TField("D", "Suc_Id"))
            .Selected(New TField("D", "Suc_Nombre"))

            .From(New TFrom("Factura_Detalle_Servicio", "A", True))
            .From(New TFrom("Factura_Encabezado", "B", True))
            .From(New TFrom("PV_Servicio", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            ' The first five equalities tie each detail line to its header on the composite key
            ' company, document type, branch, register and document id; the next pairs join the
            ' service catalog and branch by company plus id.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TField("B", "Caja_id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Servicio_id"), OperadoresFiltros.Igual, New TField("C", "Servicio_id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_id"))
            ' Restricts rows to the requested company and to the branches listed in
            ' _Param.Sucursales.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The header date is rendered as a yyyyMMdd string and compared as text with the
            ' parameter strings; this works because year, then month, then day digits make text
            ' order match calendar order, so the parameter values must use that same format.
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Only lines for services in _Param.Servicios are kept.
            .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.En, New TConjunto(_Param.Servicios))

            ' Excludes documents whose header Factura_Servicios is 0.
            .Where(New TField("B", "Factura_Servicios"), OperadoresFiltros.Diferente, New TValue(0))

        End With
        With Qry2

            .Selected(New TField("C", "Servicio_id"))
            .Selected(New TField("C", "Servicio_Nombre"))


            .Selected(New TField("B", "Factura_Fecha"))
            .Selected(New TField("A", "TipoDoc_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "factura_Id"))

            .Selected(New TField("A", "Detalle_Monto"))
            .Selected(New TField("A", "Detalle_Impuesto"))
            .Selected(New TField("A", "Detalle_Total"))

            .Selected(New TField("D", "Suc_Id"))
            .Selected(New TField("D", "Suc_Nombre"))

            ' Same shape as Qry, over ticket detail and ticket header, whose key and date columns
            ' also carry the Factura_ names.
            .From(New TFrom("Ticket_Detalle_Servicio", "A", True))
            .From(New TFrom("Ticket_Encabezado", "B", True))
            .From(New TFrom("PV_Servicio", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TField("B", "Caja_id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Servicio_id"), OperadoresFiltros.Igual, New TField("C", "Servicio_id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.En, New TConjunto(_Param.Servicios))

            .Where(New TField("B", "Factura_Servicios"), OperadoresFiltros.Diferente, New TValue(0))

        End With

        ' Invoice query is added first, then the ticket query; both are combined by _Union using
        ' the union-all setting above.
        _Union.AddSql(Qry)
        _Union.AddSql(Qry2)

    End Sub
    ''' <summary>
    ''' Skips a Nothing table; otherwise names it and adds it to _Datos, where adding a second table
    ''' with the same name would throw, so this expects one call per dataset.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "Fact_VentaTipoServicio"

            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class

#End Region
