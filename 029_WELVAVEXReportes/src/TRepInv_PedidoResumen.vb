' Builds a summary query over order headers for one company and a set of branches, then adds the
' result table to the report's data set. Generar_Query fills the inherited _Query with the
' selected columns, four table sources joined through equality conditions in the WHERE list, a
' state filter, a date range whose date column depends on the requested state, and an ordering by
' branch name and then order id. LlenarDataSet takes the table produced from that query and stores
' it under a fixed name. Both methods are overrides and rely on the inherited _Query, _Param and
' _Datos members.
Imports WELVAVEX.AccesoDatos.TExpresion
Imports WELVAVEX.AccesoDatos.TExpSimples
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepInv_PedidoResumen
    Inherits TReporteBase


    ''' <summary>
    ''' Passes the report parameters and the fixed name "DsReportes" straight to the base
    ''' constructor; no other setup happens here.
    ''' </summary>
    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query

            '---------------------------------------------------------------------------
            '                          CONSULTA PRINCIPAL 
            '---------------------------------------------------------------------------
            .Selected(New TField("PED", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("PED", "Cedi_Id", "Cedi_Id"))
            ' The branch name is read a second time through alias D, which is joined on the
            ' order's Cedi_Id, so this column holds the Cedi's name and not the order branch's
            ' name.
            .Selected(New TField("D", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("PED", "Bodega_Cedi", "Bodega_Cedi"))
            .Selected(New TField("BOD", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("PED", "Pedido_Id", "Pedido_Id"))
            .Selected(New TField("PED", "Pedido_Fecha_Crea", "Pedido_Fecha_Crea"))
            .Selected(New TField("PED", "Pedido_Fecha_Aplica", "Pedido_Fecha_Aplica"))
            .Selected(New TField("PED", "Pedido_Fecha_Prepara", "Pedido_Fecha_Prepara"))
            .Selected(New TField("PED", "Pedido_Fecha_Anula", "Pedido_Fecha_Anula"))
            .Selected(New TField("PED", "Pedido_Costo_Bruto", "Pedido_Costo_Bruto"))
            .Selected(New TField("PED", "Pedido_Descuento", "Pedido_Descuento"))
            .Selected(New TField("PED", "Pedido_Impuesto", "Pedido_Impuesto"))
            .Selected(New TField("PED", "Pedido_Costo_Neto", "Pedido_Costo_Neto"))
            ' The state column is the requested state as a constant in upper case, not the stored
            ' value, so when AP is requested, rows stored as PR are also shown as "AP".
            .Selected(New TValue(_Param.Estado.ToUpper(), "Pedido_Estado"))

            ' ---------------------------------------------------------------------------------
            ' TABLAS O VISTAS DEL QUERY (FROM)
            ' ---------------------------------------------------------------------------------
            .From(New TFrom("Pedido_Encabezado", "PED", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "BOD", True))
            ' Sucursal is listed twice under different aliases, so one copy (S) describes the
            ' order's branch and the other (D) describes its Cedi.
            .From(New TFrom("Sucursal", "D", True))


            ' ---------------------------------------------------------------------------------
            '                       CONDICIONES O FILTROS DEL QUERY (WHERE)
            ' ---------------------------------------------------------------------------------
            .Where(New TField("PED", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("PED", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Joins are written as equality conditions in the WHERE list; S must match both the
            ' company and the branch of the order.
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Suc_ID"))

            .Where(New TField("D", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            ' D is matched by comparing its Suc_ID with the order's Cedi_ID, so the Cedi is itself
            ' a row of Sucursal in the same company.
            .Where(New TField("D", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Cedi_ID"))

            ' Requesting AP widens the state filter to AP and PR, so prepared orders are listed
            ' together with applied ones; any other state matches only itself.
            If _Param.Estado.ToUpper = "AP" Then
                .Where(New TField("PED", "Pedido_Estado"), OperadoresFiltros.En, New TConjunto("'AP','PR'"))
            Else
                .Where(New TField("PED", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            End If

            .Where(New TField("BOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            .Where(New TField("BOD", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Suc_ID"))
            ' The warehouse is looked up inside the order's own branch (PED.Suc_ID) with the
            ' Bodega_Cedi id, not inside the Cedi branch.
            .Where(New TField("BOD", "Bodega_Id"), OperadoresFiltros.Igual, New TField("PED", "Bodega_Cedi"))


            ' Chooses which date the range applies to: creation for GU, annulment for AN, and
            ' application for RE, AP and PR. Any other state adds no date condition, so matching
            ' orders of every date are returned. Each date is turned into YYYYMMdd text before it
            ' is compared, so Fecha_Inicio and Fecha_Fin are compared as text in that form, and
            ' both ends are inclusive.
            Select Case _Param.Estado.ToUpper
                Case "RE"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "GU"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AP"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AN"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "PR"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            End Select

            ' ---------------------------------------------------------------------------------
            '                   ORDENAMIENTO DEL RESULTADO DE LA CONSULTA ( ORDER BY )
            ' ---------------------------------------------------------------------------------
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            ' The order id breaks ties between orders of the same branch name.
            .OrdenBy("PED", "Pedido_Id", TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' Adds the query result to the inherited data set under the name PedidoResumen. When no table
    ''' is given, nothing is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        With _Datos
            If Not IsNothing(Dt) Then
                Dt.TableName = "PedidoResumen"
                .Tables.Add(Dt)
            End If
        End With
    End Sub

End Class
