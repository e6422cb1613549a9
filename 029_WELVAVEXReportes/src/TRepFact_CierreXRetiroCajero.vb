' Lists cash-register withdrawals that belong to closed closures and adds the result to the report
' data set. Each row carries branch, register, user, closure and withdrawal identifiers, the
' withdrawal and closure dates, and summed amounts per withdrawal type. Generar_Query builds the
' inherited _Query from _Param, and LlenarDataSet then adds a copy of the returned table, named
' "CIERRES", to _Datos. The ordering runs down to closure and withdrawal, so each withdrawal
' follows its register and user.
#Region "Namespace"
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#End Region

Public Class TRepFact_CierreXRetiroCajero
    Inherits TReporteBase

#Region "Variables Locales"
    ''' <summary>
    ''' Visual Basic runs field initializers after MyBase.New returns, so _Transaccion.Conexion is
    ''' read only once the base constructor has finished.
    ''' </summary>
    Dim _TQueryDetalle As New TQuery(_Transaccion.Conexion)
    Dim _Tipo As Integer
#End Region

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
            ' Unlike the register-level report, user, closure and withdrawal identifiers and both
            ' dates are selected beside the summed amounts.
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("R", "Cierre_Id", "Cierre_Id"))
            .Selected(New TField("R", "Retiro_id", "Retiro_id"))
            .Selected(New TField("R", "Retiro_Fecha", "Retiro_Fecha"))
            .Selected(New TField("CI", "Cierre_Fecha_Cierre", "Cierre_Fecha_Cierre"))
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
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Caja_Cierre_Retiro", "R", True))
            .From(New TFrom("Caja_Cierre", "CI", True))
            '----------------------------------------------
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The upper bound is one day past Fecha_Fin with a strict less-than. For a Fecha_Fin
            ' of 31 March the bound is 1 April, so withdrawals dated 31 March still pass and those
            ' dated 1 April do not.
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), WELVAVEX.AccesoDatos.FormatoFechas.yyyyMMdd), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            '-----------------------------------------------------
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            '-----------------------------------------------------
            .Where(New TField("R", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("R", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("R", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            '-----------------------------------------------------
            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.Igual, New TField("R", "Suc_Id"))
            .Where(New TField("CI", "Caja_Id"), OperadoresFiltros.Igual, New TField("R", "Caja_Id"))
            .Where(New TField("CI", "Cierre_Id"), OperadoresFiltros.Igual, New TField("R", "Cierre_Id"))
            ' Only withdrawals whose closure state is "CLOSE" are listed.
            .Where(New TField("CI", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

            .OrdenBy("S", "Suc_Nombre")
            ' Registers are sorted by Caja_Id here, not by name as in the register-level report.
            .OrdenBy("C", "Caja_Id")
            .OrdenBy("U", "Usuario_Id")
            .OrdenBy("R", "Cierre_Id")
            .OrdenBy("R", "Retiro_Id")
        End With
    End Sub
#End Region

#Region "Generación del dataset"
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        ' A Nothing Dt adds no table, so _Datos then lacks "CIERRES".
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' The returned copy is named "CIERRES" because Dt is renamed before Copy, which takes the name
    ''' along with schema and rows. The caller's Dt keeps the new name as well, and only the copy
    ''' goes into _Datos, since a DataTable can belong to a single DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Tabla As New DataTable("CIERRES")
        Dt.TableName = "CIERRES"
        Tabla = Dt.Copy
        Return Tabla
    End Function
#End Region

End Class
