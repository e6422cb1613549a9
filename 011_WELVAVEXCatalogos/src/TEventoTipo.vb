' Stores and reads event-type rows of the Evento_Tipo table, keyed by company (Emp_id) plus a
' per-company id, by building queries on the base class's transaction connection. Callers fill Col
' and then call Insert, Modify or Remove. Insert first derives the next id from the company's
' current maximum. ListKey loads one row by its full key into the shared _Data set, and
' Record_Load copies that row back into Col. List and Lista load all rows of a company with
' aliased columns and reset Col. On failure each method returns False and leaves the text in
' _MsgError instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TEventoTipo
    Inherits TManagerTable
    Dim _Cols As New TRegEventoTipo
    Public Property Col() As TRegEventoTipo
        Get
            Return _Cols
        End Get
        Set(value As TRegEventoTipo)
            _Cols = value
        End Set
    End Property

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim _InSql As New TInsert(_Transaccion.Conexion)
            ' The id is assigned before the insert is built, so after success Col already holds
            ' the new key. GetNext_Identity filters by company, so Col.Emp_id must be set
            ' beforehand. If that lookup throws, the Catch below turns it into a False return with
            ' the message saved.
            _Cols.Evento_Tipo_id = CInt(GetNext_Identity)
            With _InSql
                .Table = "Evento_Tipo"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Evento_Tipo_id", New TValue(_Cols.Evento_Tipo_id))
                .Into("Evento_Nombre", New TValue(_Cols.Nombre))
                ' The stored timestamp comes from the local clock at call time, so any value the
                ' caller put in Col.Ultima_Actualizacion is ignored.
                .Into("Fecha_Ultima_Actualizacion", New TValue(Now))
            End With
            If _InSql.Execute Then
                Return True
            Else
                Save_Msg(Me, _InSql.MSG_Error, "Insert")
                _MsgError = _InSql.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "Insert")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim SSql As New TUpdate(_Transaccion.Conexion)
            With SSql
                .Table = "Evento_Tipo"
                ' Only the name and the timestamp are written. The key columns act solely as the
                ' filter, so changing Emp_id or Evento_Tipo_id in Col changes which row is
                ' targeted; it does not rename the key.
                .SetValue("Evento_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Fecha_Ultima_Actualizacion", New TValue(Now))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Evento_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_Tipo_id))
            End With
            If SSql.Execute Then
                Return True
            Else
                Save_Msg(Me, SSql.MSG_Error, "Update")
                _MsgError = SSql.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "Update")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim USql As New TDelete(_Transaccion.Conexion)
            With USql
                .Table = "Evento_Tipo"
                ' The delete filters on both key columns, the same as Modify and ListKey.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Evento_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_Tipo_id))
            End With
            If USql.Execute Then
                Return True
            Else
                Save_Msg(Me, USql.MSG_Error, "Remove")
                _MsgError = USql.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "Remove")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Evento_Tipo_id"))
                .Selected(New TField("A", "Evento_Nombre"))
                .Selected(New TField("A", "Fecha_Ultima_Actualizacion"))
                .From(New TFrom("Evento_Tipo", "A"))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Evento_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Evento_Tipo_id))
            End With
            If _Tabla.Open Then
                ' A successful query that finds nothing counts as a miss, not an error. In that
                ' case the method returns False with _Eof set and Col cleared, so values from an
                ' earlier read do not linger.
                If _Tabla.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    ' Record_Load reads _Data.Tables(0), which is why the result table is added
                    ' only after Clear.
                    _Data.Tables.Add(_Tabla.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "ListKey")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "ListKey")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("A", "Emp_id"))
                ' The aliases Id and Nombre differ from the raw column names that Record_Load
                ' expects, so List leaves Col empty and callers read _Data instead.
                .Selected(New TField("A", "Evento_Tipo_id", "Id"))
                .Selected(New TField("A", "Evento_Nombre", "Nombre"))
                .Selected(New TField("A", "Fecha_Ultima_Actualizacion"))
                .From(New TFrom("Evento_Tipo", "A"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            End With
            If _Tabla.Open Then
                ' An empty company still returns True; callers tell "no rows" apart through _Eof,
                ' not through the return value.
                _Eof = _Tabla.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(_Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "List")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "List")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like List but projects only Id and Nombre, which suits id/name lookups. Its failures
    ''' are logged under the "List" tag.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            With _Tabla
                .Selected(New TField("A", "Evento_Tipo_id", "Id"))
                .Selected(New TField("A", "Evento_Nombre", "Nombre"))
                .From(New TFrom("Evento_Tipo", "A"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            End With
            If _Tabla.Open Then
                _Eof = _Tabla.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(_Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "List")
                _MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch Err As Exception
            Save_Msg(Me, Err.Message, "List")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Dim _Row As DataRow
        _Cols.Initialize()
        ' Takes the first row without checking for one; ListKey calls it only after confirming
        ' RowCount > 0.
        _Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = _Row("Emp_id")
        _Cols.Evento_Tipo_id = _Row("Evento_Tipo_id")
        _Cols.Nombre = _Row("Evento_Nombre")
        _Cols.Ultima_Actualizacion = _Row("Fecha_Ultima_Actualizacion")
        _Row = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim _Sql As New TQuery(_Transaccion.Conexion)
        With _Sql
            .Selected(New TMax(New TField("A", "Evento_Tipo_Id"), "Maximo"))
            .From(New TFrom("Evento_Tipo", "A"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        End With
        If _Sql.Open() Then
            ' MAX over no rows yields DBNull, so a company's first event type gets id 1. If the
            ' current maximum is 7, the result is 8. Ids restart for each company because of the
            ' Emp_id filter.
            If IsDBNull(_Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throwing rather than returning a value lets Insert's Catch record this message and
            ' abort the insert.
            Throw New Exception(_Sql.MSG_Error)
        End If
    End Function

End Class
