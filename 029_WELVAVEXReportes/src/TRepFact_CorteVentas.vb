' Builds the branch sales-cut report by uniting two queries with matching column lists. One query
' reads Factura_Encabezado and tags its rows TipoVenta "Cerrada"; the other reads
' Ticket_Encabezado and tags its rows "Abierta". Each query joins branch, document header and
' user, and filters by company, selected branches, document types and date range. Each also sums
' subtotal, discount, total, tax and services. Generar_Query registers both queries in _Union, and
' LlenarDataSet later receives the resulting DataTable, renames it CorteVentas and adds a copy to
' _Datos.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TRepFact_CorteVentas
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' _Query is cleared because this report builds its SQL through the two local queries that
        ' are added to _Union at the end of this method.
        _Query = Nothing
        Dim MQueryFactura As New TQuery(_Transaccion.Conexion)
        Dim MQueryTicket As New TQuery(_Transaccion.Conexion)
        With MQueryFactura
            '=========================================================================
            'Seleccionando los campos
            '=========================================================================
            .Selected(New TValue("Cerrada", "TipoVenta"))
            .Selected(New TField("E", "Emp_Id", "Emp_Id"))
            .Selected(New TField("E", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TSum(New TField("E", "Factura_SubTotal"), "SubTotal"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Total"), "Total"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            ' Converting the date to yyyyMMdd text and back drops the time of day, so sales at
            ' 09:00 and at 18:30 on the same day yield the same Factura_Fecha value.
            .Selected(New TStringTODate(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd, ""), "Factura_Fecha"))
            ''==============================
            '' From
            ''==============================
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            ''==============================
            '' WHERE
            ''==============================
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Both bounds compare the yyyyMMdd text of Factura_Fecha with the report parameters,
            ' and both bounds are inclusive.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
        End With
        With MQueryTicket
            '=========================================================================
            'Seleccionando los campos
            '=========================================================================
            .Selected(New TValue("Abierta", "TipoVenta"))
            .Selected(New TField("E", "Emp_Id", "Emp_Id"))
            .Selected(New TField("E", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TSum(New TField("E", "Factura_SubTotal"), "SubTotal"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Total"), "Total"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TStringTODate(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd, ""), "Factura_Fecha"))

            ''==============================
            '' From
            ''==============================
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Ticket_Encabezado", "E", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            ''==============================
            '' WHERE
            ''==============================
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            ' The ordering is attached only to the ticket query. Factura_Fecha is given with an
            ' empty table alias, so it names the selected output column rather than a column of E.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Usuario_Id", TipoOrden.Ascendente)
            .OrdenBy("", "Factura_Fecha", TipoOrden.Ascendente)
        End With
        '=========================================================================
        'UNION
        '=========================================================================
        _Union.AddSql(MQueryFactura)
        _Union.AddSql(MQueryTicket)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        ' When Dt is Nothing, no table is added, and the report dataset then has no CorteVentas
        ' table.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        GenerarEncabezado = New DataTable("CorteVentas")

        ' Renaming Dt also renames the caller's table. DataTable.Copy carries that name, the
        ' structure and the rows into a new table, and that new table is what ends up in _Datos.
        Dt.TableName = "CorteVentas"
        GenerarEncabezado = Dt.Copy

        Return GenerarEncabezado
    End Function
End Class
