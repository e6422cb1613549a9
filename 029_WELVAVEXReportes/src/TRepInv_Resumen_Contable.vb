' Runs the stored procedure Rep_Resumen_Contable with five parameters added in sequence: the
' company, a single branch, the client types, the start date and the user. The table it receives
' is stored in _Datos as ResumenContable. Unlike the other reports, it takes only Fecha_Inicio and
' no end date.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_Resumen_Contable
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Resumen_Contable"
        _Store_Procedure.Param(New TValue(_Param.Empresa))
        _Store_Procedure.Param(New TValue(_Param.Sucursal))
        _Store_Procedure.Param(New TValue(_Param.TiposDeCliente))
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio))
        _Store_Procedure.Param(New TValue(_Param.Usuario))

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "ResumenContable"
            _Datos.Tables.Add(Dt)

        End If
    End Sub

End Class
