' Runs the stored procedure Rep_Inv_PedidoEspecial_Prov with company, provider set and date range,
' after clearing _Query and _Union. The result is stored in _Datos as PedidosEspXProv.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_PedidosEspXProveedor
    Inherits TReporteBase


    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        _Union = Nothing

        _Store_Procedure.ResultData = True
        Dim _SP As New TStoreProcedure(_Transaccion.Conexion)

        _Store_Procedure.SpName = "Rep_Inv_PedidoEspecial_Prov"
        '1) Connection
        '2) Empresa
        '3) Conjunto Proveedores
        '4) Fecha Inicio
        '5) Fecha Fin
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Proveedores), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A Nothing result adds no table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "PedidosEspXProv"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
