' Builds a query that lists the articles on each apartado whose Apdo_Estado is "PE", one row per
' detail line, for the company and branches in _Param. The result is handed back as a table named
' ApartadoArticulo. Generar_Query fills the inherited _Query, and LlenarDataSet adds a copy of the
' result table to _Datos through GenerarEncabezado. No date or client range is applied here, so
' every matching apartado in the chosen branches is included.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TRepFact_ApartadosArticulos
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            ' TNumDocumento composes the Documento column from the apartado's Suc_ID, Caja_Id and
            ' Factura_Id columns.
            .Selected(New TNumDocumento("A", "Suc_ID", "A", "Caja_Id", "A", "Factura_Id", "Documento"))
            .Selected(New TField("A", "Caja_Id", "Caja_Id"))
            .Selected(New TField("A", "Factura_Id", "Factura_Id"))
            .Selected(New TField("A", "Apdo_Total", "Apdo_Total"))
            .Selected(New TField("A", "Apdo_Saldo", "Apdo_Saldo"))
            .Selected(New TField("A", "Apdo_Cancelado", "Apdo_Cancelado"))
            .Selected(New TField("A", "Apdo_Estado", "Apdo_Estado"))
            .Selected(New TField("A", "Apdo_Fecha", "Apdo_Fecha"))
            .Selected(New TField("A", "Apdo_Vencimiento", "Apdo_Vencimiento"))
            ' The article's Articulo_Codigo_Principal, not its Articulo_Id, is exposed under the
            ' alias Articulo_Id; the join below still matches on the real Articulo_Id column.
            .Selected(New TField("AR", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("AR", "Articulo_Nombre", "Articulo_Nombre"))
            ' The quantity comes from the detail line, while the apartado columns above are
            ' repeated on each line of the same apartado.
            .Selected(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"))

            .From(New TFrom("Empresa", "E", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Apartado", "A", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Apartado_Detalle", "D", True))
            .From(New TFrom("Articulo_Info", "AR", True))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            ' Rows whose TipoDoc_id is 0 are left out, and the detail join below must match this
            ' same TipoDoc_id.
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            ' Detail lines are matched on company, branch, Caja_Id, Factura_Id and TipoDoc_id
            ' together, so a line attaches only to the apartado that shares all five values.
            .Where(New TField("D", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            .Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            .Where(New TField("D", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            ' Article data is matched by company and Articulo_Id, so a detail line whose article
            ' has no Articulo_Info row for that company yields no row.
            .Where(New TField("AR", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("AR", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' Lines of apartados with the same Apdo_Fecha have no further ordering set by this
            ' query.
            .OrdenBy("A", "Apdo_Fecha", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Renames the incoming table to "ApartadoArticulo" and returns a copy, so the caller's table
    ''' keeps the new name too; the copy can be added to _Datos because a DataTable may belong to
    ''' only one DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim Table As New DataTable("ApartadoArticulo")
        Dt.TableName = "ApartadoArticulo"
        Table = Dt.Copy
        Return Table
    End Function

End Class
