' Builds the courier order report from two queries that share columns, joins and filters and
' differ only in the order header table they read: Exp_Orden_Encabezado_par in the first and
' Exp_Orden_Encabezado in the second. Both are handed to a union, so rows from both tables come
' back as one result. Each query links five tables through equality conditions in its Where list.
' It then narrows the rows by company, an optional courier list and a delivery update date range
' taken from _Param. LlenarDataSet receives the combined table, renames it and adds a copy to the
' report's dataset.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_Orden_Repartidor
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        Dim SqlEntrega As New TQuery(_Transaccion.Conexion)
        Dim SqlEntregaOri As New TQuery(_Transaccion.Conexion)
        ' _Query is cleared and only _Union is filled below, so the union becomes this report's
        ' query definition.
        _Query = Nothing


        With SqlEntrega

            ' Fifteen columns: the call center from D, the delivery run amount and dates from A,
            ' order data from B, the courier from C and the location from E. The second query
            ' lists the same columns in the same order, and the two must stay in step because
            ' their rows are combined into one table.
            .Selected(New TField("D", "Emp_Id"))
            .Selected(New TField("D", "CC_Id"))
            .Selected(New TField("D", "CC_Nombre"))
            .Selected(New TField("A", "Repartidor_Consecutivo"))
            .Selected(New TField("A", "Entrega_Monto"))
            .Selected(New TField("A", "Entrega_Fec_Monto"))
            .Selected(New TField("A", "Entrega_Fec_Actualizacion"))
            .Selected(New TField("B", "Orden_id"))
            .Selected(New TField("B", "Estatus_Id"))
            .Selected(New TField("B", "Orden_Total"))
            .Selected(New TField("B", "Orden_Inicio_Registro"))
            .Selected(New TField("C", "Repartidor_Id"))
            .Selected(New TField("C", "Repartidor_Nombre"))
            .Selected(New TField("E", "Ubicacion_Id"))
            .Selected(New TField("E", "Ubicacion_Nombre"))


            .From(New TFrom("Exp_Repartidor_Entrega", "A", True))
            .From(New TFrom("Exp_Orden_Encabezado_par", "B", True))
            .From(New TFrom("Exp_Repartidor", "C", True))
            .From(New TFrom("Exp_CallCenter", "D", True))
            .From(New TFrom("Exp_Ubicacion", "E", True))

            ' There are no explicit joins; each table is linked by the equality conditions here. A
            ' and B match on company, call center and courier, and on A's run number against B's
            ' Consecutivo_Reparto, which ties each delivery run to the orders carrying that run
            ' number.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id")) ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))  ' Union en campos iguales de tablas 
            .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TField("B", "Repartidor_Id")) ' Union en campos iguales de tablas 
            .Where(New TField("A", "Repartidor_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "Consecutivo_Reparto")) ' Union en campos iguales de tablas 

            ' C supplies the courier name for A's courier.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))       ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("C", "CC_Id"))         ' Union en campos iguales de tablas
            .Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("C", "Repartidor_Id")) ' Union en campos iguales de tablas

            ' D is matched on company and call center only and adds the call center name.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))       ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))         ' Union en campos iguales de tablas

            ' E is joined from the order (B), not from the delivery, so the location shown is the
            ' one recorded on each order.
            .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))      ' Union en campos iguales de tablas 
            .Where(New TField("B", "CC_id"), OperadoresFiltros.Igual, New TField("E", "CC_Id"))        ' Union en campos iguales de tablas
            .Where(New TField("B", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("E", "Ubicacion_Id")) ' Union en campos iguales de tablas

            ' Only A is filtered by company; the join conditions carry that value through to B, C,
            ' D and E.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' "0" means no courier filter. Any other value is turned into a set for an In
            ' condition on A's courier.
            If (_Param.Repartidores <> "0") Then
                .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.En, New TConjunto(_Param.Repartidores))
            End If

            ' The update timestamp is turned into a yyyyMMdd string and compared as text with the
            ' parameters, so the parameters must use the same format. A fixed-width year-month-day
            ' string sorts in date order. Because the time part is dropped, both bounds include
            ' the whole day.
            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Actualizacion"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Actualizacion"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        With SqlEntregaOri

            .Selected(New TField("D", "Emp_Id"))
            .Selected(New TField("D", "CC_Id"))
            .Selected(New TField("D", "CC_Nombre"))
            .Selected(New TField("A", "Repartidor_Consecutivo"))
            .Selected(New TField("A", "Entrega_Monto"))
            .Selected(New TField("A", "Entrega_Fec_Monto"))
            .Selected(New TField("A", "Entrega_Fec_Actualizacion"))
            .Selected(New TField("B", "Orden_id"))
            .Selected(New TField("B", "Estatus_Id"))
            .Selected(New TField("B", "Orden_Total"))
            .Selected(New TField("B", "Orden_Inicio_Registro"))
            .Selected(New TField("C", "Repartidor_Id"))
            .Selected(New TField("C", "Repartidor_Nombre"))
            .Selected(New TField("E", "Ubicacion_Id"))
            .Selected(New TField("E", "Ubicacion_Nombre"))


            .From(New TFrom("Exp_Repartidor_Entrega", "A", True))
            ' This is the only difference from the first query: orders come from
            ' Exp_Orden_Encabezado instead of Exp_Orden_Encabezado_par.
            .From(New TFrom("Exp_Orden_Encabezado", "B", True))
            .From(New TFrom("Exp_Repartidor", "C", True))
            .From(New TFrom("Exp_CallCenter", "D", True))
            .From(New TFrom("Exp_Ubicacion", "E", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id")) ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))  ' Union en campos iguales de tablas 
            .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TField("B", "Repartidor_Id")) ' Union en campos iguales de tablas 
            .Where(New TField("A", "Repartidor_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "Consecutivo_Reparto")) ' Union en campos iguales de tablas 

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))       ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("C", "CC_Id"))         ' Union en campos iguales de tablas
            .Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("C", "Repartidor_Id")) ' Union en campos iguales de tablas

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))       ' Union en campos iguales de tablas 
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))         ' Union en campos iguales de tablas

            .Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))      ' Union en campos iguales de tablas 
            .Where(New TField("B", "CC_id"), OperadoresFiltros.Igual, New TField("E", "CC_Id"))        ' Union en campos iguales de tablas
            .Where(New TField("B", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("E", "Ubicacion_Id")) ' Union en campos iguales de tablas

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            If (_Param.Repartidores <> "0") Then
                .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.En, New TConjunto(_Param.Repartidores))
            End If

            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Actualizacion"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Actualizacion"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' The union is built on the same connection as both queries and receives them in this
        ' order.
        _Union = New TUnion(_Transaccion.Conexion)
        _Union.AddSql(SqlEntrega)
        _Union.AddSql(SqlEntregaOri)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If IsNothing(Dt) Then
            Exit Sub
        End If

        ' Renamed before copying, because the copy returned by GenerarEncabezado carries Dt's
        ' name, not the name given to the table it replaces.
        Dt.TableName = "Exp_Orden_Repartidor"
        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt_Repartidor As New DataTable("Exp_Orden_Repartidor")
        ' The copy belongs to no dataset, so Tables.Add accepts it. Adding a second table named
        ' Exp_Orden_Repartidor to the same _Datos would throw.
        _Dt_Repartidor = Dt.Copy

        Return _Dt_Repartidor

    End Function

End Class
