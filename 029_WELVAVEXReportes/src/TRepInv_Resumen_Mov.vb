' Builds a SQL query that lists applied inventory movement headers for one company, its chosen
' branches and a date range. Branch and movement type names are joined in, and rows are ordered by
' branch, type and applied date. Each row also carries a constant Tipo column: D when the report
' is detailed and R otherwise. LlenarDataSet stores a copy of the result as Res_Mov.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_Resumen_Mov
    Inherits TReporteBase

#Region "CONSTRUCTOR"

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReports2")
    End Sub

#End Region

#Region "METODOS"

    Protected Overrides Sub Generar_Query()

        Dim DetalleResumen As String = ""

        ' Detallado only chooses the letter; the selected columns and filters are the same in both
        ' modes.
        If Me._Param.Detallado Then
            DetalleResumen = "D"
        Else
            DetalleResumen = "R"
        End If

        With Me._Query
            .Selected(New TField("M", "Emp_Id"))
            .Selected(New TField("M", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("M", "Tipo_Id"))
            .Selected(New TField("T", "Tipo_Nombre"))
            .Selected(New TField("M", "Mov_Id"))
            .Selected(New TField("M", "Mov_Fecha_Aplicado"))
            .Selected(New TField("M", "Mov_Total"))
            .Selected(New TValue(DetalleResumen, "Tipo"))

            .From(New TFrom("Mov_Inventario_Encabezado", "M", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Sucursal", "S", True))


            .Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual,
                       New TValue(Me._Param.Empresa))

            .Where(New TField("M", "Suc_Id"), OperadoresFiltros.En,
                      New TConjunto(Me._Param.Sucursales))

            ' Both zero checks must pass, so a header with either id at 0 is dropped.
            .Where(New TField("M", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("M", "Mov_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' Mov_Fecha_Aplicado is compared as yyyyMMdd text, so the time of day is dropped and
            ' the end date is included in full.
            .Where(New TDateTOString(New TField("M", "Mov_Fecha_Aplicado"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))

            .Where(New TDateTOString(New TField("M", "Mov_Fecha_Aplicado"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))


            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("M", "Suc_Id"))


            .Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("T", "Tipo_Id"), OperadoresFiltros.Igual, New TField("M", "Tipo_Id"))

            .OrdenBy("M", "Suc_Id", TipoOrden.Ascendente)
            .OrdenBy("M", "Tipo_Id", TipoOrden.Ascendente)
            .OrdenBy("M", "Mov_Fecha_Aplicado", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim TMP As New DataTable

        ' Naming Dt before the copy and naming the copy again afterwards both leave the stored
        ' table as Res_Mov. The table from the line above is thrown away.
        Dt.TableName = "Res_Mov"

        TMP = Dt.Copy

        TMP.TableName = "Res_Mov"

        Return TMP
    End Function


#End Region

End Class
