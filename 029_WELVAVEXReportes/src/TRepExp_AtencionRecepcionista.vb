' Runs the report through a stored procedure instead of a built query. It then places a renamed
' copy of the returned table in the report's dataset.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_AtencionRecepcionista
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Both built query forms are cleared, so the stored procedure is the only definition this
        ' report sets.
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Exp_Atencion_Recepcionista"
        ' Values are added without names, so this order (company, call center, start date, end
        ' date) must match the procedure's parameters.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.CallCenter), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If IsNothing(Dt) Then
            Exit Sub
        End If

        ' The name is set before copying because GenerarEncabezado returns Dt.Copy, which keeps
        ' Dt's name.
        Dt.TableName = "Rep_Exp_Atencion_Recepcionista"
        _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt_Cliente As New DataTable("Rep_Exp_Atencion_Recepcionista")
        _Dt_Cliente = Dt.Copy

        Return _Dt_Cliente

    End Function

End Class
