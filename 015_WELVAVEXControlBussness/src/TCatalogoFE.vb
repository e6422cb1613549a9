' Lists four catalogue tables, one method each, by passing the caller's filter to the matching
' *_FE data object built on the inherited _Transaccion connection. All four methods share one
' shape: the data object is built on that one connection and its Lista result is returned. The
' connection is closed in Finally after every call, and any error is rethrown unchanged to the
' caller.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.AccesoDatos

Public Class TCatalogoFE

    Inherits TControlBusiness

    Public Sub New()
        MyBase.New(GalvoVel.LDSistemaFE)
    End Sub

#Region "Provincias"


    Public Function Provincia_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegProvincia)
        Dim LResult As List(Of TRegProvincia) = Nothing

        Try
            ' The data object is created per call and gets the shared connection rather than a
            ' connection of its own, which is why the Finally below must close it.
            LResult = New TProvincia_FE(Me._Transaccion.Conexion).Lista(pParam)
        Catch ex As Exception
            Throw
        Finally
            ' Because this is in Finally, the connection is closed both after a successful read
            ' and when the Catch rethrows, so no call leaves it open.
            Me._Transaccion.Conexion.Close()
        End Try

        Return LResult
    End Function

    Public Function Canton_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCanton)
        Dim LResult As List(Of TRegCanton) = Nothing

        Try
            LResult = New TCanton_FE(Me._Transaccion.Conexion).Lista(pParam)
        Catch ex As Exception
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return LResult
    End Function

    Public Function Distrito_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDistrito)
        Dim LResult As List(Of TRegDistrito) = Nothing

        Try
            LResult = New TDistrito_FE(Me._Transaccion.Conexion).Lista(pParam)
        Catch ex As Exception
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return LResult
    End Function

    Public Function Barrio_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegBarrio)
        Dim LResult As List(Of TRegBarrio) = Nothing

        Try
            LResult = New TBarrio_FE(Me._Transaccion.Conexion).Lista(pParam)
        Catch ex As Exception
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return LResult
    End Function

#End Region

End Class
