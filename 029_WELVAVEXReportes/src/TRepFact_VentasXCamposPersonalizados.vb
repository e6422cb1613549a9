' Builds the query for a report that totals daily article sales statistics per company, branch and
' article, then loads the result into the report dataset. Generar_Query fills the inherited _Query
' with summed columns, joins and filters taken from _Param, including optional OR conditions on
' the article's custom fields. LlenarDataSet takes the returned table and adds a copy named
' "Ventas" to _Datos.
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasXCamposPersonalizados

    Inherits TReporteBase

    ''' <summary>
    ''' Codes matched against the first part of each entry in CamposCustomPredefinidos; each picks
    ''' one of the Articulo_Custom1 to Articulo_Custom5 columns.
    ''' </summary>
    Private Const _Custom1 As Integer = 1
    Private Const _Custom2 As Integer = 2
    Private Const _Custom3 As Integer = 3
    Private Const _Custom4 As Integer = 4
    Private Const _Custom5 As Integer = 5

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim Venta_Total As TExpOperation
        Dim Subtotal As TExpOperation
        Dim Resta As TExpOperation

        ' Venta_Total is exento plus gravado, minus descuento, plus gasto, plus impuesto. For
        ' example 100 + 50 - 10 + 5 + 15 gives 160.
        Subtotal = New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        Resta = New TExpOperation(Subtotal, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Venta_Total = New TExpOperation(Resta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Venta_Total = New TExpOperation(Venta_Total, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("E", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("Em", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Codigo"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))

            ' Each TSum totals one statistic column under the alias given, so the report can show
            ' the parts beside Venta_Total.
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))

            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Gasto"))
            .Selected(New TSum(Venta_Total, "Venta_Total"))

            'From
            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))
            .From(New TFrom("Articulo_Info", "A", True))

            'Where
            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            ' Only branches listed in _Param.Sucursales are kept.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_ID")) 'JOINS

            ' Fecha_ID is turned into YYYYMMdd text, so both bounds are compared as text and are
            ' inclusive. Fecha_Inicio and Fecha_Fin must use the same format.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            'Condiciones IN OR [ parametros personalizados ]
            If _Param.CamposCustomPredefinidos <> "" Then
                Dim Cadena_Campo = ""
                For Each Campo As String In _Param.CamposCustomPredefinidos.Split("-")
                    Cadena_Campo = Campo
                    Select Case Cadena_Campo.Split("|").GetValue(0)
                        Case _Custom1
                            .WhereOR(New TField("A", "Articulo_Custom1"), OperadoresFiltros.Igual, New TValue(Cadena_Campo.Split("|").GetValue(1)))
                        Case _Custom2
                            .WhereOR(New TField("A", "Articulo_Custom2"), OperadoresFiltros.Igual, New TValue(Cadena_Campo.Split("|").GetValue(1)))
                        Case _Custom3
                            .WhereOR(New TField("A", "Articulo_Custom3"), OperadoresFiltros.Igual, New TValue(Cadena_Campo.Split("|").GetValue(1)))
                        Case _Custom4
                            .WhereOR(New TField("A", "Articulo_Custom4"), OperadoresFiltros.Igual, New TValue(Cadena_Campo.Split("|").GetValue(1)))
                        Case _Custom5
                            .WhereOR(New TField("A", "Articulo_Custom5"), OperadoresFiltros.Igual, New TValue(Cadena_Campo.Split("|").GetValue(1)))
                    End Select
                Next
            End If

            ' Joins the article info to the statistic rows by company and article id.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_ID"))

            ' Rows come out sorted by branch name, then article name.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' A Nothing table leaves _Datos unchanged.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Sums a grand total over every row and returns MontoLinea as a whole percent of it. With
    ''' EsVenta the total uses the same formula as Venta_Total; otherwise it uses Estadistica_Costo.
    ''' For example, a total of 400 and MontoLinea 100 gives 25. CInt rounds to the nearest integer.
    ''' </summary>
    Private Function ObtenerPorcentaje(ByVal Dt As DataTable, ByVal MontoLinea As Double, ByVal EsVenta As Boolean) As Integer
        Dim Total As Double = 0

        For Each Dr As DataRow In Dt.Rows
            If EsVenta Then
                Total += CDbl(Dr("Estadistica_Precio_Exento")) + CDbl(Dr("Estadistica_Precio_Gravado")) + CDbl(Dr("Estadistica_Impuesto")) + CDbl(Dr("Estadistica_Gasto")) - CDbl(Dr("Estadistica_Descuento"))
            Else
                Total += CDbl(Dr("Estadistica_Costo"))
            End If
        Next

        Return CInt((MontoLinea * 100) / Total)
    End Function

    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        ' The name is set on the source first, so the copy returned by Copy also carries the name
        ' "Ventas".
        Dt.TableName = "Ventas"
        Dim NewDt As New System.Data.DataTable("Ventas")
        NewDt = Dt.Copy
        Return NewDt
    End Function

End Class
