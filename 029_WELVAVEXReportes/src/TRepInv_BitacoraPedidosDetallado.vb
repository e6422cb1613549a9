' Builds a query with one row per order detail line and stores its result as the Bitacora_Pedido
' table. Pedido_Encabezado (P) is inner-joined to its detail lines, to the article info, the
' article's casa and category, and to Sucursal twice: once for the order's branch and once for its
' CEDI. The company, branch set, order state, creation-date range, category set and casa set all
' come from _Param, and rows are sorted by casa and then by article name. Generar_Query fills
' _Query, and LlenarDataSet stores a non-null DataTable it receives in _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_BitacoraPedidosDetallado
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
    Protected Overrides Sub Generar_Query()

        ' Matches each detail line to its header on company, branch and order id, so header
        ' columns repeat once per line. Because the join is inner, a header with no detail lines
        ' produces no rows.
        Dim J1 As TJoin = New TJoin(TTipoJoin.Inner, "Pedido_Detalle", "D", True)
        With J1
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id "))
            .Where(New TField("P", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id "))
            .Where(New TField("P", "Pedido_Id"), OperadoresFiltros.Igual, New TField("D", "Pedido_Id "))
        End With

        ' J2 to J4 form a chain: the detail row gives the article, and A's Casa_Id and
        ' Categoria_Id then lead to C and T. An article with no matching casa or category row is
        ' dropped from the report.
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

        Dim J5 As TJoin = New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
        With J5
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id "))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id "))
        End With

        ' Sucursal is joined a second time as Z, keyed on P.CEDI_Id instead of P.Suc_Id. This lets
        ' one table supply both the branch name (S) and the CEDI's name (Z).
        Dim J6 As TJoin = New TJoin(TTipoJoin.Inner, "Sucursal", "Z", True)
        With J6
            .Where(New TField("Z", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id "))
            .Where(New TField("Z", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "CEDI_Id "))
        End With

        With _Query
            .Selected(New TField("P", "Suc_Id"))
            .Selected(New TField("P", "Pedido_Id"))
            .Selected(New TField("P", "CEDI_Id"))
            .Selected(New TField("P", "Pedido_Fecha_Crea"))
            .Selected(New TField("D", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("A", "Casa_Id"))
            .Selected(New TField("A", "Categoria_Id"))
            .Selected(New TField("C", "Casa_Nombre"))
            .Selected(New TField("T", "Categoria_Nombre"))
            .Selected(New TField("S", "Suc_Nombre"))
            ' The CEDI alias keeps Z's Suc_Nombre apart from S's Suc_Nombre, which is selected on
            ' the line before.
            .Selected(New TField("Z", "Suc_Nombre", "CEDI"))
            .Selected(New TField("D", "Detalle_Sugerido"))
            .Selected(New TField("D", "Detalle_Cantidad"))
            .Selected(New TField("D", "Detalle_Sugerido_Diferencia"))
            .Selected(New TField("D", "Detalle_Costo_Bruto"))
            .Selected(New TField("P", "Pedido_Estado"))
            ' Total is the line's gross cost times its quantity. For example, a cost of 2.50 and a
            ' quantity of 4 give 10.
            .Selected(New TExpOperation(New TField("D", "Detalle_Costo_Bruto"), OperacionExp.Mult,
                                        New TField("D", "Detalle_Cantidad"), "Total"))

            .From(New TFrom("Pedido_Encabezado", "P", True))
            .From(J1)
            .From(J2)
            .From(J3)
            .From(J4)
            .From(J5)
            .From(J6)
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("P", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("P", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            .Where(New TField("P", "Pedido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The upper bound is the day after Fecha_Fin with a strict less-than, so the whole
            ' last day is kept. If Fecha_Fin is the 10th at midnight, the filter is < the 11th at
            ' 00:00, and an order created on the 10th at 18:30 still passes.
            .Where(New TField("P", "Pedido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            ' These filters act on the joined C and T aliases, so an article is kept only when
            ' both its category and its casa are in the chosen sets.
            .Where(New TField("T", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))

            .OrdenBy("A", "Casa_Id")
            .OrdenBy("A", "Articulo_Nombre")
        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' Uses the same table name as the summarized report's LlenarDataSet.
            Dt.TableName = "Bitacora_Pedido"
            _Datos.Tables.Add(Dt)

        End If
    End Sub

End Class
