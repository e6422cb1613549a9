' Summarises withdrawals per branch. The query is built directly on _Query and has no subquery. It
' sums seven withdrawal amounts for each branch in the chosen set and counts only withdrawals
' whose closing is in state CLOSE and whose date falls within the inclusive range. LlenarDataSet
' stores the result in _Datos as table CIERRES.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_CierreXRetiroSucursal
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Querys"

    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

            ' Seven amounts are summed. Retiro_FondoCaja is not among them, unlike in the detailed
            ' report.
            .Selected(New TSum(New TField("R", "Retiro_Efectivo"), "Retiro_Efectivo"))
            .Selected(New TSum(New TField("R", "Retiro_MonedaExt"), "Retiro_MonedaExt"))
            .Selected(New TSum(New TField("R", "Retiro_Cheque"), "Retiro_Cheque"))
            .Selected(New TSum(New TField("R", "Retiro_Tarjeta"), "Retiro_Tarjeta"))
            .Selected(New TSum(New TField("R", "Retiro_Monedero"), "Retiro_Monedero"))
            .Selected(New TSum(New TField("R", "Retiro_Cupon"), "Retiro_Cupon"))
            .Selected(New TSum(New TField("R", "Retiro_NotaCredito"), "Retiro_NotaCredito"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja_Cierre_Retiro", "R", True))
            .From(New TFrom("Caja_Cierre", "CI", True))


            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Both date bounds are inclusive on the YYYYMMDD string, using MenorOIgual against
            ' Fecha_Fin itself rather than the next-day bound of the detailed report.
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Withdrawals are tied to the branch only by company and branch, so the withdrawals of
            ' every register in the branch are summed together.
            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("R", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.Igual, New TField("R", "Suc_Id"))
            .Where(New TField("CI", "Caja_Id"), OperadoresFiltros.Igual, New TField("R", "Caja_Id"))
            .Where(New TField("CI", "Cierre_Id"), OperadoresFiltros.Igual, New TField("R", "Cierre_Id"))
            ' Only closings in state CLOSE count.
            .Where(New TField("CI", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With

    End Sub
#End Region

#Region " LlenarDataSet "
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' A Nothing table adds nothing.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
#End Region

#Region " Funciones Privadas "

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DTReporte As New DataTable

        ' The name is set on the source and again on the copy, so the result is CIERRES.
        Dt.TableName = "CIERRES"

        DTReporte = Dt.Copy
        DTReporte.TableName = "CIERRES"

        Return DTReporte

    End Function
#End Region

End Class
