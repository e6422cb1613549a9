' Builds a sales summary by branch and category from the daily category statistics table, summing
' exempt price, taxed price, discount, tax and expense. The rows are limited to a date range, one
' company, its chosen branches and its chosen categories. Generar_Query fills the inherited
' _Query, and LlenarDataSet stores a copy of the resulting table in _Datos under the name
' VentaXCategoria.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXCategoria
    Inherits TReporteBase

#Region "Constructor"

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Generar Query"
    ''' <summary>
    ''' Unlike the cashier report, this fills _Query directly and uses no union.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("E", "Emp_Id", "Emp_ID"))
            .Selected(New TField("E", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            ' Each TSum adds up one daily statistic column and keeps the column's own name as its
            ' alias.
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento"), "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado"), "Estadistica_Precio_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Estadistica_Gasto"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Categoria", "E", True))
            .From(New TFrom("Categoria_Articulo", "C", True))

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Fecha_ID is compared as a YYYYMMDD string against the inclusive range from
            ' Fecha_Inicio to Fecha_Fin, so the parameters must use that format.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Only categories in the set _Param.Categorias are kept.
            .Where(New TField("E", "Categoria_id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))


            ' Categories are matched on company and category id only, not on branch.
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E", "Categoria_Id"))


            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
        End With

    End Sub

#End Region

#Region "Llenar DataSet"

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A Nothing table leaves _Datos unchanged.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Tabla As DataTable
        Tabla = New DataTable
        ' This renames the caller's table too. The copy below carries the name VentaXCategoria,
        ' and _Datos must not already hold a table of that name.
        Dt.TableName = "VentaXCategoria"
        Tabla = Dt.Copy
        Tabla.TableName = "VentaXCategoria"
        Return Tabla

    End Function

#End Region

End Class
