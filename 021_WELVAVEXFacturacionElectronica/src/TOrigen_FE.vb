' Reads every row of the Origen table, ordered by IdOrigen, and turns each row into a TRegOrigen
' record holding its IdOrigen and Descripcion. A query failure is raised as an exception, logged
' through Metodos.Save_Msg and kept in MSG_Error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TOrigen_FE
    Private _Cols As TRegOrigen
    Protected _Data As DataSet
    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Protected _Emp_id, _Suc_id, _Caja_id, _Bodega_id As Int32
    Private _TransaccionLDCOM As TTransaction
    Private _NumFactura As Long = 0

    Public Sub New(pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        Me._Data = New DataSet
        Me._Conexion = pConexion
        Me._TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        Me._Cols = New TRegOrigen
        Me._MsgError = ""
    End Sub

    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    Public Property Col As TRegOrigen
        Get
            Return Me._Cols
        End Get
        Set(value As TRegOrigen)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The Param argument is not used: the query has no Where clause, so the list always holds
    ''' every Origen row.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegOrigen)
        Try
            Dim zQry = New TQuery(Me._Conexion)
            zQry.Selected(New TField("A", "IdOrigen"))
            zQry.Selected(New TField("A", "Descripcion"))
            zQry.From(New TFrom("Origen", "A", True))
            zQry.OrdenBy(New TField("A", "IdOrigen"), TipoOrden.Ascendente)
            If zQry.Open Then
                Return (From DataRow In zQry.Data.Rows
                       Select New TRegOrigen With {.Id = DataRow("IdOrigen"),
                       .Descripcion = DataRow("Descripcion")}).ToList()
            Else
                Throw New Exception(zQry.MSG_Error)
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Nothing stands for a failure and an empty list for a table with no rows, so callers
            ' should check for Nothing and then read MSG_Error.
            Return Nothing
        End Try
    End Function
End Class
