' Builds the query for a report of one administrative charge run: for a company and a charge, it
' lists each card line recorded by one run (bitacora) within a date range, with its plan, balance
' before, amount charged and balance after. Generar_Query builds a subquery that picks the run,
' then an outer query on the inherited _Query that joins the run header to its detail, plan,
' charge and user tables. LlenarDataSet takes the result table and stores a renamed copy in
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_CobrosAdministrativos
    Inherits TReporteBase

#Region "Enumeraciones"

#End Region

#Region "Constructores"

    Public Sub New(ByVal pParamRep As TParamRep)
        ' Passes the report parameters and the dataset name "DsReportes" to the base class;
        ' _Param, _Query, _Transaccion and _Datos used below are not declared here and come from
        ' TReporteBase.
        MyBase.New(pParamRep, "DsReportes")

    End Sub

#End Region

#Region "Sobre Escritura de Metodos"
    Protected Overrides Sub Generar_Query()

        Dim lQry1, lQry2, lQry3, lQry4 As New TQuery(_Transaccion.Conexion)
        Dim qrySubCon As New TQuery(_Transaccion.Conexion)
        Dim _Join3, _join4, _join5, _join6 As TJoin
        Dim _Max As New TQuery(_Transaccion.Conexion)

        ' Left joins keep a header row A even when a lookup finds nothing, and the unmatched
        ' columns come back null. B matches A on company and run id, so each detail line of the
        ' run becomes one row.
        _Join3 = New TJoin(TTipoJoin.Left, "Monedero_Tarjetas_Bitacora_Administrativo_Detalle", "B", True)

        With _Join3
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TField("B", "Bitacora_Id"))
        End With

        ' The plan C is found through the detail's Monedero_Id, so it depends on B: a header
        ' without detail also gets no plan.
        _join4 = New TJoin(TTipoJoin.Left, "Monedero_Plan", "C", True)

        With _join4
            .Where(New TField("B", "Monedero_Id"), OperadoresFiltros.Igual, New TField("C", "Monedero_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        End With

        _join5 = New TJoin(TTipoJoin.Left, "Monedero_Cobro_Administrativo", "D", True)

        With _join5
            .Where(New TField("A", "Cobro_Id"), OperadoresFiltros.Igual, New TField("D", "Cobro_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        End With

        ' The user E is matched on A's user id, and its second condition compares A.Emp_Id with
        ' the company parameter rather than with a column of E.
        _join6 = New TJoin(TTipoJoin.Left, "Seg_Usuario", "E", True)
        With _join6
            .Where(New TField("A", "Usuario_id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        End With

      
        With _Max
            ' At most one run is reported: the chosen Bitacora, or with none chosen (0) the lowest
            ' bitacora_id that passes these filters. If none passes, the IN list is empty and the
            ' report returns no rows.
            .Selected(New TMin(New TField("bitacora_id"), "bitacora_id"))
            .From(New TFrom("Monedero_Tarjetas_Bitacora_Administrativo", True))
            .Where(New TField("", "emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("", "cobro_id"), OperadoresFiltros.Igual, New TValue(_Param.CobroAdministrativo))
            .WhereOR(New TField("", "bitacora_id"), OperadoresFiltros.Igual, New TValue(_Param.Bitacora))
            .WhereOR(New TValue(_Param.Bitacora), OperadoresFiltros.Igual, New TValue(0))

            .Where(New TField("", "bitacora_fecha_ejecucion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Adding a day to Fecha_Fin lets runs on the last day count: with Fecha_Fin on the
            ' 10th at midnight the bound is the 11th at midnight, so a run at 18:30 on the 10th
            ' passes.
            .Where(New TField("", "bitacora_fecha_ejecucion"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        With _Query
            .Selected(New TField("C", "Monedero_Nombre", "'Plan'"))
            .Selected(New TField("C", "Monedero_Id", "'Cód Plan'"))
            .Selected(New TField("B", "MonederoTarj_Id", "'N° Tarjeta'"))
            .Selected(New TField("B", "MonederoTarj_Saldo", "'Saldo Anterior'"))
            .Selected(New TField("B", "Cobro_Monto_Aplicado", "'Cobro'"))
            ' Computed in SQL for each detail row: a previous balance of 150 with 25 applied gives
            ' 125. It is null when the header has no detail.
            .Selected(New TField("(B.MonederoTarj_Saldo-B.Cobro_Monto_Aplicado) 'Saldo Posterior'"))
            .From(New TFrom("Monedero_Tarjetas_Bitacora_Administrativo", "A", True))
            .From(_Join3)
            .From(_join4)
            .From(_join5)
            .From(_join6)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Keeps only the run picked by _Max, and repeats the same company, charge and date
            ' filters on A.
            .Where(New TField("A.Bitacora_Id"), OperadoresFiltros.En, Nothing, _Max)
            .Where(New TField("A", "Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Param.CobroAdministrativo))
            .Where(New TField("A", "bitacora_fecha_ejecucion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "bitacora_fecha_ejecucion"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin.AddDays(1)))
            ' No aggregate is selected, so grouping by every shown column plus run, charge name,
            ' user, comment and date only merges detail lines that match in all of them into one
            ' row.
            .GroupBy("A", "Bitacora_Id")
            .GroupBy("D", "Cobro_Nombre")
            .GroupBy("E", "Usuario_Login")
            .GroupBy("C", "Emp_Id")
            .GroupBy("C", "Monedero_Id")
            .GroupBy("C", "Monedero_Nombre")
            .GroupBy("B", "MonederoTarj_Id")
            .GroupBy("A", "Bitacora_Comentario")
            .GroupBy("B", "MonederoTarj_Saldo")
            .GroupBy("B", "Cobro_Monto_Aplicado")
            .GroupBy("A", "Bitacora_Fecha_Ejecucion")
        End With

    End Sub
#End Region

#Region "Carga de AnaliticoGral"
    
    ''' <summary>
    ''' A Nothing table adds nothing to _Datos. The name set here is overwritten by
    ''' GenerarEncabezado before the copy is taken.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        'Generar Encabezado SubTotales General
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Returns a copy instead of Dt, since a DataTable can belong to only one DataSet. The copy is
    ''' named "VentaXCategoria", and Tables.Add throws if _Datos already holds a table of that name.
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
