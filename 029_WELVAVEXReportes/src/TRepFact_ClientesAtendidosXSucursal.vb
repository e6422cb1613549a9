' Builds a per-branch, per-day customer report: Generar_Query describes the SQL through the
' inherited _Query builder, joining company, branch and invoice-header rows and aggregating
' customers, items and sales, with filters taken from the inherited _Param. LlenarDataSet then
' adds a renamed copy of the result table to the inherited _Datos set.
Imports AccesoDatos = WELVAVEX.AccesoDatos

Public Class TRepFact_ClientesAtendidosXSucursal
    Inherits WELVAVEX.Reportes.TReporteBase
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New AccesoDatos.TField("EM", "Emp_Id", "Empresa_Id"))
            .Selected(New AccesoDatos.TField("EM", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New AccesoDatos.TField("E", "Suc_Id", "Sucursal_Id"))
            .Selected(New AccesoDatos.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            ' Formatting Factura_Fecha as YYYYMMdd and parsing it back drops any time of day, so
            ' every invoice of one day yields the same Fecha value.
            .Selected(New AccesoDatos.TStringTODate(New AccesoDatos.TDateTOString(New AccesoDatos.TField("E", "Factura_Fecha"), AccesoDatos.FormatoFechas.YYYYMMdd, ""), "Fecha"))
            ' Distinct is passed in the alias slot so the count covers distinct Cliente_Id values,
            ' and a customer with three invoices that day counts once.
            .Selected(New AccesoDatos.TCount(New AccesoDatos.TField("Distinct E", "Cliente_Id"), "Clientes"))
            .Selected(New AccesoDatos.TSum(New AccesoDatos.TField("E", "Factura_articulos"), "Articulos"))
            .Selected(New AccesoDatos.TSum(New AccesoDatos.TField("E", "Factura_Total"), "Ventas"))
            .Selected(New AccesoDatos.TAVG(New AccesoDatos.TField("E", "Factura_Total"), "Promedio"))

            .From(New AccesoDatos.TFrom("Empresa", "EM", True))
            .From(New AccesoDatos.TFrom("Sucursal", "S", True))
            .From(New AccesoDatos.TFrom("Factura_Encabezado", "E", True))


            .Where(New AccesoDatos.TField("EM", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))
            .Where(New AccesoDatos.TField("S", "Suc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.Sucursales))
            .Where(New AccesoDatos.TField("S", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("EM", "Emp_Id"))
            .Where(New AccesoDatos.TField("E", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("S", "Emp_Id"))
            .Where(New AccesoDatos.TField("E", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
            .Where(New AccesoDatos.TField("E", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("S", "Suc_ID"))
            ' The date range is compared on the YYYYMMdd text, so Fecha_Inicio and Fecha_Fin must
            ' arrive in that same form for text order to match date order.
            .Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("E", "Factura_Fecha"), AccesoDatos.FormatoFechas.YYYYMMdd), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(_Param.Fecha_Inicio))
            .Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("E", "Factura_Fecha"), AccesoDatos.FormatoFechas.YYYYMMdd), AccesoDatos.OperadoresFiltros.MenorOIgual, New AccesoDatos.TValue(_Param.Fecha_Fin))

            .OrdenBy(New AccesoDatos.TField("S", "Suc_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            .OrdenBy(New AccesoDatos.TStringTODate(New AccesoDatos.TDateTOString(New AccesoDatos.TField("E", "Factura_Fecha"), AccesoDatos.FormatoFechas.YYYYMMdd, "Fecha")), AccesoDatos.TipoOrden.Ascendente)


        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            ' A Nothing result adds no table, and Tables.Add throws if _Datos already holds a
            ' table named Clientes_Atendidos.
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable("Clientes_Atendidos")
        ' Renaming Dt before Copy makes the returned copy carry the report table name. Dt itself
        ' keeps the new name, and the table created just above is replaced by the copy.
        Dt.TableName = "Clientes_Atendidos"
        _Ds = Dt.Copy
        Return _Ds

    End Function

End Class
