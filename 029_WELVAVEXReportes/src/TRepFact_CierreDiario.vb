''' <summary>
''' Builds a cash-closing report for a single start date from two stored procedures.
''' Rep_Cierre_Caja_Diario_2 runs through the inherited _Store_Procedure, and
''' Rep_Cierre_Caja_Diario_Totales runs through _Store_Procedure1, which is built on the same
''' connection. Both get the same company, branch set and start date. LlenarDataSet routes each
''' returned table by its name.
''' </summary>
Public Class TRepFact_CierreDiario
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReports2")
        _Union = New WELVAVEX.AccesoDatos.TUnion(Transaccion.Conexion)
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing
        ' A new object is created on each Generar_Query call instead of reusing an earlier one.
        _Store_Procedure1 = New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Cierre_Caja_Diario_2"
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_Param.Sucursales))
        _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))

        _Store_Procedure1.ResultData = True
        _Store_Procedure1.SpName = "Rep_Cierre_Caja_Diario_Totales"
        _Store_Procedure1.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
        _Store_Procedure1.Param(New WELVAVEX.AccesoDatos.TConjuntoString(_Param.Sucursales))
        _Store_Procedure1.Param(New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            ' Only a table named exactly SP1 becomes Caja_Cierre_Diario_Total, and any other
            ' non-null table becomes Caja_Cierre_Diario. If two tables map to the same name,
            ' DataSet.Tables.Add throws a duplicate-name error.
            If Dt.TableName = "SP1" Then
                _Datos.Tables.Add(GenerarEncabezado(Dt, "Caja_Cierre_Diario_Total"))
            Else
                _Datos.Tables.Add(GenerarEncabezado(Dt, "Caja_Cierre_Diario"))
            End If

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable, ByVal pTabla_Nombre As String) As DataTable
        Dim dtTabla As New Data.DataTable(pTabla_Nombre)
        ' Renaming the incoming table before Copy makes the copy carry the target name. The
        ' caller's table is renamed as well.
        Dt.TableName = pTabla_Nombre
        dtTabla = Dt.Copy
        Return dtTabla
    End Function

End Class
