' Plugs Oracle's connection and data adapter into Acceso_Generico, so queries, commands and
' transactions follow the base class's path. Unlike the SQL Server class, it passes each statement
' to the provider unchanged.
Imports System.Data.Common
Imports System.Data.OracleClient

''' <summary>Oracle through System.Data.OracleClient (it needs Oracle's client library).</summary>
Public Class Acceso_ORACLE
    Inherits Acceso_Generico

    Public Sub New(ByVal pStringDeConexion As String, ByVal pTipoBD As TipoBaseDatos)
        MyBase.New(pStringDeConexion, pTipoBD)
    End Sub

    Protected Overrides Function NuevaConexion() As DbConnection
        Return New OracleConnection(_StringDeConexion)
    End Function
    Protected Overrides Function NuevoAdaptador(ByVal pComando As DbCommand) As DbDataAdapter
        Return New OracleDataAdapter(CType(pComando, OracleCommand))
    End Function
End Class
