' Gets sales by zone from the stored procedure Rep_Fact_Ventas_x_Zona, passing its parameters by
' position. The result table is renamed Ventas_x_Zona and copied into _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXZona
    Inherits TReporteBase


    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        Me._Query = Nothing
        ' Both query builders are cleared, and ResultData asks for the procedure's result set.
        Me._Union = Nothing
        Me._Store_Procedure.ResultData = True
        Me._Store_Procedure.SpName = "Rep_Fact_Ventas_x_Zona"
        Me._Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        Me._Store_Procedure.Param(New TConjuntoString(_Param.Zonas), TTipoParamSP.Input)

        ' When all articles are requested, a single space is sent in place of the article list.
        If _Param.TodosArticulos Then
            Me._Store_Procedure.Param(New TValue(" "), TTipoParamSP.Input)
        Else
            ' Single quotes are doubled before the article list is built.
            Me._Store_Procedure.Param(New TConjuntoString(_Param.Articulos.Replace("'", "''")), TTipoParamSP.Input)
        End If

        Me._Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        Me._Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "Ventas_x_Zona"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim TDest As New Data.DataTable("Ventas_x_Zona")

        TDest = Dt.Copy
        Return TDest
    End Function

End Class
