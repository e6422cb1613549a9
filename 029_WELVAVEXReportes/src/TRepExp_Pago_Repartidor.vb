' Builds the courier payment report from one query that joins delivery runs to couriers. The query
' is filtered by company, an optional courier list and the payment date, and its result is renamed
' and copied into the report's dataset.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_Pago_Repartidor
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' _Query is used as it stands, so it must already exist when this runs; nothing here
        ' creates it.
        With _Query

            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("B", "Repartidor_id"))
            .Selected(New TField("B", "Repartidor_Nombre"))
            .Selected(New TField("A", "Repartidor_Consecutivo"))
            .Selected(New TField("A", "Entrega_Monto"))
            .Selected(New TField("A", "Entrega_Fec_Monto"))

            .From(New TFrom("Exp_Repartidor_Entrega", "A", True))
            .From(New TFrom("Exp_Repartidor", "B", True))

            ' A and B are joined on company, call center and courier. No call center filter
            ' follows, so runs from every call center of the company are returned.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))
            .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TField("B", "Repartidor_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' "0" leaves all couriers in; any other value becomes an In set on A's courier.
            If (_Param.Repartidores <> "0") Then
                .Where(New TField("A", "Repartidor_id"), OperadoresFiltros.En, New TConjunto(_Param.Repartidores))
            End If

            ' Filters on Entrega_Fec_Monto, the payment date, as a yyyyMMdd string. Both bounds
            ' therefore cover whole days, and the parameters must use that format.
            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Monto"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Entrega_Fec_Monto"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If IsNothing(Dt) Then
            Exit Sub
        End If

        ' Set before copying, because the copy made in GenerarEncabezado takes its name from Dt.
        Dt.TableName = "Exp_Pago_Repartidor"
        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt_Cliente As New DataTable("Exp_Pago_Repartidor")
        _Dt_Cliente = Dt.Copy

        Return _Dt_Cliente

    End Function

End Class
