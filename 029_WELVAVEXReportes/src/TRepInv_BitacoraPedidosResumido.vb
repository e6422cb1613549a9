' Totals order lines per article within a chosen order state and creates the Bitacora_Pedido
' table. It joins and filters exactly as the detailed report does, except the two Sucursal joins
' are left out. Quantities and costs are summed per article through GROUP BY. Because no branch,
' order or date column is selected, lines from every matching order and branch in the range are
' merged into one row per article. LlenarDataSet stores a non-null DataTable it receives in
' _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_BitacoraPedidosResumido
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
    Protected Overrides Sub Generar_Query()

        Dim J1 As TJoin = New TJoin(TTipoJoin.Inner, "Pedido_Detalle", "D", True)
        With J1
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id "))
            .Where(New TField("P", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id "))
            .Where(New TField("P", "Pedido_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id "))
        End With

        Dim J2 As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_Info", "A", True)
        With J2
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id "))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id "))
        End With

        Dim J3 As TJoin = New TJoin(TTipoJoin.Inner, "Casa", "C", True)
        With J3
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id "))
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.Igual, New TField("A", "Casa_Id "))
        End With

        Dim J4 As TJoin = New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "T", True)
        With J4
            .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id "))
            .Where(New TField("T", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id "))
        End With

        With _Query
            .Selected(New TField("D", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("A", "Casa_Id"))
            .Selected(New TField("A", "Categoria_Id"))
            .Selected(New TField("C", "Casa_Nombre"))
            .Selected(New TField("T", "Categoria_Nombre"))
            .Selected(New TField("P", "Pedido_Estado"))
            ' Each TSum keeps the source column name as its alias, so the summed columns carry the
            ' same names as in the detailed report.
            .Selected(New TSum(New TField("D", "Detalle_Sugerido"), "Detalle_Sugerido"))
            .Selected(New TSum(New TField("D", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TSum(New TField("D", "Detalle_Sugerido_Diferencia"), "Detalle_Sugerido_Diferencia"))
            .Selected(New TSum(New TField("D", "Detalle_Costo_Bruto"), "Detalle_Costo_Bruto"))
            ' Total adds up the per-line products, not the product of the sums. For example, lines
            ' of 2.00×3 and 5.00×1 give 11, whereas summed cost 7 times summed quantity 4 would
            ' give 28.
            .Selected(New TSum(New TExpOperation(New TField("D", "Detalle_Costo_Bruto"), OperacionExp.Mult,
                                                 New TField("D", "Detalle_Cantidad")), "Total"))

            .From(New TFrom("Pedido_Encabezado", "P", True))
            .From(J1)
            .From(J2)
            .From(J3)
            .From(J4)
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("P", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("P", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            .Where(New TField("P", "Pedido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("P", "Pedido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .Where(New TField("T", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            ' Every non-aggregated selected column is listed here. Pedido_Estado is included, but
            ' the WHERE clause restricts it to the single value _Param.Estado, so it does not
            ' split rows further.
            .GroupBy("D", "Articulo_Id")
            .GroupBy("A", "Articulo_Nombre")
            .GroupBy("A", "Casa_Id")
            .GroupBy("A", "Categoria_Id")
            .GroupBy("C", "Casa_Nombre")
            .GroupBy("T", "Categoria_Nombre")
            .GroupBy("P", "Pedido_Estado")
            ' The sort order matches the detailed report.
            .OrdenBy("A", "Casa_Id")
            .OrdenBy("A", "Articulo_Nombre")

        End With

    End Sub
    ''' <summary>
    ''' Uses the same table name as the detailed report, so both reports fill the same named table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Bitacora_Pedido"
            _Datos.Tables.Add(Dt)

        End If
    End Sub

End Class
