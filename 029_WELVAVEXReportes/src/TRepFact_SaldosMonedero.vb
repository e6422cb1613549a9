' Builds a per-card balance report for a company over a date range. For each card it shows the
' opening balance, the amounts accumulated, redeemed, liquidated and charged administratively, and
' the closing balance, along with its plan. Generar_Query finds each card's first and last
' movement in the range and builds three subqueries with the same column layout (opening, movement
' totals, closing). It unions them in the inherited _Union, sums them per card, and joins the sums
' to the card and plan tables in _Query. LlenarDataSet then stores a renamed copy of the result
' table in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_SaldosMonedero
    Inherits TReporteBase


    Public Sub New(ByVal pParamRep As TParamRep)
        ' Passes the parameters and the dataset name "DsReportes" to the base class, which
        ' supplies _Param, _Query, _Union and _Datos.
        MyBase.New(pParamRep, "DsReportes")

    End Sub

#Region "Sobre Escritura de Metodos"
    Protected Overrides Sub Generar_Query()

        Dim lQry1SaldoFinal, lqry2SaldoIni, lqry3ConsI, lqry4ConsF As New TQuery(_Transaccion.Conexion)
        Dim TMonFin, TMonIni As New TQuery(_Transaccion.Conexion)
        Dim _Join3, _Join4 As TJoin

        ' C is the card row, matched on company and card id, and B is its plan, found through the
        ' card's Monedero_Id. Both are left joins, so summed rows with no card or plan stay, with
        ' nulls in those columns.
        _Join3 = New TJoin(TTipoJoin.Left, "Monedero_Tarjetas", "C", True)
        With _Join3
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TField("C", "monederotarj_id"))
        End With

        _Join4 = New TJoin(TTipoJoin.Left, "Monedero_Plan", "B", True)
        With _Join4
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("C", "Monedero_Id"), OperadoresFiltros.Igual, New TField("B", "Monedero_Id"))
        End With

        ' The highest consecutivo per company and card among the range's movements marks the last
        ' movement, and TMonIni below takes the lowest as the first. The bound mov_Fecha <
        ' Fecha_Fin + 1 day covers the whole last day: with Fecha_Fin on the 10th, movements up to
        ' just before midnight on the 11th count.
        With TMonFin
            .Selected(New TMax(New TField("consecutivo"), "consecutivo"))
            .From(New TFrom("Monedero_Tarjetas_Mov_Histo", True))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .GroupBy("", "emp_id")
            .GroupBy("", "monederotarj_id")
        End With

        With TMonIni
            .Selected(New TMin(New TField("consecutivo"), "consecutivo"))
            .From(New TFrom("Monedero_Tarjetas_Mov_Histo", True))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .GroupBy("", "emp_id")
            .GroupBy("", "monederotarj_id")
        End With

        ' Opening branch: mov_inicial of each card's first movement, with the other seven columns
        ' fixed at 0. All three union branches must keep the same eight columns in the same order,
        ' because the union matches them by position.
        With lqry2SaldoIni
            .Selected(New TField("", "Emp_id"))
            .Selected(New TField("", "monederotarj_id"))
            .Selected(New TField("mov_inicial mov_inicial"))
            .Selected(New TValue(0, "Acumula"))
            .Selected(New TValue(0, "Redimido"))
            .Selected(New TValue(0, "Liquidacion"))
            .Selected(New TValue(0, "Administrativo"))
            .Selected(New TValue(0, "mov_final"))
            .From(New TFrom("Monedero_Tarjetas_Mov_Histo", "", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("consecutivo"), OperadoresFiltros.En, Nothing, TMonIni)
        End With

      
        ' Movement totals per card, split by mov_origen. 'liq' goes to Liquidacion and 'ADM' to
        ' Administrativo, while any other origin adds mov_acumula to Acumula and mov_cancela to
        ' Redimido. A null mov_origen fails both the NOT IN and the equality tests, so it adds to
        ' no column.
        With lqry3ConsI
            .Selected(New TField("", "Emp_id"))
            .Selected(New TField("", "monederotarj_id"))
            .Selected(New TValue(0, "mov_inicial"))
            .Selected(New TField("sum(case when mov_origen not in('liq','ADM') then mov_acumula else 0 end) Acumula"))
            .Selected(New TField("sum(case when mov_origen not in('liq','ADM') then mov_cancela else 0 end) Redimido"))
            .Selected(New TField("sum(case when mov_origen='liq'  then mov_cancela else 0 end) Liquidacion"))
            .Selected(New TField("sum(case when mov_origen='ADM'  then mov_cancela else 0 end) Administrativo"))
            .Selected(New TValue(0, "mov_final"))
            .From(New TFrom("Monedero_Tarjetas_Mov_Histo", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("", "mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .GroupBy("", "emp_id")
            .GroupBy("", "monederotarj_id")
        End With

        ' Closing branch: mov_final of each card's last movement, with zeros elsewhere.
        With lqry4ConsF
            .Selected(New TField("", "Emp_id"))
            .Selected(New TField("", "monederotarj_id"))
            .Selected(New TValue(0, "mov_inicial"))
            .Selected(New TValue(0, "Acumula"))
            .Selected(New TValue(0, "Redimido"))
            .Selected(New TValue(0, "Liquidacion"))
            .Selected(New TValue(0, "Administrativo"))
            .Selected(New TField("", "mov_final"))
            .From(New TFrom("Monedero_Tarjetas_Mov_Histo", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("consecutivo"), OperadoresFiltros.En, Nothing, TMonFin)
        End With

        _Union.AddSql(lqry2SaldoIni)
        _Union.AddSql(lqry3ConsI)
        _Union.AddSql(lqry4ConsF)

        ' Collapses each card's up to three union rows into one. For example, (100,0,0,0,0,0),
        ' (0,30,0,0,5,0) and (0,0,0,0,0,125) sum to an opening of 100, 30 accumulated, 5
        ' administrative and a closing of 125. Cards with no movement in the range produce no row
        ' at all.
        With lQry1SaldoFinal
            .Selected(New TField("Emp_id"))
            .Selected(New TField("monederotarj_id"))
            .Selected(New TField("Sum(mov_inicial) mov_inicial"))
            .Selected(New TField("Sum(Acumula) Acumula"))
            .Selected(New TField("Sum(Redimido) Redimido"))
            .Selected(New TField("Sum(Liquidacion) Liquidacion"))
            .Selected(New TField("Sum(Administrativo) Administrativo"))
            .Selected(New TField("Sum(mov_final) mov_final"))
            .From(New TFrom(_Union, "tmp"))
            .GroupBy("", "emp_id")
            .GroupBy("", "monederotarj_id")
        End With

        With _Query
            .Selected(New TField("C", "Monedero_Id", "'ID Plan'"))
            .Selected(New TField("B", "Monedero_Nombre", "'Plan'"))
            .Selected(New TField("A", "monederotarj_id", "'No.Tarjeta'"))
            .Selected(New TField("A", "mov_inicial", "'Saldo Inicial'"))
            .Selected(New TField("A", "Acumula", "'Monto Acumulado'"))
            .Selected(New TField("A", "Redimido", "'Monto Redimido'"))
            .Selected(New TField("A", "Administrativo", "'Cobro Administrativo'"))
            .Selected(New TField("A", "Liquidacion", "'Liquidación de Saldo'"))
            .Selected(New TField("A", "mov_final", "'Saldo Final'"))
            .From(New TFrom(lQry1SaldoFinal, "A"))
            .From(_Join3)
            .From(_Join4)
            .WhereOR(New TField("B", "monedero_id"), OperadoresFiltros.Igual, New TValue(_Param.Monedero))
            .WhereOR(New TValue("SI"), OperadoresFiltros.Igual, New TValue(_Param.TodosMonederos))
            ' Rows are listed by plan id, then by card number within each plan.
            .OrdenBy("C", "Monedero_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "monederotarj_id", TipoOrden.Ascendente)
        End With

    End Sub
#End Region

#Region "Carga de AnaliticoGral"
    
    ''' <summary>
    ''' A Nothing table adds nothing. The name set here is replaced in GenerarEncabezado before the
    ''' copy is made.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        'Generar Encabezado SubTotales General
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Adds a copy because a DataTable can sit in only one DataSet. The copy's name is
    ''' "VentaXCategoria", and Tables.Add throws if _Datos already has a table by that name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim lDt As New DataTable

        'Asigno Nombre de REporte
        Dt.TableName = "VentaXCategoria"
        lDt = Dt.Copy
        lDt.TableName = "VentaXCategoria"
        Return lDt
    End Function


#End Region

End Class
