Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' SQL Server through System.Data.SqlClient. Each statement starts with "Set Rowcount 0", so the
''' row limit that TQuery.Top sets ends with its own select instead of limiting the later
''' statements of a connection kept open.
''' </summary>
Public Class Acceso_MSSQLServer
    Inherits Acceso_Generico

    Public Sub New(ByVal pStringDeConexion As String, ByVal pTipoBD As TipoBaseDatos)
        MyBase.New(pStringDeConexion, pTipoBD)
    End Sub

    Protected Overrides Function NuevaConexion() As DbConnection
        Return New SqlConnection(_StringDeConexion)
    End Function
    Protected Overrides Function NuevoAdaptador(ByVal pComando As DbCommand) As DbDataAdapter
        Return New SqlDataAdapter(CType(pComando, SqlCommand))
    End Function
    Protected Overrides Function Comando(ByVal pSql As String) As DbCommand
        Return MyBase.Comando("Set Rowcount 0 " & pSql)
    End Function
End Class
