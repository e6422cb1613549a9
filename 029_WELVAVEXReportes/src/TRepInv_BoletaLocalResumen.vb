' Builds a summary of boleta headers for one company, a set of branches, a date range and one
' state. It reads both the current header table and its _hist counterpart, and joins each to
' branch, warehouse and provider names. The two statements are registered on the union in turn,
' and the state code is turned into a readable label. The resulting table is added to the dataset
' as BoletaLocalResumen.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_BoletaLocalResumen
    Inherits TReporteBase


    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' A single CASE object is shared by both statements, so the When pairs added below apply
        ' to both. For example, a stored "AP" comes out as "APLICADO" in the Boleta_Estado column.
        Dim vTraduce_Estado As TCase = New TCase(New TField("A", "Boleta_Estado"), Nothing, "Boleta_Estado")

        ' The single query and the stored procedure are cleared here, and the two statements are
        ' registered on the union instead.
        Me._Query = Nothing
        Me._Store_Procedure = Nothing

        ' Both statements are built on the same transaction connection.
        Dim vSentencia_Actual As TQuery = New TQuery(Transaccion.Conexion)
        Dim vSentencia_Historico As TQuery = New TQuery(Transaccion.Conexion)

        WITH vTraduce_Estado
               .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
               .AddWhen(New TValue("AP"), New TValue("APLICADO"))
               .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
               .AddWhen(New TValue("DI"), New TValue("DISTRIBUCIÓN"))
        END WITH

        ' This select list and the historical one must stay in the same order and count, because
        ' the union combines the columns by position; a change to one must be made in the other.
        WITH vSentencia_Actual
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Orden_Id"))
            .Selected(New TField("A", "Prov_Id"))
            .Selected(New TField("D", "Prov_Nombre"))
            .Selected(New TField("A", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Gasto"))
            .Selected(New TField("A", "Boleta_Total"))
            .Selected(vTraduce_Estado)
            .From(New TFrom("Boleta_Local_Encabezado", "A",TRUE))
            .From(New TFrom("Sucursal", "B",TRUE))
            .From(New TFrom("Bodega", "C",TRUE))
            .From(New TFrom("Proveedor", "D",TRUE))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            ' Only branches in the Sucursales set are included, and no case for an empty set is
            ' handled here.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            ' The date is turned into a YYYYMMdd string and compared as text. This works because
            ' that format sorts in calendar order. Fecha_Inicio and Fecha_Fin must use the same
            ' format, and both bounds are inclusive, so boletas dated on the end day are kept.
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))
            ' The filter tests the raw stored code, not the translated label. Estado must
            ' therefore be a code such as "AP", not "APLICADO".
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(Me._Param.Estado))
            ' Each join repeats Emp_Id next to the branch, warehouse or provider key, so rows
            ' never pair with another company's records. The warehouse needs both Suc_Id and
            ' Bodega_Id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
        End With

        WITH vSentencia_Historico
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Orden_Id"))
            .Selected(New TField("A", "Prov_Id"))
            .Selected(New TField("D", "Prov_Nombre"))
            .Selected(New TField("A", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Gasto"))
            .Selected(New TField("A", "Boleta_Total"))
            .Selected(vTraduce_Estado)
            ' Only the source table differs from the current statement; the filters and joins are
            ' the same.
            .From(New TFrom("Boleta_Local_Encabezado_hist", "A",TRUE))
            .From(New TFrom("Sucursal", "B",TRUE))
            .From(New TFrom("Bodega", "C",TRUE))
            .From(New TFrom("Proveedor", "D",TRUE))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(Me._Param.Estado))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            ' Only the historical statement is given an ordering, descending by Boleta_Id.
            .OrdenBy("A", "Boleta_Id", TipoOrden.Descendente)
        End With

        ' The current statement is added first and the historical one second.
        Me._Union.AddSql(vSentencia_Actual)
        Me._Union.AddSql(vSentencia_Historico)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        ' A Nothing table is skipped, so the report then has no BoletaLocalResumen table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "BoletaLocalResumen"
            Me._Datos.Tables.Add(Dt)
        End If

    End Sub

End Class
