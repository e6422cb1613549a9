Imports Newtonsoft.Json

Namespace Models

    ''' <summary>
    ''' Credentials of the third-party warehouse (CEDI) interface: the web API base Url, and the
    ''' Oracle data source and user that ValidaConexion builds its connection string from.
    ''' Tipo carries the action number of each web API request (UrlWebApiAcciones).
    ''' The callers fill the Oracle user as User_LORLEREN and read it as User_CEFA: one value.
    ''' </summary>
    Public Class CredencialesOracle
        Public Property Url As String
        Public Property DataSource As String
        Public Property User_LORLEREN As String
        Public Property Password_LORLEREN As String
        Public Property User_LDCOM As String
        Public Property Password_LDCOM As String
        Public Property Tipo As Integer

        <JsonIgnore()>
        Public Property User_CEFA As String
            Get
                Return User_LORLEREN
            End Get
            Set(value As String)
                User_LORLEREN = value
            End Set
        End Property

        <JsonIgnore()>
        Public Property Password_CEFA As String
            Get
                Return Password_LORLEREN
            End Get
            Set(value As String)
                Password_LORLEREN = value
            End Set
        End Property
    End Class

    ''' <summary>The tables a request to the web API carries; a table left Nothing is not sent.</summary>
    Public Class DocumentoData
        Public Property Control As DataTable
        Public Property Entrega As DataTable
        Public Property Pedido As DataTable
        Public Property Devolucion As DataTable
        Public Property Documento As DataTable
    End Class

    ''' <summary>The JSON body of a request to the web API: the credentials and the data.</summary>
    Public Class Documento
        Public Property Credenciales As CredencialesOracle
        Public Property Data As New DocumentoData
    End Class

    ''' <summary>The reply of the web API: the tables it gives back, its message and whether it failed.</summary>
    Public Class DocumentoResponse
        Public Property Data As DataSet
        Public Property Mensaje As String
        Public Property HuboError As Boolean
    End Class

End Namespace
