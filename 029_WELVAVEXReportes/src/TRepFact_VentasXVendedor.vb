' Builds a sales-by-salesperson report as a union of two aggregated subqueries, one over closed
' invoices in Factura_Encabezado and one over open tickets in Ticket_Encabezado.
' Generar_Query_Base produces the row-level query shared by both sources. Generar_Query wraps each
' result as a derived table, sums its amounts and adds both to _Union. LlenarDataSet then copies
' the returned table into _Datos under the report's table name.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports System.Data
Public Class TRepFact_VentasXVendedor
    Inherits TReporteBase


    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub

#Region "Métodos"

    ''' <summary>
    ''' pTabla is the header table, joined under alias E. pEstado is a literal written into every
    ''' row as Factura_Estado, so rows keep their source after the union. Any exception while
    ''' building returns Nothing instead of a query.
    ''' </summary>
    Private Function Generar_Query_Base(ByVal pTabla As String, ByVal pEstado As String) As TQuery
        Try
            Dim Result As New TQuery(_Transaccion.Conexion)
            ' Signed document count per row, with 0 as the default: types 1 and 4 give +1 and
            ' types 3 and 5 give -1. Summing it yields a net count, so 5 type-1 rows and 2 type-3
            ' rows give 3.
            Dim Documentos As New TCase(New TField("E", "TipoDoc_Id"), New TValue(0), "Documentos")
            With Documentos
                .AddWhen(New TValue(1), New TValue(1))
                .AddWhen(New TValue(4), New TValue(1))
                .AddWhen(New TValue(3), New TValue(-1))
                .AddWhen(New TValue(5), New TValue(-1))
            End With
            With Result
                .Selected(New TField("V", "Vendedor_Id", "Vendedor_Id"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
                .Selected(New TField("S", "Suc_ID", "Suc_ID"))
                .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
                .Selected(New TValue(pEstado, "Factura_Estado"))
                .Selected(New TField("E", "Factura_Exento_Bruto"))
                .Selected(New TField("E", "Factura_Gravado_Bruto"))
                .Selected(New TField("E", "Factura_Descuento"))
                .Selected(New TField("E", "Factura_Gasto"))
                .Selected(New TField("E", "Factura_Servicios"))
                .Selected(New TField("E", "Factura_Impuesto"))
                .Selected(New TField("E", "Factura_Total"))
                .Selected(Documentos)
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom(pTabla, "E", True))
                ' The first filters restrict to the company and to the selected salesperson and
                ' branch lists. The rest join S, V and E on Emp_id, Suc_ID and Vendedor_Id.
                .Where(New TField("V", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))
                .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("V", "Emp_id"))
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
                ' Excludes TipoDoc 0, the same value the CASE above uses as its default.
                .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
                .Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
                ' The range is half-open, so rows on the last day are included whatever their
                ' time. With Fecha_Fin on day 10, the bound is < day 11, so a row on day 10 at
                ' 23:59 still qualifies.
                .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            End With
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' _Query is cleared and the report is assembled only in _Union, from two derived tables named
    ''' Q1 and Q2.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        Me._Query = Nothing
        Dim Q1 As New TQuery(_Transaccion.Conexion)
        Dim Q2 As New TQuery(_Transaccion.Conexion)
        With Q1
            .Selected(New TField("Q1", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("Q1", "Vendedor_Nombre", "Vendedor_Nombre"))
            .Selected(New TField("Q1", "Suc_ID", "Suc_ID"))
            .Selected(New TField("Q1", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("Q1", "Factura_Estado"))
            ' The inner field gets an empty alias, so only the TSum alias names the output column.
            .Selected(New TSum(New TField("Q1", "Factura_Exento_Bruto", ""), "Factura_Exento_Bruto"))
            .Selected(New TSum(New TField("Q1", "Factura_Gravado_bruto", ""), "Factura_Gravado_Bruto"))
            .Selected(New TSum(New TField("Q1", "Factura_Descuento", ""), "Factura_Descuento"))
            .Selected(New TSum(New TField("Q1", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("Q1", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("Q1", "Factura_Impuesto", ""), "Factura_Impuesto"))
            .Selected(New TSum(New TField("Q1", "Factura_Total", ""), "Factura_Total"))
            .Selected(New TSum(New TField("Q1", "Documentos", ""), "Documentos"))
            ' Invoices come from Factura_Encabezado tagged CERRADAS.
            .From(New TFrom(Generar_Query_Base("Factura_Encabezado", "CERRADAS"), "Q1"))
        End With

        With Q2
            .Selected(New TField("Q2", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("Q2", "Vendedor_Nombre", "Vendedor_Nombre"))
            .Selected(New TField("Q2", "Suc_ID", "Suc_ID"))
            .Selected(New TField("Q2", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("Q2", "Factura_Estado"))
            .Selected(New TSum(New TField("Q2", "Factura_Exento_Bruto", ""), "Factura_Exento_Bruto"))
            .Selected(New TSum(New TField("Q2", "Factura_Gravado_bruto", ""), "Factura_Gravado_Bruto"))
            .Selected(New TSum(New TField("Q2", "Factura_Descuento", ""), "Factura_Descuento"))
            .Selected(New TSum(New TField("Q2", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("Q2", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("Q2", "Factura_Impuesto", ""), "Factura_Impuesto"))
            .Selected(New TSum(New TField("Q2", "Factura_Total", ""), "Factura_Total"))
            .Selected(New TSum(New TField("Q2", "Documentos", ""), "Factura_Total"))
            ' Tickets come from Ticket_Encabezado tagged ABIERTAS.
            .From(New TFrom(Generar_Query_Base("Ticket_Encabezado", "ABIERTAS"), "Q2"))
            ' The sort is on Suc_Nombre with no table prefix and is attached to Q2.
            .OrdenBy("", "Suc_Nombre", TipoOrden.Ascendente)
        End With

        ' Q1 is added before Q2.
        _Union.AddSql(Q1)
        _Union.AddSql(Q2)
    End Sub

#End Region
  
    ''' <summary>
    ''' A Nothing table adds nothing to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Dt is renamed first, so the copy returned by Dt.Copy carries the name VentasxVendedor.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim TDest As New Data.DataTable("VentasxVendedor")
        Dt.TableName = "VentasxVendedor"

        TDest = Dt.Copy
        Return TDest
    End Function

End Class
