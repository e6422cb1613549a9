' Overrides Generar to run the stored procedure Precio_Politica_Reporte with company,
' Valor_Minimo, branch and article parameters, then adds a copy of its result table to _Datos. On
' a failed run or an exception it records the message, stores the procedure SQL and error text in
' _SQL and _Msg_error, and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Public Class TRepPre_ArticuloXPolitica
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Clearing first stops a repeated Generar from keeping the previous table or appending a
        ' second set of parameters to the procedure.
        _Datos.Tables.Clear()
        _Store_Procedure.Clear()

        _Store_Procedure.SpName = "Precio_Politica_Reporte"
        _Store_Procedure.ResultData = True
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Valor_Minimo), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Sucursal), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Articulos), TTipoParamSP.Input)

    End Sub


    Public Overrides Function Generar() As Boolean
        Try
            Generar_Query()
            If _Store_Procedure.Execute() Then
                LlenarDataSet(_Store_Procedure.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")
                _SQL = _Store_Procedure.SQL
                _Msg_error = _Store_Procedure.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Generar")
            _SQL = _Store_Procedure.SQL
            _Msg_error = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtReporte As New DataTable("DiferenciaPrecioArticulo")
        ' Copy detaches the result from any DataSet, so it can be added to _Datos.
        DtReporte = Dt.Copy()
        Return DtReporte
    End Function

End Class
