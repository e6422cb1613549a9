' Builds the SQL for the sales report by client and article, then hands the returned table on
' under a fixed name. Generar_Query fills the inherited _Query from _Param. It joins invoice
' headers, invoice lines, clients and articles, and gives either one row per invoice line or
' summed amounts, depending on _Param.Detallado. LlenarDataSet names a returned DataTable and adds
' the copy made by GenerarEncabezado to the inherited _Datos set. Both branches repeat the same
' joins and filters, so a change to one filter belongs in both.
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Clase para imprimir reporte de Ventas por cliente y articulo.
''' </summary>
Public Class TRepFact_VentasXClienteArticulo
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters to the base together with "DsReportes"; the subcategory report
    ''' passes "DsReportes2" instead.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Adds columns, tables and conditions to _Query in two near-identical branches. Their joins
    ''' and filters must stay in step, or the detailed and summary versions would cover different
    ''' invoices.
    ''' </summary>
    Protected Overrides Sub Generar_Query()


        ' Detailed mode gives one row per invoice line, with no summing. Each money column is
        ' multiplied by Detalle_Cantidad, so a line with quantity 3 and Detalle_Precio_Unitario 10
        ' shows Subtotal 30.
        If _Param.Detallado = True Then
            With _Query
                .Selected(New WELVAVEX.AccesoDatos.TConcat("C", "Cliente_Id", "C", "Cliente_Nombre", "Cliente_Nombre", "-"))
                .Selected(New WELVAVEX.AccesoDatos.TField("D", "Articulo_Nombre", "Articulo_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_Cantidad", "Cantidad"))
                .Selected(New WELVAVEX.AccesoDatos.TField("", "Detalle_Total * Detalle_Cantidad", "Total"))
                .Selected(New WELVAVEX.AccesoDatos.TField("", "Detalle_Impuesto_Monto * Detalle_Cantidad", "Impuesto"))
                .Selected(New WELVAVEX.AccesoDatos.TField("", "Detalle_Descuento_Monto * Detalle_Cantidad", "Descuento"))
                .Selected(New WELVAVEX.AccesoDatos.TField("", "Detalle_Precio_Unitario * Detalle_Cantidad", "Subtotal"))
                .Selected(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Cedula", "Cliente_Cedula"))
                ' Builds a readable invoice key from branch, box and invoice number joined with
                ' dashes; for example, branch 1, box 2 and invoice 345 give "1-2-345".
                .Selected(New WELVAVEX.AccesoDatos.TField("", "convert(varchar(3),a.suc_id) + '-' + convert(varchar(3),a.caja_id) + '-' +convert(varchar(10),a.factura_id)", "Factura_id"))
                ' Formats the invoice date for display with the ddMMYYYY option, whereas the date
                ' filters below use TDateTOString's default form.
                .Selected(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Factura_fecha"), AccesoDatos.FormatoFechas.ddMMYYYY, "Factura_fecha"))

                ' The four tables are joined only through the equality conditions that follow, so
                ' every join key has to appear in the Where list.
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Encabezado", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_detalle", "B", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Cliente", "C", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "D", True))

                ' Header A and line B are matched on company, branch, box, invoice and document
                ' type together. Dropping any one of these would pair a header with the lines of
                ' another document that shares the other values, such as a different TipoDoc_id
                ' with the same numbers, and would inflate the totals.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_ID"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Factura_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "TipoDoc_id"))
                ' Client C is matched on company and client id. Article D is matched on company
                ' and the line's Articulo_Id, so each line takes its client and article name from
                ' the same company.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Cliente_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Articulo_Id"))

                ' The company and the branch set are always applied. The client and article sets
                ' are added only when their strings are non-empty, so an empty _Param.Clientes or
                ' _Param.Articulos leaves that dimension unrestricted.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
                If _Param.Clientes <> "" Then
                    .Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Clientes))
                End If
                If _Param.Articulos <> "" Then
                    .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Articulos))
                End If

                ' Both date bounds are inclusive and compare the date as text from TDateTOString.
                ' _Param.Fecha_Inicio and _Param.Fecha_Fin must therefore be in that same text
                ' form for the range to pick the intended days.
                .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha")), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
                .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha")), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin))
            End With

        Else
            ' Summary mode wraps quantity and money in TSum and drops the Cedula, invoice key and
            ' date columns. That leaves client and article as the only plain columns.
            With _Query
                .Selected(New WELVAVEX.AccesoDatos.TConcat("C", "Cliente_Id", "C", "Cliente_Nombre", "Cliente_Nombre", "-"))
                .Selected(New WELVAVEX.AccesoDatos.TField("D", "Articulo_Nombre", "Articulo_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("B", "Detalle_Cantidad"), "Cantidad"))
                .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("", "Detalle_Total * Detalle_Cantidad"), "Total"))
                .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("", "Detalle_Impuesto_Monto * Detalle_Cantidad"), "Impuesto"))
                .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("", "Detalle_Descuento_Monto * Detalle_Cantidad"), "Descuento"))
                .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("", "Detalle_Precio_Unitario * Detalle_Cantidad"), "Subtotal"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Encabezado", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_detalle", "B", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Cliente", "C", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "D", True))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_ID"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Factura_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "TipoDoc_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Cliente_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("D", "Articulo_Id"))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
                If _Param.Clientes <> "" Then
                    .Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Clientes))
                End If
                If _Param.Articulos <> "" Then
                    .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Articulos))
                End If

                .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha")), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
                .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha")), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin))

            End With
        End If
        ' Both branches reach this line and leave the inherited _Union set to Nothing.
        _Union = Nothing

    End Sub


    ''' <summary>
    ''' A Nothing table adds nothing to _Datos. Otherwise the table is named, and the copy returned
    ''' by GenerarEncabezado is what gets added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Ventas_x_Cliente_Articulo"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Renames Dt to VentasxCliente_Articulo, copies it and names the copy
    ''' Ventas_x_Cliente_Articulo. Adding a copy instead of Dt lets this work even when Dt already
    ''' belongs to another DataSet, because ADO.NET refuses to add such a table directly.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim nDt As New DataTable

        Dt.TableName = "VentasxCliente_Articulo"
        nDt = Dt.Copy
        nDt.TableName = "Ventas_x_Cliente_Articulo"
        Return nDt
    End Function

End Class
