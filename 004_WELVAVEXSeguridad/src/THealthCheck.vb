Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
    ''' <summary>
    ''' Health check of the database connection: a trivial query proves that the server answers.
    ''' On failure MSG_Error holds the reason.
    ''' </summary>
    Public Class THealthCheck
        Inherits TManagerTable

        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Function Health_Check() As Boolean
            Try
                Dim QUERY As New TQuery(_Transaccion.Conexion)
                With QUERY
                    .Selected(New TField("GETDATE()"))
                    If .Open() Then
                        Return True
                    Else
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

    End Class
End Namespace
