' Stores and reads error messages in the Error_Msg table, whose rows are keyed by Error_id alone,
' and holds the current record in a TRegErrorMsg exposed as Col. Its methods follow the same
' pattern as the other table classes: Insert, Modify and Remove write Col through TInsert, TUpdate
' or TDelete, ListKey loads one row into Col, and List fills _Data. On failure its methods only
' set _MsgError and make no Save_Msg call. Insert writes no Error_id and does not call
' GetNext_Identity.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TErrorMsg
    Inherits TManagerTable
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegErrorMsg
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Overloads is used here because the base class also exposes a Col property.
    ''' </summary>
    Public Overloads Property Col() As TRegErrorMsg
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegErrorMsg)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(Transaccion.Conexion)
            _Insert.Table = "Error_Msg"
            ' Error_id is not among the inserted columns, and Error_Fecha comes from Col, so the
            ' caller supplies the error's timestamp.
            _Insert.Into("Error_MSG", New TValue(_Cols.MSG))
            _Insert.Into("Error_Fecha", New TValue(_Cols.Fecha))
            _Insert.Into("Error_Tipo", New TValue(_Cols.Tipo))
            _Insert.Into("Modulo_id", New TValue(_Cols.Modulo_id))
            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Suc_id", New TValue(_Cols.Suc_id))
            _Insert.Into("Caja_id", New TValue(_Cols.Caja_id))
            _Insert.Into("Error_Maquina", New TValue(_Cols.Maquina))
            If _Insert.Execute Then
                Return True
            Else
                ' Failures are reported only through _MsgError, with no Save_Msg call.
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(Transaccion.Conexion)
            _Update.Table = "Error_Msg"
            ' Modify rewrites every data column, including Emp_id, Suc_id and Caja_id, for the row
            ' with Col.Error_id. Col should therefore be fully loaded, for example by ListKey,
            ' before its fields are changed; any field left unset is written as whatever value Col
            ' currently holds.
            _Update.SetValue("Error_MSG", New TValue(_Cols.MSG))
            _Update.SetValue("Error_Fecha", New TValue(_Cols.Fecha))
            _Update.SetValue("Error_Tipo", New TValue(_Cols.Tipo))
            _Update.SetValue("Modulo_id", New TValue(_Cols.Modulo_id))
            _Update.SetValue("Emp_id", New TValue(_Cols.Emp_id))
            _Update.SetValue("Suc_id", New TValue(_Cols.Suc_id))
            _Update.SetValue("Caja_id", New TValue(_Cols.Caja_id))
            _Update.SetValue("Error_Maquina", New TValue(_Cols.Maquina))
            _Update.Where(New TField("Error_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Error_id))
            If _Update.Execute Then
                Return True
            Else
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(Transaccion.Conexion)
            _Delete.Table = "Error_Msg"
            ' Only Error_id identifies the row, so Remove does not look at Col's company, branch
            ' or register values.
            _Delete.Where(New TField("Error_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Error_id))
            If _Delete.Execute Then
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _select As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
            _select.Selected(New TField("A", "Error_id"))
            _select.Selected(New TField("A", "Error_MSG"))
            _select.Selected(New TField("A", "Error_Fecha"))
            _select.Selected(New TField("A", "Error_Tipo"))
            _select.Selected(New TField("A", "Modulo_id"))
            _select.Selected(New TField("A", "Emp_id"))
            _select.Selected(New TField("A", "Suc_id"))
            _select.Selected(New TField("A", "Caja_id"))
            _select.Selected(New TField("A", "Error_Maquina"))

            _select.From(New TFrom("Error_Msg", "A", True))
            ' The lookup uses only Col.Error_id, which must be set before ListKey is called.
            _select.Where(New TField("A", "Error_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(_Cols.Error_id))

            If _select.Open Then
                ' No match gives False with Eof True, the message "No hay datos" and a reset Col,
                ' while _Data keeps its earlier contents.
                If _select.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so clearing and then adding this result
                    ' must happen before it runs.
                    Me.Clear()
                    _Data.Tables.Add(_select.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = _select.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the records of the company in Param.Empresa. Returns True even when no row matches,
    ''' so callers must check Eof. Col is reset afterwards and does not hold a listed row.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _select As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
            ' The columns keep their table names because no alias is given. Param.TipoFiltro and
            ' the other Param fields are ignored, and no ordering is requested.
            _select.Selected(New TField("A", "Error_id"))
            _select.Selected(New TField("A", "Error_MSG"))
            _select.Selected(New TField("A", "Error_Fecha"))
            _select.Selected(New TField("A", "Error_Tipo"))
            _select.Selected(New TField("A", "Modulo_id"))
            _select.Selected(New TField("A", "Emp_id"))
            _select.Selected(New TField("A", "Suc_id"))
            _select.Selected(New TField("A", "Caja_id"))
            _select.Selected(New TField("A", "Error_Maquina"))
            _select.From(New TFrom("Error_Msg", "A", True))
            _select.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(Param.Empresa))
            If _select.Open Then
                _Eof = (_select.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(_select.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = _select.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        ' Every field is reset and then copied from row 0 only. ListKey calls this only after
        ' confirming that RowCount is greater than zero.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Error_id = .Item("Error_id")
            _Cols.MSG = .Item("Error_MSG")
            _Cols.Fecha = .Item("Error_Fecha")
            _Cols.Tipo = .Item("Error_Tipo")
            _Cols.Modulo_id = .Item("Modulo_id")
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Caja_id = .Item("Caja_id")
            _Cols.Maquina = .Item("Error_Maquina")
        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        ' This returns the constant 1 for every call and is not used anywhere in this class.
        Return 1
    End Function
End Class
