' Counts the orders of one company and call center whose Estado is in a fixed set, splitting them
' into on time, mid time and late groups for an order monitor. Three nested queries do the work
' inside the database. The inner one computes, per analysis row, the seconds left to Estimado and
' to Estimado_Cambio. The middle one reduces these to one row per order group by taking the
' minima, and the outer one turns each group into 0/1 flags through CASE expressions and sums
' them. Only that single result row comes back, and its three sums plus their Total fill a
' TRegExp_Orden_Monitor_Conteo.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Configuracion
Imports WELVAVEX.Parametros


Public Class TExp_Orden_Monitor_Conteo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Conteo

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Conteo
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Conteo)
            _Cols = value
        End Set
    End Property
    Protected Overrides Sub Record_Load()
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' Returns a record rather than Nothing in every case. The counters stay at zero when no group
    ''' matches, when the query fails or when an exception is raised; failures also set _MsgError
    ''' and are logged.
    ''' </summary>
    Public Function Obtener_Conteo_Ordenes(ByVal pEmpresaId As Integer, ByVal pCallCenterId As Integer) As TRegExp_Orden_Monitor_Conteo
        Dim Q_Ord_Detalle As TQuery
        Dim Q_Ord_Detalle_Grupo As TQuery
        Dim Q_Ord_Detalle_Grupo_retrasado As TQuery
        Dim _Conteo As New TRegExp_Orden_Monitor_Conteo With {
            .A_Tiempo = 0,
            .Retrasadas = 0,
            .Tiempo_Medio = 0
        }
        Try
            Dim _Estados = "'O', 'I', 'D', 'M', 'F', 'R'"
            ' Orden_Grupo is Eco_Venta_Id when Orden_Ecommerce is 1 and Orden_Id otherwise, so all
            ' orders of one e-commerce sale count as a single group; this is the key
            ' Obtener_Articulos_Detalle_Orden takes as pOrdenGrupo.
            Dim _Case_Orden_Grupo As New WELVAVEX.AccesoDatos.TCase(New TField("OE", "Orden_Ecommerce"), New TField("OE", "Orden_Id"), "Orden_Grupo")
            _Case_Orden_Grupo.AddWhen(New TValue(1), New TField("OE", "Eco_Venta_Id"))

            Dim _Join_OE As New TJoin(TTipoJoin.Left, "Exp_Orden_Encabezado_Par", "OE", True)
            _Join_OE.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Join_OE.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            _Join_OE.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))


            ' No SE column is selected or filtered; several suborders per order only repeat rows,
            ' which the MIN grouping below absorbs.
            Dim _Join_SE As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "SE", True)
            _Join_SE.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            _Join_SE.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("OE", "Orden_Id"))
            _Join_SE.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("OE", "CC_Id"))


            Q_Ord_Detalle = New TQuery(_Transaccion.Conexion)
            Q_Ord_Detalle.Selected(_Case_Orden_Grupo)
            ' Both differences are in seconds, each DateDiff from the fixed base date turning a
            ' datetime into a seconds count. With Estimado 10:05:00 and Duro 10:03:00,
            ' Tiempo_Restante is 120: positive while time remains and negative once the estimate
            ' is passed.
            Q_Ord_Detalle.Selected(New TField(" ", "DateDiff(ss, '1900-01-01', A.Estimado) - DateDiff(ss, '1900-01-01', A.Duro)", "Tiempo_Restante"))
            Q_Ord_Detalle.Selected(New TField(" ", "DateDiff(ss, '1900-01-01', A.Estimado_Cambio) - DateDiff(ss, '1900-01-01', A.Duro)", "Tiempo_Medio"))
            Q_Ord_Detalle.Selected(New TField("OE", "Eco_Venta_Id"))
            Q_Ord_Detalle.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            Q_Ord_Detalle.From(_Join_OE)
            Q_Ord_Detalle.From(_Join_SE)

            Q_Ord_Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Q_Ord_Detalle.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Q_Ord_Detalle.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))
            Q_Ord_Detalle.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto(_Estados))

            Q_Ord_Detalle_Grupo = New TQuery(_Transaccion.Conexion)
            Q_Ord_Detalle_Grupo.Selected(New TField("B", "Orden_Grupo"))
            ' Taking the minimum gives a group the figures of its tightest row, so one late order
            ' in an e-commerce sale makes the whole group late.
            Q_Ord_Detalle_Grupo.Selected(New TMin(New TField("B", "Tiempo_Restante"), "Tiempo_Restante"))
            Q_Ord_Detalle_Grupo.Selected(New TMin(New TField("B", "Tiempo_Medio"), "Tiempo_Medio"))
            Q_Ord_Detalle_Grupo.Selected(New TField("B", "Eco_Venta_Id"))
            Q_Ord_Detalle_Grupo.From(New TFrom(Q_Ord_Detalle, "B"))
            Q_Ord_Detalle_Grupo.GroupBy("B", "Orden_Grupo")
            Q_Ord_Detalle_Grupo.GroupBy("B", "Eco_Venta_Id")

            ' A_Tiempo is 1 unless the group's Tiempo_Medio is negative.
            Dim _Case As New WELVAVEX.AccesoDatos.TCase(New TField("", ""), New TValue(1), "A_Tiempo")
            _Case.AddWhen(New TField("C", "Tiempo_Medio"), WELVAVEX.AccesoDatos.OperadoresFiltros.Menor, New TValue(0), New TValue(0))
            ' Mid time is 1 only when Tiempo_Restante is positive and Tiempo_Medio is
            ' negative.
            Dim _Case_Tiempo_Medio As New WELVAVEX.AccesoDatos.TCase(New TField("", ""), New TValue(0), "Tiempo_Medio")
            _Case_Tiempo_Medio.AddWhen(New TField("C", "Tiempo_Restante"), WELVAVEX.AccesoDatos.OperadoresFiltros.Menor, New TValue(0), New TValue(0))
            _Case_Tiempo_Medio.AddWhen(New TField("C", "Tiempo_Restante"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(0), New TValue(0))
            ' The first matching WHEN wins. Worked rows: Restante 120 with Medio -30 gives
            ' A_Tiempo 0, Tiempo_Medio 1, Retrasadas 0; Restante 300 with Medio 60 gives 1, 0, 0;
            ' Restante -10 with Medio -200 gives 0, 0, 1.
            _Case_Tiempo_Medio.AddWhen(New TField("C", "Tiempo_Medio"), WELVAVEX.AccesoDatos.OperadoresFiltros.Menor, New TValue(0), New TValue(1))

            ' Retrasadas is 1 whenever Tiempo_Restante is zero or negative.
            Dim _Case_Retrasada As New WELVAVEX.AccesoDatos.TCase(New TField("", ""), New TValue(1), "Retrasadas")
            _Case_Retrasada.AddWhen(New TField("C", "Tiempo_Restante"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New TValue(0), New TValue(0))

            Q_Ord_Detalle_Grupo_retrasado = New TQuery(_Transaccion.Conexion)
            Q_Ord_Detalle_Grupo_retrasado.Selected(New TSum(_Case, "A_Tiempo"))
            Q_Ord_Detalle_Grupo_retrasado.Selected(New TSum(_Case_Tiempo_Medio, "Tiempo_Medio"))
            Q_Ord_Detalle_Grupo_retrasado.Selected(New TSum(_Case_Retrasada, "Retrasadas"))
            ' There is no GROUP BY here, so the sums span all groups and the query always yields
            ' exactly one row.
            Q_Ord_Detalle_Grupo_retrasado.From(New TFrom(Q_Ord_Detalle_Grupo, "C"))


            If Q_Ord_Detalle_Grupo_retrasado.Open() Then
                If Q_Ord_Detalle_Grupo_retrasado.RowCount > 0 Then
                    ' With no groups the SUMs come back NULL rather than 0, which the IsDBNull
                    ' checks turn into 0.
                    _Conteo = New TRegExp_Orden_Monitor_Conteo With {
                        .A_Tiempo = If(IsDBNull(Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("A_Tiempo")), 0, Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("A_Tiempo")),
                        .Retrasadas = If(IsDBNull(Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("Retrasadas")), 0, Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("Retrasadas")),
                        .Tiempo_Medio = If(IsDBNull(Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("Tiempo_Medio")), 0, Q_Ord_Detalle_Grupo_retrasado.Data.Rows(0)("Tiempo_Medio"))
                    }
                    ' Total is set only here, after the query succeeds with a row.
                    _Conteo.Total = _Conteo.A_Tiempo + _Conteo.Retrasadas + _Conteo.Tiempo_Medio
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q_Ord_Detalle_Grupo_retrasado.MSG_Error, "Obtener_Conteo_Ordenes")
                _MsgError = Q_Ord_Detalle_Grupo_retrasado.MSG_Error
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Obtener_Conteo_Ordenes")
        End Try
        Return _Conteo
    End Function

End Class
