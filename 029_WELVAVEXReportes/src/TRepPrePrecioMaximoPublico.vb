' Builds a query over the article-per-branch price table, joined to branch and article, that lists
' each branch and article of the company with one or all six branch prices next to the article's
' maximum public price. Precio_Seleccionado picks the price column for the output and, when
' Precio_Maximo is "0", for a filter that keeps only prices above that maximum. The returned table
' is copied under the name PrePrecioMaximoPublico and added to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepPrePrecioMaximoPublico
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query
            ' Joins id and name as text with " - ", so branch 3 named Centro shows as "3 -
            ' Centro"; the id is converted first because it is combined with a text column.
            .Selected(New TConcat(New TConvertToString(New TField("S", "Suc_Id")), New TField("S", "Suc_Nombre"), "Sucursal", " - "))
            .Selected(New TConcat(New TConvertToString(New TField("A", "Articulo_Id")), New TField("A", "Articulo_Nombre"), "Artículo", " - "))

            ' Values 1 to 6 output only that price column and 7 outputs all six. Any other value
            ' outputs no price column, leaving only the branch, article and maximum price columns.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("AXS", "AxS_Precio1", "Precio1"))
                Case 2
                    .Selected(New TField("AXS", "AxS_Precio2", "Precio2"))
                Case 3
                    .Selected(New TField("AXS", "AxS_Precio3", "Precio3"))
                Case 4
                    .Selected(New TField("AXS", "AxS_Precio4", "Precio4"))
                Case 5
                    .Selected(New TField("AXS", "AxS_Precio5", "Precio5"))
                Case 6
                    .Selected(New TField("AXS", "AxS_Precio6", "Precio6"))
                Case 7
                    .Selected(New TField("AXS", "AxS_Precio1", "Precio1"))
                    .Selected(New TField("AXS", "AxS_Precio2", "Precio2"))
                    .Selected(New TField("AXS", "AxS_Precio3", "Precio3"))
                    .Selected(New TField("AXS", "AxS_Precio4", "Precio4"))
                    .Selected(New TField("AXS", "AxS_Precio5", "Precio5"))
                    .Selected(New TField("AXS", "AxS_Precio6", "Precio6"))
            End Select
            .Selected(New TField("A", "Articulo_Precio_Maximo_Publico", "Precio_Público"))

            'Tablas

            .From(New TFrom("Articulo_X_Sucursal", "AXS", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo", "A", True))


            ' se arma el filtro 
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))


            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' The comparison is strict: with a maximum price of 100, a selected price of 120 is
            ' kept and 100 is dropped. Any other Precio_Maximo lists prices without this check, as
            ' does a Precio_Seleccionado outside 1 to 7.
            If _Param.Precio_Maximo = "0" Then
                Select Case _Param.Precio_Seleccionado
                    Case 1
                        .Where(New TField("AXS", "AxS_Precio1"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 2
                        .Where(New TField("AXS", "AxS_Precio2"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 3
                        .Where(New TField("AXS", "AxS_Precio3"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 4
                        .Where(New TField("AXS", "AxS_Precio4"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 5
                        .Where(New TField("AXS", "AxS_Precio5"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 6
                        .Where(New TField("AXS", "AxS_Precio6"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                    Case 7
                        ' Option 7 adds its six comparisons through WhereOR rather than Where, so
                        ' they are combined as alternatives and a row is kept when any one of its
                        ' prices is above the maximum.
                        .WhereOR(New TField("AXS", "AxS_Precio1"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                        .WhereOR(New TField("AXS", "AxS_Precio2"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                        .WhereOR(New TField("AXS", "AxS_Precio3"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                        .WhereOR(New TField("AXS", "AxS_Precio4"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                        .WhereOR(New TField("AXS", "AxS_Precio5"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))
                        .WhereOR(New TField("AXS", "AxS_Precio6"), OperadoresFiltros.Mayor, New TField("A", "Articulo_Precio_Maximo_Publico"))

                End Select
            End If

            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))


            'Ordenamiento del query
            .OrdenBy("S", "Suc_id")
            .OrdenBy("A", "Articulo_Id")
        End With
    End Sub


    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtReporte As New DataTable("PrePrecioMaximoPublico")
        ' Renaming before Copy makes the copy carry the name. The copy belongs to no DataSet, so
        ' DataSet.Tables.Add accepts it even when Dt is still held by another DataSet.
        Dt.TableName = "PrePrecioMaximoPublico"
        DtReporte = Dt.Copy()
        Return DtReporte
    End Function

End Class
