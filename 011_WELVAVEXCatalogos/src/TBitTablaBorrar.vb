' Logs deleted rows in Bit_Tabla_Borrar as a table name, a Consecutivo and a deletion time, and
' reads those entries back so another copy of the data can repeat the deletions. Insert writes the
' record held in Col and stamps it with the current time. ListaPorSincronizar later filters on
' that time. Every command runs on _Transaccion.Conexion, which the constructor wraps in its own
' TTransaction. Failures are logged through Save_Msg and left in _MsgError; the methods then
' return False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TBitTablaBorrar
    Inherits TManagerTable
    Implements IDisposable

    ''' <summary>
    ''' Current record. Insert reads only Tabla_Nombre and Consecutivo from it.
    ''' </summary>
    Private _Cols As TRegBitTablaBorrar
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Transaccion = New TTransaction(pConexion)
        _Cols = New TRegBitTablaBorrar
    End Sub
    Public Sub Free()
        ' If Close throws, the empty catch swallows the error and the two fields keep their
        ' values.
        Try
            _Transaccion.Conexion.Close()
            _Transaccion = Nothing
            _Cols = Nothing
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Ends a Using block. Unlike Free it leaves the connection open: it is the caller's, and
    ''' closing it would roll back the caller's transaction.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Transaccion = Nothing
        _Cols = Nothing
    End Sub
    ''' <summary>
    ''' The deletions logged after pFecha of the tables listed in column pColumna of table pTablaLista
    ''' (of pTabla_Nombre alone when it is given), oldest first. Nothing when the query fails.
    ''' </summary>
    Public Function ListaPorSincronizar(ByVal pTabla_Nombre As String, ByVal pTablaLista As String, ByVal pColumna As String, ByVal pFecha As Date) As List(Of TRegBitTablaBorrar)
        Try
            ' Subquery that returns the table names held in column pColumna of pTablaLista. It is
            ' used as the IN list below, so only deletions of tables named there are returned.
            Dim Tablas As New TQuery(_Transaccion.Conexion)
            Tablas.Selected(New TField(pColumna))
            Tablas.From(New TFrom(pTablaLista, True))
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Tabla_Nombre"))
            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "Tabla_Fec_Borra"))
            Query.From(New TFrom("Bit_Tabla_Borrar", "A", True))
            ' Mayor is a strict comparison: an entry stamped exactly at pFecha is left out, and
            ' only entries with later times come back.
            Query.Where(New TField("A", "Tabla_Fec_Borra"), OperadoresFiltros.Mayor, New TValue(pFecha))
            Query.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.En, Nothing, Tablas)
            ' When a name is given, an equality condition on the same column is added on top of
            ' the IN filter.
            If pTabla_Nombre <> "" Then Query.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(pTabla_Nombre))
            Query.OrdenBy(New TField("A", "Tabla_Fec_Borra"))
            ' A failed Open is turned into an exception so that the single catch logs it and
            ' returns Nothing.
            If Not Query.Open Then Throw New Exception(Query.MSG_Error)
            Dim Lista As New List(Of TRegBitTablaBorrar)
            For Each Fila As DataRow In Query.Data.Rows
                Dim Reg As New TRegBitTablaBorrar
                ' The CStr/CLng/CDate conversions throw on a DBNull column. The catch then
                ' discards the partly built list.
                Reg.Tabla_Nombre = CStr(Fila("Tabla_Nombre"))
                Reg.Consecutivo = CLng(Fila("Consecutivo"))
                Reg.Tabla_Fec_Borra = CDate(Fila("Tabla_Fec_Borra"))
                Lista.Add(Reg)
            Next
            Return Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaPorSincronizar")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Public Property Col As TRegBitTablaBorrar
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitTablaBorrar)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim oCommand As New TInsert(_Transaccion.Conexion)
            oCommand.Table = "Bit_Tabla_Borrar"
            oCommand.Into("Tabla_Nombre", New TValue(_Cols.Tabla_Nombre))
            oCommand.Into("Consecutivo", New TValue(_Cols.Consecutivo))
            ' The deletion time is always the moment of the insert; any Tabla_Fec_Borra already
            ' set in Col is ignored.
            oCommand.Into("Tabla_Fec_Borra", New TValue(Now))
            If oCommand.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oCommand.MSG_Error, "Insert")
                _MsgError = oCommand.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' These overrides have empty bodies, so they return the type's default value (False or 0) and
    ''' do nothing.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function
    Protected Overrides Function GetNext_Identity() As Long

    End Function
    Protected Overrides Sub Record_Load()

    End Sub
End Class
