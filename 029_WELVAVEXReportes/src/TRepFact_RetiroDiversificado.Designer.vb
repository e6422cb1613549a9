Imports AccesoDatos = WELVAVEX.AccesoDatos

Public Class TRepFact_RetiroDiversificado

    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New AccesoDatos.TField("C", "Emp_Id", "Emp_Id"))
            .Selected(New AccesoDatos.TField("C", "Suc_Id", "Suc_Id"))
            .Selected(New AccesoDatos.TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New AccesoDatos.TField("A", "Retiro_Fecha", "Retiro_Fecha"))
            .Selected(New AccesoDatos.TField("B", "TipoGasto_Id", "TipoGasto_Id"))
            .Selected(New AccesoDatos.TField("B", "TipoGasto_Nombre", "TipoGasto_Nombre"))
            .Selected(New AccesoDatos.TSum(New AccesoDatos.TField("A", "Retiro_Efectivo"), "Retiro_Efectivo"))

            .From(New AccesoDatos.TFrom("Caja_Cierre_Retiro", "A", True))
            .From(New AccesoDatos.TFrom("Tipo_Gasto", "B", True))
            .From(New AccesoDatos.TFrom("Sucursal", "C", True))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            .Where(New AccesoDatos.TField("A", "TipoGasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "TipoGasto_Id"))
            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_id"))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_id"))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))
            .Where(New AccesoDatos.TField("C", "Suc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.Sucursales))

            .Where(New AccesoDatos.TField("A", "Retiro_Fecha"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(_Param.Fecha_Inicio))
            .Where(New AccesoDatos.TField("A", "Retiro_Fecha"), AccesoDatos.OperadoresFiltros.MenorOIgual, New AccesoDatos.TValue(_Param.Fecha_Fin))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable

        Dt.TableName = "Retiro_Diversificado"
        _Ds = Dt.Copy
        _Ds.TableName = "Retiro_Diversificado"
        Return _Ds

    End Function

End Class
