' Lists daily card collection figures per branch and card for one company, the chosen branches and
' an inclusive date range, sorted by date. Generar_Query reads Estadistica_Vta_Dia_Tarjeta and
' joins it to Sucursal and Tarjeta through Where equalities. LlenarDataSet adds a copy of the
' result to _Datos under the name CobroTarjetasXSucursal.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepFAct_CobroTarjetas
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("A", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre"))
            .Selected(New TField("A", "Estadistica_Fecha"))
            .Selected(New TField("A", "Estadistica_Venta"))
            .Selected(New TField("A", "Estadistica_Porcentaje"))
            .Selected(New TField("A", "Estadistica_Comision"))
            .Selected(New TField("A", "Estadistica_Monto"))
            ' Only Estadistica_Gasto is given an explicit alias, which matches its own column
            ' name; the other fields are selected without one.
            .Selected(New TField("A", "Estadistica_Gasto", "Estadistica_Gasto"))

            .From(New TFrom("Tarjeta", "T", True))
            .From(New TFrom("Estadistica_Vta_Dia_Tarjeta", "A", True))
            .From(New TFrom("Sucursal", "S", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Dates are compared as YYYYMMdd strings against Fecha_Inicio and Fecha_Fin with both
            ' ends included, so a row dated on the end day is still counted.
            .Where(New TDateTOString(New TField("A", "Estadistica_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Estadistica_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' Tarjeta is matched on Emp_Id as well as Tarjeta_Id, so card names come from the same
            ' company as the statistics row.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("A", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("T", "Tarjeta_Id"))

            .OrdenBy("A", "Estadistica_Fecha")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' If Dt is Nothing, no table is added.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt1 As New DataTable

        ' The name set before Copy and the name set after it are the same, so both Dt and the
        ' added copy end up named CobroTarjetasXSucursal.
        Dt.TableName = "CobroTarjetasXSucursal"

        Dt1 = Dt.Copy
        Dt1.TableName = "CobroTarjetasXSucursal"

        Return Dt1

    End Function

End Class
