' Reads price-update parameters from an XML string into fields, resolves an article's equivalent
' id, loads one article-per-branch price record into _Cols, and builds a six-level price detail
' table covering every branch of that article. All database work goes through TQuery or TUnion
' objects opened on _Transaccion.Conexion. Record_Load_Precios fills _Cols.Emp_Id and
' _Cols.Articulo_Id, and Verificar_Proveedor_Principal and Agregar_Query_Precios filter on those
' two values, so they must be set before either runs. Failures are reported through _MsgError.
' Verificar_Proveedor_Principal instead rethrows, so the load that calls it fails.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.SegEmpSucs
Imports WELVAVEX.AccesoTablas
Imports System.Xml

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True when every element was read. On any exception it returns False with the message
    ''' in _MsgError.
    ''' </summary>
    Private Function ObtenerValoresFromXML(ByVal pXml As String) As Boolean
        Try
            Dim LoadedXmD As New Xml.XmlDocument

            ' The XML is parsed before the fields are reset, so malformed XML leaves the previous
            ' values in place.
            LoadedXmD.LoadXml(pXml)

            ' Each field is reset to a default, so an element absent from the XML does not keep a
            ' value from an earlier call.
            _Empresa = 0
            _Sucursales = ""
            _Proveedores = ""
            _Categorias = ""
            _Subcategorias = ""
            _Casas = ""
            _Articulos = ""
            _Formula = 0
            _Valor1 = 0
            _Valor2 = 0
            _Valor3 = 0
            _Valor4 = 0
            _Valor5 = 0
            _Valor6 = 0

            Dim node As XmlNode, attr As XmlNamedNodeMap
            ' Only the children of the second top-level node are read, for example the root
            ' element after an XML declaration. With fewer than two top-level nodes, Item(1) is
            ' Nothing and the loop throws, which gives False.
            For Each node In LoadedXmD.ChildNodes.Item(1)
                attr = node.Attributes
                ' Names must match exactly, including the accents in "Artículos" and "Fórmula", or
                ' the element is skipped. Only the first attribute is read, and a matched element
                ' with no attributes throws.
                Select Case node.Name
                    Case "Empresa"
                        _Empresa = attr.Item(0).Value
                    Case "Sucursales"
                        _Sucursales = attr.Item(0).Value
                    Case "Proveedores"
                        _Proveedores = attr.Item(0).Value
                    Case "Categorias"
                        _Categorias = attr.Item(0).Value
                    Case "Subcategorias"
                        _Subcategorias = attr.Item(0).Value
                    Case "Casas"
                        _Casas = attr.Item(0).Value
                    Case "Artículos"
                        _Articulos = attr.Item(0).Value
                    Case "Fórmula"
                        _Formula = attr.Item(0).Value
                    Case "Valor1"
                        _Valor1 = attr.Item(0).Value
                    Case "Valor2"
                        _Valor2 = attr.Item(0).Value
                    Case "Valor3"
                        _Valor3 = attr.Item(0).Value
                    Case "Valor4"
                        _Valor4 = attr.Item(0).Value
                    Case "Valor5"
                        _Valor5 = attr.Item(0).Value
                    Case "Valor6"
                        _Valor6 = attr.Item(0).Value
                End Select
            Next

            Return True

        Catch ex As Exception
            ' Fields assigned before the failing element keep their new values.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Maps an article id to its base article. It first looks in Articulo_Equivalente by
    ''' Equivalente_Id, then in Dum14 by Dum_Id. When neither lookup finds a match or a query fails,
    ''' it returns pArt_id unchanged, so only _MsgError tells a failure apart from "no equivalent".
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim mySQl As New TQuery(_Transaccion.Conexion)

            mySQl.Selected(New TField("A", "Articulo_Id"))
            mySQl.From(New TFrom("Articulo_Equivalente", "A", True))
            mySQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            mySQl.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If mySQl.Open Then
                If mySQl.RowCount > 0 Then
                    ' When several rows match, the first row returned wins.
                    Return CStr(mySQl.Data.Rows(0)("Articulo_Id"))
                Else
                    ' The second lookup is reached only when the first query succeeded but found
                    ' nothing.
                    mySQl.Clear()
                    mySQl.Selected(New TField("A", "Articulo_Id"))
                    mySQl.From(New TFrom("Dum14", "A", True))
                    mySQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    mySQl.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
                    If mySQl.Open Then
                        If mySQl.RowCount > 0 Then
                            Return CStr(mySQl.Data.Rows(0)("Articulo_Id"))
                        Else
                            Return pArt_id
                        End If
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, mySQl.MSG_Error, "Determina_Equivalente")
                        _MsgError = mySQl.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, mySQl.MSG_Error, "Determina_Equivalente")
                _MsgError = mySQl.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Returns the principal supplier's code for _Cols.Emp_Id and _Cols.Articulo_Id. A database
    ''' error is rethrown rather than returned.
    ''' </summary>
    Private Function Verificar_Proveedor_Principal() As Integer
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query
                ' CodProv = Prov_Id − Cadena_Id × 10000000. For example, Prov_Id 20000015 with
                ' Cadena_Id 2 gives 15.
                .Selected(New TExpOperation(New TField("P", "Prov_Id"), OperacionExp.Resta, New TExpOperation(New TField("R", "Cadena_Id"), OperacionExp.Mult, New TValue(10000000)), "CodProv"))
                .From(New TFrom("Articulo_x_Proveedor", "P", True))
                .From(New TFrom("Proveedor", "R", True))
                .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("P", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("P", "Prov_Principal"), OperadoresFiltros.Igual, New TValue(True))
                .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
                .Where(New TField("R", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))
            End With

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' 0 is returned when there is no principal supplier. A failed query throws,
                    ' so the load that called this fails instead of storing 0.
                    Return CInt(Query.Data.Rows(0)("CodProv"))
                Else
                    Return 0
                End If
            Else
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Requires _Data.Tables(0) to hold at least one row. An empty table, a DBNull column or a
    ''' failed supplier lookup throws out of this method, because it has no Try.
    ''' </summary>
    Private Sub Record_Load_Precios()
        Dim Row As DataRow

        _Cols.Initialize()

        ' Only the first row is loaded, even if the table holds more.
        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(Row("Emp_Id"))
        _Cols.Suc_Id = CInt(Row("Suc_Id"))
        _Cols.Articulo_Id = CStr(Row("Articulo_Id"))
        _Cols.Articulo_Codigo_Principal = CStr(Row("Articulo_Codigo_Principal"))
        _Cols.Articulo_Nombre = CStr(Row("Articulo_Nombre"))
        _Cols.Activo = CBool(Row("AxS_Activo"))
        _Cols.Costo_Actual = CDbl(Row("AxS_Costo_Actual"))
        _Cols.Costo_Bruto = CDbl(Row("AxS_Costo_Bruto"))
        _Cols.Descuento_Precios = CDbl(Row("AxS_Desc_Precios"))
        _Cols.Margen1 = CDbl(Row("AxS_Margen1"))
        _Cols.Margen2 = CDbl(Row("AxS_Margen2"))
        _Cols.Margen3 = CDbl(Row("AxS_Margen3"))
        _Cols.Margen4 = CDbl(Row("AxS_Margen4"))
        _Cols.Margen5 = CDbl(Row("AxS_Margen5"))
        _Cols.Margen6 = CDbl(Row("AxS_Margen6"))
        _Cols.Precio1 = CDbl(Row("AxS_Precio1"))
        _Cols.Precio2 = CDbl(Row("AxS_Precio2"))
        _Cols.Precio3 = CDbl(Row("AxS_Precio3"))
        _Cols.Precio4 = CDbl(Row("AxS_Precio4"))
        _Cols.Precio5 = CDbl(Row("AxS_Precio5"))
        _Cols.Precio6 = CDbl(Row("AxS_Precio6"))
        ' A Precio_Fijo value of 2 makes Agregar_Query_Precios take the discounted gross cost.
        _Cols.Precio_Fijo = CInt(Row("AxS_Precio_Fijo"))

        _Cols.Codigo_Hijo = CStr(Row("Articulo_Codigo_Hijo"))
        _Cols.Codigo_Padre = CStr(Row("Articulo_Codigo_Padre"))
        _Cols.Hijo_Hereda_Precio = CBool(Row("Articulo_Hijo_Hereda_Precio"))
        _Cols.Factor_Unitario = CDbl(Row("Articulo_Factor_Unitario"))
        _Cols.Activo_Venta = CBool(Row("AxS_Activo_Venta"))
        _Cols.Marca = CInt(Row("Marca_Id"))
        _Cols.Depto = CInt(Row("Depto_Id"))
        _Cols.Fecha_Act_UC = CDate(Row("Articulo_Fecha_Act_UC"))
        ' Must come after Emp_Id and Articulo_Id are assigned, because the supplier query filters
        ' on them.
        _Cols.Prov_id = Verificar_Proveedor_Principal()

    End Sub

    ''' <summary>
    ''' Builds one SELECT for price level pPrecio (1 to 6). It returns one row per branch with
    ''' Suc_Id &gt; 0, holding the level's margin, cost, price, sales tax and price with tax. The
    ''' column names are fixed by aliases, so the six queries can be unioned.
    ''' </summary>
    Private Function Agregar_Query_Precios(ByVal pPrecio As Integer) As TQuery
        Dim qryValue As New TQuery(_Transaccion.Conexion)
        Dim Case1 As TCase

        ' When Precio_Fijo = 2, the cost is Costo_Bruto − Desc_Precios, for example 50 − 5 = 45.
        ' Otherwise it is Costo_Bruto.
        Case1 = New TCase(New TField("A", "AxS_Precio_Fijo"), New TField("A", "AxS_Costo_Bruto"))
        Case1.AddWhen(New TValue(2), New TExpOperation(New TField("A", "AxS_Costo_Bruto"), OperacionExp.Resta, New TField("A", "AxS_Desc_Precios")))

        ' When the company's Forma_Precio_Ult_Costo parameter is "SI", Case1 decides the cost. For
        ' any other value, the cost is AxS_Costo_Actual.
        Dim caseCosto As New TCase(New TField("E", "Parametro_Valor"), New TField("A", "AxS_Costo_Actual"), "Costo")
        caseCosto.AddWhen(New TValue("SI"), Case1)

        ' Impuesto = Precio × ISNULL(SUM(tax %), 0) / Cien_Porciento. For example, a price of 100
        ' with tax rows of 16 and 3 gives 100 × 19 / Cien_Porciento.
        Dim expImpuesto As New TExpOperation(New TField("A", "AxS_Precio" & pPrecio.ToString()), OperacionExp.Mult, New TExpOperation(New TIsNull(New TSum(New TField("D", "Impuesto_Porcentaje")), New TValue(0)), OperacionExp.Div, New TValue(Cien_Porciento)), "Impuesto")
        Dim expPrecioTotal As New TExpOperation(New TField("A", "AxS_Precio" & pPrecio.ToString()), OperacionExp.Suma, expImpuesto, "Precio_Total")

        ' Left joins keep a branch with no sales-tax rows for the item; its null sum becomes 0
        ' through the IsNull above.
        Dim joinImpArticulo As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "C", True)
        joinImpArticulo.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        joinImpArticulo.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        ' The Impuesto_Aplica_Venta = 1 filter sits in the join condition, so taxes that do not
        ' apply to sales add null (then 0) instead of dropping the branch.
        Dim joinImpSucursal As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "D", True)
        joinImpSucursal.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        joinImpSucursal.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        joinImpSucursal.Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_Id"))
        joinImpSucursal.Where(New TField("D", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

        With qryValue
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Parametro_Valor", "Tipo"))
            .Selected(New TField("A", "AxS_Margen" & pPrecio.ToString(), "Margen"))
            ' Margen_Real is the constant 0.1 on every row; nothing here computes it.
            .Selected(New TValue(0.1R, "Margen_Real"))
            .Selected(caseCosto)
            .Selected(New TField("A", "AxS_Precio" & pPrecio.ToString(), "Precio"))
            .Selected(expImpuesto)
            .Selected(expPrecioTotal)

            .From(New TFrom("Articulo_x_Sucursal", "A", True))
            .From(joinImpArticulo)
            .From(joinImpSucursal)
            ' B and E are inner-joined through WHERE. If the "Precio{n}_name" or
            ' "Forma_Precio_Ult_Costo" parameter row is missing, this level returns no rows.
            .From(New TFrom("Parametro_Generales", "B", True))
            .From(New TFrom("Parametro", "E", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            .Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Precio" & pPrecio.ToString() & "_name"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Forma_Precio_Ult_Costo"))
            ' Grouping is required because the tax percentages are summed across joined rows. Each
            ' non-aggregated column used in the select is listed.
            .GroupBy("A", "Suc_Id")
            .GroupBy("A", "AxS_Precio" & pPrecio.ToString())
            .GroupBy("A", "AxS_Margen" & pPrecio.ToString())
            .GroupBy("B", "Parametro_Valor")
            .GroupBy("A", "AxS_Costo_Actual")
            .GroupBy("E", "Parametro_Valor")
            .GroupBy("A", "AxS_Costo_Bruto")
            .GroupBy("A", "AxS_Costo_Actual")
            .GroupBy("A", "AxS_Precio_Fijo")
            .GroupBy("A", "AxS_Desc_Precios")
        End With

        Return qryValue

    End Function

    ''' <summary>
    ''' Runs the level 1 to 6 queries as one union, so each branch can contribute up to six rows,
    ''' told apart by the Tipo column. It returns Nothing with _MsgError set on failure.
    ''' </summary>
    Private Function Agregar_Detalle_Precios() As DataTable
        Try
            Dim Union As New TUnion(_Transaccion.Conexion)
            Dim i As Integer

            ' i matches the Precio1 to Precio6 and Margen1 to Margen6 column suffixes.
            For i = 1 To 6
                Union.AddSql(Agregar_Query_Precios(i))
            Next

            If Union.Open = True Then
                Return Union.Data
            Else
                _MsgError = Union.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
