' Builds a monthly performance report per employee from the stored procedure
' Rep_Inv_Desp_RendMesXEmp. The company, CEDI, start and end dates, minutes per line and a set of
' users are passed in that fixed order. LlenarDataSet stores the result as RendMes_X_Emp.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Inv_Desp_RendXMes
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Despacho")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing
        ' ResultData is set so that the procedure's rows come back as a table.
        _Store_Procedure.ResultData = True

        Dim SpRendimiento As New TStoreProcedure(_Transaccion.Conexion)
        _Store_Procedure.SpName = "Rep_Inv_Desp_RendMesXEmp"

        '@Empresa bigint, @CEDI TCEDIPK, @Fecha_Inicio DateTime, @Fecha_Fin DateTime, @MINXLINEA Float, @USUARIO bigint
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.CEDI), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.MinutosXLinea), TTipoParamSP.Input)
        ' TConjuntoString sends the whole user list as one parameter value, unlike the single user
        ' used by the daily report.
        _Store_Procedure.Param(New TConjuntoString(_Param.Usuarios), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When no table comes back, nothing is added.
        If Not IsNothing(Dt) Then
            Dt.TableName = "RendMes_X_Emp"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
