' Produces a price policy report from a stored procedure instead of the query builder, overriding
' Generar to run it and to record the error text and SQL on failure. Generar_Query resets the
' dataset and procedure and loads the parameters, Execute runs the procedure, and LlenarDataSet
' adds a copy of the returned table.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepPre_PoliticaPrecio
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        ' Clearing _Datos first means a repeated Generar does not keep tables from the previous
        ' run.
        _Datos.Tables.Clear()
        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Precio_Politica_Reporte"
        _Store_Procedure.ResultData = True
        ' The four inputs are added unnamed, in this order: company, minimum value, branch,
        ' articles.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Valor_Minimo), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Sucursal), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Articulos), TTipoParamSP.Input)
    End Sub
    Public Overrides Function Generar() As Boolean
        Try
            Generar_Query()
            If _Store_Procedure.Execute Then
                LlenarDataSet(_Store_Procedure.Data)
                Return True
            Else
                ' On a failed execution the procedure's own error text and SQL are kept in
                ' _Msg_error and _SQL for the caller.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")
                _SQL = _Store_Procedure.SQL
                _Msg_error = _Store_Procedure.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Generar")
            _SQL = _Store_Procedure.SQL
            _Msg_error = ex.Message
            Return False

        End Try
    End Function
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim wDt As New Data.DataTable("DiferenciaPrecioArticulo")
        wDt = Dt.Copy
        Return wDt
    End Function
End Class
