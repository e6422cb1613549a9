' Base for the database providers: a subclass supplies only the connection and the data adapter,
' and every query or command follows the same path. Iniciar clears the result fields, Comando
' opens the shared connection and binds the current transaction, the provider runs the statement,
' Fallo records any exception, and Terminar decides whether to close. BeginTransaction must come
' before the statements it should cover, and Commit or RollBack ends it so the connection can
' close.
Imports System.Data.Common

''' <summary>
''' The connection every query class runs through. Errors never throw: each call sets HuboError
''' and ErrorDB. While MantenerConexionAbierta is set, or a transaction is open, the connection
''' stays open between calls and every statement runs inside that transaction; otherwise each call
''' opens and closes it.
''' </summary>
Public MustInherit Class Acceso_Generico
    Protected _StringDeConexion As String
    Protected _TipoBD As TipoBaseDatos
    Protected _Conexion As DbConnection
    Protected _Transaccion As DbTransaction
    Protected _HuboError As Boolean
    ''' <summary>
    ''' Iniciar resets this to "" at the start of each query, command or BeginTransaction, so it is
    ''' "" unless that call failed.
    ''' </summary>
    Protected _ErrorDB As String = ""
    ''' <summary>
    ''' Holds the rows ExecuteNonQuery reported for the last Ejecutar or EjecutarImagen. Iniciar
    ''' zeroes it, so it stays 0 after a failure or a select.
    ''' </summary>
    Protected _RowAfected As Integer
    Public MantenerConexionAbierta As Boolean
    ' Each table a query gives has a name of its own: WCF serializes no unnamed DataTable, and
    ' callers add several of them to one DataSet.
    Private Shared _Tablas As Integer

    Public Sub New(ByVal pStringDeConexion As String, ByVal pTipoBD As TipoBaseDatos)
        _StringDeConexion = pStringDeConexion
        _TipoBD = pTipoBD
    End Sub

    Protected MustOverride Function NuevaConexion() As DbConnection
    Protected MustOverride Function NuevoAdaptador(ByVal pComando As DbCommand) As DbDataAdapter

    Public ReadOnly Property StringDeConexion() As String
        Get
            Return _StringDeConexion
        End Get
    End Property
    Public ReadOnly Property TipoBD() As TipoBaseDatos
        Get
            Return _TipoBD
        End Get
    End Property
    Public ReadOnly Property HuboError() As Boolean
        Get
            Return _HuboError
        End Get
    End Property
    Public ReadOnly Property ErrorDB() As String
        Get
            Return _ErrorDB
        End Get
    End Property
    Public ReadOnly Property RowAfected() As Integer
        Get
            Return _RowAfected
        End Get
    End Property
    Public ReadOnly Property DataConnection() As DbConnection
        Get
            Return _Conexion
        End Get
    End Property
    ''' <summary>True while the connection is open.</summary>
    Public ReadOnly Property Open() As Boolean
        Get
            Return _Conexion IsNot Nothing AndAlso _Conexion.State = ConnectionState.Open
        End Get
    End Property

    ''' <summary>
    ''' Creates the connection on first use and reopens it after Close, so a closed object can still
    ''' be used. The command carries the open transaction, or Nothing; providers such as SqlClient
    ''' reject a command on a connection with a pending transaction unless the command carries it.
    ''' </summary>
    Protected Overridable Function Comando(ByVal pSql As String) As DbCommand
        If _Conexion Is Nothing Then _Conexion = NuevaConexion()
        If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
        Dim vComando As DbCommand = _Conexion.CreateCommand()
        vComando.CommandText = pSql
        vComando.Transaction = _Transaccion
        Return vComando
    End Function

    Private Sub Iniciar()
        _HuboError = False
        _ErrorDB = ""
        _RowAfected = 0
    End Sub
    Private Sub Fallo(ByVal ex As Exception)
        _HuboError = True
        _ErrorDB = ex.Message
    End Sub
    Private Sub Terminar()
        ' Closing while a transaction is open would roll it back through Close, so both conditions
        ' are checked.
        If Not MantenerConexionAbierta AndAlso _Transaccion Is Nothing Then Close()
    End Sub

    Public Overridable Function Seleccionar(ByVal pSql As String) As DataTable
        Return Llenar(pSql, False)
    End Function
    ''' <summary>The columns the statement would give, with no rows.</summary>
    Public Overridable Function Seleccionar_Schema(ByVal pSql As String) As DataTable
        Return Llenar(pSql, True)
    End Function
    Private Function Llenar(ByVal pSql As String, ByVal pSoloSchema As Boolean) As DataTable
        ' The counter is shared, so names are unique across all instances: the first table is
        ' Consulta1 and the next is Consulta2. Interlocked keeps two threads from getting the same
        ' number.
        Dim vTabla As New DataTable("Consulta" & Threading.Interlocked.Increment(_Tablas))
        Iniciar()
        Try
            Using vComando As DbCommand = Comando(pSql)
                Dim vAdaptador As DbDataAdapter = NuevoAdaptador(vComando)
                If pSoloSchema Then
                    vAdaptador.FillSchema(vTabla, SchemaType.Source)
                Else
                    vAdaptador.Fill(vTabla)
                End If
            End Using
        Catch ex As Exception
            ' On failure the table is still returned, empty or partly filled, so callers must test
            ' HuboError and not the row count.
            Fallo(ex)
        Finally
            Terminar()
        End Try
        Return vTabla
    End Function

    Public Overridable Function Ejecutar(ByVal pSql As String) As Boolean
        Return EjecutarComando(pSql, Nothing)
    End Function
    ''' <summary>The bytes go as the parameter Imagen (@Imagen in SQL Server, :Imagen in Oracle).</summary>
    Public Overridable Function EjecutarImagen(ByVal pSql As String, ByVal pImagen As Byte()) As Boolean
        Return EjecutarComando(pSql, pImagen)
    End Function
    Private Function EjecutarComando(ByVal pSql As String, ByVal pImagen As Byte()) As Boolean
        Iniciar()
        Try
            Using vComando As DbCommand = Comando(pSql)
                If pImagen IsNot Nothing Then
                    Dim vParametro As DbParameter = vComando.CreateParameter()
                    vParametro.ParameterName = "Imagen"
                    vParametro.DbType = DbType.Binary
                    vParametro.Value = pImagen
                    vComando.Parameters.Add(vParametro)
                End If
                _RowAfected = vComando.ExecuteNonQuery()
            End Using
            ' Finally still runs Terminar after this Return.
            Return True
        Catch ex As Exception
            Fallo(ex)
            Return False
        Finally
            Terminar()
        End Try
    End Function

    Public Sub BeginTransaction()
        Iniciar()
        Try
            If _Conexion Is Nothing Then _Conexion = NuevaConexion()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Terminar now sees _Transaccion set, so the connection stays open between calls until
            ' Commit, RollBack or Close.
            _Transaccion = _Conexion.BeginTransaction()
        Catch ex As Exception
            Fallo(ex)
        End Try
    End Sub
    Public Sub Commit()
        FinTransaccion(True)
    End Sub
    Public Sub RollBack()
        FinTransaccion(False)
    End Sub
    Private Sub FinTransaccion(ByVal pCommit As Boolean)
        Try
            If _Transaccion IsNot Nothing Then
                If pCommit Then _Transaccion.Commit() Else _Transaccion.Rollback()
            End If
        Catch ex As Exception
            Fallo(ex)
        Finally
            ' Cleared before Terminar, so Terminar no longer sees a transaction and closes the
            ' connection unless MantenerConexionAbierta is set. It is cleared even when Commit or
            ' Rollback throws.
            _Transaccion = Nothing
            Terminar()
        End Try
    End Sub

    ''' <summary>Closes the connection; a transaction still open is rolled back.</summary>
    Public Sub Close()
        If _Transaccion IsNot Nothing Then
            ' A failed rollback is ignored so the connection still gets closed.
            Try
                _Transaccion.Rollback()
            Catch
            End Try
            _Transaccion = Nothing
        End If
        ' Close is used and not Dispose, so Comando or BeginTransaction can open the same object
        ' again.
        If _Conexion IsNot Nothing Then _Conexion.Close()
    End Sub
End Class
