' Builds one aggregated SQL query over orders, zones and call centers and keeps its result as the
' table "PedidoZona". Generar_Query only fills the inherited _Query builder. LlenarDataSet takes
' the finished DataTable and adds a renamed copy to the inherited _Datos set.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.Int.Parametros

#Region "Orden Zona"
Public Class TRepExp_PedidoZona
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("Z", "CC_Id"))
            .Selected(New TField("C", "CC_Nombre"))
            .Selected(New TField("Z", "Zona_Id"))
            .Selected(New TField("Z", "Zona_Descripcion"))
            ' Extracts the hour of the registration time as Hora. The ordering below repeats this
            ' exact expression, so a change here must be mirrored there.
            .Selected(New TDatePart(New TField("O", "Orden_Inicio_Registro"), PartOfDate.HH, "Hora"))
            .Selected(New TCount(New TField("*"), "Pedidos"))
            .Selected(New TSum(New TField("O", "Orden_Total"), "Venta"))

            .From(New TFrom("Exp_Orden_Encabezado", "O", True))
            .From(New TFrom("Exp_Zona", "Z", True))
            .From(New TFrom("Exp_CallCenter", "C", True))

            ' Report filters: company and call center come from the parameters, and both date
            ' bounds are inclusive. Only orders whose Estatus_Id is the literal 'T' are kept; the
            ' quotes are part of the value string.
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("O", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("'T'"))

            ' Joins are written as WHERE equalities. An order matches its zone on company, call
            ' center and zone id, and matches its call center on company and call center id.
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("Z", "Emp_Id"))
            .Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TField("Z", "CC_Id"))
            .Where(New TField("O", "Zona_Id"), OperadoresFiltros.Igual, New TField("Z", "Zona_Id"))

            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TField("C", "CC_Id"))

            .OrdenBy("Z", "CC_Id", TipoOrden.Ascendente)
            .OrdenBy("Z", "Zona_Id", TipoOrden.Ascendente)
            .OrdenBy("Z", "Zona_Descripcion", TipoOrden.Ascendente)
            .OrdenBy(New TDatePart(New TField("O", "Orden_Inicio_Registro"), PartOfDate.HH, "Hora"), TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' With no table nothing is added, so _Datos holds no PedidoZona table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "PedidoZona"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' Returns Dt.Copy, which carries over the schema, the rows and the PedidoZona name set
        ' just before the call.
        GenerarEncabezado = New DataTable("PedidoZona")
        GenerarEncabezado = Dt.Copy

    End Function

End Class
#End Region
