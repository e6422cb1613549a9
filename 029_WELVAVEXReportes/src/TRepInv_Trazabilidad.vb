' Produces the traceability report by calling the stored procedure Rep_Trazabilidad instead of a
' built query. Generar_Query clears the inherited _Query and _Union, then sets the procedure name
' and its six input parameters from _Param. LlenarDataSet names the returned table "Trazabilidad"
' and adds it to _Datos, skipping a Nothing table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_Trazabilidad
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Trazabilidad"
        ' Parameters are added in this sequence. The branch and document-type sets are passed as
        ' TConjuntoString, where the query-based reports use TConjunto.
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_Param.TiposDocumentosAConta), TTipoParamSP.Input)
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.AsociadoAConta), TTipoParamSP.Input)


    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "Trazabilidad"
            _Datos.Tables.Add(Dt)

        End If
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Encabezado As New DataTable("Trazabilidad")
        Encabezado = Dt.Copy
        Encabezado.Columns.Add("Titulo")

        Return Encabezado

    End Function

End Class
