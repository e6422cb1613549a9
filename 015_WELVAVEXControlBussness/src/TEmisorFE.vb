' Handles create, update, delete, single lookup and filtered listing of issuer records by building
' a FacturacionElectronica.TEmisor_FE over two connections: the electronic-invoicing transaction
' created here and the base class's _Transaccion. Every public method makes a new TEmisor_FE,
' performs one call on it, and closes both connections in its Finally block, so no open connection
' is kept between calls. Write methods report their outcome as a string, while read methods return
' records and rethrow exceptions.
Imports WELVAVEX.AccesoDatos

Public Class TEmisorFE
    Inherits TControlBusiness
    ''' <summary>
    ''' Second transaction, built in the constructor; its connection is always the first argument to
    ''' TEmisor_FE, and the base class's _Transaccion supplies the second.
    ''' </summary>
    Protected _Transaccion_FE As TTransaction
    Public Sub New()
        MyBase.New(GalvoVel.LDCOM)
        ' Created after MyBase.New, so both transactions exist before any method runs.
        _Transaccion_FE = New TTransaction(GalvoVel.FacturacionElectronica.ToString, "")
    End Sub
    ''' <summary>
    ''' On success returns "ID:" followed by the new key, so "ID:42" means IdEmisor 42. Otherwise it
    ''' returns the error text from TEmisor_FE or from the exception, which callers tell apart by
    ''' the prefix.
    ''' </summary>
    Public Function Emisor_Insert(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegEmisor) As String
        Dim rsp As String = ""
        Try
            Dim mDat = New FacturacionElectronica.TEmisor_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion) With {.Col = pDatos}
            If Not mDat.Insert Then
                rsp = mDat.MSG_Error
            Else
                ' IdEmisor is read from mDat.Col after Insert, taking whatever value Insert left
                ' there.
                rsp = "ID:" & mDat.Col.IdEmisor
            End If
        Catch ex As Exception
            rsp = ex.Message
        Finally
            ' Runs whether the call succeeded, failed or threw, so each call leaves both
            ' connections closed.
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
        Return rsp
    End Function
    ''' <summary>
    ''' An empty string means success; any other text is the failure message.
    ''' </summary>
    Public Function Emisor_Modify(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegEmisor) As String
        Dim rsp As String = ""
        Try
            Dim mDat = New FacturacionElectronica.TEmisor_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion) With {.Col = pDatos}
            If Not mDat.Modify() Then
                rsp = mDat.MSG_Error
            End If
        Catch ex As Exception
            rsp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
        Return rsp
    End Function
    Public Function Emisor_Remove(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegEmisor) As String
        Dim rsp As String = ""
        Try
            Dim mDat = New FacturacionElectronica.TEmisor_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion) With {.Col = pDatos}
            If Not mDat.Remove() Then
                rsp = mDat.MSG_Error
            End If
        Catch ex As Exception
            rsp = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
        Return rsp
    End Function
    ''' <summary>
    ''' Returns Nothing when ValidarConexion rejects pConexion or ListKey reports no match;
    ''' exceptions propagate after both connections are closed.
    ''' </summary>
    Public Function Emisor_ListKey(ByVal pConexion As String, ByVal pId As Long) As AccesoTablas.TRegEmisor
        Dim rsp As AccesoTablas.TRegEmisor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mDat = New FacturacionElectronica.TEmisor_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion)
                ' The key is set on the entity's own Col, and rsp takes that same Col object when
                ' ListKey succeeds.
                mDat.Col.IdEmisor = pId
                If mDat.ListKey Then
                    rsp = mDat.Col
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
        Return rsp
    End Function
    ''' <summary>
    ''' Returns whatever Lista yields for the filter; exceptions are rethrown with their original
    ''' stack.
    ''' </summary>
    Public Function Emisor_Lista(ByVal pConexion As String, ByVal pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegEmisor)
        Dim rsp As List(Of AccesoTablas.TRegEmisor) = Nothing
        Try
            Dim mDat = New FacturacionElectronica.TEmisor_FE(_Transaccion_FE.Conexion, _Transaccion.Conexion)
            rsp = mDat.Lista(pParam)
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FE.Conexion.Close()
        End Try
        Return rsp
    End Function
End Class
