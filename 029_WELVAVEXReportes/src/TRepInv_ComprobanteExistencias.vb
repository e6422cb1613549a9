' Builds the stock statement query and shapes its result. Generar_Query fills the inherited
' _Query: it joins stock per warehouse, warehouse names, per-branch cost and article data through
' Where conditions, and keeps only the chosen company, the chosen branches and non-zero stock.
' LlenarDataSet then adds a copy of the result to _Datos, with a computed Valor column.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The stock statement (part 015 TReport, Inv_ComprobanteExistencias): for each warehouse of the
''' chosen branches and each article with stock there, its quantity, the branch's current cost and
''' the value (quantity times cost), by branch, warehouse and article name.
''' </summary>
Public Class TRepInv_ComprobanteExistencias
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Union = Nothing
        With _Query
            .Selected(New TField("AXB", "Suc_Id", "Suc_Id"))
            .Selected(New TField("AXB", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            ' The column named Articulo_Id carries the article's principal code, not its internal
            ' id, which is used only for joining.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("AXB", "AXB_Existencia", "Existencia"))
            .Selected(New TField("AXS", "AxS_Costo_Actual", "Costo"))
            .From(New TFrom("Articulo_x_Bodega", "AXB", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Only zero is excluded, so negative stock still appears.
            .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AXB", "Bodega_Id"))
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            ' The cost comes from Articulo_x_Sucursal for the warehouse's branch. An article with
            ' no row there for that branch drops out of the report, even if it has stock.
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
            .OrdenBy("AXB", "Suc_Id", TipoOrden.Ascendente)
            .OrdenBy("AXB", "Bodega_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' The table is copied, so the added column and the new name never touch the DataTable
            ' passed in.
            Dim tabla As DataTable = Dt.Copy
            tabla.TableName = "ComprobanteExistencias"
            tabla.Columns.Add("Valor", GetType(Double))
            For Each Fila As DataRow In tabla.Rows
                ' A null quantity or cost counts as 0. For example, Existencia 12 and Costo 2.5
                ' give 30, and a null Costo gives 0.
                Fila("Valor") = If(IsDBNull(Fila("Existencia")), 0, CDbl(Fila("Existencia"))) * If(IsDBNull(Fila("Costo")), 0, CDbl(Fila("Costo")))
            Next
            _Datos.Tables.Add(tabla)
        End If
    End Sub

End Class
