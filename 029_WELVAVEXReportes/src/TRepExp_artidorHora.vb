' Fetches the report from the Rep_Exp_Repartidor_Hora stored procedure, then adds a renamed copy
' of the returned table to the report's dataset.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_artidorHora
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' The built query forms are cleared, leaving the stored procedure as the only definition
        ' set.
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Exp_Repartidor_Hora"
        ' The inputs carry no names, so the order (company, call center, start date, end date)
        ' must match the procedure's parameters.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.CallCenter), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If IsNothing(Dt) Then
            Exit Sub
        End If

        ' Set before copying, because the copy returned by GenerarEncabezado takes its name from
        ' Dt.
        Dt.TableName = "artidorHora"
        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt_Cliente As New DataTable("artidorHora")
        _Dt_Cliente = Dt.Copy

        Return _Dt_Cliente

    End Function


End Class
