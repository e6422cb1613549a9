' Builds a report query over local receipt detail lines and hands the result to the base class's
' dataset. Generar_Query builds two queries with the same column list and filters. One reads the
' live header and detail tables and the other reads the _Hist tables. Both queries go into _Union.
' _Param.Detallado picks between a per-line layout with quantity-weighted amounts and a summary
' layout with raw unit fields. LlenarDataSet reads the same flag, so the table name it gives
' always matches the column set built in Generar_Query.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Report on top of TReporteBase that overrides only query building and dataset filling. _Param,
''' _Transaccion, _Union, _Datos, _Query and _Store_Procedure all come from the base.
''' </summary>
Public Class TRepInv_BoletaLocalCantFactura
    Inherits TReporteBase

#Region " Constructores "

    Public Sub New(pParamRep As TParamRep)
        ' Passes the report parameters and the fixed name "DsReportes" straight to the base
        ' constructor; this class keeps no state of its own.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Chooses one of two layouts from _Param.Detallado, builds a live-table query and a
    ''' history-table query with identical columns, and adds both to _Union. Any column added to one
    ''' query must be added to the other at the same position, or the union will not line up.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' Both are cleared, so this method passes on its result only through _Union at its end.
        _Store_Procedure = Nothing
        _Query = Nothing

        ' SQL and SQL2 share the report transaction's connection. Which one reads the _Hist tables
        ' differs by branch: in the detailed branch SQL2 does, and in the summary branch SQL does.
        Dim SQL As New TQuery(_Transaccion.Conexion)
        Dim SQL2 As New TQuery(_Transaccion.Conexion)

        ' The same join object is added to both queries in each branch. As an inner join on
        ' company and article, it drops any detail line that has no Articulo_Info row, even though
        ' the selected article code falls back to A.Articulo_Id.
        Dim J1 As TJoin = New TJoin(TTipoJoin.Inner, "Articulo_Info", "E", True)
        With J1
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
        End With

        ' Turns the two-letter state code into a label column named Boleta_Estado. Every query
        ' also filters on BE.Boleta_Estado = _Param.Estado, so a single run shows only one label;
        ' for example, Estado "AP" gives "APLICADO" on every row.
        Dim CA_BoletaEstado As New TCase(New TField("BE", "Boleta_Estado"), Nothing, "Boleta_Estado")
        With CA_BoletaEstado
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            .AddWhen(New TValue("DI"), New TValue("DISTRIBUCIÓN"))
        End With
        ' Detailed layout: every money column is multiplied by the invoiced quantity, so the rows
        ' carry line totals rather than unit values.
        If _Param.Detallado = True Then
            ' Tax for the invoiced units. For example, Detalle_Impuesto 13 with 10 units invoiced
            ' gives 130.
            Dim iva_cantfac As New TExpOperation(New TField("A", "Detalle_Impuesto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"))
            Dim iva_bonif As New TExpOperation(New TField("A", "Detalle_Impuesto"), OperacionExp.Mult, New TField("A", "Detalle_Bonificacion"))
            Dim suma_iva_bonif As New TExpOperation(iva_cantfac, OperacionExp.Suma, iva_bonif)
            ' When Detalle_Bonifica_CalcIV is True, the tax on the bonus units is added; for any
            ' other value the case falls back to iva_cantfac. With 2 bonus units the example
            ' becomes 130 + 13×2 = 156. The result keeps the column name Detalle_Impuesto.
            Dim CA_iva_total As New TCase(New TField("A", "Detalle_Bonifica_CalcIV"), iva_cantfac, "Detalle_Impuesto")
            CA_iva_total.AddWhen(New TValue(True), suma_iva_bonif)

            ' Net cost for the invoiced units; unit net cost 100 times 10 units gives 1000.
            Dim total_cantfact As New TExpOperation(New TField("A", "Detalle_Costo_Neto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"))
            Dim suma_bonificion As New TExpOperation(total_cantfact, OperacionExp.Suma, iva_bonif)
            ' When the flag is True, this adds iva_bonif (the tax on the bonus units, not their
            ' cost). With the numbers above, 1000 + 26 = 1026. The result is named
            ' Detalle_Costo_Neto.
            Dim CA_costoNeto_Total As New TCase(New TField("A", "Detalle_Bonifica_CalcIV"), total_cantfact, "Detalle_Costo_Neto")
            CA_costoNeto_Total.AddWhen(New TValue(True), suma_bonificion)

            With SQL
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("BE", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(CA_BoletaEstado)
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("A", "Detalle_Num_Factura"))
                ' Shows the article's principal code from Articulo_Info when it is not null,
                ' otherwise the detail's own Articulo_Id, under the name Articulo_Id.
                .Selected(New TIsNull(New TField("E", "Articulo_Codigo_Principal"), New TField("A", "Articulo_Id"), "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                ' The invoiced quantity is exposed under the alias Detalle_Cantidad_Entrada. The
                ' report therefore sees the invoiced figure in that column.
                .Selected(New TField("A", "Detalle_Cantidad_Facturada", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                ' Gross cost, discount, prompt payment and, below, expense are each multiplied by
                ' the invoiced quantity but keep their unit field names as aliases.
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Costo_Bruto"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Descuento"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Descuento"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Pronto_Pago"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Pronto_Pago"))
                .Selected(CA_costoNeto_Total)
                .Selected(CA_iva_total)
                .Selected(New TExpOperation(New TField("A", "Detalle_Gasto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Gasto"))
                ' Apart from J1, the tables are listed plainly and linked by the equality
                ' conditions further down. Dropping any of those conditions would multiply rows.
                .From(New TFrom("Boleta_Local_Detalle", "A", True))
                .From(J1)
                .From(New TFrom("Boleta_Local_Encabezado", "BE", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                ' Restricts rows to the branch list in _Param.Sucursales through an IN set.
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                ' The upper bound is strict and one day past Fecha_Fin, so the whole end day is
                ' included when Fecha_Fin has no time part. For example, an end date of the 10th
                ' keeps rows up to 23:59 on the 10th and stops at 00:00 on the 11th.
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                ' The article filter is added only when not every article is requested; otherwise
                ' no article condition exists at all.
                If _Param.TodosArticulos = False Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                ' Only receipts in the single requested state are kept.
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

                'Enlace de tablas
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                ' Together with the previous condition, the header is matched to the detail on all
                ' four key fields: company, branch, warehouse and receipt.
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                ' The supplier is reached through the header's Prov_Id, because the detail line
                ' carries no supplier field in this query.
                .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("BE", "Prov_Id"))
            End With

            ' Same columns, order, joins and filters as SQL, but over the _Hist tables, so the two
            ' queries can be combined in the union.
            With SQL2
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("BE", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(CA_BoletaEstado)
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("A", "Detalle_Num_Factura"))
                .Selected(New TIsNull(New TField("E", "Articulo_Codigo_Principal"), New TField("A", "Articulo_Id"), "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Facturada", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Costo_Bruto"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Descuento"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Descuento"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Pronto_Pago"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Pronto_Pago"))
                .Selected(CA_costoNeto_Total)
                .Selected(CA_iva_total)
                .Selected(New TExpOperation(New TField("A", "Detalle_Gasto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_Gasto"))
                ' The only difference from SQL is the use of the _Hist tables for detail and
                ' header.
                .From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                .From(J1)
                .From(New TFrom("Boleta_Local_Encabezado_Hist", "BE", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                If _Param.TodosArticulos = False Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

                'Enlace de tablas
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("BE", "Prov_Id"))
                ' In the detailed branch the ordering by Boleta_Id is attached only to this second
                ' query; SQL has none.
                .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)
            End With
        Else

            'Agrega Campos
            Dim iva_bonif As New TExpOperation(New TField("A", "Detalle_Impuesto"), OperacionExp.Mult, New TField("A", "Detalle_Bonificacion"))
            ' Summary layout: only the gross subtotal and this total are multiplied by quantity,
            ' while discount, tax, expense and gross cost are selected as stored per-unit fields.
            Dim costoNeto As New TExpOperation(New TField("A", "Detalle_Costo_Neto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"))
            Dim costoNeto_Bonif As New TExpOperation(costoNeto, OperacionExp.Suma, iva_bonif)
            ' Named Detalle_Total. It is unit net cost times invoiced quantity, plus tax times
            ' bonus units when Detalle_Bonifica_CalcIV is True. For example, 100×10 + 13×2 = 1026.
            Dim CA_costoNeto_Bonif As New TCase(New TField("A", "Detalle_Bonifica_CalcIV"), costoNeto, "Detalle_Total")
            CA_costoNeto_Bonif.AddWhen(New TValue(True), costoNeto_Bonif)
            With SQL
                .Selected(New TField("S", "Suc_id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("BE", "Bodega_Id"))
                .Selected(New TField("BE", "Boleta_Id"))
                .Selected(New TField("BE", "Boleta_Usuario_Aplica"))
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("C", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre", "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Facturada"))
                .Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                ' Gross subtotal for the line, for example unit gross 120 times 10 units gives
                ' 1200, named Detalle_SubTotal_Bruto.
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_SubTotal_Bruto"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Gasto"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(CA_costoNeto_Bonif)
                .Selected(CA_BoletaEstado)
                ' In this branch the first query reads the _Hist tables and SQL2 reads the live
                ' ones, the reverse of the detailed branch.
                .From(New TFrom("Boleta_Local_Encabezado_Hist", "BE", True))
                .From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                .From(J1)
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "S", True))
                ' Header-to-detail link on the four key fields, followed by the supplier and
                ' branch links, all taken from the header.
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("BE", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("BE", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                'Filtros Principales
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                ' Receipts with Boleta_Id 0 are excluded in the summary layout only; the detailed
                ' queries keep them.
                .Where(New TField("BE", "Boleta_id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                ' The article filter is applied only when a specific article list was requested.
                If _Param.TodosArticulos = False Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End With
            ' Mirror of SQL over the live tables, with the same column order so the union matches.
            With SQL2
                .Selected(New TField("S", "Suc_id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("BE", "Bodega_Id"))
                .Selected(New TField("BE", "Boleta_Id"))
                .Selected(New TField("BE", "Boleta_Usuario_Aplica"))
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("C", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre", "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Facturada"))
                .Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad_Facturada"), "Detalle_SubTotal_Bruto"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Gasto"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))
                .Selected(CA_costoNeto_Bonif)
                .Selected(CA_BoletaEstado)
                ' Live header and detail tables; the joins and filters below repeat those of SQL
                ' one for one.
                .From(New TFrom("Boleta_Local_Encabezado", "BE", True))
                .From(New TFrom("Boleta_Local_Detalle", "A", True))
                .From(J1)
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "S", True))
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("BE", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("BE", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                'Filtros Principales
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                If _Param.TodosArticulos = False Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End With
        End If

        ' The first query added comes first in the union, followed by the second.
        _Union.AddSql(SQL)
        _Union.AddSql(SQL2)
    End Sub

    ''' <summary>
    ''' Names the result table after the layout chosen in Generar_Query and adds it to the report
    ''' dataset.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A Nothing table is ignored, leaving _Datos unchanged.
        If IsNothing(Dt) = False Then
            If _Param.Detallado = True Then
                ' The name follows the same Detallado flag that chose the columns, so the detail
                ' name always goes with the per-line totals.
                Dt.TableName = "BoletaLocalDetalle"
            Else
                ' The summary name goes with the layout that has Detalle_Total and the raw unit
                ' fields.
                Dt.TableName = "BoletaLocalResumen"
            End If
            ' DataTableCollection.Add throws if _Datos already holds a table with this name or if
            ' Dt already belongs to another DataSet.
            _Datos.Tables.Add(Dt)
        End If
    End Sub

#End Region

End Class
