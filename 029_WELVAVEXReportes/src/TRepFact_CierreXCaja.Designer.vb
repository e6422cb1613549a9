Imports AccesoDatos = WELVAVEX.AccesoDatos

Public Class TRepFact_CierreXCaja
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        _Datos.Tables.Clear()

        _Store_Procedure.Clear()
        _Store_Procedure.SpName = "Rep_Caja_Cierre_x_Cierre"
        _Store_Procedure.ResultData = True
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Empresa), AccesoDatos.TTipoParamSP.Input)
        _Store_Procedure.Param(New AccesoDatos.TConjuntoString(_Param.Sucursales), AccesoDatos.TTipoParamSP.Input)
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Fecha_Inicio), AccesoDatos.TTipoParamSP.Input)
        _Store_Procedure.Param(New AccesoDatos.TValue(_Param.Fecha_Fin), AccesoDatos.TTipoParamSP.Input)
        _Store_Procedure.Param(New AccesoDatos.TValue("CAJA"), AccesoDatos.TTipoParamSP.Input)

    End Sub

    Public Overrides Function Generar() As Boolean

        Try

            Generar_Query()

            If _Store_Procedure.Execute Then

                LlenarDataSet(_Store_Procedure.Data)

                Generar = True

            Else

                MENSAJES.Metodos.Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")

                _SQL = _Store_Procedure.SQL
                _Msg_error = _Store_Procedure.MSG_Error

                Generar = False

            End If

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Generar")

            _Msg_error = ex.Message

            Generar = False

        End Try

    End Function

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable

        Dt.TableName = "CIERRES"
        _Ds = Dt.Copy
        _Ds.TableName = "CIERRES"
        Return _Ds

    End Function

End Class
