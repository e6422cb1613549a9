' Builds a per-user dispatch-performance report from the stored procedure
' Rep_Inv_Desp_Rendimiento_X_User. The parameters are the company, the CEDI, the dates, two fixed
' integers, the minutes per line and the user. LlenarDataSet stores the returned table as
' Rendimiento.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRep_Inv_DespRendUser
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Despacho")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Query and union are cleared so that the stored-procedure call is the only data source
        ' configured.
        _Query = Nothing
        _Union = Nothing
        _Store_Procedure.ResultData = True

        Dim SpRendimiento As New TStoreProcedure(_Transaccion.Conexion)
        _Store_Procedure.SpName = "Rep_Inv_Desp_Rendimiento_X_User"

        '@Empresa bigint, @CEDI TCEDIPK, @Fecha_Inicio DateTime, @Fecha_Fin DateTime, @Horas int, @MINXLINEA Float, @USUARIO bigint
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.CEDI), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        ' These two literal values are sent every time, whatever the report parameters are.
        _Store_Procedure.Param(New TValue(4), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(21), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.MinutosXLinea), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Usuario), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Rendimiento"
            ' The table itself is added, not a copy.
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
