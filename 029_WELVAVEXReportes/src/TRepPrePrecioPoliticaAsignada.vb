' Builds the query for a report that lists one company's articles with their type, category,
' subcategory and principal provider, plus each article's first price per branch and the policy
' behind that price. Generar_Query fills the inherited _Query from the report parameters.
' LlenarDataSet later receives the resulting DataTable and adds a renamed copy to _Datos. Type,
' category and subcategory are linked through where conditions, while provider, branch price,
' policy and branch come in through left joins.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepPrePrecioPoliticaAsignada
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            ' Provider is matched on both company and the article's principal provider id; the
            ' left join keeps articles whose provider id finds no row.
            Dim wJoinProveedor As New TJoin(TTipoJoin.Left, "Proveedor", "E", True)
            With wJoinProveedor
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("A", "Articulo_Proveedor_Principal"), OperadoresFiltros.Igual, New TField("E", "Prov_Id"))
            End With

            ' When the join finds no provider, Prov_Nombre is null and this puts the fixed text in
            ' its place under the same column name, so an article without a principal provider
            ' shows "Proveedor No Asignado".
            Dim wProveedorNoAsignado As TIsNull = New TIsNull(New TField("E", "Prov_Nombre"), New TValue("Proveedor No Asignado"), "Prov_Nombre")
            ' Joined on company and article only, so an article gets one output row for each
            ' branch price row it has.
            Dim wJoinPrecioArticuloXSucursal As New TJoin(TTipoJoin.Left, "Precio_Articulo_X_Sucursal", "F", True)
            With wJoinPrecioArticuloXSucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("F", "Articulo_id"))
            End With
            ' The policy is the one stored in F's first-price policy column; a branch price with
            ' no matching policy keeps its row and gets a null Politica_Nombre.
            Dim wJoinPrecioPolitica As New TJoin(TTipoJoin.Left, "Precio_Politica", "H", True)
            With wJoinPrecioPolitica
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
                .Where(New TField("F", "PAxS_Politica_Precio1"), OperadoresFiltros.Igual, New TField("H", "Politica_Id"))
            End With
            Dim wJoinSucursal As New TJoin(TTipoJoin.Left, "Sucursal", "G", True)
            With wJoinSucursal
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("G", "Suc_Id"))
            End With

            .Selected(New TField("A", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("B", "Tipo_Articulo_Id"))
            .Selected(New TField("B", "Tipo_Articulo_Nombre"))
            .Selected(New TField("C", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre"))
            .Selected(New TField("D", "SubCategoria_Id"))
            .Selected(New TField("D", "SubCategoria_Nombre"))
            .Selected(New TField("A", "Articulo_Proveedor_Principal"))
            .Selected(New TField("A", "Articulo_Costo_Neto"))
            .Selected(New TField("A", "Articulo_Costo_Bruto"))
            .Selected(New TField("A", "Articulo_Precio_Maximo"))
            .Selected(wProveedorNoAsignado)
            .Selected(New TField("G", "Suc_Id"))
            .Selected(New TField("G", "Suc_Nombre"))
            .Selected(New TField("F", "PAxS_Precio1"))
            .Selected(New TField("F", "PAxS_Politica_Precio1"))
            .Selected(New TField("H", "Politica_Nombre"))

            .From(New TFrom("Tipo_Articulo", "B", True))
            .From(New TFrom("Categoria_Articulo", "C", True))
            .From(New TFrom("SubCategoria_Articulo", "D", True))
            ' Articulo is the last plain table, placed directly before the joins whose conditions
            ' all start from A.
            .From(New TFrom("Articulo", "A", True))
            ' Precio_Politica and Sucursal are matched through F, so the F join has to be added
            ' before them.
            _Query.From(wJoinProveedor)
            _Query.From(wJoinPrecioArticuloXSucursal)
            _Query.From(wJoinPrecioPolitica)
            _Query.From(wJoinSucursal)

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            ' Subcategory is matched on category as well as on its own id, so the same subcategory
            ' id under two categories stays distinct.
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria_Id"))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("G", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))

            .Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.TipoArticulos))
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' With no result table, nothing is added to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        ' Copy carries over Dt's name, so the name set on Dt just before the copy is the name the
        ' table has in _Datos.
        Dim wDt As New Data.DataTable("PrePrecioPoliticaAsiganda")
        Dt.TableName = "PrePrecioPoliticaAsiganda"
        wDt = Dt.Copy
        Return wDt
    End Function
End Class
