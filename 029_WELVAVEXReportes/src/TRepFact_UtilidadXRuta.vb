' Runs a stored procedure with company, branch set, route and date range, and stores its result
' table in _Datos as Dt_Reporte. Generar_Query only configures the call, and LlenarDataSet only
' names and adds whatever table it is given, skipping Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_UtilidadXRuta : Inherits TReporteBase
    
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Reporte")
    End Sub

    Protected Overrides Sub Generar_Query()

        _Query = Nothing
        _Union = Nothing

        With _Store_Procedure
            .ResultData = True
            .SpName = "Rep_Fact_Utilidad_x_Ruta"

            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
            .Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
            .Param(New TValue(_Param.Ruta), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
            ' The end date is sent one day later than Fecha_Fin, so the procedure receives the
            ' midnight after the last requested day.
            .Param(New TValue(_Param.Fecha_Fin.AddDays(1)), TTipoParamSP.Input)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Dt_Reporte"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
