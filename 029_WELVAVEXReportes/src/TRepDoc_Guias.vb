' Builds a two-table guide report. Generar_Query fills the inherited query with one header row per
' guide. LlenarDataSet, given that header DataTable, runs a second query for the guide lines
' matched to their dispatch headers, and adds both tables to the dataset. Both queries filter by
' the same company, branch list and inclusive creation-date range from the report parameters and
' sort by Guia_Id, so Guia_Encabezado and Guia_Detalle can be related through that column.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepDoc_Guias
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)

        MyBase.New(pParamRep, "DsReportes")



    End Sub


    Protected Overrides Sub Generar_Query()

        Dim Est As TCase

        ' The CASE maps the stored two-letter state codes to readable labels and keeps the output
        ' column named Guia_Estado. The else value is Nothing, so a code outside these four, such
        ' as "AN", gets whatever TCase yields without an else branch.
        Est = New TCase(New TField("A", "Guia_Estado"), Nothing, "Guia_Estado")

        With Est
            .AddWhen(New TValue("GU"), New TValue("GENERADO"))
            .AddWhen(New TValue("LI"), New TValue("LIQUIDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("NU"), New TValue("NUEVO"))
        End With


        ' Tables are only listed in From and are joined through the equality conditions in Where.
        ' A guide therefore appears only if its route, branch, truck, driver and creating user all
        ' have matching rows. Every table except Seg_Usuario is also restricted to the report
        ' company.
        With _Query
            .Selected(New TField("A", "Guia_Id"))
            .Selected(New TField("A", "Guia_Fec_Crea"))
            .Selected(New TField("R", "Ruta_Nombre"))
            .Selected(Est)
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("B", "Usuario_Id"))
            .Selected(New TField("B", "Usuario_Nombre"))
            .Selected(New TField("CA", "Camion_Nombre"))
            .Selected(New TField("CH", "Chofer_Nombre"))
            .From(New TFrom("Inv_Guia_Encabezado", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))
            .From(New TFrom("Inv_Ruta", "R", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Camion", "CA", True))
            .From(New TFrom("Chofer", "CH", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("CA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("CH", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TField("CA", "Camion_Id"))
            .Where(New TField("A", "Chofer_Id"), OperadoresFiltros.Igual, New TField("CH", "Chofer_Id"))
            .Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Guia_Usuario_Crea"))
            .Where(New TField("R", "Ruta_Id"), OperadoresFiltros.Igual, New TField("A", "Ruta_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Only guides whose branch is in the parameter's Sucursales set are kept.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The creation date is formatted as YYYYMMdd text and compared as a string, with both
            ' ends of the range inclusive. This gives the right result only because that
            ' fixed-width, year-first form sorts like the date itself, so Fecha_Inicio and
            ' Fecha_Fin must use the same format.
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .OrdenBy("A", "Guia_Id", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        ' The detail table is built before anything is added, so a failed detail query can stop
        ' both tables from being stored.
        Dim Dt1 As DataTable = Genera_Segunda_Tabla()

        ' Both tables are added only when both exist. If the detail query fails, the header is
        ' left out too, and _Datos gets no table from this report.
        If Not IsNothing(Dt) And Not IsNothing(Dt1) Then
            Dt.TableName = "Guia_Encabezado"
            _Datos.Tables.Add(Dt)

            Dt1.TableName = "Guia_Detalle"
            _Datos.Tables.Add(Dt1)
        End If

    End Sub

    Private Function Genera_Segunda_Tabla() As DataTable

        ' A separate query is built on the inherited transaction's connection, rather than the
        ' inherited _Query, because the detail rows have a different shape.
        Dim _Tabla As New TQuery(_Transaccion.Conexion)

        With _Tabla
            .Selected(New TField("B", "Guia_Id"))
            .Selected(New TField("S", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            ' The aliases Pedido, Estado, Lineas and Cantidad become the column names of the
            ' Guia_Detalle table.
            .Selected(New TField("D", "Pedido_Id", "Pedido"))
            .Selected(New TField("D", "SubPedido_Id"))
            ' Cliente_Id and Cliente_Nombre are combined into one column aliased Cliente, with " -
            ' " between them.
            .Selected(New TConcat("C", "Cliente_Id", "C", "Cliente_Nombre", "Cliente", " - "))
            .Selected(New TField("D", "Desp_Estado", "Estado"))
            .Selected(New TField("D", "Desp_Original_Lineas", "Lineas"))
            .Selected(New TField("D", "Desp_Original_Cantidad", "Cantidad"))

            .From(New TFrom("Inv_Guia_Encabezado", "A", True))
            .From(New TFrom("Inv_Guia_Detalle", "B", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Inv_Despacho_Encabezado", "D", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Each guide line is tied to its guide header, and to the dispatch header that has the
            ' same CEDI, branch, Pedido_Id and SubPedido_Id. That dispatch header then gives the
            ' customer and the branch name.
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TField("B", "Guia_Id"))
            .Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("D", "CEDI_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            .Where(New TField("B", "Documento_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id"))
            .Where(New TField("B", "SubDocumento_Id"), OperadoresFiltros.Igual, New TField("D", "SubPedido_Id"))
            .Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            ' These repeat the header query's branch and date filters on the guide header, so the
            ' detail rows come from guides in the same range.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .OrdenBy("A", "Guia_Id", TipoOrden.Ascendente)
        End With

        ' On success the rows in Data are returned. On failure the generated SQL and the error
        ' message are copied to the inherited fields, and Nothing is returned, which LlenarDataSet
        ' checks for.
        If _Tabla.Open Then

            Return _Tabla.Data

        Else
            _SQL = _Tabla.SQL
            _Msg_error = _Tabla.MSG_Error
            Return Nothing

        End If

    End Function

End Class
