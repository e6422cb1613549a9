' Maps rows of the Incoterm table to a TRegIncoterm record and runs insert, update, delete, keyed
' read and filtered listing through query-builder objects bound to the inherited transaction's
' connection. Every operation takes its key and values from the shared _Cols record, so callers
' fill Col with company and id before calling Modify, Remove or ListKey; Insert assigns the id
' itself. Failures are logged through MENSAJES.Metodos.Save_Msg, copied into _MsgError and
' reported as False instead of being thrown. Read results go into the inherited _Data dataset, and
' ListKey copies its first row back into _Cols through Record_Load.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TIncoterm
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by every operation: the source of values for writes and the target of
    ''' ListKey loads.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegIncoterm
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegIncoterm
        Get
            Return _Cols
        End Get
        Set(value As TRegIncoterm)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Dim _Sql As TInsert
        Try
            _Sql = New TInsert(_Transaccion.Conexion)
            ' The id is computed before the insert is built, as the company's current maximum plus
            ' one. For example, if the company already holds ids 1, 2 and 5, the new row gets 6.
            ' If that lookup throws, the Catch below turns it into a False result.
            _Cols.Incoterm_Id = GetNext_Identity()
            _Sql.Table = "Incoterm"
            _Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Sql.Into("Incoterm_Id", New TValue(_Cols.Incoterm_Id))
            _Sql.Into("Incoterm_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp comes from the application machine's clock, not from the
            ' database server.
            _Sql.Into("Incoterm_Fec_Actualizacion", New TValue(Now))
            If _Sql.Execute = True Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insert")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the name and timestamp are rewritten. Emp_Id and Incoterm_Id act as the key and are
    ''' never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Sql As TUpdate
        Try
            _Sql = New TUpdate(_Transaccion.Conexion)
            _Sql.Table = "Incoterm"
            _Sql.SetValue("Incoterm_Nombre", New TValue(_Cols.Nombre))
            _Sql.SetValue("Incoterm_Fec_Actualizacion", New TValue(Now))
            ' Both key columns are filtered, so the same Incoterm_Id under another company is left
            ' untouched.
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Incoterm_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Incoterm_Id))
            If _Sql.Execute = True Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Modify")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Dim _Sql As TDelete
        Try
            ' Deletes the single row matching the company and id currently held in _Cols.
            _Sql = New TDelete(_Transaccion.Conexion)
            _Sql.Table = "Incoterm"
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Incoterm_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Incoterm_Id))
            If _Sql.Execute = True Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Remove")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Dim _Sql As TQuery
        Try
            _Sql = New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Incoterm_Id"))
            _Sql.Selected(New TField("A", "Incoterm_Nombre"))
            _Sql.From(New TFrom("Incoterm", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Incoterm_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Incoterm_Id))
            If _Sql.Open = True Then
                ' An empty result is not logged. It sets Eof, stores the "No hay datos" message,
                ' resets the record and returns False.
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so the result becomes Tables(0),
                    ' which is the table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim _Sql As TQuery
        Try
            _Sql = New TQuery(_Transaccion.Conexion)
            ' Columns are aliased to Id and Nombre, so callers of List see those names, unlike the
            ' raw column names in ListKey.
            _Sql.Selected(New TField("A", "Incoterm_Id", "Id"))
            _Sql.Selected(New TField("A", "Incoterm_Nombre", "Nombre"))
            _Sql.From(New TFrom("Incoterm", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A Nombre filter uses the Parecido operator over a TConjunto of the text. Any other
            ' TipoFiltro adds no filter and lists the whole company.
            If Param.TipoFiltro = TParam.Id Then
                _Sql.Where(New TField("A", "Incoterm_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _Sql.Where(New TField("A", "Incoterm_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If _Sql.Open = True Then
                ' Unlike ListKey, an empty result still returns True, with Eof set. The record is
                ' reset rather than loaded from the listing.
                _Eof = _Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "List")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Assumes at least one row. ListKey only calls this after checking that RowCount is above
        ' zero.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Incoterm_Id = .Item("Incoterm_Id")
            _Cols.Nombre = .Item("Incoterm_Nombre")
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Sql As TQuery
        _Sql = New TQuery(_Transaccion.Conexion)
        ' MAX is taken only within the current company. It returns DBNull when the company has no
        ' incoterms yet, so the first id is 1. A maximum of 7 yields 8.
        _Sql.Selected(New TMax(New TField("A", "Incoterm_Id"), "Maximo"))
        _Sql.From(New TFrom("Incoterm", "A", True))
        _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _Sql.Open Then
            If IsDBNull(_Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' The error is raised instead of returned because the method yields an id, not a
            ' success flag. Insert's handler logs it.
            Throw New Exception(_Sql.MSG_Error)
        End If
    End Function
End Class
