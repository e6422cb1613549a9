' Reports the three AxC_Promedio_Diario columns of Articulo_x_Compra per branch, warehouse and
' article for one company. Generar_Query joins Articulo_x_Compra to Articulo_Info, Sucursal and
' Bodega through Where equalities. It filters by the chosen Sucursales, Bodegas, Marcas and Casas,
' and by Articulos unless all articles are requested. LlenarDataSet adds a copy of the result to
' _Datos under the name REP_PV.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_PV
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("S", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("AC", "AxC_Promedio_Diario"))
            .Selected(New TField("AC", "AxC_Promedio_Diario_60"))
            .Selected(New TField("AC", "AxC_Promedio_Diario_90"))
            .From(New TFrom("Articulo_x_Compra", "AC", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))

            .Where(New TField("AC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("AC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("AC", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            If Not _Param.TodosArticulos Then .Where(New TField("AC", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            .Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))
            .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AC", "Articulo_Id"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("AC", "Suc_Id"))
            ' A Bodega row is matched on Emp_Id, Suc_Id and Bodega_Id together, so each Bodega_Id
            ' is read within its own company and branch.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("AC", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AC", "Bodega_Id"))
            ' Rows are sorted by branch name and then, within each branch, by article id, so each
            ' branch's articles appear together.
            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("A", "Articulo_Id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' If Dt is Nothing, _Datos gets no REP_PV table.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' Renaming Dt before Copy is what gives the returned copy the name REP_PV, because Copy
        ' carries the table name along with the columns and rows.
        Dt.TableName = "REP_PV"
        Dim Dt1 As New DataTable("REP_PV")
        Dt1 = Dt.Copy
        Return Dt1
    End Function
End Class
