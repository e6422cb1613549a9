Imports Tablas = WELVAVEX.AccesoDatos

Public Class TRepFact_ClientesAtendidosXSucursal
    Inherits WELVAVEX.Reportes.TReporteBase
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New Tablas.TField("EM", "Emp_Id", "Empresa_Id"))
            .Selected(New Tablas.TField("EM", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New Tablas.TField("E", "Suc_Id", "Sucursal_Id"))
            .Selected(New Tablas.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            ' Converting to a YYYYMMDD string and back drops the time of day, so invoices from the
            ' same day share one Fecha value.
            .Selected(New Tablas.TStringTODate(New Tablas.TDateTOString(New Tablas.TField("E", "Factura_Fecha"), Tablas.FormatoFechas._YYYYMMDD, ""), "Fecha"))
            ' The Distinct in the alias makes a customer with several invoices count once.
            .Selected(New Tablas.TCount(New Tablas.TField("Distinct E", "Cliente_Id"), "Clientes"))
            .Selected(New Tablas.TSum(New Tablas.TField("E", "Factura_articulos"), "Articulos"))
            .Selected(New Tablas.TSum(New Tablas.TField("E", "Factura_Total"), "Ventas"))
            .Selected(New Tablas.TAVG(New Tablas.TField("E", "Factura_Total"), "Promedio"))

            .From(New Tablas.TFrom("Empresa", "EM", True))
            .From(New Tablas.TFrom("Sucursal", "S", True))
            .From(New Tablas.TFrom("Factura_Encabezado", "E", True))


            .Where(New Tablas.TField("EM", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TValue(_Param.Empresa))
            .Where(New Tablas.TField("S", "Suc_Id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.Sucursales))
            .Where(New Tablas.TField("S", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("EM", "Emp_Id"))
            .Where(New Tablas.TField("E", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("S", "Emp_Id"))
            ' Invoices with TipoDoc_id 0 are left out of every count and sum.
            .Where(New Tablas.TField("E", "TipoDoc_id"), Tablas.OperadoresFiltros._Distinto, New Tablas.TValue(0))
            .Where(New Tablas.TField("E", "Suc_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("S", "Suc_ID"))
            ' This range compares YYYYMMDD text, so Fecha_Inicio and Fecha_Fin must use that same
            ' format for the bounds to hold. Both ends are inclusive.
            .Where(New Tablas.TDateTOString(New Tablas.TField("E", "Factura_Fecha"), Tablas.FormatoFechas._YYYYMMDD), Tablas.OperadoresFiltros._Mayor_Igual, New Tablas.TValue(_Param.Fecha_Inicio))
            .Where(New Tablas.TDateTOString(New Tablas.TField("E", "Factura_Fecha"), Tablas.FormatoFechas._YYYYMMDD), Tablas.OperadoresFiltros._Menor_Igual, New Tablas.TValue(_Param.Fecha_Fin))

            .OrdenBy(New Tablas.TField("S", "Suc_Nombre"), Tablas.TipoOrden._ASC)

            .OrdenBy(New Tablas.TStringTODate(New Tablas.TDateTOString(New Tablas.TField("E", "Factura_Fecha"), Tablas.FormatoFechas._YYYYMMDD, "Fecha")), Tablas.TipoOrden._ASC)


        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable("Clientes_Atendidos")
        ' Dt.Copy keeps Dt's name, so Dt is renamed before copying and the table built above is
        ' discarded.
        Dt.TableName = "Clientes_Atendidos"
        _Ds = Dt.Copy
        Return _Ds

    End Function

End Class
