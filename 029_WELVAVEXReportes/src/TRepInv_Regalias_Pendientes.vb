' Builds a query over preventa headers (A) and details (B), limited to one company, the selected
' branches and the selected casas. It adds branch, casa, article and vendor names, and passes the
' resulting table into the dataset. The joins are written as several FROM tables tied together by
' equality WHERE clauses, so they behave as inner joins: a row missing in any of them is dropped.
' LlenarDataSet renames the received table and adds it to the inherited _Datos as is.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepInv_Regalias_Pendientes
    Inherits TReporteBase
    '------------------------------------------------------------------------------
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    '------------------------------------------------------------------------------

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("A", "Suc_Id"))
            ' The id is concatenated with its name, using "-" as the separator. The same pattern
            ' is repeated for casa, client and vendor, each id column also being selected on its
            ' own.
            .Selected(New TConcat("A", "Suc_Id", "D", "Suc_Nombre", "Suc_Nombre", "-"))
            .Selected(New TField("C", "Casa_Id"))
            .Selected(New TConcat("C", "Casa_Id", "E", "Casa_Nombre", "Casa_Nombre", "-"))
            .Selected(New TField("A", "Preventa_Id"))
            .Selected(New TField("A", "Preventa_Fecha"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("A", "Cliente_Id"))
            .Selected(New TConcat("A", "Cliente_Id", "A", "Preventa_Cliente", "Preventa_Cliente", "-"))
            .Selected(New TField("A", "Vendedor_Id"))
            .Selected(New TConcat("A", "Vendedor_Id", "F", "Vendedor_Nombre_Completo", "Vendedor_Nombre_Completo", "-"))
            .Selected(New TField("B", "Detalle_Cantidad"))

            .From(New TFrom("PV_Preventa_Encabezado", "A", True))
            .From(New TFrom("PV_Preventa_Detalle", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Sucursal", "D", True))
            .From(New TFrom("Casa", "E", True))
            .From(New TFrom("Vendedor", "F", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Only headers with document type 8 and Preventa_Tipo 1 are included.
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(8))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Preventa_Tipo"), OperadoresFiltros.Igual, New TValue(1))

            ' Detail rows are matched to their header by company, branch and preventa id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Preventa_Id"), OperadoresFiltros.Igual, New TField("A", "Preventa_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' The casa filter is applied on Articulo_Info, so only articles belonging to the
            ' selected casas remain.
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("E", "Casa_Id"), OperadoresFiltros.Igual, New TField("C", "Casa_Id"))

            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("F", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))

            ' Rows are sorted by branch, then casa, then preventa, which is the grouping the
            ' report shows.
            .OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
            .OrdenBy("C", "Casa_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Preventa_Id", TipoOrden.Ascendente)
        End With
    End Sub
    '------------------------------------------------------------------------------

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' The table is added without copying, so it must not already belong to another DataSet. A
        ' Nothing table adds nothing.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Pendientes_Regalia"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
    '------------------------------------------------------------------------------

End Class
