' Builds a query that totals cash-register withdrawal amounts from closed register closures, then
' loads its result into the report data set. Generar_Query fills the inherited _Query using the
' company, branch list and date range in _Param. LlenarDataSet takes the resulting table and adds
' a copy named "CIERRES" to _Datos.
#Region "Namespace"
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#End Region

Public Class TRepFact_CierreXRetiroCaja
    Inherits TReporteBase

#Region "Constructor"
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Función para generar el query"
    Protected Overrides Sub Generar_Query()
        With _Query
            '----------------------------------------------
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            ' Each withdrawal amount is wrapped in TSum and aliased back to its own column name,
            ' so the totals keep the Caja_Cierre_Retiro column names.
            .Selected(New TSum(New TField("R", "Retiro_Efectivo"), "Retiro_Efectivo"))
            .Selected(New TSum(New TField("R", "Retiro_MonedaExt"), "Retiro_MonedaExt"))
            .Selected(New TSum(New TField("R", "Retiro_Cheque"), "Retiro_Cheque"))
            .Selected(New TSum(New TField("R", "Retiro_Tarjeta"), "Retiro_Tarjeta"))
            .Selected(New TSum(New TField("R", "Retiro_Monedero"), "Retiro_Monedero"))
            .Selected(New TSum(New TField("R", "Retiro_Cupon"), "Retiro_Cupon"))
            .Selected(New TSum(New TField("R", "Retiro_NotaCredito"), "Retiro_NotaCredito"))
            '----------------------------------------------
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Caja_Cierre_Retiro", "R", True))
            .From(New TFrom("Caja_Cierre", "CI", True))
            '----------------------------------------------
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The withdrawal date is turned into yyyyMMdd text before both comparisons, so the
            ' time of day is dropped and both Fecha_Inicio and Fecha_Fin are inclusive.
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            '-----------------------------------------------------
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            '-----------------------------------------------------
            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("R", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("R", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            '-----------------------------------------------------
            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.Igual, New TField("R", "Suc_Id"))
            .Where(New TField("CI", "Caja_Id"), OperadoresFiltros.Igual, New TField("R", "Caja_Id"))
            .Where(New TField("CI", "Cierre_Id"), OperadoresFiltros.Igual, New TField("R", "Cierre_Id"))
            ' Withdrawals are left out when their closure's Cierre_Estado is anything other than
            ' "CLOSE".
            .Where(New TField("CI", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("C", "Caja_Nombre")
        End With
    End Sub
#End Region

#Region "Generación del dataset"
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        ' When Dt is Nothing no table is added, so _Datos has no "CIERRES" table.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Dt is renamed first so that Copy, which carries the name along with schema and rows, yields
    ''' a table already called "CIERRES". A copy is added because a DataTable can belong to only one
    ''' DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Tabla As New DataTable
        Dt.TableName = "CIERRES"
        Tabla = Dt.Copy
        Tabla.TableName = "CIERRES"
        Return Tabla
    End Function

#End Region

End Class
