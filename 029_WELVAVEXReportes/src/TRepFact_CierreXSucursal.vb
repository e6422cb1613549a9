' Produces the closing report by branch through the same stored procedure as the cashier report,
' passing "SUC" as the last argument. Generar_Query clears earlier tables and parameters before
' new ones are added. Generar then executes the procedure and stores the result as table CIERRES.
' On any failure it saves the SQL and the message and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_CierreXSucursal
    Inherits TReporteBase

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Querys"

    Protected Overrides Sub Generar_Query()

        _Datos.Tables.Clear()
        _Store_Procedure.Clear()

        ' The values go to the procedure in the order of the Param calls, with no names.
        _Store_Procedure.SpName = "Rep_Caja_Cierre_x_Cierre"
        _Store_Procedure.ResultData = True


        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        ' "SUC" selects the branch view of the same procedure.
        _Store_Procedure.Param(New TValue("SUC"), TTipoParamSP.Input)

    End Sub
#End Region

#Region " Generar SP"
    Public Overrides Function Generar() As Boolean
        Try

            Generar_Query()

            If _Store_Procedure.Execute Then
                LlenarDataSet(_Store_Procedure.Data)
                Return True
            Else
                Mensajes.Metodos.Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")
                _SQL = _Store_Procedure.SQL
                _Msg_error = _Store_Procedure.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Mensajes.Metodos.Save_Msg(Me, ex.Message, "Generar")
            ' Unlike the cashier report, the catch path here also stores the procedure's SQL.
            _SQL = _Store_Procedure.SQL
            _Msg_error = ex.Message
            Return False

        End Try

    End Function
#End Region

#Region " LlenarDataSet "
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' A Nothing result leaves _Datos empty but Generar still returns True.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
#End Region

#Region " Funciones Privadas "

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DTReporte As New DataTable

        ' The source and the copy both end up named CIERRES.
        Dt.TableName = "CIERRES"

        DTReporte = Dt.Copy
        DTReporte.TableName = "CIERRES"

        Return DTReporte

    End Function
#End Region

End Class
