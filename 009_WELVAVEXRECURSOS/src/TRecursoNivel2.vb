' Maps rows of the Nivel2 table, keyed by Emp_id, Nivel1_id and Nivel2_id, to and from one
' TRegRecursoNivel2 record held in Col. The caller sets the key fields in Col first. Insert,
' Modify and Remove then build statements from the record and run them on the connection of
' _Transaccion. ListKey copies one matching row back into the record, while List and Lista put a
' result table into _Data and reset the record. These six methods report failure by returning
' False, passing the message to Save_Msg and keeping it in _MsgError.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRecursoNivel2
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The shared record. The write methods and the queries read their values and keys from it,
    ''' ListKey fills it, and List and Lista reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegRecursoNivel2

    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object that every method here reads, so values assigned to
    ''' the old object are no longer used.
    ''' </summary>
    Public Property Col() As TRegRecursoNivel2
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegRecursoNivel2)
            _Cols = Value
        End Set
    End Property


    ''' <summary>
    ''' Nivel2_Fec_Actualizacion is written from the local clock Now, so any value in
    ''' Col.Fec_Actualizacion is not used on insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim _miUpdate As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            _miUpdate.Table = "Nivel2"

            _miUpdate.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            ' Emp_id and Nivel1_id must already be set in Col, because GetNext_Identity, called
            ' next, numbers the row within that pair.
            _miUpdate.Into("Nivel1_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
            ' The number comes from GetNext_Identity and is stored in _Cols.Nivel2_id, so after
            ' Insert Col shows the assigned number.
            _Cols.Nivel2_id = GetNext_Identity()
            _miUpdate.Into("Nivel2_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))
            _miUpdate.Into("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            _miUpdate.Into("Nivel2_Email", New WELVAVEX.AccesoDatos.TValue(_Cols.Email))
            _miUpdate.Into("Nivel2_Notificar", New WELVAVEX.AccesoDatos.TValue(_Cols.Notificar))
            _miUpdate.Into("Nivel2_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' A failed Execute is logged under the tag "Insert", and the connection's message is
            ' kept for the caller.
            If _miUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, _miUpdate.MSG_Error, "Insert")
                _MsgError = _miUpdate.MSG_Error
                Return False
            End If


        Catch ex As Exception
            ' This is also reached when GetNext_Identity throws because its MAX query failed, so
            ' Insert returns False instead of passing the exception on.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Only name, email, notify flag and timestamp are updated. The three key columns appear only
    ''' in the Where, so changing a key in Col targets a different row rather than renaming this
    ''' one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _miUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            _miUpdate.Table = "Nivel2"

            _miUpdate.SetValue("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            _miUpdate.SetValue("Nivel2_Email", New WELVAVEX.AccesoDatos.TValue(_Cols.Email))
            _miUpdate.SetValue("Nivel2_Notificar", New WELVAVEX.AccesoDatos.TValue(_Cols.Notificar))
            _miUpdate.SetValue("Nivel2_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' The Where uses all three key columns, which are read from Col as they stand at call
            ' time.
            _miUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            _miUpdate.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
            _miUpdate.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))

            If _miUpdate.Execute Then
                Return True
            Else
                ' Failures are logged under the tag "Update", not "Modify".
                Save_Msg(Me, _miUpdate.MSG_Error, "Update")
                _MsgError = _miUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the rows matching all three key values taken from Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim _miDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            _miDelete.Table = "Nivel2"

            _miDelete.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            _miDelete.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
            _miDelete.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))

            If _miDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, _miDelete.MSG_Error, "Remove")
                _MsgError = _miDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when at least one row matches the full key, and it loads the first row
    ''' into Col. When no row matches, it sets _Eof, stores "No hay datos" and resets Col, then
    ''' returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _MiConsulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Email"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Notificar"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Fec_Actualizacion"))

            _MiConsulta.From(New TFrom("Nivel2", "A", True))

            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))

            If _MiConsulta.Open() Then
                If _MiConsulta.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads table 0, row 0 of _Data, so Clear runs before the new
                    ' result table is added.
                    Me.Clear()
                    Me._Data.Tables.Add(_MiConsulta.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Col is reset so that a failed lookup does not leave the previous record's
                    ' values in place.
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, _MiConsulta.MSG_Error, "ListKey")
                _MsgError = _MiConsulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not read. The filter is the same three-key match as ListKey, but the rows are left
    ''' in _Data instead of being copied into Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try


            Dim _MiConsulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Email"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Notificar"))
            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Fec_Actualizacion"))

            _MiConsulta.From(New TFrom("Nivel2", "A", True))

            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))

            If _MiConsulta.Open() Then
                ' An empty result still returns True. Emptiness shows only through _Eof being
                ' True.
                _Eof = _MiConsulta.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(_MiConsulta.Data)
                _MsgError = ""
                ' Col is reset after the load, so callers read the rows from _Data. The key values
                ' used for the filter are no longer in Col afterwards.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _MiConsulta.MSG_Error, "List")
                _MsgError = _MiConsulta.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects one computed column, built by TConcat from Nivel2_id and Nivel2_Nombre. It filters
    ''' only by Emp_id and Nivel1_id, so it returns every Nivel2 row under that pair, sorted by
    ''' name.
    ''' </summary>
    Public Function Lista() As Boolean
        Try


            Dim _MiConsulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TConcat("A", "Nivel2_id", "A", "Nivel2_Nombre", "Nivel2", "-"))

            _MiConsulta.From(New TFrom("Nivel2", "A", True))

            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))

            _MiConsulta.OrdenBy("A", "Nivel2_Nombre", TipoOrden.Ascendente)


            If _MiConsulta.Open() Then
                ' Like List, it returns True for zero rows and signals emptiness only through
                ' _Eof.
                _Eof = _MiConsulta.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(_MiConsulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Failures here are logged under the tag "List", the same as the List method, so
                ' log entries do not tell the two apart.
                Save_Msg(Me, _MiConsulta.MSG_Error, "List")
                _MsgError = _MiConsulta.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Needs at least one row in table 0 of _Data. ListKey calls it only after checking that
    ''' RowCount is greater than 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        ' Initialize runs first, and then every field is overwritten from the row's columns.
        _Cols.Initialize()

        With _Data.Tables.Item(0).Rows.Item(0)

            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nivel2_id = .Item("Nivel2_id")
            _Cols.Nombre = .Item("Nivel2_Nombre")
            _Cols.Email = .Item("Nivel2_Email")
            _Cols.Notificar = .Item("Nivel2_Notificar")
            _Cols.Fec_Actualizacion = .Item("Nivel2_Fec_Actualizacion")

        End With
    End Sub

    ''' <summary>
    ''' Computes the next Nivel2_id as the MAX of Nivel2_Id within the current Emp_id and Nivel1_id,
    ''' plus one. Numbering therefore restarts at 1 for each pair.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _MiConsulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        _MiConsulta.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"), "Maximo"))

        _MiConsulta.From(New WELVAVEX.AccesoDatos.TFrom("Nivel2", "A", True))

        _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
        _MiConsulta.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))

        If _MiConsulta.Open Then
            ' MAX over no rows gives NULL, so the first Nivel2 under a pair gets 1. With existing
            ' ids 1, 2 and 5, the maximum is 5 and the next id is 6.
            If IsDBNull(_MiConsulta.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return _MiConsulta.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query raises an error instead of yielding a number.
            Throw New Exception(_MiConsulta.MSG_Error)
        End If
    End Function

End Class
