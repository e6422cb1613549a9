' Stores and reads a user's password history in the Seg_Password_Historico table. Each statement
' is built with the TInsert, TUpdate, TDelete or TQuery builder on the connection of the inherited
' _Transaccion. Callers fill Col with Usuario_Id, plus Historia_Id for the keyed operations,
' before calling Insert, Modify, Remove or ListKey; List instead takes the user from a
' ParamFilter. On failure the methods pass the error text to Save_Msg, keep it in _MsgError and
' return False, though GetNext_Identity throws. ListKey copies the matched row into Col through
' Record_Load, while List only loads the result table into _Data and resets Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
Public Class TSegPasswordHistorico
    Inherits TManagerTable

#Region "Propiedades"

    ''' <summary>
    ''' _Cols is the current record: it supplies the key and values for every write and receives the
    ''' row that ListKey reads.
    ''' </summary>
    Private _Cols As New TRegSegPasswordHistorico : Public Property Col() As TRegSegPasswordHistorico
        Get
            Col = _Cols
        End Get
        Set(value As TRegSegPasswordHistorico)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Constructor / Destructor"

    ''' <summary>
    ''' The connection goes to TManagerTable; every method here builds its statements on
    ''' _Transaccion.Conexion from that base.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos Generator"

    Public Overrides Function Insert() As Boolean
        Dim Sql As TInsert
        Try
            Sql = New TInsert(_Transaccion.Conexion)
            Sql.Table = "Seg_Password_Historico"
            ' GetNext_Identity reads Usuario_Id from _Cols, so that field must be set before
            ' Insert. If its MAX query fails, the exception it throws lands in the Catch below and
            ' Insert returns False.
            Sql.Into("Historia_Id", New TValue(GetNext_Identity))
            Sql.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Sql.Into("Historia_Password", New TValue(_Cols.Password))
            Sql.Into("Historia_Fecha_Cambio", New TValue(_Cols.Fecha_Cambio))
            If Sql.Execute Then
                Return True
            Else
                ' For a failed statement the operation name is logged as the source; the Catch
                ' branch logs ex.Source instead.
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Dim Sql As TUpdate
        Try
            Sql = New TUpdate(_Transaccion.Conexion)
            Sql.Table = "Seg_Password_Historico"
            Sql.SetValue("Historia_Password", New TValue(_Cols.Password))
            Sql.SetValue("Historia_Fecha_Cambio", New TValue(_Cols.Fecha_Cambio))
            ' The update filters on the pair Historia_Id and Usuario_Id, so both must be set in
            ' Col. Usuario_Id is never changed by Modify.
            Sql.Where(New TField("Historia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Historia_Id))
            Sql.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Dim Sql As TDelete
        Try
            Sql = New TDelete(_Transaccion.Conexion)
            Sql.Table = "Seg_Password_Historico"
            ' Uses the same two-column key as Modify, so both fields of Col must identify the
            ' entry to delete.
            Sql.Where(New TField("Historia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Historia_Id))
            Sql.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Dim Sql As TQuery
        Try
            Sql = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Historia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Historia_Password"))
            Sql.Selected(New TField("A", "Historia_Fecha_Cambio"))
            Sql.From(New TFrom("Seg_Password_Historico", "A", True))
            Sql.Where(New TField("A", "Historia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Historia_Id))
            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Sql.Open Then
                ' No matching row is not treated as a failure. _Eof is set, Col is reset and False
                ' is returned without calling Save_Msg.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    ' Record_Load reads Tables(0).Rows(0), so it must run after the Add. The
                    ' RowCount check above ensures that row exists.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Sql As TQuery
        Try
            Sql = New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Historia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Historia_Password"))
            Sql.Selected(New TField("A", "Historia_Fecha_Cambio"))
            Sql.From(New TFrom("Seg_Password_Historico", "A", True))
            ' All the entries of the user in Param.Usuario.
            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            If Sql.Open Then
                ' Unlike ListKey, an empty result still returns True. _Eof tells the caller there
                ' are no rows, and Col stays initialized instead of holding the first row.
                _Eof = Not (Sql.RowCount > 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Dim Registro As DataRow
        _Cols.Initialize()
        ' Only the first row is copied into _Cols. The CInt, CStr and CDate casts assume no column
        ' in that row is DBNull.
        Registro = _Data.Tables(0).Rows(0)
        _Cols.Historia_Id = CInt(Registro("Historia_Id"))
        _Cols.Usuario_Id = CInt(Registro("Usuario_Id"))
        _Cols.Password = CStr(Registro("Historia_Password"))
        _Cols.Fecha_Cambio = CDate(Registro("Historia_Fecha_Cambio"))
        Registro = Nothing
    End Sub

    ''' <summary>
    ''' Entries are numbered per user: the highest Historia_Id for this user plus one. For example,
    ''' if the user's highest entry is 4, the next is 5. A user with no rows gets NULL from MAX, so
    ''' numbering starts at 1. A failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Historia_Id"), "Maximo"))
        Sql.From(New TFrom("Seg_Password_Historico", "A", True))
        Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The addition is done on the Object returned by MAX, and CLng then converts the
                ' sum to Long.
                Return CLng(Sql.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            ' GetNext_Identity does not log this error itself; Insert's Catch records it and
            ' returns False.
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function

#End Region

End Class
End Namespace
