' Builds the SQL for a sales report limited to invoice and ticket lines that carry alerts of the
' chosen types, then stores the resulting table in the report dataset. Generar_Query builds
' several nested TQuery objects on the same connection. An article query adds catalogue levels and
' the main provider, a branch query adds zone and level names, and two alert queries concatenate
' each line's alerts. These become derived tables inside one invoice query and one ticket query,
' which are the only two added to _Union. Filters come from _Param, and the catalogue depth comes
' from the general parameters loaded first. LlenarDataSet later receives the combined result and
' adds a renamed copy to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRegFact_VentasXAlerta
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Six TQuery objects are created up front, but only mQueryFact and mQueryTick reach _Union.
    ''' The other four are nested as derived tables: products as E, branches as H, and invoice or
    ''' ticket alerts as FFDA. Changing a column name in an inner query therefore means changing
    ''' every outer TField that reads it under that alias.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' _Query is cleared because this report delivers its SQL through _Union at the end of the
        ' method, not through _Query.
        _Query = Nothing
        Dim mQueryProductos = New TQuery(_Transaccion.Conexion)
        Dim mQueryImprimir = New TQuery(_Transaccion.Conexion)
        Dim mQueryImprimirENCABEZADO = New TQuery(_Transaccion.Conexion)
        Dim mQueryImprimirDETALLE = New TQuery(_Transaccion.Conexion)
        Dim mQueryFact = New TQuery(_Transaccion.Conexion)
        Dim mQueryTick = New TQuery(_Transaccion.Conexion)
        Dim mParamGen As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

        ' Load must run before Param.SubNivelesCategoria is read further down, because that value
        ' decides which subcategory joins and columns the product query gets.
        mParamGen.Load()
        '*****************************************************************************************************
        '   QUERY DE PRODUCTOS
        '*****************************************************************************************************
        Dim vCaseArticulo_Principal As New TCase(New TIsNull(New TField("A", "Articulo_id"), New TValue("")), New TField("A", "Articulo_Codigo_Principal"), "Articulo_Principal")
        vCaseArticulo_Principal.AddWhen(New TField("A", "Articulo_Codigo_Principal"), New TField("A", "Articulo_Id"))

        ' Every catalogue join matches Emp_Id as well as the table's own key, because catalogue
        ' keys are scoped per company. These three joins are inner joins, so an article with no
        ' matching house, category or subcategory row is left out of the report entirely.
        Dim vJoinCasa As New TJoin(TTipoJoin.Inner, "Casa", "B", True)
        With vJoinCasa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TField("B", "Casa_Id"))
        End With

        Dim vJoinCategoria As New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "C", True)
        With vJoinCategoria
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
        End With

        Dim vJoinSubCategoria As New TJoin(TTipoJoin.Inner, "Subcategoria_Articulo", "E", True)
        With vJoinSubCategoria
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E", "SubCategoria_Id"))
        End With

        ' Levels 2 to 4 use left joins, so an article without a deeper level keeps its row and
        ' gets '' through ISNULL. Each join carries all the keys of the levels above it. These
        ' joins are built here but only put into FROM when the configured depth calls for them.
        Dim vJoinSubCategoria2 As New TJoin(TTipoJoin.Left, "Subcategoria2_Articulo", "E2", True)
        With vJoinSubCategoria2
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E2", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E2", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E2", "SubCategoria_Id"))
            .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E2", "SubCategoria2_Id"))
        End With

        Dim vJoinSubCategoria3 As New TJoin(TTipoJoin.Left, "Subcategoria3_Articulo", "E3", True)
        With vJoinSubCategoria3
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E3", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E3", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E3", "SubCategoria_Id"))
            .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E3", "SubCategoria2_Id"))
            .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E3", "SubCategoria3_Id"))
        End With

        Dim vJoinSubCategoria4 As New TJoin(TTipoJoin.Left, "Subcategoria4_Articulo", "E4", True)
        With vJoinSubCategoria4
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E4", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E4", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E4", "SubCategoria_Id"))
            .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E4", "SubCategoria2_Id"))
            .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E4", "SubCategoria3_Id"))
            .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E4", "SubCategoria4_Id"))
        End With

        ' Joins a table-valued function called with the raw Subcategorias parameter, after
        ' doubling its single quotes so the value stays one SQL string literal. Category and
        ' subcategory are matched against the function's Emp_ID and Suc_ID columns. Because this
        ' is an inner join, only articles whose pair the function returns are kept.
        Dim vJoinSubcategorias As New TJoin(TTipoJoin.Inner, "FN_Tabla_Sucursal('" + Replace(_Param.Subcategorias, "'", "''") + "')", "SUB", False)
        With vJoinSubcategorias
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("SUB", "Emp_ID"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("SUB", "Suc_ID"))
        End With

        ' The Prov_Principal = 1 test sits in the join condition, not in WHERE. That way an
        ' article with no principal provider row still appears, with D and P null.
        Dim vJoinArticuloProveedor As New TJoin(TTipoJoin.Left, "Articulo_x_Proveedor", "D", True)
        With vJoinArticuloProveedor
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            .Where(New TField("D", "Prov_Principal"), OperadoresFiltros.Igual, New TValue(1))
        End With

        ' P is keyed from D, so P is always null whenever D found no principal provider row.
        Dim vJoinProveedor As New TJoin(TTipoJoin.Left, "Proveedor", "P", True)
        With vJoinProveedor
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))
        End With

        With mQueryProductos
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("B", "Casa_Id"))
            .Selected(New TField("B", "Casa_Nombre"))
            .Selected(New TField("C", "Categoria_id"))
            .Selected(New TField("C", "Categoria_Nombre"))
            .Selected(New TField("E", "SubCategoria_Id"))
            .Selected(New TField("E", "SubCategoria_Nombre"))
            ' Null provider fields from the two left joins are replaced with fixed defaults. This
            ' keeps rows without a principal provider from showing null Prov_Id or Prov_Nombre.
            .Selected(New TIsNull(New TField("P", "Prov_Id"), New TValue(0), "Prov_Id"))
            .Selected(New TIsNull(New TField("P", "Prov_Nombre"), New TValue("''"), "Prov_Nombre"))
            .Selected(vCaseArticulo_Principal)

            .From(New TFrom("Articulo", "A", True))
            .From(vJoinCasa)
            .From(vJoinCategoria)
            .From(vJoinSubCategoria)
            .From(vJoinSubcategorias)
            .From(vJoinArticuloProveedor)
            .From(vJoinProveedor)

            ' Each depth test either joins the level and selects its columns, or selects constant
            ' '' columns under the same aliases. The product query therefore always exposes
            ' SubCategoria2 to 4, which mQueryFact and mQueryTick select unconditionally. For
            ' example, with SubNivelesCategoria = 3 only E2 is joined, and levels 3 and 4 come out
            ' as ''.
            If mParamGen.Param.SubNivelesCategoria > 2 Then
                .Selected(New TIsNull(New TField("E2", "SubCategoria2_Id"), New TValue(""), "SubCategoria2_Id"))
                .Selected(New TIsNull(New TField("E2", "SubCategoria2_Nombre"), New TValue(""), "SubCategoria2_Nombre"))
                .From(vJoinSubCategoria2)
            Else
                .Selected(New TValue("", "SubCategoria2_Id"))
                .Selected(New TValue("", "SubCategoria2_Nombre"))
            End If

            If mParamGen.Param.SubNivelesCategoria > 3 Then
                .Selected(New TIsNull(New TField("E3", "SubCategoria3_Id"), New TValue(""), "SubCategoria3_Id"))
                .Selected(New TIsNull(New TField("E3", "SubCategoria3_Nombre"), New TValue(""), "SubCategoria3_Nombre"))
                .From(vJoinSubCategoria3)
            Else
                .Selected(New TValue("", "SubCategoria3_Id"))
                .Selected(New TValue("", "SubCategoria3_Nombre"))
            End If

            If mParamGen.Param.SubNivelesCategoria > 4 Then
                .Selected(New TIsNull(New TField("E4", "SubCategoria4_Id"), New TValue(""), "SubCategoria4_Id"))
                .Selected(New TIsNull(New TField("E4", "SubCategoria4_Nombre"), New TValue(""), "SubCategoria4_Nombre"))
                .From(vJoinSubCategoria4)
            Else
                .Selected(New TValue("", "SubCategoria4_Id"))
                .Selected(New TValue("", "SubCategoria4_Nombre"))
            End If

            ' The company filter is always applied. The house filter is added only when Casas is
            ' non-empty, and the text is handed to TConjunto as given.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            If _Param.Casas <> "" Then .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))

            ' Each comma-separated article id is quoted, with embedded quotes doubled. For
            ' example, A1,B'2 becomes 'A1','B''2',. A non-empty string always yields at least one
            ' element from Split, so the list is never empty here.
            If _Param.Articulos <> "" Then
                Dim Arts As String() = _Param.Articulos.Split(",")
                Dim vCadena As String = ""
                For I As Integer = 0 To Arts.Length - 1
                    vCadena = vCadena + "'" + Replace(Arts(I), "'", "''") + "',"
                Next
                ' Mid removes the single trailing comma left by the loop, giving 'A1','B''2' for
                ' the IN list.
                vCadena = Mid(vCadena, 1, Len(vCadena) - 1)
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(vCadena))
            End If
        End With

        '*****************************************************************************************************
        '   QUERY DE LA SUCURSALES
        '*****************************************************************************************************
        Dim vJoinZona As New TJoin(TTipoJoin.Inner, "Zona", "Z", True)
        ' Branch data is scoped per company like the catalogue. All three joins are inner, so a
        ' branch missing its zone, level-1 or level-3 row drops out, and its documents drop out
        ' with it.
        With vJoinZona
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("Z", "Emp_Id"))
            .Where(New TField("S", "Zona_Id"), OperadoresFiltros.Igual, New TField("Z", "Zona_Id"))
        End With

        Dim vJoinNivel1 As New TJoin(TTipoJoin.Inner, "Nivel1", "N1", True)
        With vJoinNivel1
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("N1", "Emp_Id"))
            .Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("N1", "Nivel1_Id"))
        End With

        ' Nivel3 is matched on the full chain of Nivel1, Nivel2 and Nivel3 ids, so level-3 ids are
        ' only unique within their parent levels. Nivel2 itself is not joined and none of its
        ' names are selected.
        Dim vJoinNivel3 As New TJoin(TTipoJoin.Inner, "Nivel3", "N3", True)
        With vJoinNivel3
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("N3", "Emp_Id"))
            .Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("N3", "Nivel1_Id"))
            .Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("N3", "Nivel2_Id"))
            .Where(New TField("S", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("N3", "Nivel3_Id"))
        End With

        With mQueryImprimir
            .Selected(New TField("S", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))

            .Selected(New TField("Z", "Zona_Id"))
            .Selected(New TField("Z", "Zona_Nombre"))

            .Selected(New TField("N1", "Nivel1_Id"))
            .Selected(New TField("N1", "Nivel1_Nombre"))

            .Selected(New TField("N3", "Nivel3_Id"))
            .Selected(New TField("N3", "Nivel3_Nombre"))

            .From(New TFrom("Sucursal", "S", True))
            .From(vJoinZona)
            .From(vJoinNivel1)
            .From(vJoinNivel3)

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Unlike the house and article filters, the branch filter is applied every time. Which
            ' documents appear therefore always depends on Sucursales.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        End With

        '*****************************************************************************************************
        '   QUERY DE CABEZERAS DE DETALLE 
        '*****************************************************************************************************
        'Facturas
        With mQueryImprimirENCABEZADO
            ' Produces one row per invoice line key: company, document type, branch, register,
            ' invoice and article. The GroupBy below collapses all alert rows of that line into
            ' this single row. That row then carries the alert fields concatenated into text
            ' lists.
            .Selected(New TField("FDA", "Articulo_Id"))
            .Selected(New TField("FDA", "Emp_Id"))
            .Selected(New TField("FDA", "TipoDoc_id"))
            .Selected(New TField("FDA", "Suc_Id"))
            .Selected(New TField("FDA", "Caja_Id"))
            .Selected(New TField("FDA", "Factura_Id"))
            ' The correlated subquery prefixes each alert name with ', ' and concatenates the
            ' values through FOR XML PATH(''). .value on the TYPE result returns plain text,
            ' without XML escaping. STUFF then removes the first two characters. For example, rows
            ' Precio and Stock give ', Precio, Stock', which becomes 'Precio, Stock'.
            .Selected(New TField("", "STUFF((select ', ' + Detalle_Alerta_Nombre 
				   from Factura_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', N'nvarchar(max)'), 1, 2, '')", "Alertas"))
            ' Same pattern for alert type names. Each list comes from its own subquery with no
            ' ORDER BY, so item order within a list is whatever the engine returns. Positions
            ' across the four lists are not tied to each other.
            .Selected(New TField("", "STUFF((select ', ' + Detalle_Tipo_Alerta_Nombre 
				   from Factura_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', N'nvarchar(max)'), 1, 2, '')", "TiposAlertas"))
            ' Priority is converted to varchar before concatenation. This makes the + a string
            ' join with ', ' whatever the column's own type is.
            .Selected(New TField("", "STUFF((select ', ' + convert(varchar(max),Detalle_Tipo_Alerta_Prioridad)
				   from Factura_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', 'nvarchar(max)'), 1, 2, '')", "Prioridades"))
            ' Colour strings are compared as exact text. Only the five literal values listed map
            ' to colour names, and any other spelling or spacing yields 'Ninguno' for that alert.
            .Selected(New TField("", "STUFF((select ', ' + (CASE Detalle_Alerta_Color
										   when 'RGB(11,199,025)' then 'Verde' 
										   when 'RGB(26,149,246)' then 'Azul' 
										   when 'RGB(255,255,0)' then 'Amarillo'
										   when 'RGB(255,150,020)' then 'Naranja'
										   when 'RGB(255,0,0)' then 'Rojo'
										   else 'Ninguno' end)
				   from Factura_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', 'nvarchar(max)'), 1, 2, '')", "AlertasColores"))

            .From(New TFrom("Factura_Detalle_Alerta", "FDA", True))
            ' The alert type filter limits which lines get a row at all. The subqueries above do
            ' not filter by type, so a line that matches lists all of its alerts, including types
            ' outside TipoAlertas.
            .Where(New TField("FDA", "Tipo_Alerta_Id"), OperadoresFiltros.En, New TConjunto(_Param.TipoAlertas))

            ' The grouping keys match the selected key columns and the correlation columns in the
            ' subqueries. Adding a key to one of these three places means adding it to all three.
            .GroupBy("FDA", "Articulo_Id")
            .GroupBy("FDA", "Emp_Id")
            .GroupBy("FDA", "TipoDoc_id")
            .GroupBy("FDA", "Suc_Id")
            .GroupBy("FDA", "Caja_Id")
            .GroupBy("FDA", "Factura_Id")
        End With

        'Tickets
        With mQueryImprimirDETALLE
            ' Ticket counterpart of the invoice alert query. It keeps the alias FDA and the same
            ' column names, such as Factura_Id, so the FFDA join conditions and outer selects are
            ' identical for both document kinds.
            .Selected(New TField("FDA", "Articulo_Id"))
            .Selected(New TField("FDA", "Emp_Id"))
            .Selected(New TField("FDA", "TipoDoc_id"))
            .Selected(New TField("FDA", "Suc_Id"))
            .Selected(New TField("FDA", "Caja_Id"))
            .Selected(New TField("FDA", "Factura_Id"))
            .Selected(New TField("", "STUFF((select ', ' + Detalle_Alerta_Nombre 
				   from Ticket_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', N'nvarchar(max)'), 1, 2, '')", "Alertas"))
            .Selected(New TField("", "STUFF((select ', ' + Detalle_Tipo_Alerta_Nombre 
				   from Ticket_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', N'nvarchar(max)'), 1, 2, '')", "TiposAlertas"))
            .Selected(New TField("", "STUFF((select ', ' + convert(varchar(max),Detalle_Tipo_Alerta_Prioridad)
				   from Ticket_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', 'nvarchar(max)'), 1, 2, '')", "Prioridades"))
            .Selected(New TField("", "STUFF((select ', ' + (CASE Detalle_Alerta_Color
										   when 'RGB(11,199,025)' then 'Verde' 
										   when 'RGB(26,149,246)' then 'Azul' 
										   when 'RGB(255,255,0)' then 'Amarillo'
										   when 'RGB(255,150,020)' then 'Naranja'
										   when 'RGB(255,0,0)' then 'Rojo'
										   else 'Ninguno' end)
				   from Ticket_Detalle_Alerta where Emp_Id = FDA.Emp_Id
											  AND   TipoDoc_Id = FDA.TipoDoc_Id
											  AND   Suc_Id = FDA.Suc_Id
											  AND   Caja_Id = FDA.Caja_Id
											  AND   Factura_Id = FDA.Factura_Id
											  AND   Articulo_Id = FDA.Articulo_Id 
				   FOR XML PATH(''), TYPE).value('.[1]', 'nvarchar(max)'), 1, 2, '')", "AlertasColores"))

            .From(New TFrom("Ticket_Detalle_Alerta", "FDA", True))
            .Where(New TField("FDA", "Tipo_Alerta_Id"), OperadoresFiltros.En, New TConjunto(_Param.TipoAlertas))

            .GroupBy("FDA", "Articulo_Id")
            .GroupBy("FDA", "Emp_Id")
            .GroupBy("FDA", "TipoDoc_id")
            .GroupBy("FDA", "Suc_Id")
            .GroupBy("FDA", "Caja_Id")
            .GroupBy("FDA", "Factura_Id")
        End With

        '*****************************************************************************************************
        '   QUERY DE CONTENIDOS FACTURAS
        '*****************************************************************************************************
        Dim vJoinFacturaDetalle As New TJoin(TTipoJoin.Inner, "Factura_Detalle", "FD", True)
        With vJoinFacturaDetalle
            .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
        End With

        ' The aggregated invoice alerts are joined on the document key plus the detail line's
        ' article. Because this is an inner join, lines without an alert of the selected types are
        ' excluded. Several detail lines of the same article on one invoice each receive the same
        ' alert row.
        Dim vJoinFacturaAlertas As New TJoin(TTipoJoin.Inner, mQueryImprimirENCABEZADO, "FFDA")
        With vJoinFacturaAlertas
            .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Emp_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FFDA", "TipoDoc_Id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Suc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Factura_Id"))
            .Where(New TField("FD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Articulo_Id"))
        End With

        '*****************************************************************************************************
        '   QUERY DE CONTENIDOS TICKETS
        '*****************************************************************************************************
        Dim vJoinTicketDetalle As New TJoin(TTipoJoin.Inner, "Ticket_Detalle", "FD", True)
        With vJoinTicketDetalle
            .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
        End With

        ' Same alert join as for invoices, but over the ticket alert aggregation.
        Dim vJoinTicketAlertas As New TJoin(TTipoJoin.Inner, mQueryImprimirDETALLE, "FFDA")
        With vJoinTicketAlertas
            .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Emp_Id"))
            .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FFDA", "TipoDoc_Id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Suc_Id"))
            .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Caja_Id"))
            .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Factura_Id"))
            .Where(New TField("FD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("FFDA", "Articulo_Id"))
        End With

        '******************************************************************************************************
        '   JOIN PARA PODER LIGAR CON PRODUCTOS 
        '******************************************************************************************************
        Dim vJoinProductos As New TJoin(TTipoJoin.Inner, mQueryProductos, "E")
        With vJoinProductos
            .Where(New TField("FD", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("FD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
        End With

        ' Joins the branch query on the header's company and branch. Documents from branches
        ' outside Sucursales are removed here.
        Dim vJoinSucursales As New TJoin(TTipoJoin.Inner, mQueryImprimir, "H")
        With vJoinSucursales
            .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("H", "Suc_Id"))
        End With

        ' The amounts build on each other: unit price minus discount, times quantity, for sales;
        ' unit cost times quantity, for cost; then sales minus cost. For example, price 10,
        ' discount 2, quantity 3 and cost 5 give unit 8, sale 24, cost 15 and profit 9.
        Dim vCampoPrecioUnitario As New TExpOperation(New TField("FD", "Detalle_Precio_Unitario"), OperacionExp.Resta, New TField("FD", "Detalle_Descuento_Monto"), "Precio_Unitario")
        Dim vCampoVentaTotal As New TExpOperation(vCampoPrecioUnitario, OperacionExp.Mult, New TField("FD", "Detalle_Cantidad"), "Venta_Total")
        Dim vCampoCostoTotal As New TExpOperation(New TField("FD", "Detalle_Costo_Unitario"), OperacionExp.Mult, New TField("FD", "Detalle_Cantidad"), "Costo_Total")
        Dim vCampoGanancia As New TExpOperation(vCampoVentaTotal, OperacionExp.Resta, vCampoCostoTotal, "Ganancia")
        ' Profit is divided by the sale total, written out again as raw SQL inside NULLIF. A zero
        ' sale gives NULL instead of a division error. This text must be edited by hand if
        ' vCampoVentaTotal's formula changes.
        Dim vCampoPorcGanancia As New TExpOperation(vCampoGanancia, OperacionExp.Div, New TField("", "NULLIF((FD.Detalle_Precio_Unitario - FD.Detalle_Descuento_Monto) * FD.Detalle_Cantidad, 0)"), "PorcGanancia")
        ' Scales the ratio to a percentage. With the numbers above, 9 / 24 × 100 = 37.5.
        Dim vCampoPorcGananciaM As New TExpOperation(vCampoPorcGanancia, OperacionExp.Mult, New TValue(100), "PorcGanancia")

        With mQueryFact
            ' mQueryFact gives its columns quoted display labels. mQueryTick mirrors it column for
            ' column with plain names, so a column added to one query must be added to the other
            ' at the same position.
            .Selected(New TField("H", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("H", "Suc_Nombre", "'Sucursal'"))

            .Selected(New TField("H", "Zona_Id", "'Id Zona'"))
            .Selected(New TField("H", "Zona_Nombre", "'Zona'"))

            .Selected(New TField("H", "Nivel1_Id"))
            .Selected(New TField("H", "Nivel1_Nombre"))

            .Selected(New TField("H", "Nivel3_Id"))
            .Selected(New TField("H", "Nivel3_Nombre"))

            .Selected(New TField("E", "Articulo_Nombre", "'Articulo'"))
            .Selected(New TField("E", "Articulo_Principal", "'Id Articulo'"))
            .Selected(New TField("E", "Casa_Id", "'Id Casa'"))
            .Selected(New TField("E", "Casa_Nombre", "'Casa'"))

            .Selected(New TField("E", "Categoria_Id", "'Id Categoria'"))
            .Selected(New TField("E", "Categoria_Nombre", "'Categoría'"))

            .Selected(New TField("E", "SubCategoria_Id", "'Id Sub Categoria 1'"))
            .Selected(New TField("E", "SubCategoria_Nombre", "'Sub Categoria 1'"))

            .Selected(New TField("E", "SubCategoria2_Id", "'Id Sub Categoria 2'"))
            .Selected(New TField("E", "SubCategoria2_Nombre", "'Sub Categoria 2'"))

            .Selected(New TField("E", "SubCategoria3_Id", "'Id Sub Categoria 3'"))
            .Selected(New TField("E", "SubCategoria3_Nombre", "'Sub Categoria 3'"))

            .Selected(New TField("E", "SubCategoria4_Id", "'Id Sub Categoria 4'"))
            .Selected(New TField("E", "SubCategoria4_Nombre", "'Sub Categoria 4'"))

            ' Pads branch and register to 3 digits and the document number to 8, joined with
            ' hyphens. For example, branch 7, register 12 and document 345 give 007-012-00000345.
            ' RIGHT keeps only the last digits, so a branch id of 1234 would show as 234.
            .Selected(New TField("", "RIGHT('000' + Cast(FE.Suc_id as varchar(15)), 3) + '-' + RIGHT('000' + Cast(FE.Caja_id as varchar(15)),3) + '-' + RIGHT('00000000' + cast(FE.Factura_Id as varchar),8)", "'No.Referencia'"))
            ' format returns text, so Factura_Fecha in the output is a string in dd/MM/yyyy
            ' HH:mm:ss form, not a date value.
            .Selected(New TField("", "format(FE.Factura_Fecha,'dd/MM/yyyy HH:mm:ss')", "Factura_Fecha"))

            .Selected(New TField("FE", "Cierre_Id", "'No.Cierre'"))

            .Selected(New TField("FE", "Vendedor_Id", "'Id Vendedor'"))
            .Selected(New TField("FE", "Factura_Vendedor", "'Vendedor'"))

            .Selected(New TField("FD", "Detalle_Cantidad", "Cantidad"))

            ' Each money and percentage value is rounded to 2 decimals in SQL, after the full
            ' unrounded expression has been computed.
            .Selected(New TRound(vCampoPrecioUnitario, 2, "'Precio Venta Unitario'", 0))
            .Selected(New TRound(vCampoVentaTotal, 2, "'Venta Total'", 0))

            .Selected(New TRound(New TField("FD", "Detalle_Costo_Unitario"), 2, "'Costo Unitario'", 0))
            .Selected(New TRound(vCampoCostoTotal, 2, "'Costo Total'", 0))
            .Selected(New TRound(vCampoGanancia, 2, "'Ganancia'", 0))
            .Selected(New TRound(vCampoPorcGananciaM, 2, "'% Ganancia'", 0))
            ' These are the comma-separated lists built in the invoice alert query, carried
            ' through by the FFDA join.
            .Selected(New TField("FFDA", "Alertas"))
            .Selected(New TField("FFDA", "TiposAlertas", "'Tipo Alerta'"))
            .Selected(New TField("FFDA", "Prioridades", "'Nivel de Prioridad Tipo Alerta'"))
            .Selected(New TField("FFDA", "AlertasColores", "'Colores de Alerta'"))
            .Selected(New TField("E", "Prov_Id", "'Id Proveedor Principal'"))
            .Selected(New TField("E", "Prov_Nombre", "'Proveedor Principal'"))

            ' Factura_Encabezado is the base table. The joins are listed so that FD is defined
            ' before the FFDA and product joins that reference it.
            .From(New TFrom("Factura_Encabezado", "FE", True))
            .From(vJoinFacturaDetalle)
            .From(vJoinFacturaAlertas)
            .From(vJoinProductos)
            .From(vJoinSucursales)

            ' Fecha_Fin plus one day with < covers the whole last day, but not a document
            ' stamped exactly at midnight of the next day. For example, an end of the 31st takes
            ' documents up to the 1st at 00:00:00 exclusive.
            .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Ticket query mirroring mQueryFact, using the same shared expression objects and join
        ' objects. The only differences are the ticket tables and the column labels.
        With mQueryTick
            .Selected(New TField("H", "Suc_Id"))
            .Selected(New TField("H", "Suc_Nombre"))

            .Selected(New TField("H", "Zona_Id"))
            .Selected(New TField("H", "Zona_Nombre"))

            .Selected(New TField("H", "Nivel1_Id"))
            .Selected(New TField("H", "Nivel1_Nombre"))

            .Selected(New TField("H", "Nivel3_Id"))
            .Selected(New TField("H", "Nivel3_Nombre"))

            .Selected(New TField("E", "Articulo_Nombre"))
            .Selected(New TField("E", "Articulo_Principal"))
            .Selected(New TField("E", "Casa_Id"))
            .Selected(New TField("E", "Casa_Nombre"))

            .Selected(New TField("E", "Categoria_Id"))
            .Selected(New TField("E", "Categoria_Nombre"))

            .Selected(New TField("E", "SubCategoria_Id"))
            .Selected(New TField("E", "SubCategoria_Nombre"))

            .Selected(New TField("E", "SubCategoria2_Id"))
            .Selected(New TField("E", "SubCategoria2_Nombre"))

            .Selected(New TField("E", "SubCategoria3_Id"))
            .Selected(New TField("E", "SubCategoria3_Nombre"))

            .Selected(New TField("E", "SubCategoria4_Id"))
            .Selected(New TField("E", "SubCategoria4_Nombre"))

            .Selected(New TField("", "RIGHT('000' + Cast(FE.Suc_id as varchar(15)), 3) + '-' + RIGHT('000' + Cast(FE.Caja_id as varchar(15)),3) + '-' + RIGHT('00000000' + cast(FE.Factura_Id as varchar),8)", "Referencia"))
            .Selected(New TField("", "format(FE.Factura_Fecha,'dd/MM/yyyy HH:mm:ss')", "Factura_Fecha"))

            .Selected(New TField("FE", "Cierre_Id"))

            .Selected(New TField("FE", "Vendedor_Id"))
            .Selected(New TField("FE", "Factura_Vendedor"))

            .Selected(New TField("FD", "Detalle_Cantidad"))

            ' The calculated fields reuse the same TExpOperation objects as mQueryFact. Both
            ' queries therefore compute prices, cost, profit and percentage the same way.
            .Selected(New TRound(vCampoPrecioUnitario, 2, "Precio_Unitario", 0))
            .Selected(New TRound(vCampoVentaTotal, 2, "Venta_Total", 0))

            .Selected(New TRound(New TField("FD", "Detalle_Costo_Unitario"), 2, "Costo_Unitario", 0))
            .Selected(New TRound(vCampoCostoTotal, 2, "Costo_Total", 0))
            .Selected(New TRound(vCampoGanancia, 2, "Ganancia", 0))
            .Selected(New TRound(vCampoPorcGananciaM, 2, "PorcGanancia", 0))
            .Selected(New TField("FFDA", "Alertas"))
            .Selected(New TField("FFDA", "TiposAlertas", "'Tipos de Alertas'"))
            .Selected(New TField("FFDA", "Prioridades", "'Niveles de Prioridad'"))
            .Selected(New TField("FFDA", "AlertasColores", "'Colores de Línea'"))
            .Selected(New TField("E", "Prov_Id"))
            .Selected(New TField("E", "Prov_Nombre"))

            .From(New TFrom("Ticket_Encabezado", "FE", True))
            .From(vJoinTicketDetalle)
            .From(vJoinTicketAlertas)
            .From(vJoinProductos)
            .From(vJoinSucursales)

            .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            ' The sort runs descending through zone, branch, the catalogue levels, article and the
            ' date. The last key is the formatted Factura_Fecha text, so that key compares
            ' dd/MM/yyyy strings character by character.
            .OrdenBy("H", "Zona_Id", TipoOrden.Descendente)
            .OrdenBy("H", "Suc_Id", TipoOrden.Descendente)
            .OrdenBy("E", "Categoria_Id", TipoOrden.Descendente)
            .OrdenBy("E", "SubCategoria_Id", TipoOrden.Descendente)
            .OrdenBy("E", "SubCategoria2_Id", TipoOrden.Descendente)
            .OrdenBy("E", "SubCategoria3_Id", TipoOrden.Descendente)
            .OrdenBy("E", "SubCategoria4_Id", TipoOrden.Descendente)
            .OrdenBy("E", "Articulo_Principal", TipoOrden.Descendente)
            .OrdenBy("", "Factura_Fecha", TipoOrden.Descendente)
        End With

        ' Invoices are added first and tickets second. The two queries must keep the same number
        ' and order of columns so their rows can be combined.
        _Union.AddSql(mQueryFact)
        _Union.AddSql(mQueryTick)

    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos. Otherwise the table is renamed and a copy is added
    ''' under that name. A DataSet rejects a second table with the same name, so this is expected to
    ''' run once per dataset.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Returns Dt.Copy, which has the same schema, rows and table name as Dt. _Datos therefore
    ''' holds its own table, independent of the one passed in.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim NewDt As New DataTable("DevolucionesconSaldos")
        NewDt = Dt.Copy
        Return NewDt
    End Function

End Class
