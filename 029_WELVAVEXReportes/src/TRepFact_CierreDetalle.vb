''' <summary>
''' Builds the detailed cash-closing documents report by running the stored procedure
''' Rep_Caja_Cierre_Detallado_Documentos instead of a built query. Generar_Query clears _Query and
''' _Union and loads the procedure's parameters. LlenarDataSet then stores the returned rows in the
''' report DataSet as a table named Documentos.
''' </summary>
Public Class TRepFact_CierreDetalle
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        _Union = New WELVAVEX.AccesoDatos.TUnion(Transaccion.Conexion)
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Caja_Cierre_Detallado_Documentos"
        ' Parameters are positional: company, branch set, start date, then end date.
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_Param.Sucursales))
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin))
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            ' The name is set before copying so the copy added below carries it.
            Dt.TableName = "Documentos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtTabla As New Data.DataTable("Documentos")

        dtTabla = Dt.Copy

        Return dtTabla
    End Function

End Class
