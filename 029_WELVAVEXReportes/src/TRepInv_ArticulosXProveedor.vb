' Builds a query listing, for one company and a range of provider ids, each article a provider
' supplies with its cost, joined to the provider and article tables for their names. The resulting
' table is then handed to the report's dataset under a fixed name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_ArticulosXProveedor
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        With Me._Query
            .Selected(New TField("A", "Prov_Id", "Proveedor_Id"))
            .Selected(New TField("B", "Prov_Nombre", "Proveedor_Nombre"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Prov_Costo", "Articulo_Costo"))

            .From(New TFrom("Articulo_x_Proveedor", "A", True))
            .From(New TFrom("Proveedor", "B", True))
            .From(New TFrom("Articulo", "C", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            ' The two Prov_Id bounds are both inclusive, so Valor_Minimo 10 and Valor_Maximo 20
            ' keep providers 10 through 20, the ends included.
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Valor_Minimo))
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Valor_Maximo))

            ' With no article list, whether Nothing or empty, the filter is left out and every
            ' article of the selected providers is listed.
            If  not string.IsNullOrEmpty(Me._Param.Articulos) Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Articulos))
            End If

            ' The joins match on Emp_Id as well as the key, so a provider or article with the same
            ' id in another company is never paired.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Rows come out grouped by provider, then by article within each provider.
            .OrdenBy("A", "Prov_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        ' A Nothing table is skipped, and the dataset then lacks the Articulo_x_Proveedor table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Articulo_x_Proveedor"
            Me._Datos.Tables.Add(Dt)
        End If

    End Sub

End Class
