' Produces the customer dispatch report from the stored procedure Rep_Inv_DespClientes rather than
' a built query. Generar_Query clears the inherited _Query and _Union and registers six input
' parameters from _Param: company, CEDI, the date range, and the minimum and maximum values.
' LlenarDataSet adds a result that is not Nothing to _Datos under the name "Desp_PedXClientes".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TRep_Inv_DespClientes
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_DespClientes"
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.CEDI), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Valor_Minimo), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Valor_Maximo), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "Desp_PedXClientes"
            _Datos.Tables.Add(Dt)

        End If
    End Sub


End Class
