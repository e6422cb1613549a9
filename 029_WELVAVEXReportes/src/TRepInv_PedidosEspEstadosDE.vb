' Builds a query that lists special orders with their detail lines, branch name and client, for
' one company, a set of branches, a client id range and a creation date range. It can also narrow
' the list to pending or overdue orders by due date. The header, detail, branch and client tables
' are tied together by equality conditions in the Where list. LlenarDataSet then stores the
' returned table in _Datos under the name PedidoEsp_EstadosDE.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_PedidosEspEstadosDE
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Turns the stored state code into a label: a header whose state is 'GU' shows 'Guardado',
        ' and any other code falls to the constructor's value, 'Aplicado'.
        Dim Pedido_Estado As New TCase(New TField("PED_ENC", "Pedido_Estado"), New TValue("Aplicado"), "Pedido_Estado")
        Pedido_Estado.AddWhen(New TValue("GU"), New TValue("Guardado"))

        With _Query
            .Selected(New TField("PED_ENC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("PED_ENC", "Pedido_id", "Pedido_id"))
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(Pedido_Estado)
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Crea", "Pedido_Fecha_Crea"))
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Aplica", "Pedido_Fecha_Aplica"))
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Vencimiento", "Pedido_Fecha_Vencimiento"))
            .Selected(New TField("PED_DET", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("PED_DET", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("PED_DET", "Detalle_TipoLinea", "Detalle_TipoLinea"))
            .Selected(New TField("PED_DET", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("PED_DET", "Detalle_Sugerido", "Detalle_Sugerido"))

            .From(New TFrom("Inv_Pedidos_Esp_Encabezado", "PED_ENC", True))
            .From(New TFrom("Inv_Pedidos_Esp_Detalle", "PED_DET", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))


            ' se arma el filtro 
            .Where(New TField("PED_ENC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("PED_ENC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Both bounds are inclusive: with Valor_Minimo 100 and Valor_Maximo 200, clients 100
            ' and 200 are kept and client 201 is not.
            .Where(New TField("PED_ENC", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("PED_ENC", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))

            ' 'PE' keeps orders due today or later, and 'VE' keeps those due before today; any
            ' other Estado adds no due-date filter. The comparison date is today at midnight, so
            ' an order due today stays pending for the whole day.
            Select Case _Param.Estado
                Case "PE"
                    .Where(New TField("PED_ENC", "Pedido_Fecha_Vencimiento"), OperadoresFiltros.MayorOIgual, New TValue(New DateTime(Now.Year, Now.Month, Now.Day)))
                Case "VE"
                    .Where(New TField("PED_ENC", "Pedido_Fecha_Vencimiento"), OperadoresFiltros.Menor, New TValue(New DateTime(Now.Year, Now.Month, Now.Day)))
            End Select

            ' Detail lines are matched on company, branch and order id together, so orders with
            ' the same id in different branches or companies do not share lines.
            .Where(New TField("PED_DET", "Emp_Id"), OperadoresFiltros.Igual, New TField("PED_ENC", "Emp_Id"))
            .Where(New TField("PED_DET", "Suc_Id"), OperadoresFiltros.Igual, New TField("PED_ENC", "Suc_Id"))
            .Where(New TField("PED_DET", "Pedido_Id"), OperadoresFiltros.Igual, New TField("PED_ENC", "Pedido_Id"))


            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED_ENC", "Suc_ID"))
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED_ENC", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("PED_ENC", "Cliente_Id"))

            ' Creation dates are compared as year-month-day text, whose text order equals date
            ' order, so Fecha_Inicio and Fecha_Fin must use that same format; both ends are
            ' inclusive.
            .Where(New TDateTOString(New TField("PED_ENC", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("PED_ENC", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            'Ordenamiento del query
            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("PED_ENC", "Pedido_Id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' The name must not already exist in _Datos, since DataSet.Tables.Add throws on a
            ' duplicate table name; a Nothing table adds nothing.
            Dt.TableName = "PedidoEsp_EstadosDE"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
