' Builds the query for a report of article prices per branch under their pricing policies, and
' adds the result to the report dataset as Politica_Articulo. All tables except the tax table are
' linked by where conditions. A row therefore appears only when the price, the article-per-branch
' record, the article, its policy, the policy's formula type, the category, the article type and
' the branch all exist. Filters come from _Param, and LlenarDataSet stores a renamed copy of the
' returned table.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepPre_PoliticaArticulo
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            ' This is a left join, so articles without a tax row still appear; each matching tax
            ' row gives its own output row.
            Dim wJoinImpuestoArticulo As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "I", True)
            With wJoinImpuestoArticulo
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("I", "Articulo_Id"))
            End With


            .Selected(New TField("D", "Politica_Id"))
            .Selected(New TField("D", "Politica_Nombre"))
            .Selected(New TField("E", "Precio_Tipo_Formula_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("A", "PAxS_Precio1"))
            .Selected(New TField("B", "AxS_Precio1"))
            .Selected(New TField("A", "PAxS_Precio1_Estado"))
            .Selected(New TField("C", "Articulo_Costo_Bruto"))
            .Selected(New TField("C", "Articulo_Precio_Maximo"))
            .Selected(New TField("C", "Articulo_Costo_Neto"))
            .Selected(New TField("B", "AxS_Costo_Actual"))
            .Selected(New TField("F", "Categoria_Nombre"))
            .Selected(New TField("F", "Categoria_Id"))
            .Selected(New TField("G", "Tipo_Articulo_Nombre"))
            .Selected(New TField("G", "Tipo_Articulo_Id"))
            .Selected(New TField("S", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("", "B.AxS_Precio1 *  (1 + (IsNull(I.Impuesto_Monto,0)/100))", "PrecioII"))

            .From(New TFrom("Precio_Articulo_X_Sucursal", "A", True))
            .From(New TFrom("Articulo_X_Sucursal", "B", True))
            .From(New TFrom("Precio_Politica", "D", True))
            .From(New TFrom("Precio_Tipo_Formula", "E", True))
            .From(New TFrom("Categoria_Articulo", "F", True))
            .From(New TFrom("Tipo_Articulo", "G", True))
            .From(New TFrom("Sucursal", "S", True))
            ' Articulo is the last plain table, right before the tax join whose conditions use C.
            .From(New TFrom("Articulo", "C", True))
            .From(wJoinImpuestoArticulo)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            ' The policy is the one stored in A's first-price policy column; the policy's formula
            ' type is then matched through D.
            .Where(New TField("A", "PAxS_Politica_Precio1"), OperadoresFiltros.Igual, New TField("D", "Politica_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("D", "Precio_Tipo_Formula_Id"), OperadoresFiltros.Igual, New TField("E", "Precio_Tipo_Formula_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("F", "Categoria_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            .Where(New TField("C", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Tipo_Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Filters: one company, plus sets of branches, article types and categories from
            ' _Param.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Tipo_Articulo_id"), OperadoresFiltros.En, New TConjunto(_Param.TipoArticulos))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim wDt As New Data.DataTable("Politica_Articulo")
        ' Setting Dt's name before copying gives the copy in _Datos the name Politica_Articulo.
        Dt.TableName = "Politica_Articulo"
        wDt = Dt.Copy
        Return wDt
    End Function
End Class
