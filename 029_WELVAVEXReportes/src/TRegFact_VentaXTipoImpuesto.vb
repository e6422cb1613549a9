''' <summary>
''' Runs Rep_VentasXTipoImpuesto with company, branch and tax sets, a date range and
''' _Param.Excentos, storing its result in _Datos as AsientosResumen. _Query, _Union, the _Datos
''' tables and _Store_Procedure are cleared first.
''' </summary>
Public Class TRegFact_VentaXTipoImpuesto
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        Mybase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' The upper date sent is the day after Fecha_Fin; a Fecha_Fin of the 31st goes out as the
        ' 1st of the next month.
        Dim FechaHasta As Date = _Param.Fecha_Fin.AddDays(1)
        _Query = Nothing
        _Union = Nothing
        _Datos.Tables.Clear()
        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Rep_VentasXTipoImpuesto"
        _Store_Procedure.ResultData = True

        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Empresa))
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Sucursales))
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Impuestos))
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Fecha_Inicio))
        _Store_Procedure.Param(New AccesoDatos.TValue(FechaHasta))
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Excentos))
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "AsientosResumen"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
