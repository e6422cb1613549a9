' Produces the monthly valuation listing with report-ready column headings for one company, period
' and set of branches. Each row holds branch and warehouse as id-name text, article id and name,
' gross cost, average cost, stock and a line total. Rows are ordered by branch, warehouse and
' article name. LlenarDataSet passes the output to _Datos as a copy named Valuacion_Inventario.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRep_Valuacion_InventarioMensual
    Inherits WELVAVEX.Reportes.TReporteBase
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "command")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Union = Nothing

        With _Query
            ' Columns are given as raw SQL text with an empty alias, so each one carries its own
            ' table prefix and heading; for branch 3 named Centro the Sucursal value is 3-Centro.
            .Selected(New TField("", "convert(varchar, B.Suc_Id) +'-'+ B.Suc_Nombre  Sucursal"))
            .Selected(New TField("", " convert(varchar,D.Bodega_Id)+'-'+ D.Bodega_Nombre as Bodega"))

            .Selected(New TField("", "C.Articulo_Id 'Artículo Id'"))
            .Selected(New TField("", "C.Articulo_Nombre 'Artículo Nombre'"))

            .Selected(New TField("", " A.Estadistica_Costo_Bruto 'Costo Bruto'"))
            .Selected(New TField("", "A.Estadistica_Costo_Actual 'Costo Promedio'"))
            .Selected(New TField("", "A.Estadistica_Existencia 'Existencia'"))
            ' Total is current cost times stock, so 12.5 times 4 gives 50.
            .Selected(New TField("(A.Estadistica_Costo_Actual * A.Estadistica_Existencia)  Total"))

            .From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Articulo", "C", True))
            .From(New TFrom("Bodega", "D", True))

            ' There are no article, category or stock filters here, so every article valued for
            ' the period in those branches appears.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Param.Periodo))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("d", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("d", "Suc_Id"))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("d", "Bodega_Id"))

            .OrdenBy("B", "Suc_Nombre")
            .OrdenBy("D", "Bodega_Nombre")
            .OrdenBy("C", "Articulo_Nombre")
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Valuacion_Inventario"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Gives back Dt.Copy(), keeping the rows, the columns and the name set in LlenarDataSet.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Encabezado As New DataTable("Valuacion_Inventario")

        Encabezado = Dt.Copy()
        Return Encabezado
    End Function
End Class
