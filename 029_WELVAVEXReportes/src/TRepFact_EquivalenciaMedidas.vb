' Builds a report of invoiced and ticketed article quantities per branch, warehouse, category and
' article, with a second sum that converts quantities into weight or volume. Generar_Query builds
' two queries with the same columns, filters and joins. One reads invoice tables and the other
' reads ticket tables. It stores both in _Union and leaves _Query as Nothing. Both queries select
' the same ExpEquivalencia object, so a change to the conversion reaches both. LlenarDataSet then
' collects every non-null result table into a single Equivalencias table in _Datos.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TRepFact_EquivalenciaMedidas
    Inherits TReporteBase

#Region "Llenar tablas"
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Clears _Query so that only the union built at the end describes this report. The conversion
    ''' expression is chosen first because both queries reuse it.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        Dim consulta1 As TQuery = New TQuery(Transaccion.Conexion)
        Dim consulta2 As TQuery = New TQuery(Transaccion.Conexion)
        Dim idUnidadMedida As String = ""
        Dim ExpresionSustitucion As TExpOperation = Nothing

        ' 20141009 
        '   Se sutituye la conversión en linea
        '       Equivalencia x Categ = Sum(Factor*Umedida*Cantidad)

        '   Por -->
        '       Equivalencia x Categ = Sum(Factor*Cantidad)
        '               donde Factor = Factor*Umedida

        Select Case _Param.TipoMedida
            Case eTipoMedida.Peso
                ' For weight the per-row factor is Articulo_Peso_Empaque times _Param.Factor. For
                ' example, with a package weight of 0.5 and a Factor of 2, invoice lines of 3 and
                ' 4 units give Equivalencia = 0.5*2*3 + 0.5*2*4 = 7.
                ExpresionSustitucion = New TExpOperation(New TField("A", "Articulo_Peso_Empaque"), OperacionExp.Mult, New TValue(_Param.Factor))
            Case eTipoMedida.Volumen
                ExpresionSustitucion = New TExpOperation(New TField("A", "Articulo_Cubicaje_Producto"), OperacionExp.Mult, New TValue(_Param.Factor))
            Case Else
                ' Every other measure type multiplies 1 by 1, so Equivalencia ends up equal to the
                ' plain Cantidad sum.
                ExpresionSustitucion = New TExpOperation(New TValue(1), OperacionExp.Mult, New TValue(1))
        End Select

        ' Equivalencia is Sum(factor * Detalle_Cantidad), read from the FD alias. Both queries map
        ' FD to their own detail table.
        Dim ExpEquivalencia As TSum = New TSum(New TExpOperation(ExpresionSustitucion, OperacionExp.Mult,
                                                              New TField("FD", "Detalle_Cantidad")),
                                                              "Equivalencia")

        '   Se modificó el query de factura por ITEMIZED
        With consulta1
            ' This column list must match consulta2 column for column, in the same order, because
            ' both queries feed the same union.
            .Selected(New TField("FE", "Emp_Id", "Emp_Id"))
            .Selected(New TField("FE", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FE", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Articulo_Nombre_Corto", "Articulo_Nombre_Corto"))
            ' AxB_Existencia is always the constant 0 in this report; no stock is read.
            .Selected(New TValue(0, "AxB_Existencia"))
            .Selected(New TField("U", "Unidad_Id", "Unidad_Id"))
            .Selected(New TField("U", "Unidad_Nombre", "Unidad_Nombre"))
            .Selected(New TField("U", "Unidad_Simbolo", "Unidad_Simbolo"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            ' Factor and EquivalenciaDsc repeat the report parameters on every row, so each result
            ' row carries the conversion it used.
            .Selected(New TValue(_Param.Factor, "Factor"))
            .Selected(ExpEquivalencia)
            ' Cantidad is the raw quantity sum, so each row shows both the unconverted and the
            ' converted total.
            .Selected(New TSum(New TField("FD", "Detalle_Cantidad"), "Cantidad"))
            .Selected(New TValue(_Param.EquivalenciaDsc, "EquivalenciaDsc"))

            '///////////////////////////////////////////////////////////
            ' FROM
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Factura_Detalle", "FD", True))
            .From(New TFrom("Factura_Encabezado", "FE", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Unidad", "U", True))
            .From(New TFrom("Categoria_Articulo", "C", True))
            '///////////////////////////////////////////////////////////
            ' WHERE
            .Where(New TField("FE", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("FE", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            ' These filters drop header rows where any part of the document key is 0.
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Diferente, New TValue(0))
            '///////////
            .Where(New TDateTOString(New TField("FE", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Both bounds are inclusive, so documents dated Fecha_Inicio or Fecha_Fin are counted.
            ' The comparison is on the date rendered as a Julian-format string.
            .Where(New TDateTOString(New TField("FE", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The header joins to its detail on the five-part key Emp_id, Suc_Id, TipoDoc_Id,
            ' Caja_Id and Factura_Id. The article joins on company and Articulo_Id.
            .Where(New TField("FE", "Emp_id"), OperadoresFiltros.Igual, New TField("FD", "Emp_id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("FD", "Articulo_Id"))

            ' idUnidadMedida names the article column that the U join uses. It starts as the
            ' article's own Unidad_Id and changes only in the weight and volume cases below.
            idUnidadMedida = "Unidad_Id"

            ' The unit filter applies only when a unit was chosen. With Ninguna, Peso still
            ' multiplies by weight, but U resolves to the article's base unit.
            If _Param.UnidadMedida <> eUnidadMedida.Ninguna Then

                Select Case _Param.TipoMedida
                    Case eTipoMedida.Factura
                        '   Ninguna acción
                    Case eTipoMedida.Inventario
                    Case eTipoMedida.Peso
                        ' Keeps only articles whose weight unit is the chosen unit. Unidad_Nombre
                        ' and Unidad_Simbolo then describe that weight unit.
                        .Where(New TField("A", "Unidad_Id_Peso"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        idUnidadMedida = "Unidad_Id_Peso"

                    Case eTipoMedida.Volumen
                        .Where(New TField("A", "Unidad_Id_Volumen"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        idUnidadMedida = "Unidad_Id_Volumen"
                    Case eTipoMedida.Ventas
                        '   Ninguna acción
                End Select


            End If

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' This join decides which unit's name and symbol appear. Articles whose selected unit
            ' column has no matching Unidad row drop out.
            .Where(New TField("U", "Unidad_Id"), OperadoresFiltros.Igual, New TField("A", idUnidadMedida))
            ' Warehouse, branch and category are each joined within the same company, so names
            ' never come from another company.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("FE", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("FE", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("FE", "Bodega_Id"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))

        End With

        With consulta2
            .Selected(New TField("FE", "Emp_Id", "Emp_Id"))
            .Selected(New TField("FE", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FE", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Articulo_Nombre_Corto", "Articulo_Nombre_Corto"))
            .Selected(New TValue(0, "AxB_Existencia"))
            .Selected(New TField("U", "Unidad_Id", "Unidad_Id"))
            .Selected(New TField("U", "Unidad_Nombre", "Unidad_Nombre"))
            .Selected(New TField("U", "Unidad_Simbolo", "Unidad_Simbolo"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            .Selected(New TValue(_Param.Factor, "Factor"))
            .Selected(ExpEquivalencia)
            .Selected(New TSum(New TField("FD", "Detalle_Cantidad"), "Cantidad"))
            .Selected(New TValue(_Param.EquivalenciaDsc, "EquivalenciaDsc"))

            '///////////////////////////////////////////////////////////
            ' FROM
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            ' The ticket tables reuse the FE and FD aliases. That lets the shared expression,
            ' select list and filters apply unchanged, including the Factura_Id and Factura_Fecha
            ' column names.
            .From(New TFrom("Ticket_Detalle", "FD", True))
            .From(New TFrom("Ticket_Encabezado", "FE", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Unidad", "U", True))
            .From(New TFrom("Categoria_Articulo", "C", True))
            '///////////////////////////////////////////////////////////
            ' WHERE
            .Where(New TField("FE", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("FE", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Diferente, New TValue(0))
            '///////////
            .Where(New TDateTOString(New TField("FE", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("FE", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("FE", "Emp_id"), OperadoresFiltros.Igual, New TField("FD", "Emp_id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("FD", "Articulo_Id"))

            idUnidadMedida = "Unidad_Id"

            ' Same unit selection as in consulta1. The two blocks must stay in step so that both
            ' halves of the union report the same unit.
            If _Param.UnidadMedida <> eUnidadMedida.Ninguna Then

                Select Case _Param.TipoMedida
                    Case eTipoMedida.Factura
                        '   Ninguna acción
                    Case eTipoMedida.Inventario
                    Case eTipoMedida.Peso
                        .Where(New TField("A", "Unidad_Id_Peso"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        idUnidadMedida = "Unidad_Id_Peso"
                    Case eTipoMedida.Volumen
                        .Where(New TField("A", "Unidad_Id_Volumen"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        idUnidadMedida = "Unidad_Id_Volumen"
                    Case eTipoMedida.Ventas
                        '   Ninguna acción
                End Select

            End If

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("U", "Unidad_Id"), OperadoresFiltros.Igual, New TField("A", idUnidadMedida))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("FE", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("FE", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("FE", "Bodega_Id"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))
            ' The ordering is attached only to this second query. It sorts by branch, warehouse,
            ' category and article name, all descending.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Descendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Descendente)
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Descendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Descendente)
        End With

        ' _Union holds both queries, invoices first and then tickets.
        _Union = New TUnion(_Transaccion.Conexion)

        _Union.AddSql(consulta1)
        _Union.AddSql(consulta2)

    End Sub

    ''' <summary>
    ''' A null table is ignored. The first table is added as-is under the name Equivalencias, so
    ''' _Datos then owns that object. Each later table is merged into table 0 as a copy, and Merge
    ''' appends its rows or combines rows that share a primary key.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            If _Datos.Tables.Count = 0 Then
                Dt.TableName = "Equivalencias"
                _Datos.Tables.Add(Dt)
            Else
                _Datos.Tables(0).Merge(Dt.Copy)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new table named Equivalencias is replaced by Dt.Copy. The result therefore keeps Dt's
    ''' own name, schema and rows, not that name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim tabla As New DataTable("Equivalencias")
        tabla = Dt.Copy
        Return tabla
    End Function
#End Region

End Class
