' Runs the stored procedure Rep_Inv_Ventas_Existencias instead of a built query. _Query and _Union
' are cleared, and the procedure receives the company, branch set, category set and date range
' from _Param. LlenarDataSet stores a copy of the returned table in _Datos under the name
' CuadroBasico.
Imports WELVAVEX.Tipos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Comun
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_Ventas_Existencias
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_Ventas_Existencias"
        _Store_Procedure.Param(New TValue(_Param.Empresa))
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales))
        _Store_Procedure.Param(New TConjuntoString(_Param.Categorias))
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio))
        ' Fecha_Fin is passed as given, with no extra day added.
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin))
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Tabla As New DataTable
        _Tabla = Dt.Copy
        ' The rename is applied to the copy, so Dt keeps its own name.
        _Tabla.TableName = "CuadroBasico"
        Return _Tabla
    End Function

End Class
