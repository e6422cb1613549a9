' Runs the seller commission report through the stored procedure Rep_Fact_Comision_Vendedor
' instead of a built query. It passes company, branches, sellers, date range and the Detallado
' flag, and adds a copy of the returned table to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepCom_Comision_X_Vendedor
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
        _Union = New TUnion(Transaccion.Conexion)
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Clearing both leaves the stored procedure as the only data source this method sets up.
        _Query = Nothing
        _Union = Nothing


        'configurar llamada al procedimiento almacenado
        _Store_Procedure.ResultData = True

        _Store_Procedure.SpName = "Rep_Fact_Comision_Vendedor"
        ' Parameters go by position, so this order must match the procedure's. The dates and
        ' Detallado reach it as text via CStr.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Vendedores), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(CStr(_Param.Fecha_Inicio)), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(CStr(_Param.Fecha_Fin)), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(CStr(_Param.Detallado)), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            ' Copy keeps this name, so the added table is "Com_Comision_X_Vendedor", not the name
            ' given when the new table is created in GenerarEncabezado.
            Dt.TableName = "Com_Comision_X_Vendedor"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub


    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim NuevoDt As New DataTable("Comisiones_Vendedor")

        NuevoDt = Dt.Copy()


        Return NuevoDt
    End Function

End Class
