' Builds two inventory reports of regalia movements whose movement id is above zero: one lists
' every detail line with its seller, and the other totals quantities by article. Each class passes
' the report parameters and the "DsReportes" name to TReporteBase. It then fills the inherited
' _Query in Generar_Query with selected columns, aliased tables and the Where clauses that join
' them, and takes the result back in LlenarDataSet. Both queries share the same filters and joins,
' but the summary leaves out the Vendedor table and the regalia, movement and seller columns. Both
' store their result under the same table name.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_Regalia_Traslados_Detallado
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Aliases: A is the regalia header, B its detail lines, C article info, D branch, E casa
        ' and F seller. The tables are tied together through the equality conditions in the Where
        ' clauses below.
        With _Query
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TConcat("A", "Suc_Id", "D", "Suc_Nombre", "Suc_Nombre", "-"))
            .Selected(New TField("C", "Casa_Id"))
            .Selected(New TConcat("C", "Casa_Id", "E", "Casa_Nombre", "Casa_Nombre", "-"))
            .Selected(New TField("A", "Regalia_Id"))
            .Selected(New TField("A", "Mov_Id"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("A", "Vendedor_Id"))
            .Selected(New TConcat("A", "Vendedor_Id", "F", "Vendedor_Nombre_Completo", "Vendedor_Nombre_Completo", "-"))
            .Selected(New TField("B", "Detalle_Cantidad"))

            .From(New TFrom("Regalia_Encabezado", "A", True))
            .From(New TFrom("Regalia_Detalle", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Sucursal", "D", True))
            .From(New TFrom("Casa", "E", True))
            .From(New TFrom("Vendedor", "F", True))


            ' Company, branch set and date range restrict the header. The date is turned into
            ' year-month-day text, so this inclusive range test is a text comparison that follows
            ' calendar order only while both parameters use that same fixed-width form.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            'Traslados de regalia
            .Where(New TField("A", "Mov_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' Detail lines must match the header on all four key columns. If Caja_Id were dropped,
            ' a header would also pick up detail lines of a regalia with the same id under another
            ' Caja_Id, which would duplicate quantities.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            .Where(New TField("B", "Regalia_Id"), OperadoresFiltros.Igual, New TField("A", "Regalia_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' Unlike Articulos below, the Casas set is applied unconditionally.
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' An empty Articulos string adds no clause, so every article of the selected casas is
            ' kept.
            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            ' The casa name is reached through C, so the casa reported is the article's casa.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("E", "Casa_Id"), OperadoresFiltros.Igual, New TField("C", "Casa_Id"))


            ' Because these are plain equality conditions, any header whose seller has no matching
            ' Vendedor row drops out of the detailed report.
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("F", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))

            ' Rows come out grouped visually by branch, then casa, then regalia, which keeps the
            ' lines of one regalia together.
            .OrdenBy("A", "Suc_Id")
            .OrdenBy("C", "Casa_Id")
            .OrdenBy("A", "Regalia_Id")


        End With
    End Sub
    ''' <summary>
    ''' When Dt is Nothing, nothing is added and _Datos stays without this table. Otherwise the
    ''' table is renamed so the report layout can find it by that name.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        If Not IsNothing(Dt) Then
            Dt.TableName = "Traslados_Regalia"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class

Public Class TRepInv_Regalia_Traslados_Resumido
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Uses the same filters and joins as the detailed report, minus the seller, so rows are not
    ''' dropped for a missing Vendedor row here.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TConcat("A", "Suc_Id", "D", "Suc_Nombre", "Suc_Nombre", "-"))
            .Selected(New TField("C", "Casa_Id"))
            .Selected(New TConcat("C", "Casa_Id", "E", "Casa_Nombre", "Casa_Nombre", "-"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            ' Quantity comes from TSum over Detalle_Cantidad under the same column name, in place
            ' of the per-line value used in the detailed report.
            .Selected(New TSum(New TField("B", "Detalle_Cantidad"), "Detalle_Cantidad"))


            .From(New TFrom("Regalia_Encabezado", "A", True))
            .From(New TFrom("Regalia_Detalle", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Sucursal", "D", True))
            .From(New TFrom("Casa", "E", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            'Traslados de regalia
            .Where(New TField("A", "Mov_Id"), OperadoresFiltros.Mayor, New TValue(0))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            .Where(New TField("B", "Regalia_Id"), OperadoresFiltros.Igual, New TField("A", "Regalia_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            If _Param.Articulos <> "" Then
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("E", "Casa_Id"), OperadoresFiltros.Igual, New TField("C", "Casa_Id"))


            .OrdenBy("A", "Suc_Id")
            .OrdenBy("C", "Casa_Id")
            ' Sorting by article instead of regalia, since regalia and movement ids are not
            ' selected here.
            .OrdenBy("B", "Articulo_Id")


        End With
    End Sub
    ''' <summary>
    ''' Uses the same table name as the detailed report, so both results land under one name in
    ''' _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        If Not IsNothing(Dt) Then
            Dt.TableName = "Traslados_Regalia"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
