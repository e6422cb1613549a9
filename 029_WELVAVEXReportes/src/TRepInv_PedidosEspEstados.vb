' Builds a list of special orders for one company, a set of branches and a range of client ids,
' shows each order's state as a text label, and adds the result to the report's data set.
' Generar_Query first prepares a CASE expression for the state label. It then fills the inherited
' _Query with columns, three table sources joined through WHERE equalities, optional due-date
' filters relative to today, a creation-date range, and an ordering by branch name and order id.
' LlenarDataSet stores the resulting table under a fixed name.
Imports WELVAVEX.AccesoDatos.TExpresion
Imports WELVAVEX.AccesoDatos.TExpSimples
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_PedidosEspEstados
    Inherits TReporteBase

    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        ' Passes the report parameters and the fixed name "DsReportes" to the base constructor
        ' unchanged.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' GENERA EL CONTENIDO DEL REPORTE
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' Only the stored state GU becomes "Guardado"; every other state falls to the default and
        ' is shown as "Aplicado". The expression keeps the output name Pedido_Estado.
        Dim tcase_estado As New TCase(New TField("PED_ENC", "Pedido_Estado"),
                                      New TValue("Aplicado"), "Pedido_Estado")
        tcase_estado.AddWhen(New TValue("GU"), New TValue("Guardado"))

        With (_Query)

            '...Consulta principal con condiciones
            .Selected(New TField("PED_ENC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("PED_ENC", "Pedido_id", "Pedido_id"))
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(tcase_estado)
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Crea", "Pedido_Fecha_Crea"))
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Aplica", "Pedido_Fecha_Aplica"))
            .Selected(New TField("PED_ENC", "Pedido_Fecha_Vencimiento", "Pedido_Fecha_Vencimiento"))

            ' Tablas o vistas 
            .From(New TFrom("Inv_Pedidos_Esp_Encabezado", "PED_ENC", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))


            '...Condiciones o filtros del query (WHERE)
            .Where(New TField("PED_ENC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("PED_ENC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The client id bounds from Valor_Minimo and Valor_Maximo are inclusive at both ends.
            .Where(New TField("PED_ENC", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("PED_ENC", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))

            ' Estado is matched as given, without upper-casing, and values other than PE and VE
            ' add no due-date condition. Today is built from the year, month and day of Now, which
            ' drops the time of day, so an order due today counts under PE and not under VE.
            Select Case _Param.Estado
                Case "PE" ' pedidos con vencimiento desde hoy
                    .Where(New TField("PED_ENC", "Pedido_Fecha_Vencimiento"), OperadoresFiltros.MayorOIgual, New TValue(New Date(Now.Year, Now.Month, Now.Day)))
                Case "VE" ' pedidos con vencimiento anterior a hoy
                    .Where(New TField("PED_ENC", "Pedido_Fecha_Vencimiento"), OperadoresFiltros.Menor, New TValue(New Date(Now.Year, Now.Month, Now.Day)))
            End Select

            ' Enlace de tablas
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED_ENC", "Suc_ID"))
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED_ENC", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("PED_ENC", "Cliente_Id"))

            '...filtro de fecha
            .Where(New TDateTOString(New TField("PED_ENC", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("PED_ENC", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' ---------------------------------------------------------------------------------
            '                   ORDENAMIENTO DEL RESULTADO DE LA CONSULTA ( ORDER BY )
            ' ---------------------------------------------------------------------------------
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("PED_ENC", "Pedido_Id", TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' Adds the result under the name PedidoEsp_EstadosRE when a table is given; a table that is
    ''' Nothing is skipped.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        With _Datos
            If Not IsNothing(Dt) Then
                Dt.TableName = "PedidoEsp_EstadosRE"
                .Tables.Add(Dt)
            End If
        End With
    End Sub

End Class
