' Builds a supplier purchase-document report from three sources: invoices (Tipo 1, FACT), notes
' (Tipo 2, NOTA) with every amount negated, and expense invoices (Tipo 3, GASTO). Each source
' query is filtered by the company, branches, suppliers and inclusive date range in _Param, and
' each selects the same column list. Generar_Query adds the three queries to the inherited _Union.
' The outer _Query reads that union as derived table A, joins it to Proveedor for the supplier
' name and sorts the rows. LlenarDataSet then stores a copy of the result in _Datos as Fact_Prov.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRep_Inv_Fact_Proveedores
    Inherits TReporteBase

#Region " Constructores "

    ''' <summary>
    ''' Forwards the parameters and the dataset name DsReports2 to the base constructor.
    ''' </summary>
    Public Sub New( _
ByVal pParamRep As TParamRep _
   )
        MyBase.New(pParamRep, "DsReports2") '_Datos, Se irá configurando en las clases derivadas de TReporteBase
    End Sub

#End Region

#Region " Metodos Generar Reporte "

    ''' <summary>
    ''' The three subqueries are combined in _Union, so they must select the same number of columns
    ''' in the same order with compatible types. The outer query reads the aliases Sub_Grav through
    ''' Total by name, so renaming one of them in a single subquery breaks the outer select.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        '<> Obtiene Facturas FACT.
        Dim VQuery_FACT As New TQuery(Transaccion.Conexion)
        '<> Obtiene Facturas notas.
        Dim VQuery_Nota As New TQuery(Transaccion.Conexion)
        '<> Obtener Facturas Gastos.
        Dim VQuery_Gasto As New TQuery(Transaccion.Conexion)

        ' Builds the document key from branch and boleta, joined with a hyphen. The invoice key
        ' then appends Factura_Id under the alias Documento, so invoice rows carry a three-part
        ' number and note and expense rows carry a two-part one.
        Dim VdocumentoSQl_FACT_NOta As New TConcat("E", "Suc_Id", "E", "Boleta_Id", "-")
        Dim VdocumentoSQl_FACT As New TConcat(VdocumentoSQl_FACT_NOta, New TField("E", "Factura_Id"), "Documento", "-")

        ' The invoice query reads Boleta_Local_Fact_Enc and maps its invoice amount columns
        ' directly to the shared aliases.
        With VQuery_FACT
            .Selected( _
                New TField("E", "Emp_Id") _
                )
            .Selected( _
                New TField("E", "Boleta_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Id") _
                )
            .Selected( _
                New TField("E", "Prov_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Fecha") _
                )
            .Selected(VdocumentoSQl_FACT)
            ' The constant Tipo and Tipo_Dsc values tag each row with its source; the outer query
            ' also sorts on Tipo.
            .Selected( _
              New TValue(1, "Tipo") _
                )
            .Selected( _
              New TValue("FACT", "Tipo_Dsc") _
                )
            .Selected( _
                New TField("E", "Factura_SubTotal_Gravado", "Sub_Grav") _
                )
            .Selected( _
                New TField("E", "Factura_SubTotal_Exento", "Sub_Exen") _
                )
            .Selected( _
                New TField("E", "Factura_Descuento_Gravado", "Desc_Grav") _
                )
            .Selected( _
                New TField("E", "Factura_Descuento_Exento", "Desc_Exen") _
                )
            .Selected( _
                New TField("E", "Factura_Impuesto", "Imp") _
                )
            .Selected( _
                New TField("E", "Factura_Gasto", "Gasto") _
                )
            .Selected( _
                New TField("E", "Factura_Total", "Total") _
                )
            .From( _
                New TFrom("Boleta_Local_Fact_Enc", "E", True) _
                )
            ' These filters are repeated in all three subqueries, so a change to the report's
            ' selection criteria has to be made in each one.
            .Where( _
                New TField("E", "Emp_Id"), OperadoresFiltros.Igual, _
                New TValue(_Param.Empresa) _
                )
            .Where( _
                New TField("E", "Suc_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Sucursales) _
                )
            ' Records with Bodega_Id 0 or Boleta_Id 0 are excluded.
            .Where( _
                New TField("E", "Bodega_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
                New TField("E", "Boleta_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            ' The date column is turned into a YYYYMMdd string and compared with Fecha_Inicio and
            ' Fecha_Fin, so both parameters must use the same format for the string comparison to
            ' order correctly; both ends of the range are inclusive.
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, _
               New TValue(_Param.Fecha_Inicio) _
               )
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, _
               New TValue(_Param.Fecha_Fin) _
               )
            ' An invoice row needs a Factura_Id above 0 and a non-zero Factura_Total. The note
            ' query reads the same table and tests Nota_Total instead, so one record can produce
            ' both an invoice row and a note row.
            .Where( _
                New TField("E", "Factura_Id"), OperadoresFiltros.Mayor, _
                New TValue("0") _
                )
            .Where( _
                New TField("E", "Prov_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Proveedores) _
                )
            .Where( _
               New TField("E", "Factura_Total"), OperadoresFiltros.Diferente, _
               New TValue(0) _
               )
        End With


        ' Note amounts are multiplied by -1 and given the invoice aliases, so a note total of 50
        ' appears as -50 and summing Total nets notes against invoices.
        Dim VNota_subtotal_Gravado As New TExpOperation(New TField("E", "Nota_Subtotal_Gravado"), OperacionExp.Mult, New TValue(-1), "Sub_Grav")
        Dim VNota_subtotal_Exento As New TExpOperation(New TField("E", "Nota_Subtotal_Exento"), OperacionExp.Mult, New TValue(-1), "Sub_Exen")

        Dim VNota_descuento_Gravado As New TExpOperation(New TField("E", "Nota_Descuento_Gravado"), OperacionExp.Mult, New TValue(-1), "Desc_Grav")
        Dim VNota_Descuento_exento As New TExpOperation(New TField("E", "Nota_Descuento_Exento"), OperacionExp.Mult, New TValue(-1), "Desc_Exen")

        Dim VNota_Impuesto As New TExpOperation(New TField("E", "Nota_Impuesto"), OperacionExp.Mult, New TValue(-1), "Imp")
        Dim VNota_Gasto As New TExpOperation(New TField("E", "Nota_Gasto"), OperacionExp.Mult, New TValue(-1), "Gasto")

        Dim VNota_total As New TExpOperation(New TField("E", "Nota_Total"), OperacionExp.Mult, New TValue(-1), "Total")

        ' The note query has the same shape as the invoice query over the same table, but with the
        ' negated Nota_ amounts.
        With VQuery_Nota
            .Selected( _
                New TField("E", "Emp_Id") _
                )
            .Selected( _
                New TField("E", "Boleta_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Id") _
                )
            .Selected( _
                New TField("E", "Prov_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Fecha") _
                )
            ' Notes use only the branch-boleta key, without Factura_Id.
            .Selected(VdocumentoSQl_FACT_NOta)
            .Selected( _
              New TValue(2, "Tipo") _
                )
            .Selected( _
              New TValue("NOTA", "Tipo_Dsc") _
                )
            .Selected( _
                VNota_subtotal_Gravado _
                )
            .Selected( _
                VNota_subtotal_Exento _
                )
            .Selected( _
                VNota_descuento_Gravado _
                )
            .Selected( _
                VNota_Descuento_exento _
                )
            .Selected( _
                VNota_Impuesto _
                )
            .Selected( _
               VNota_Gasto _
               )
            .Selected( _
                VNota_total _
                )
            .From( _
                New TFrom("Boleta_Local_Fact_Enc", "E", True) _
                )
            .Where( _
                New TField("E", "Emp_Id"), OperadoresFiltros.Igual, _
                New TValue(_Param.Empresa) _
                )
            .Where( _
                New TField("E", "Suc_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Sucursales) _
                )
            .Where( _
                New TField("E", "Bodega_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
                New TField("E", "Boleta_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, _
               New TValue(_Param.Fecha_Inicio) _
               )
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, _
               New TValue(_Param.Fecha_Fin) _
               )
            .Where( _
                New TField("E", "Factura_Id"), OperadoresFiltros.Mayor, _
                New TValue("0") _
                )
            .Where( _
                New TField("E", "Prov_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Proveedores) _
                )
            ' A record yields a note row only when Nota_Total is non-zero; every other filter
            ' matches the invoice query.
            .Where( _
               New TField("E", "Nota_Total"), OperadoresFiltros.Diferente, _
               New TValue(0) _
               )

        End With

        ' Expense invoices come from Boleta_Local_Factura_Gasto and keep their amounts positive.
        With VQuery_Gasto
            .Selected( _
                    New TField("E", "Emp_Id") _
                    )
            .Selected( _
                New TField("E", "Boleta_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Id") _
                )
            .Selected( _
                New TField("E", "Prov_Id") _
                )
            .Selected( _
                New TField("E", "Factura_Fecha") _
                )
            .Selected(VdocumentoSQl_FACT_NOta)
            .Selected( _
              New TValue(3, "Tipo") _
                )
            .Selected( _
              New TValue("GASTO", "Tipo_Dsc") _
                )
            .Selected( _
                New TField("E", "Factura_Subtotal_Gravado", "Sub_Grav") _
                )
            .Selected( _
                New TField("E", "Factura_Subtotal_Exento", "Sub_Exen") _
                )
            .Selected( _
                New TField("E", "Factura_Desc_Gravado", "Desc_Grav") _
                )
            .Selected( _
                New TField("E", "Factura_Desc_Exento", "Desc_Exen") _
                )
            .Selected( _
                New TField("E", "Factura_Impuesto", "Imp") _
                )
            ' The Gasto column is the constant 0 for expense rows, so only invoice and note rows
            ' contribute to it.
            .Selected( _
                New TValue(0, "Gasto") _
                )
            .Selected( _
                New TField("E", "Factura_Total", "Total") _
                )
            .From( _
                New TFrom("Boleta_Local_Factura_Gasto", "E", True) _
                )
            .Where( _
                New TField("E", "Emp_Id"), OperadoresFiltros.Igual, _
                New TValue(_Param.Empresa) _
                )
            .Where( _
                New TField("E", "Suc_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Sucursales) _
                )
            .Where( _
                New TField("E", "Bodega_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
                New TField("E", "Boleta_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, _
               New TValue(_Param.Fecha_Inicio) _
               )
            .Where( _
               New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, _
               New TValue(_Param.Fecha_Fin) _
               )
            ' Here Factura_Id only has to differ from 0, while the other two queries require it to
            ' be greater than 0.
            .Where( _
                New TField("E", "Factura_Id"), OperadoresFiltros.Diferente, _
                New TValue(0) _
                )
            .Where( _
                New TField("E", "Prov_Id"), OperadoresFiltros.En, _
                New TConjunto(_Param.Proveedores) _
                )
            .Where( _
               New TField("E", "Factura_Total"), OperadoresFiltros.Diferente, _
               New TValue(0) _
               )


        End With

        ' All three queries are registered on the inherited _Union, which the outer query then
        ' uses as a single source.
        _Union.AddSql(VQuery_FACT)
        _Union.AddSql(VQuery_Nota)
        _Union.AddSql(VQuery_Gasto)

        ' The outer query selects only the shared aliases plus the supplier name, so any column
        ' added to the subqueries must also be added here to reach the report.
        With _Query
            .Selected( _
                New TField("A", "Emp_Id") _
                )
            .Selected( _
                New TField("A", "Prov_Id") _
                )
            .Selected( _
                New TField("P", "Prov_Nombre") _
                )
            .Selected( _
                New TField("A", "Tipo") _
                )
            .Selected( _
                New TField("A", "Tipo_Dsc") _
                )
            .Selected( _
                New TField("A", "Documento") _
                )
            .Selected( _
                New TField("A", "Factura_Fecha") _
                )
            .Selected( _
                New TField("A", "Sub_Grav") _
                )
            .Selected( _
                New TField("A", "Sub_Exen") _
                )
            .Selected( _
                New TField("A", "Desc_Grav") _
                )
            .Selected( _
                New TField("A", "Desc_Exen") _
                )
            .Selected( _
                New TField("A", "Imp") _
                )
            .Selected( _
                New TField("A", "Gasto") _
                )
            .Selected( _
                New TField("A", "Total") _
                )
            ' The union is aliased A; every A field below refers to one of the aliases shared by
            ' the three subqueries.
            .From( _
                New TFrom(_Union, "A") _
                )
            .From( _
                New TFrom("Proveedor", "P", True) _
                )
            ' Proveedor is matched on company and supplier id. A document whose supplier has no
            ' Proveedor row is dropped from the report.
            .Where( _
                New TField("P", "Emp_Id"), OperadoresFiltros.Igual, _
                New TField("A", "Emp_Id") _
                )
            .Where( _
                New TField("P", "Prov_Id"), OperadoresFiltros.Igual, _
                New TField("A", "Prov_Id") _
                )

            ' Rows are grouped by supplier name, then sorted by date, Tipo and Documento; on a
            ' given date an invoice (1) comes before a note (2), which comes before an expense
            ' (3).
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Factura_Fecha", TipoOrden.Ascendente)
            .OrdenBy("A", "Tipo", TipoOrden.Ascendente)
            .OrdenBy("A", "Documento", TipoOrden.Ascendente)
        End With

    End Sub

#End Region

#Region " Metodos generar DataSet "

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        ' A Nothing result adds no table to _Datos.
        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub


    ''' <summary>
    ''' Names both the incoming table and its copy Fact_Prov; the copy is what gets added to _Datos
    ''' under that name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim VTabla As New DataTable

        Dt.TableName = "Fact_Prov"

        VTabla = Dt.Copy()
        VTabla.TableName = "Fact_Prov"

        Return VTabla

    End Function

#End Region


End Class
