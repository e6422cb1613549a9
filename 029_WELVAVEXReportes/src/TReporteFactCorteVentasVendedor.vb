' Builds two sales reports on TReporteBase, each as a SQL union over the ticket and the invoice
' tables. TRepFact_CorteVentasVendedor gets one filtered, joined subquery per header table from
' Generar_Query_Base. Generar_Query wraps each subquery in a summing query and adds both to
' _Union. LlenarDataSet then copies the resulting table into _Datos as CorteVentas.
' TRepFact_Series follows the same pattern, reading detail rows joined to their headers, articles
' and branches, and stores them as Fact_Series; both reports read their filters from _Param and
' build queries on _Transaccion.Conexion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Selects branch, till, seller, document type and date together with summed amounts and a document
''' count, drawing on tickets and invoices alike.
''' </summary>
Public Class TRepFact_CorteVentasVendedor
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Both union members select the same 14 columns, under the same aliases and in the same order,
    ''' which a SQL UNION needs to line up its columns; changing one list without the other breaks
    ''' the union.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' Resets _Query; everything this report builds goes into _Union instead.
        _Query = Nothing
        Dim lQueryTicket As New TQuery(_Transaccion.Conexion)
        Dim lQueryFact As New TQuery(_Transaccion.Conexion)


        With lQueryTicket
            .Selected(New TField("Q1", "Emp_Id", "Emp_Id"))
            .Selected(New TField("Q1", "Suc_Id", "Suc_Id"))
            .Selected(New TField("Q1", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("Q1", "Caja_Id", "Caja_Id"))
            ' Vendedor_Id and Vendedor_Nombre_Completo are exposed as Usuario_Id and
            ' Usuario_Nombre, so the CorteVentas table carries them under those names.
            .Selected(New TField("Q1", "Vendedor_Id", "Usuario_Id"))
            .Selected(New TField("Q1", "Vendedor_Nombre_Completo", "Usuario_Nombre"))
            .Selected(New TSum(New TField("Q1", "Factura_SubTotal"), "SubTotal"))
            .Selected(New TSum(New TField("Q1", "Factura_Descuento"), "Descuento"))
            .Selected(New TSum(New TField("Q1", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("Q1", "Factura_Total"), "Total"))
            .Selected(New TSum(New TField("Q1", "Factura_Impuesto"), "Impuesto"))
            ' The date is turned into a YYYYMMddHHmmss string and back into a date under the
            ' Factura_Fecha alias, the same expression the subquery already applies.
            .Selected(New TStringTODate(New TDateTOString(New TField("Q1", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), "Factura_Fecha"))
            .Selected(New TField("Q1", "Tipo_Documento", "Tipo_Documento"))
            ' Each subquery row carries the constant 1 as Documentos, so this sum counts
            ' documents; three invoices for one seller give Documentos = 3.
            .Selected(New TSum(New TField("Q1", "Documentos", ""), "Documentos"))
            ' Q1 wraps the Ticket_Encabezado subquery; if Generar_Query_Base hits an exception, it
            ' returns Nothing and that Nothing is what TFrom receives here.
            .From(New TFrom(Generar_Query_Base("Ticket_Encabezado"), "Q1"))

        End With

        With lQueryFact
            .Selected(New TField("Q2", "Emp_Id", "Emp_Id"))
            .Selected(New TField("Q2", "Suc_Id", "Suc_Id"))
            .Selected(New TField("Q2", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("Q2", "Caja_Id", "Caja_Id"))
            .Selected(New TField("Q2", "Vendedor_Id", "Usuario_Id"))
            .Selected(New TField("Q2", "Vendedor_Nombre_Completo", "Usuario_Nombre"))
            .Selected(New TSum(New TField("Q2", "Factura_SubTotal"), "SubTotal"))
            .Selected(New TSum(New TField("Q2", "Factura_Descuento"), "Descuento"))
            .Selected(New TSum(New TField("Q2", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("Q2", "Factura_Total"), "Total"))
            .Selected(New TSum(New TField("Q2", "Factura_Impuesto"), "Impuesto"))
            .Selected(New TStringTODate(New TDateTOString(New TField("Q2", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), "Factura_Fecha"))
            .Selected(New TField("Q2", "Tipo_Documento", "Tipo_Documento"))
            .Selected(New TSum(New TField("Q2", "Documentos", ""), "Documentos"))
            .From(New TFrom(Generar_Query_Base("Factura_Encabezado"), "Q2"))
            ' Ordering by Caja_id, then Suc_Nombre, then Factura_Fecha is declared only on this
            ' second member, the last one added to _Union.
            .OrdenBy("", "Caja_id")
            .OrdenBy("", "Suc_Nombre")
            .OrdenBy("", "Factura_Fecha")
        End With

        _Union.AddSql(lQueryTicket)
        _Union.AddSql(lQueryFact)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        ' A Nothing table is skipped, and _Datos then gets no CorteVentas table.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' Dt is renamed before copying so the copy carries the name CorteVentas. DataTable.Copy
    ''' duplicates schema and rows into a new table that belongs to no DataSet, which lets it be
    ''' added to _Datos even if Dt already belongs to one.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim lDtEnc As New DataTable("CorteVentas")

        Dt.TableName = "CorteVentas"
        lDtEnc = Dt.Copy

        Return lDtEnc
    End Function

    ''' <summary>
    ''' Builds the inner query for one header table, either Ticket_Encabezado or Factura_Encabezado.
    ''' Document type, branch and seller names are joined in through WHERE equalities, and rows are
    ''' limited to the company, branches, document types, sellers and date range in _Param. Any
    ''' exception during building yields Nothing instead of a query.
    ''' </summary>
    Private Function Generar_Query_Base(ByVal pTabla As String) As TQuery

        Try

            Dim lQuery As New TQuery(_Transaccion.Conexion)

            With lQuery

                .Selected(New TField("E", "Emp_Id"))
                .Selected(New TField("E", "Suc_Id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("E", "Caja_Id"))
                .Selected(New TField("E", "Vendedor_Id"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo"))
                .Selected(New TField("E", "Factura_SubTotal"))
                .Selected(New TField("E", "Factura_Descuento"))
                .Selected(New TField("E", "Factura_Gasto"))
                .Selected(New TField("E", "Factura_Servicios"))
                .Selected(New TField("E", "Factura_Total"))
                .Selected(New TField("E", "Factura_Impuesto"))
                .Selected(New TStringTODate(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), "Factura_Fecha"))
                .Selected(New TField("TD", "Tipo_Nombre", "Tipo_Documento"))
                ' This per-row constant is what the outer query sums into Documentos.
                .Selected(New TValue(1, "Documentos"))
                .From(New TFrom(pTabla, "E", True))
                .From(New TFrom("Tipo_Documento", "TD", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Vendedor", "V", True))
                ' Tipo_Documento is matched on the requested company and on Tipo_ID =
                ' E.TipoDoc_id, which supplies Tipo_Nombre.
                .Where(New TField("TD", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("TD", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "TipoDoc_id"))
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
                ' The range is half-open: at least Fecha_Inicio and before the day after
                ' Fecha_Fin. With Fecha_Fin at midnight on the 31st, the upper bound is midnight
                ' on the 1st, so a document at 23:59 on the 31st is still included.
                .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))
                ' Sucursal and Vendedor are tied to the header by company plus branch or seller
                ' id, giving Suc_Nombre and Vendedor_Nombre_Completo.
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TField("E", "Suc_Id"))
                .Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("E", "Vendedor_Id"))

            End With

            Return lQuery
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class

Public Class TRepFact_Series
    Inherits TReporteBase

    ''' <summary>
    ''' Hands the parameters to TReporteBase with the dataset name DsReportes2, whereas the first
    ''' report passes DsReportes.
    ''' </summary>
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    ''' <summary>
    ''' Builds two detail queries with identical select lists and filters that differ only in their
    ''' detail and header tables, then adds both to _Union. Each detail row A is linked to its
    ''' header B by company, branch, till and invoice id, to Articulo_Info by article id, and to
    ''' Sucursal by company and branch.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        _Query = Nothing

        Dim lFieldArticuloNombre As TExpresion
        Dim lQueryTicket As New TQuery(_Transaccion.Conexion)
        Dim lQueryFact As New TQuery(_Transaccion.Conexion)


        ' One TCase instance, built with the name Detalle_Devuelto, is shared by both queries and
        ' maps Detalle_Devuelto 1 to "Sí" and 0 to "No".
        lFieldArticuloNombre = New TCase(New TField("A", "Detalle_Devuelto"), Nothing, "Detalle_Devuelto")
        ' The CType is needed because the variable is declared as TExpresion, while AddWhen is
        ' reached through TCase.
        With CType(lFieldArticuloNombre, TCase)
            .AddWhen(New TValue(1), New TValue("Sí"))
            .AddWhen(New TValue(0), New TValue("No"))
        End With

        'Establecer el select.
        With lQueryTicket

            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("D", "suc_nombre"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "Factura_id"))

            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("C", "Articulo_nombre"))

            .Selected(New TField("A", "Detalle_ID"))
            .Selected(New TField("A", "Detalle_Serie"))

            .Selected(New TField("A", "Detalle_Fecha"))
            .Selected(New TField("A", "Detalle_DiasGarantia"))
            .Selected(lFieldArticuloNombre)
            .Selected(New TField("A", "Detalle_Fecha_Dev"))

            'Establecer la tabla.
            .From(New TFrom("Factura_Detalle_Serie", "A", True))
            .From(New TFrom("Factura_Encabezado", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            'Establecer filtro por empresa.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            'Establecer filtro por sucursal.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            'Establecer la relación entre las tablas.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_id"))

            'Establecer filtro por fechas
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The header's Factura_Fecha, rendered as a YYYYMMddHHmmss string, is compared with
            ' Fecha_Inicio and with the day after Fecha_Fin, so the whole end day falls inside the
            ' range.
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            'Establecer filtro artículo
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

            'Establecer filtro sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            'Establecer filtro de Facturas y Devoluciones
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,2"))

        End With

        ' This member reads Ticket_Detalle_Serie and Ticket_Encabezado, and its select list and
        ' filters mirror the first member's line for line, so any change must be made in both to
        ' keep the union aligned.
        With lQueryFact

            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("D", "suc_nombre"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "Factura_id"))

            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("C", "Articulo_nombre"))

            .Selected(New TField("A", "Detalle_ID"))
            .Selected(New TField("A", "Detalle_Serie"))

            .Selected(New TField("A", "Detalle_Fecha"))
            .Selected(New TField("A", "Detalle_DiasGarantia"))
            .Selected(lFieldArticuloNombre)
            .Selected(New TField("A", "Detalle_Fecha_Dev"))

            'Establecer la tabla.
            .From(New TFrom("Ticket_Detalle_Serie", "A", True))
            .From(New TFrom("Ticket_Encabezado", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            'Establecer filtro por empresa.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            'Establecer filtro por sucursal.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            'Establecer la relación entre las tablas.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_id"))

            'Establecer filtro por fechas
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("B", "Factura_Fecha"), FormatoFechas.YYYYMMddHHmmss), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            'Establecer filtro artículo
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))

            'Establecer filtro sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            'Establecer filtro de Facturas y Devoluciones
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,2"))

            ' The only ordering, by detail date, is attached to this second union member.
            .OrdenBy("A", "Detalle_Fecha")

        End With

        'Agrega el query al union
        _Union.AddSql(lQueryTicket)
        _Union.AddSql(lQueryFact)

    End Sub

    ''' <summary>
    ''' Names the table Fact_Series and adds Dt itself, not a copy, to _Datos; a Nothing table is
    ''' skipped.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_Series"
            _Datos.Tables.Add(Dt)
        End If

    End Sub

End Class
