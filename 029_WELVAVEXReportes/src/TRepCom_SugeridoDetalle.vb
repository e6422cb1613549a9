Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
''' <summary>
''' Clase de generación del reporte de detalle de Sugeridos del Centro de Compras
''' </summary>
''' <remarks></remarks>
Public Class TRepCom_SugeridoDetalle
    Inherits TReporteBase

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    ''' <param name="pParamRep">Es el Objeto que contiene los parametros necesarios para la generacion del reporte</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' proceso de generacion del Query del reporte
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Generar_Query()
        'Columnas costo especificas de este reporte
        Dim CstoDetalle = New TExpOperation(New TField("D", "Costo"), OperacionExp.Mult, New TField("D", "Cantidad"))

        ' These suggestion and purchasing-centre columns are selected for every grouping type. The
        ' Select Case below only adds the Ubicacion column, the tables and the totals.
        _Query.Selected(New TField("E", "Sugerido_ID", "Sugerido_ID"))
        _Query.Selected(New TField("E", "Sugerido_Fecha_Crea", "Sugerido_Fecha_Crea"))
        _Query.Selected(New TField("E", "Sugerido_Estado", "Sugerido_Estado"))
        _Query.Selected(New TField("E", "Sugerido_Tipo", "Sugerido_Tipo"))
        _Query.Selected(New TField("CC", "CC_ID", "CC_ID"))
        _Query.Selected(New TField("CC", "CC_Nombre", "CC_Nombre"))

        ' TipoSugerido sets what Ubicacion holds: 0 is the branch name, 1 is the supplier name,
        ' and 2 is branch and supplier joined by a slash.
        Select Case _Param.TipoSugerido
            Case 0

                With _Query
                    .Selected(New TField("S", "Suc_Id", "Id"))
                    .Selected(New TField("S", "Suc_Nombre", "Ubicacion"))
                    ' The Distinct prefix counts each article once per group. An article on three
                    ' suggestions for the same branch adds 1 to Articulos, not 3.
                    .Selected(New TCount(New TField("Distinct D", "Articulo_Id"), "Articulos"))
                    .Selected(New TSum(New TField("D", "Cantidad"), "Cantidad"))
                    ' The cost of a line is unit cost times quantity, summed per group. A line of
                    ' 4 units at 2.50 adds 10.00.
                    .Selected(New TSum(CstoDetalle, "Costo"))

                    .From(New TFrom("Sucursal", "S", True))
                    .From(New TFrom("CentroCompras_Encabezado", "CC", True))
                    .From(New TFrom("Sugerido_Encabezado", "E", True))
                    .From(New TFrom("Sugerido_Detalle", "D", True))

                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                    ' Both days are inclusive: the creation date is compared as a date, from midnight
                    ' of Fecha_Inicio to before midnight of the day after Fecha_Fin, whatever time
                    ' they carry.
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                    .Where(New TField("CC", "CC_Id"), OperadoresFiltros.En, New TConjunto(_Param.Centros_Compra))
                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    ' The branch comes from each detail line, not from the suggestion header. The
                    ' lines of one suggestion are therefore split by the branch on each line.
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("CC", "Emp_Id"))
                    ' Every join also matches Emp_Id, which keeps all tables to the company in
                    ' _Param.Empresa.
                    .Where(New TField("E", "Centro_Compras"), OperadoresFiltros.Igual, New TField("CC", "CC_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("E", "Sugerido_Id"))

                End With
            Case 1

                With _Query
                    ' Lines whose supplier name is null or empty are shown as Sin Asignar.
                    Dim CaseProv As New TCase(New TIsNull(New TField("P", "Prov_Nombre", ""), New TValue("")), New TField("P", "Prov_Nombre"), "Ubicacion")
                    CaseProv.AddWhen(New TValue(""), New TValue("Sin Asignar"))
                    .Selected(CaseProv)
                    .Selected(New TCount(New TField("Distinct D", "Articulo_Id"), "Articulos"))
                    .Selected(New TSum(New TField("D", "Cantidad"), "Cantidad"))
                    .Selected(New TSum(CstoDetalle, "Costo"))

                    ' There is no Sucursal table in this case, so totals are by supplier across
                    ' all branches.
                    .From(New TFrom("CentroCompras_Encabezado", "CC", True))
                    .From(New TFrom("Sugerido_Encabezado", "E", True))
                    .From(New TFrom("Sugerido_Detalle", "D", True))

                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                    .Where(New TField("CC", "CC_Id"), OperadoresFiltros.En, New TConjunto(_Param.Centros_Compra))

                    ' The left join keeps detail lines that have no matching supplier. An inner
                    ' join would drop them from the totals.
                    Dim JoinProv As New TJoin(TTipoJoin.Left, "Proveedor", "P", True)
                    JoinProv.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    JoinProv.Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("D", "Proveedor_Id"))
                    _Query.From(JoinProv)


                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("CC", "Emp_Id"))
                    .Where(New TField("E", "Centro_Compras"), OperadoresFiltros.Igual, New TField("CC", "CC_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("E", "Sugerido_Id"))

                End With
            Case 2
                With _Query

                    Dim CaseProv As New TCase(New TIsNull(New TField("P", "Prov_Nombre", ""), New TValue("")), New TField("P", "Prov_Nombre"), "")
                    CaseProv.AddWhen(New TValue(""), New TValue("Sin Asignar"))
                    ' Ubicacion is the branch name and the supplier joined by a slash. For
                    ' example, branch Norte with no supplier gives Norte/Sin Asignar.
                    .Selected(New TConcat(New TField("S", "Suc_Nombre"), CaseProv, "Ubicacion", "/"))
                    .Selected(New TCount(New TField("Distinct D", "Articulo_Id"), "Articulos"))
                    .Selected(New TSum(New TField("D", "Cantidad"), "Cantidad"))
                    .Selected(New TSum(CstoDetalle, "Costo"))

                    .From(New TFrom("Sucursal", "S", True))
                    .From(New TFrom("CentroCompras_Encabezado", "CC", True))
                    .From(New TFrom("Sugerido_Encabezado", "E", True))
                    .From(New TFrom("Sugerido_Detalle", "D", True))

                    Dim JoinProv As New TJoin(TTipoJoin.Left, "Proveedor", "P", True)
                    JoinProv.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    JoinProv.Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("D", "Proveedor_Id"))
                    .From(JoinProv)

                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Sugerido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                    .Where(New TField("CC", "CC_Id"), OperadoresFiltros.En, New TConjunto(_Param.Centros_Compra))
                    .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("CC", "Emp_Id"))
                    .Where(New TField("E", "Centro_Compras"), OperadoresFiltros.Igual, New TField("CC", "CC_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))


                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                    .Where(New TField("D", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("E", "Sugerido_Id"))

                End With

        End Select

        'NOTA:   ---- No Cabe Filtro Multiselección para el detalle del Reporte ----

    End Sub

    ''' <summary>
    ''' Llena el Dataset con toda la información que se pide armar
    ''' </summary>
    ''' <param name="Dt"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        'LLena el DS
        If Not IsNothing(Dt) Then
            ' The name is set before copying because Copy carries the table name into the table
            ' added to _Datos.
            Dt.TableName = "SugeridoTipos"
            ' A copy is added so that Dt itself does not join _Datos, because a DataTable can
            ' belong to only one DataSet.
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dtx As New DataTable("SugeridoTipos")
        Dtx = Dt.Copy
        Return Dtx

    End Function
End Class
