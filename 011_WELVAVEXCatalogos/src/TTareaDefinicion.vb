' Maps the Tarea_Definicion table to a single in-memory record, _Cols, and moves it between the
' database and callers through the base manager's insert, modify, remove and list overrides.
' Callers set the key fields Emp_id, Suc_id and Tarea_id on Col before calling Modify, Remove or
' ListKey. Insert needs only Emp_id and Suc_id, because it assigns Tarea_id itself through
' GetNext_Identity. ListKey loads one matching row into _Cols via Record_Load, while List fills
' the shared _Data set with any number of rows and leaves _Cols reset. Insert, Modify, Remove,
' ListKey and List report failure by returning False, logging with Save_Msg and keeping the text
' in _MsgError rather than throwing.
Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TTareaDefinicion
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: it supplies the key and column values for every statement here and receives
    ''' the row loaded by Record_Load; List and an empty ListKey reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegTareaDefinicion
    ''' <summary>
    ''' The connection goes to the base class; every statement in this class is built on
    ''' _Transaccion.Conexion, which is inherited rather than declared here.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the record through the setter changes what the next Insert, Modify, Remove or
    ''' ListKey uses as keys and values.
    ''' </summary>
    Public Property Col() As TRegTareaDefinicion
        Get
            Return _Cols
        End Get
        Set(value As TRegTareaDefinicion)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Adds a new row built entirely from _Cols; every column, including the generated key, is
    ''' written explicitly.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim SqlInsert As New TInsert(_Transaccion.Conexion)
            SqlInsert.Table = "Tarea_Definicion"

            ' The id is computed before any column is written and stored back in _Cols, so after a
            ' successful insert the caller's record holds the new key. Example: existing ids 1, 3
            ' and 5 for the same Emp_id and Suc_id give 6. If GetNext_Identity throws, control
            ' jumps to the Catch below, its message is recorded and no row is inserted.
            _Cols.Tarea_id = GetNext_Identity()
            SqlInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            SqlInsert.Into("Suc_id", New TValue(_Cols.Suc_id))
            SqlInsert.Into("Tarea_id", New TValue(_Cols.Tarea_id))
            SqlInsert.Into("Tarea_Nombre", New TValue(_Cols.Nombre))
            SqlInsert.Into("Tarea_Descripcion", New TValue(_Cols.Descripcion))
            SqlInsert.Into("Tarea_Habilitar", New TValue(_Cols.Habilitar))
            SqlInsert.Into("Tarea_Tipo_Frecuencia", New TValue(_Cols.Tipo_Frecuencia))
            SqlInsert.Into("Tarea_Inicio_Incremento", New TValue(_Cols.Inicio_Incremento))
            SqlInsert.Into("Tarea_Incremento_Frecuencia", New TValue(_Cols.Incremento_Frecuencia))
            SqlInsert.Into("Tarea_Tipo_Periodicidad", New TValue(_Cols.Tipo_Periodicidad))
            SqlInsert.Into("Tarea_Arranque_Ejecucion_Unica", New TValue(_Cols.Arranque_Ejecucion_Unica))
            SqlInsert.Into("Tarea_Periodicidad_Recurrente", New TValue(_Cols.Periodicidad_Recurrente))
            SqlInsert.Into("Tarea_Periodicidad_Tiempo", New TValue(_Cols.Periodicidad_Tiempo))
            SqlInsert.Into("Tarea_Hora_Inicio_Recurrente", New TValue(_Cols.Hora_Inicio_Recurrente))
            SqlInsert.Into("Tarea_Hora_Final_Recurrente", New TValue(_Cols.Hora_Final_Recurrente))
            SqlInsert.Into("Tarea_Fec_Inicio", New TValue(_Cols.Fec_Inicio))
            SqlInsert.Into("Tarea_Fec_Final", New TValue(_Cols.Fec_Final))
            SqlInsert.Into("Tarea_Estatus", New TValue(_Cols.Estatus))
            SqlInsert.Into("Tarea_Ultima_Corrida", New TValue(_Cols.Ultima_Corrida))
            SqlInsert.Into("Tarea_Proxima_Corrida", New TValue(_Cols.Proxima_Corrida))
            SqlInsert.Into("Tarea_Sin_Fin", New TValue(_Cols.Sin_Fin))

            ' On failure the statement's own message is both logged and kept in _MsgError so the
            ' caller can show it after the False return.
            If SqlInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, SqlInsert.MSG_Error)
                _MsgError = SqlInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions end here, including the one GetNext_Identity raises; the exception's
            ' source is logged in place of a method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column from _Cols for the row matched by all three keys. The keys
    ''' themselves are never in the SET list, so a record cannot be moved to another id this way.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim SqlUpdate As New TUpdate(_Transaccion.Conexion)
            SqlUpdate.Table = "Tarea_Definicion"

            SqlUpdate.SetValue("Tarea_Nombre", New TValue(_Cols.Nombre))
            SqlUpdate.SetValue("Tarea_Descripcion", New TValue(_Cols.Descripcion))
            SqlUpdate.SetValue("Tarea_Habilitar", New TValue(_Cols.Habilitar))
            SqlUpdate.SetValue("Tarea_Tipo_Frecuencia", New TValue(_Cols.Tipo_Frecuencia))
            SqlUpdate.SetValue("Tarea_Inicio_Incremento", New TValue(_Cols.Inicio_Incremento))
            SqlUpdate.SetValue("Tarea_Incremento_Frecuencia", New TValue(_Cols.Incremento_Frecuencia))
            SqlUpdate.SetValue("Tarea_Tipo_Periodicidad", New TValue(_Cols.Tipo_Periodicidad))
            SqlUpdate.SetValue("Tarea_Arranque_Ejecucion_Unica", New TValue(_Cols.Arranque_Ejecucion_Unica))
            SqlUpdate.SetValue("Tarea_Periodicidad_Recurrente", New TValue(_Cols.Periodicidad_Recurrente))
            SqlUpdate.SetValue("Tarea_Periodicidad_Tiempo", New TValue(_Cols.Periodicidad_Tiempo))
            SqlUpdate.SetValue("Tarea_Hora_Inicio_Recurrente", New TValue(_Cols.Hora_Inicio_Recurrente))
            SqlUpdate.SetValue("Tarea_Hora_Final_Recurrente", New TValue(_Cols.Hora_Final_Recurrente))
            SqlUpdate.SetValue("Tarea_Fec_Inicio", New TValue(_Cols.Fec_Inicio))
            SqlUpdate.SetValue("Tarea_Fec_Final", New TValue(_Cols.Fec_Final))
            SqlUpdate.SetValue("Tarea_Estatus", New TValue(_Cols.Estatus))
            SqlUpdate.SetValue("Tarea_Ultima_Corrida", New TValue(_Cols.Ultima_Corrida))
            SqlUpdate.SetValue("Tarea_Proxima_Corrida", New TValue(_Cols.Proxima_Corrida))
            SqlUpdate.SetValue("Tarea_Sin_Fin", New TValue(_Cols.Sin_Fin))

            ' All three conditions are needed: Tarea_id is numbered separately within each Emp_id
            ' and Suc_id pair by GetNext_Identity, so it alone does not single out one row.
            SqlUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SqlUpdate.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            SqlUpdate.Where(New TField("Tarea_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarea_id))

            If SqlUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, SqlUpdate.MSG_Error, "Modify")
                _MsgError = SqlUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row identified by the three keys in _Cols; _Cols itself is not cleared
    ''' afterwards, so it still holds the deleted values.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Tarea_Definicion"

            Delete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Delete.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Delete.Where(New TField("Tarea_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarea_id))

            If Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one task by its full key and, when found, makes it the current record.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Tarea_id"))
            Query.Selected(New TField("A", "Tarea_Nombre"))
            Query.Selected(New TField("A", "Tarea_Descripcion"))
            Query.Selected(New TField("A", "Tarea_Habilitar"))
            Query.Selected(New TField("A", "Tarea_Tipo_Frecuencia"))
            Query.Selected(New TField("A", "Tarea_Inicio_Incremento"))
            Query.Selected(New TField("A", "Tarea_Incremento_Frecuencia"))
            Query.Selected(New TField("A", "Tarea_Tipo_Periodicidad"))
            Query.Selected(New TField("A", "Tarea_Arranque_Ejecucion_Unica"))
            Query.Selected(New TField("A", "Tarea_Periodicidad_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Periodicidad_Tiempo"))
            Query.Selected(New TField("A", "Tarea_Hora_Inicio_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Hora_Final_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Fec_Inicio"))
            Query.Selected(New TField("A", "Tarea_Fec_Final"))
            Query.Selected(New TField("A", "Tarea_Estatus"))
            Query.Selected(New TField("A", "Tarea_Ultima_Corrida"))
            Query.Selected(New TField("A", "Tarea_Proxima_Corrida"))
            Query.Selected(New TField("A", "Tarea_Sin_Fin"))

            Query.From(New TFrom("Tarea_Definicion", "A", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Tarea_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarea_id))
            ' Three outcomes: a row found returns True with _Cols filled; no row returns False
            ' with _Eof set and the message No hay datos; a failed query returns False with the
            ' query's message. Callers must check _Eof or _MsgError to tell the two False cases
            ' apart.
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added, and Record_Load reads table 0, row 0,
                    ' so this result has to become the first table.
                    Me.Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' In this branch _Data is left as it was; only _Cols is reset to its initial
                    ' values.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fetches a list of tasks into _Data for the company and branch given in Param, without
    ''' touching the keys in _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Tarea_id"))
            Query.Selected(New TField("A", "Tarea_Nombre"))
            Query.Selected(New TField("A", "Tarea_Descripcion"))
            Query.Selected(New TField("A", "Tarea_Habilitar"))
            Query.Selected(New TField("A", "Tarea_Tipo_Frecuencia"))
            Query.Selected(New TField("A", "Tarea_Inicio_Incremento"))
            Query.Selected(New TField("A", "Tarea_Incremento_Frecuencia"))
            Query.Selected(New TField("A", "Tarea_Tipo_Periodicidad"))
            Query.Selected(New TField("A", "Tarea_Arranque_Ejecucion_Unica"))
            Query.Selected(New TField("A", "Tarea_Periodicidad_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Periodicidad_Tiempo"))
            Query.Selected(New TField("A", "Tarea_Hora_Inicio_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Hora_Final_Recurrente"))
            Query.Selected(New TField("A", "Tarea_Fec_Inicio"))
            Query.Selected(New TField("A", "Tarea_Fec_Final"))
            Query.Selected(New TField("A", "Tarea_Estatus"))
            Query.Selected(New TField("A", "Tarea_Ultima_Corrida"))
            Query.Selected(New TField("A", "Tarea_Proxima_Corrida"))
            Query.Selected(New TField("A", "Tarea_Sin_Fin"))

            Query.From(New TFrom("Tarea_Definicion", "A", True))

            ' Company and branch always restrict the result, whatever the filter type.
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            ' The filter type adds at most one more condition: Id gives an exact Tarea_id match,
            ' Nombre a Parecido match on the name. Any other TipoFiltro value adds nothing, so
            ' every task of the company and branch is returned.
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Tarea_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Tarea_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' An empty result still counts as success and returns True, with _Eof showing
            ' emptiness. Example: RowCount 0 gives _Eof True, RowCount 4 gives False. _Cols is
            ' reset rather than loaded, so callers read the rows from _Data, not from Col.
            If Query.Open Then
                _Eof = (Query.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols. It expects at least one row,
    ''' which ListKey checks before calling it. Key columns are read as they are; every other column
    ''' falls back to an empty string when it holds DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initializing first means that if a column read fails partway, the fields not yet reached
        ' keep their initial values instead of the previous record's.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Tarea_id = .Item("Tarea_id")
            ' IIf evaluates both branches, but reading .Item twice has no side effect here; only
            ' the chosen value is assigned.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Tarea_Nombre")), .Item("Tarea_Nombre"), "")
            _Cols.Descripcion = IIf(Not IsDBNull(.Item("Tarea_Descripcion")), .Item("Tarea_Descripcion"), "")
            _Cols.Habilitar = IIf(Not IsDBNull(.Item("Tarea_Habilitar")), .Item("Tarea_Habilitar"), "")
            _Cols.Tipo_Frecuencia = IIf(Not IsDBNull(.Item("Tarea_Tipo_Frecuencia")), .Item("Tarea_Tipo_Frecuencia"), "")
            _Cols.Inicio_Incremento = IIf(Not IsDBNull(.Item("Tarea_Inicio_Incremento")), .Item("Tarea_Inicio_Incremento"), "")
            _Cols.Incremento_Frecuencia = IIf(Not IsDBNull(.Item("Tarea_Incremento_Frecuencia")), .Item("Tarea_Incremento_Frecuencia"), "")
            _Cols.Tipo_Periodicidad = IIf(Not IsDBNull(.Item("Tarea_Tipo_Periodicidad")), .Item("Tarea_Tipo_Periodicidad"), "")
            _Cols.Arranque_Ejecucion_Unica = IIf(Not IsDBNull(.Item("Tarea_Arranque_Ejecucion_Unica")), .Item("Tarea_Arranque_Ejecucion_Unica"), "")
            _Cols.Periodicidad_Recurrente = IIf(Not IsDBNull(.Item("Tarea_Periodicidad_Recurrente")), .Item("Tarea_Periodicidad_Recurrente"), "")
            _Cols.Periodicidad_Tiempo = IIf(Not IsDBNull(.Item("Tarea_Periodicidad_Tiempo")), .Item("Tarea_Periodicidad_Tiempo"), "")
            _Cols.Hora_Inicio_Recurrente = IIf(Not IsDBNull(.Item("Tarea_Hora_Inicio_Recurrente")), .Item("Tarea_Hora_Inicio_Recurrente"), "")
            _Cols.Hora_Final_Recurrente = IIf(Not IsDBNull(.Item("Tarea_Hora_Final_Recurrente")), .Item("Tarea_Hora_Final_Recurrente"), "")
            _Cols.Fec_Inicio = IIf(Not IsDBNull(.Item("Tarea_Fec_Inicio")), .Item("Tarea_Fec_Inicio"), "")
            _Cols.Fec_Final = IIf(Not IsDBNull(.Item("Tarea_Fec_Final")), .Item("Tarea_Fec_Final"), "")
            _Cols.Estatus = IIf(Not IsDBNull(.Item("Tarea_Estatus")), .Item("Tarea_Estatus"), "")
            _Cols.Ultima_Corrida = IIf(Not IsDBNull(.Item("Tarea_Ultima_Corrida")), .Item("Tarea_Ultima_Corrida"), "")
            _Cols.Proxima_Corrida = IIf(Not IsDBNull(.Item("Tarea_Proxima_Corrida")), .Item("Tarea_Proxima_Corrida"), "")
            _Cols.Sin_Fin = IIf(Not IsDBNull(.Item("Tarea_Sin_Fin")), .Item("Tarea_Sin_Fin"), "")
        End With
    End Sub
    ''' <summary>
    ''' Returns the next Tarea_id for the Emp_id and Suc_id currently in _Cols, so those two must be
    ''' set before Insert calls it. The count runs per company and branch, not across the whole
    ''' table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Tarea_Id"), "Maximo"))

        Query.From(New TFrom("Tarea_Definicion", "A", True))

        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

        If Query.Open Then
            ' MAX over no rows yields one row holding NULL, so the first task of a company and
            ' branch gets 1; otherwise the highest id plus one is returned, for example 12 gives
            ' 13.
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises an error, so no id is returned and Insert reports the
            ' query's message.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
End Class
