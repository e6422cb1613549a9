' Defines the Pedido report, which builds no query of its own and only stores a copy of the table
' it receives in _Datos under the name Pedido.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos.TQuery
Imports System.Data

Public Class TRepExp_Pedido
    Inherits TReporteBase
#Region "Constructor"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Query"
    Protected Overrides Sub Generar_Query()
        'Not Necessary
    End Sub
#End Region

#Region "DataSet"
    ''' <summary>
    ''' Only a table that is not Nothing is renamed and copied, so a Nothing result leaves _Datos
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Pedido"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("Pedido")
        Resultado = Dt.Copy
        Return Resultado
    End Function

#End Region

End Class
