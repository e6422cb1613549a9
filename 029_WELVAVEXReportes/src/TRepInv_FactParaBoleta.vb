Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_FactParaBoleta
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub


    Protected Overrides Sub Generar_Query()

        With _Query
            ' Estado shows GENERADA when Factura_Estado is GE. The PENDIENTE value passed to the
            ' constructor covers every other state.
            Dim Estado As New TCase(New TField("A", "Factura_Estado"), New TValue("PENDIENTE"), "Estado")
            Estado.AddWhen(New TValue("GE"), New TValue("GENERADA"))

            ' Joins Suc_Id and name with a dash. For example, branch 3 named Centro gives
            ' "3-Centro".
            .Selected(New TConcat(New TConvertToString(New TField("S", "Suc_Id")), New TField("S", "Suc_Nombre"), "Sucursal", "-"))
            ' The nested concat gives "Ped-<Pedido_Id>-<SubPedido_Id>". For example, order 15,
            ' sub-order 2 gives "Ped-15-2".
            .Selected(New TConcat(New TConcat(New TValue("Ped"), New TConvertToString(New TField("A", "Pedido_Id")), "", "-"), New TConvertToString(New TField("A", "SubPedido_Id")), "Pedido", "-"))
            .Selected(New TConcat(New TValue("Fact"), New TConvertToString(New TField("A", "Factura_Id")), "Factura", "-"))
            .Selected(New TConcat(New TValue("Orden"), New TConvertToString(New TField("A", "Orden_Id")), "Orden", "-"))
            .Selected(Estado)
            .Selected(New TField("A", "Factura_Fecha", "Fecha"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Boleta_Local_Factura_CEDI", "A", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Branch 0 is left out of this report.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            ' Both days are inclusive: Factura_Fecha is compared as a date, from midnight of
            ' Fecha_Inicio to before midnight of the day after Fecha_Fin, whatever time they carry.
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))

            .OrdenBy("S", "Suc_Id")

        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_Para_Boleta"
            _Datos.Tables.Add(Dt)

        End If
    End Sub
End Class
