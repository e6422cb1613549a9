' Maps the Exp_Repartidor_x_sucursal table, which links an Emp_id, a Repartidor_id and a Suc_id,
' onto the TManagerTable pattern. The current row lives in the record exposed by Col. Callers fill
' its three ids before calling Insert, Modify, Remove, ListKey or List, and each query is built
' from those values on the connection of the inherited _Transaccion. Every operation returns a
' Boolean and leaves the reason for a failure in _MsgError instead of throwing. ListKey also loads
' the found row back into the record through Record_Load.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepartidor_x_sucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Working record shared by all operations: its three ids feed every INSERT and WHERE, and
    ''' ListKey, List and Record_Load overwrite or reset it.
    ''' </summary>
    Private _Cols As New TRegRepartidor_x_sucursal

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the record changes the ids that the next query reads.
    ''' </summary>
    Public Property Col() As TRegRepartidor_x_sucursal
        Set(ByVal Value As TRegRepartidor_x_sucursal)
            _Cols = Value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    ''' <summary>
    ''' Inserts one row whose three columns come from Col. A False from Execute copies the query's
    ''' message into _MsgError. An exception is caught and its message stored the same way, so
    ''' callers only ever see a Boolean.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Query As New TInsert(_Transaccion.Conexion)
            Query.Table = "Exp_Repartidor_x_sucursal"
            Query.Into("Emp_id", New TValue(_Cols.Emp_id))
            Query.Into("Repartidor_id", New TValue(_Cols.Repartidor_id))
            Query.Into("Suc_id", New TValue(_Cols.Suc_id))
            If Query.Execute() Then
                Insert = True
            Else
                _MsgError = Query.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Builds an update filtered on all three ids of Col and reports failure through _MsgError, as
    ''' Insert does.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Exp_Repartidor_x_sucursal"
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Repartidor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Query.Execute() Then
                Modify = True
            Else
                _MsgError = Query.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only rows matching the exact Emp_id, Repartidor_id and Suc_id combination held in
    ''' Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Exp_Repartidor_x_sucursal"
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Repartidor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Query.Execute() Then
                Remove = True
            Else
                _MsgError = Query.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Looks up by the full key. With one or more rows, the result table is added to _Data,
    ''' Record_Load copies row 0 into Col and True is returned. With zero rows, _Eof is set, Col is
    ''' reset so stale ids do not linger, and False is returned with "No hay datos". A failed Open
    ''' leaves Col as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Repartidor_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.From(New TFrom("Exp_Repartidor_x_sucursal", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Query.Open() = True Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so this result has to be the first table in
                    ' _Data.
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()

                    ListKey = False
                End If
            Else
                _MsgError = Query.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ListKey, zero rows still return True: _Eof reports the emptiness, the result table is
    ''' stored in _Data, and Col is reset rather than loaded. Callers therefore read rows from
    ''' _Data, not from Col.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Repartidor_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.From(New TFrom("Exp_Repartidor_x_sucursal", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Query.Open() = True Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""

                _Cols.Initialize()
                List = True
            Else
                _MsgError = Query.MSG_Error
                List = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, so a row must exist; ListKey checks RowCount
    ''' before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)

            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Repartidor_id = .Item("Repartidor_id")
            _Cols.Suc_id = .Item("Suc_id")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1; Insert writes the caller-supplied ids and does not read this value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function

End Class
