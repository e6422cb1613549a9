' Produces the closing report by cashier by calling the stored procedure Rep_Caja_Cierre_x_Cierre
' rather than building a query. Generar first calls Generar_Query, which clears the previous
' tables and parameters and loads new ones. It then executes the procedure and passes the returned
' table to LlenarDataSet, which stores it in _Datos under the name CIERRES. A failure records the
' error message and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_CierreXCajero
    Inherits TReporteBase

#Region " Declaraciones "

    Private _TQueryDetalle As New TQuery(_Transaccion.Conexion)
    Private _Tipo As Integer

#End Region

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Querys"

    Protected Overrides Sub Generar_Query()

        _Datos.Tables.Clear()
        _Store_Procedure.Clear()

        ' Param calls pass no names, so the order of the five calls below is the order in which
        ' the values reach the procedure.
        _Store_Procedure.SpName = "Rep_Caja_Cierre_x_Cierre"
        _Store_Procedure.ResultData = True


        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
        ' "CAJERO" is the only argument that differs from TRepFact_CierreXSucursal, which sends
        ' "SUC" to the same procedure.
        _Store_Procedure.Param(New TValue("CAJERO"), TTipoParamSP.Input)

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
            _Msg_error = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region " LlenarDataSet "
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' A Nothing result adds no table, so _Datos stays empty from the clear in Generar_Query,
        ' yet Generar still returns True.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
#End Region

#Region " Funciones Privadas "

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DTReporte As New DataTable("CIERRES")

        ' Copy keeps the table name, so the table added to _Datos is named CIERRES.
        Dt.TableName = "CIERRES"

        DTReporte = Dt.Copy

        Return DTReporte

    End Function
#End Region

End Class
