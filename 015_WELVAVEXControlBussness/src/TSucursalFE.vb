' Offers insert, modify, remove, single-key lookup and filtered listing of TRegSucursalFE records,
' handing each to FacturacionElectronica.TSucursal_FE. Each call opens a fresh TTransaction on
' bdFacturacionElectronica and passes its connection, with the inherited _Transaccion connection,
' to TSucursal_FE. The Finally block closes both connections. The write methods report their
' outcome as a string: error text, an exception message, or an ID. The read methods return Nothing
' on any failure instead of throwing.
Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Public Class TSucursalFE
    Inherits TControlBusiness

    Public Sub New()
        MyBase.New(AccesoDatos.GalvoVel.bdSistema)
    End Sub

#Region " Sucursal_FE "

    Public Function Sucursal_Insert(pConexion As String, pDatos As TRegSucursalFE) As String
        Dim Result = ""
        Dim trans As AccesoDatos.TTransaction = Nothing

        Try
            ' Returning here still runs Finally, which closes _Transaccion.Conexion even though
            ' trans was never created.
            If Not ValidarConexion(pConexion) Then Return "Conexion invalid!"
            trans = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")
            Dim SucursalFE = New FacturacionElectronica.TSucursal_FE(trans.Conexion, Me._Transaccion.Conexion)
            SucursalFE.Col() = pDatos
            If Not SucursalFE.Insert() Then
                Result = SucursalFE.MSG_Error
            Else
                ' On success the caller gets a prefixed key: a record whose Id is 15 yields
                ' "ID:15". Failures return raw message text, so only the prefix tells the two
                ' apart.
                Result = "ID:" & SucursalFE.Col.Id()
            End If


        Catch Ex As Exception
            Result = Ex.Message
        Finally
            ' trans is still Nothing when validation failed or the TTransaction constructor threw,
            ' and only then is its close skipped.
            If trans IsNot Nothing Then trans.Conexion.Close()
            Me._Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    Public Function Sucursal_Modify(pConexion As String, pDatos As TRegSucursalFE) As String
        Dim Result = ""
        Dim trans As AccesoDatos.TTransaction = Nothing

        Try
            If Not ValidarConexion(pConexion) Then Return "Conexion invalid!"
            trans = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")
            Dim SucursalFE = New FacturacionElectronica.TSucursal_FE(trans.Conexion, Me._Transaccion.Conexion)
            SucursalFE.Col() = pDatos

            ' Success is signalled by an empty string. Only a failed Modify, an invalid connection
            ' or an exception puts text in Result.
            If Not SucursalFE.Modify() Then
                Result = SucursalFE.MSG_Error
            End If



        Catch Ex As Exception
            Result = Ex.Message
        Finally
            If trans IsNot Nothing Then trans.Conexion.Close()
            Me._Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    Public Function Sucursal_Remove(pConexion As String, pDatos As TRegSucursalFE) As String
        Dim Result = ""
        Dim trans As AccesoDatos.TTransaction = Nothing

        Try
            If Not ValidarConexion(pConexion) Then Return "Conexion invalid!"
            trans = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")
            Dim SucursalFE = New FacturacionElectronica.TSucursal_FE(trans.Conexion, Me._Transaccion.Conexion)
            SucursalFE.Col() = pDatos

            ' Same contract as Sucursal_Modify: an empty string means Remove succeeded.
            If Not SucursalFE.Remove() Then
                Result = SucursalFE.MSG_Error
            End If



        Catch Ex As Exception
            Result = Ex.Message
        Finally
            If trans IsNot Nothing Then trans.Conexion.Close()
            Me._Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    Public Function Sucursal_ListKey(pConexion As String, pId As Integer) As TRegSucursalFE
        Dim Result As TRegSucursalFE = Nothing
        Dim trans As AccesoDatos.TTransaction = Nothing

        Try

            If ValidarConexion(pConexion) Then
                trans = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")
                Dim Col = New FacturacionElectronica.TSucursal_FE(trans.Conexion, Me._Transaccion.Conexion)
                ' Only the Id is set before ListKey. When ListKey returns True, Col holds the
                ' matching record; a miss leaves Result as Nothing.
                Col.Col.Id = pId
                If Col.ListKey() Then
                    Result = Col.Col
                End If
            End If

        Catch ex As Exception
            ' Exceptions are swallowed, so a caller cannot tell a failed lookup from an Id that
            ' does not exist.
            Result = Nothing
        Finally
            If trans IsNot Nothing Then trans.Conexion.Close()
            Me._Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    Public Function Sucursal_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalFE)
        Dim aReturn As List(Of TRegSucursalFE) = Nothing
        Dim trans As AccesoDatos.TTransaction = Nothing

        Try
            ' The list is built in a single expression on a new TSucursal_FE. Any exception turns
            ' the result into Nothing rather than an empty list.
            trans = New AccesoDatos.TTransaction(AccesoDatos.GalvoVel.bdFacturacionElectronica.ToString(), "")
            aReturn = (New FacturacionElectronica.TSucursal_FE(trans.Conexion, Me._Transaccion.Conexion)).Lista(pParam)
        Catch Ex As Exception
            aReturn = Nothing
        Finally
            If trans IsNot Nothing Then trans.Conexion.Close()
            Me._Transaccion.Conexion.Close()
        End Try

        Return aReturn
    End Function

#End Region

End Class
