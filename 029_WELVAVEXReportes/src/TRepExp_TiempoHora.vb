' Gets the hourly timing report from the stored procedure Exp_Rep_Tiempos_x_Hora instead of a
' built query. The returned table is stored as "TiempoHora" in the inherited _Datos set.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Int.Parametros

#Region "Tiempo Registro por Hora"
Public Class TRepExp_TiempoHora
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Both query builders are cleared, so only the stored-procedure definition below stays set
        ' for this report.
        _Query = Nothing
        _Union = Nothing

        With _Store_Procedure
            .ResultData = True
            .SpName = "Exp_Rep_Tiempos_x_Hora"
            ' Four input parameters in this order: company, call center, start date, end date.
            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
            .Param(New TValue(_Param.CallCenter), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "TiempoHora"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        GenerarEncabezado = New DataTable("TiempoHora")
        GenerarEncabezado = Dt.Copy
    End Function
End Class
#End Region
