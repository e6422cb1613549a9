Imports Tablas = WELVAVEX.AccesoDatos

Public Class TRepFact_RetiroDiversificado

    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New Tablas.TField("C", "Emp_Id", "Emp_Id"))
            .Selected(New Tablas.TField("C", "Suc_Id", "Suc_Id"))
            .Selected(New Tablas.TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New Tablas.TField("A", "Retiro_Fecha", "Retiro_Fecha"))
            .Selected(New Tablas.TField("B", "TipoGasto_Id", "TipoGasto_Id"))
            .Selected(New Tablas.TField("B", "TipoGasto_Nombre", "TipoGasto_Nombre"))
            .Selected(New Tablas.TSum(New Tablas.TField("A", "Retiro_Efectivo"), "Retiro_Efectivo"))

            .From(New Tablas.TFrom("Caja_Cierre_Retiro", "A", True))
            .From(New Tablas.TFrom("Tipo_Gasto", "B", True))
            .From(New Tablas.TFrom("Sucursal", "C", True))

            .Where(New Tablas.TField("A", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("B", "Emp_Id"))
            .Where(New Tablas.TField("A", "TipoGasto_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("B", "TipoGasto_Id"))
            .Where(New Tablas.TField("A", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("C", "Emp_id"))
            .Where(New Tablas.TField("A", "Suc_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("C", "Suc_id"))

            .Where(New Tablas.TField("A", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TValue(_Param.Empresa))
            .Where(New Tablas.TField("C", "Suc_Id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.Sucursales))

            .Where(New Tablas.TField("A", "Retiro_Fecha"), Tablas.OperadoresFiltros._Mayor_Igual, New Tablas.TValue(_Param.Fecha_Inicio))
            .Where(New Tablas.TField("A", "Retiro_Fecha"), Tablas.OperadoresFiltros._Menor_Igual, New Tablas.TValue(_Param.Fecha_Fin))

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
