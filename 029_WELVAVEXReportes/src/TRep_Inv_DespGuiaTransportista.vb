' Runs a stored procedure for carrier transport guides and stores its result table. Generar_Query
' clears _Query and _Union and passes company, branch set, guide state, date range and truck as
' input parameters. LlenarDataSet then renames the returned table and adds it to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Inv_DespGuiaTransportista
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Reporte")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        With _Store_Procedure
            .ResultData = True
            .SpName = "Rep_Inv_Desp_Guia_Transportista"
            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
            .Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
            .Param(New TValue(_Param.EstadoGuiaTransportista), TTipoParamSP.Input)
            .Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
            ' The end date goes one day later, so an end of day 10 is sent as day 11.
            .Param(New TValue(_Param.Fecha_Fin.AddDays(1)), TTipoParamSP.Input)
            .Param(New TValue(_Param.Camion), TTipoParamSP.Input)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A missing table leaves _Datos unchanged rather than adding an empty entry.
        If IsNothing(Dt) Then Exit Sub

        Dt.TableName = "Dt_Reporte"

        _Datos.Tables.Add(Dt)
    End Sub


End Class
