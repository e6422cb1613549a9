' Builds a detailed sales-by-supplier report for each article, for one company, chosen branches,
' chosen suppliers and a date range. Generar drives the whole flow: Generar_Query defines two
' queries with identical column lists and registers them in _Union as a UNION ALL, _Union.Open
' runs them, and LlenarDataSet copies the combined result into _Datos as "VentasXProveedorDeta".
' The two queries differ in how the article links to Articulo_x_Proveedor. The first links it by
' its own id and the second by its parent code, so both kinds of supplier link are reported.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Public Class TRepFact_VentasXProveedorDeta : Inherits TReporteBase
    '================================================================
    'Nombre:            New
    'Tipo Función:      Sub
    '   Constructor
    '================================================================
    Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    '================================================================
    'Nombre:            Generar
    'Tipo Función:      Function [Boolean]
    '================================================================
    '   Genera el Dataset
    'Parametros:           
    'Retorna:           
    '================================================================
    Public Overrides Function Generar() As Boolean
        ' Generar returns True only when the union opened and its data was handed to
        ' LlenarDataSet. On failure it returns False, and _Msg_error holds either the union's
        ' error message or the exception text.
        Try
            ' The query must be built and added to _Union before Open. Open executes whatever SQL
            ' _Union holds at that moment.
            Generar_Query()

            If _Union.Open Then
                LlenarDataSet(_Union.Data)
                Generar = True
            Else
                _Msg_error = _Union.MSG_Error
                Generar = False
            End If
        Catch ex As Exception
            _Msg_error = ex.Message
            Generar = False
        End Try
    End Function

    '----------------------------------------------------------------------------------
    '   Genera el Query
    '----------------------------------------------------------------------------------
    Protected Overrides Sub Generar_Query()
        Dim Query_Itbms As New TQuery(_Transaccion.Conexion)
        Dim Query_NoItbms As New TQuery(_Transaccion.Conexion)
        '
        Dim E_Precio As New TField("E", "Estadistica_Precio", "Estadistica_Precio")
        Dim E_Descuento As New TField("E", "Estadistica_Descuento", "Estadistica_Descuento")
        Dim E_Impuesto As New TField("E", "Estadistica_Impuesto", "Estadistica_Impuesto")
        Dim E_Gasto As New TField("E", "Estadistica_Gasto", "Estadistica_Gasto")
        Dim Query_Cantidad As New TQuery(_Transaccion.Conexion)

        ' E_Cantidad is the line-count column with a case that maps a count of 0 to 1 and
        ' otherwise leaves the stored count.
        Dim E_Cantidad = New TCase(New TField("E", "Estadistica_Cantidad_Lineas"), New TField("E", "Estadistica_Cantidad_Lineas"), "Estadistica_Cantidad_Lineas")
        E_Cantidad.AddWhen(New TValue(0), New TValue(1))

        ' Precio divides the stored price by that adjusted count. For example, a price of 50 with
        ' 4 lines gives 12.5, while 50 with 0 lines gives 50/1 = 50 and avoids division by zero.
        Dim Precio As New TExpOperation(E_Precio, OperacionExp.Div, E_Cantidad, "Precio")
        ' Venta_Neta, Venta_Gasto and Venta_Total build on one another. For example, price 100,
        ' discount 10, expense 3 and tax 6.3 give net 90, then 93, then total 99.3. Venta_Gasto
        ' itself is never selected.
        Dim Venta_Neta As New TExpOperation(E_Precio, OperacionExp.Resta, E_Descuento, "Venta_Neta")
        Dim Venta_Gasto As New TExpOperation(Venta_Neta, OperacionExp.Suma, E_Gasto, "Venta_Gasto")
        Dim Venta_Total As New TExpOperation(Venta_Gasto, OperacionExp.Suma, E_Impuesto, "Venta_Total")

        With _Query
            '1- Los campos o codigos que retornara la consulta.

            .Selected(New TField("E", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Proveedor_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Proveedor_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

            ' UNION ALL pairs columns by position. This list and the one in Query_Cantidad must
            ' keep the same count and order.
            .Selected(Precio)
            .Selected(E_Cantidad)
            .Selected(E_Precio)
            .Selected(E_Descuento)
            .Selected(E_Gasto)
            .Selected(Venta_Neta)
            .Selected(E_Impuesto)
            .Selected(Venta_Total)

            '3- Aplicando la consulta a las tablas requeridas
            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Articulo_x_Proveedor", "AP", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))


            '4- Las condiciones para filtar por Tablas
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("P", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("AP", "Emp_ID"))


            ' Branch and supplier filters come from the parameter sets. The E-to-S and P-to-AP
            ' conditions carry them to the statistics rows.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))

            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.En, New TField("AP", "Prov_ID"))

            ' In this first query the statistics article is linked directly to the supplier link
            ' table by its own article id.
            .Where(New TField("E", "Articulo_ID"), OperadoresFiltros.En, New TField("A", "Articulo_ID"))
            .Where(New TField("E", "Articulo_ID"), OperadoresFiltros.En, New TField("AP", "Articulo_ID"))


            ' Fecha_ID is compared as yyyyMMdd text against inclusive bounds, so the parameter
            ' dates must be in that same form.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' Query_Cantidad repeats the same columns, tables and filters as _Query, except for how
        ' the article reaches Articulo_x_Proveedor.
        With Query_Cantidad
            '1- Los campos o codigos que retornara la consulta.
            .Selected(New TField("E", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Proveedor_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Proveedor_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

            .Selected(Precio)
            .Selected(E_Cantidad)
            .Selected(E_Precio)
            .Selected(E_Descuento)
            .Selected(E_Gasto)
            .Selected(Venta_Neta)
            .Selected(E_Impuesto)
            .Selected(Venta_Total)
            '3- Aplicando la consulta a las tablas requeridas
            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Articulo_x_Proveedor", "AP", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))

            '4- Las condiciones para filtar por Tablas
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("P", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("EM", "Emp_ID"), OperadoresFiltros.Igual, New TField("AP", "Emp_ID"))

            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))

            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            .Where(New TField("P", "Prov_ID"), OperadoresFiltros.En, New TField("AP", "Prov_ID"))

            .Where(New TField("E", "Articulo_ID"), OperadoresFiltros.En, New TField("A", "Articulo_ID"))
            ' Here the supplier link goes through the article's Articulo_Codigo_Padre, not through
            ' the statistics article id. Articles are therefore reached by their parent code's
            ' supplier.
            .Where(New TField("A", "Articulo_Codigo_Padre"), OperadoresFiltros.En, New TField("AP", "Articulo_ID"))


            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            '5- El cmapo por el cual se debe ordernar
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)

        End With

        ' UNION ALL keeps duplicate rows, so an article matched by both linking rules appears once
        ' from each query.
        _Union.Aplicar_Union_All = True
        _Union.AddSql(_Query)
        _Union.AddSql(Query_Cantidad)

    End Sub
    '================================================================
    'Nombre:            Llenar Dataset
    'Tipo Función:      Sub
    '   Ejecuta la consulta al motor de datos
    'Parametros:        
    '================================================================
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A null result adds no table to _Datos, and Generar still returns True in that case.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Table As New DataTable("VentasXProveedorDeta")
        ' The source is renamed before Copy, so the table added to _Datos is named
        ' "VentasXProveedorDeta". The named DataTable created on the line above is replaced by the
        ' copy.
        Dt.TableName = "VentasXProveedorDeta"
        Table = Dt.Copy
        Return Table
    End Function

End Class
