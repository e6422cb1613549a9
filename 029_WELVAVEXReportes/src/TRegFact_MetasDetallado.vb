Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The goals report per branch in its detailed form (part 015 TReport, MetasDetallado): the same
''' procedure as TRepFact_MetasXSucursal, always asked for the detail ("D").
''' </summary>
Public Class TRegFact_MetasDetallado
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing
        With _Store_Procedure
            .ResultData = True
            .SpName = "Rep_Fact_Metas_X_Sucursal"
            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)                      '@Emp_Id int
            .Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)          '@Suc_Filtro VARCHAR(MAX)
            .Param(New TValue(_Param.Periodo), TTipoParamSP.Input)                      '@Periodo int
            .Param(New TValue("D"), TTipoParamSP.Input)                                 '@TipoR VARCHAR(1)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dim tabla As DataTable = Dt.Copy
            tabla.TableName = "MetasDetallado"
            _Datos.Tables.Add(tabla)
        End If
    End Sub

End Class
