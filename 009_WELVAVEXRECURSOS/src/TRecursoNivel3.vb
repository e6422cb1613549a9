' Reads and writes rows of the Nivel3 table, keyed by Emp_id, Nivel1_id, Nivel2_id and Nivel3_id,
' by building TInsert, TUpdate, TDelete and TQuery statements on the inherited _Transaccion
' connection. Callers fill the key fields of Col first and then call one operation. On failure
' each public operation logs through Save_Msg, stores the text in _MsgError and returns False
' rather than throwing. ListKey copies its single match into Col through Record_Load, while List
' and Lista leave their rows in _Data and reset Col. Insert asks GetNext_Identity for the next
' Nivel3_id under the same three parent keys, so those keys must be set before Insert.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TRecursoNivel3
    Inherits TManagerTable
    ''' <summary>
    ''' Shared record for every operation: its key fields are read as filters, and it is overwritten
    ''' by Insert (new id), Record_Load (loaded row) and Initialize (after List, Lista or a miss in
    ''' ListKey).
    ''' </summary>
    Private _Cols As New TRegRecursoNivel3

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegRecursoNivel3
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegRecursoNivel3)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one row with the update timestamp taken from the local clock (Now). Nivel3_id is
    ''' assigned before Execute runs, so after a failed Execute _Cols.Nivel3_id still holds the
    ''' number that was tried.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim SQL As TInsert
        Try
            SQL = New TInsert(_Transaccion.Conexion)
            SQL.Table = "Nivel3"
            ' Emp_id, Nivel1_id and Nivel2_id must hold their final values here, because
            ' GetNext_Identity filters on these same fields to pick the next Nivel3_id.
            SQL.Into("Emp_id", New TValue(_Cols.Emp_id))
            SQL.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            SQL.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            ' The number comes from GetNext_Identity and is stored in _Cols.Nivel3_id, so after
            ' Insert _Cols.Nivel3_id holds the new key.
            _Cols.Nivel3_id = GetNext_Identity()
            SQL.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            SQL.Into("Nivel3_Nombre", New TValue(_Cols.Nombre))
            SQL.Into("Nivel3_Email", New TValue(_Cols.Email))
            SQL.Into("Nivel3_Notificar", New TValue(_Cols.Notificar))
            SQL.Into("Nivel3_Fec_Actualizacion", New TValue(Now))
            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This also catches the exception GetNext_Identity throws when its MAX query fails, so
            ' a failed numbering step turns into a False return with no row written.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only name, email, notify flag and timestamp are changed. The four key columns serve solely
    ''' as the filter, so a row cannot be moved to another key through Modify. Errors are logged
    ''' under the name "Update".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim SQL As TUpdate

        Try
            SQL = New TUpdate(_Transaccion.Conexion)
            SQL.Table = "Nivel3"
            SQL.SetValue("Nivel3_Nombre", New TValue(_Cols.Nombre))
            SQL.SetValue("Nivel3_Email", New TValue(_Cols.Email))
            SQL.SetValue("Nivel3_Notificar", New TValue(_Cols.Notificar))
            SQL.SetValue("Nivel3_Fec_Actualizacion", New TValue(Now))
            ' All four key parts are compared with Igual, so the update reaches only rows with
            ' exactly this key combination.
            SQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SQL.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            SQL.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            SQL.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Update")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the same four-key filter as Modify, so every key field of Col must be set before
    ''' the call.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim SQL As TDelete

        Try
            SQL = New TDelete(_Transaccion.Conexion)
            SQL.Table = "Nivel3"
            SQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SQL.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            SQL.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            SQL.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Remove")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one record by its full key. A hit sets _Eof to False and loads Col. A miss sets
    ''' _Eof to True, puts "No hay datos" in _MsgError, resets Col and returns False. A query error
    ''' also returns False but leaves _Eof unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim SQL As TQuery

        Try
            SQL = New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_id"))
            SQL.Selected(New TField("A", "Nivel1_id"))
            SQL.Selected(New TField("A", "Nivel2_id"))
            SQL.Selected(New TField("A", "Nivel3_id"))
            SQL.Selected(New TField("A", "Nivel3_Nombre"))
            SQL.Selected(New TField("A", "Nivel3_Email"))
            SQL.Selected(New TField("A", "Nivel3_Notificar"))
            SQL.Selected(New TField("A", "Nivel3_Fec_Actualizacion"))
            SQL.From(New TFrom("Nivel3", "A", True))
            SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SQL.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            SQL.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            SQL.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0), so this result must be the first table in
                    ' _Data once Clear has run.
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, SQL.MSG_Error, "ListKey")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses the same four-key filter as ListKey but keeps the rows in _Data instead of loading Col.
    ''' It returns True even when nothing matched, so callers must check _Eof to tell an empty
    ''' result apart.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim SQL As TQuery

        Try
            SQL = New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Emp_id"))

            SQL.Selected(New TField("A", "Nivel1_id"))

            SQL.Selected(New TField("A", "Nivel2_id"))

            SQL.Selected(New TField("A", "Nivel3_id"))

            SQL.Selected(New TField("A", "Nivel3_Nombre"))
            SQL.Selected(New TField("A", "Nivel3_Email"))
            SQL.Selected(New TField("A", "Nivel3_Notificar"))

            SQL.Selected(New TField("A", "Nivel3_Fec_Actualizacion"))

            SQL.From(New TFrom("Nivel3", "A", True))
            SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            SQL.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))

            SQL.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))

            SQL.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))

            If SQL.Open Then
                ' For example, RowCount 0 gives _Eof = True while the function still returns True.
                _Eof = SQL.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                ' Col is reset after the query, so any caller that needs the key values must have
                ' saved them before calling.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns every Nivel3 row under one Nivel2 parent, because only the three parent keys are
    ''' filtered. Each row is a single column built by TConcat from Nivel3_id and Nivel3_Nombre with
    ''' "-", sorted by name in ascending order. Errors are logged under "List".
    ''' </summary>
    Public Function Lista() As Boolean
        Dim SQL As TQuery

        Try
            SQL = New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TConcat("A", "Nivel3_id", "A", "Nivel3_Nombre", "Nivel3", "-"))
            SQL.From(New TFrom("Nivel3", "A", True))
            SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SQL.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            SQL.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            SQL.OrdenBy("A", "Nivel3_Nombre", TipoOrden.Ascendente)
            If SQL.Open Then
                _Eof = SQL.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies only the first row of the first table into _Cols, so the caller must have confirmed
    ''' at least one row, as ListKey does with RowCount &gt; 0. Nivel3_id is read as Long while the
    ''' parent keys are read as Integer. A DBNull in any column makes its conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim dr As DataRow

        _Cols.Initialize()
        dr = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = CInt(dr("Emp_id"))
        _Cols.Nivel1_id = CInt(dr("Nivel1_id"))
        _Cols.Nivel2_id = CInt(dr("Nivel2_id"))
        _Cols.Nivel3_id = CLng(dr("Nivel3_id"))
        _Cols.Nombre = CStr(dr("Nivel3_Nombre"))
        _Cols.Email = CStr(dr("Nivel3_Email"))
        _Cols.Notificar = CBool(dr("Nivel3_Notificar"))
        _Cols.Fec_Actualizacion = CDate(dr("Nivel3_Fec_Actualizacion"))
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Numbers Nivel3 rows separately under each parent: the query takes MAX(Nivel3_Id) among rows
    ''' sharing Emp_id, Nivel1_id and Nivel2_id and adds 1. With existing ids 1, 2 and 5 it returns
    ''' 6. With no rows, MAX yields NULL and it returns 1. There is no Try here, so Insert's Catch
    ''' handles any exception.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As TQuery

        SQL = New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Nivel3_Id"), "Maximo"))
        SQL.From(New TFrom("Nivel3", "A", True))
        SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        SQL.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
        SQL.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
        If SQL.Open Then
            If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(SQL.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' A failed query raises its error instead of yielding a number.
            Throw New Exception(SQL.MSG_Error)
        End If
    End Function
End Class
