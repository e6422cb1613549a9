' Manages the alert-type records of the PV_Tipo_Alerta table for one company at a time, using the
' TManagerTable base and its query builders. Callers fill Col and then call Insert, Modify or
' Remove. To read one row back into Col, they set Emp_Id and Tipo_Alerta_Id and call ListKey. List
' keeps a filtered result in the inherited data set, while Lista and Lista_Por_Estado return typed
' lists. Insert and Modify refuse a priority already held by another alert type of the same
' company, and Remove logs the deleted key and the delete statement to the audit log inside one
' transaction.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TPVTipoAlerta
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by the whole class: Insert, Modify, Remove and the priority check read
    ''' their values from it, while ListKey and Insert write results back into it.
    ''' </summary>
    Private _Cols As New TRegPVTipoAlerta
    'Variable para dejar en bitacora
    Private _Bitacora As New TBitacoraSQL

    ''' <summary>
    ''' The connection goes to the base class; every command below runs on the inherited
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Replacing Col swaps the record object that every method reads from, so set it before calling
    ''' Insert, Modify, Remove or ListKey.
    ''' </summary>
    Public Property Col As TRegPVTipoAlerta
        Get
            Return _Cols
        End Get
        Set(value As TRegPVTipoAlerta)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' Runs without an explicit transaction: the priority check, the insert and the
            ' identity read each go straight to the connection. No ID column is written, so the
            ' database assigns it, and the new value is then copied into Col.Tipo_Alerta_Id.
            Dim Args As New TInsert(_Transaccion.Conexion)
            ' The check returns True for a duplicate priority and also for its own failure; in
            ' both cases the reason is already in _MsgError, so only False is returned here.
            If Validar_Existe_Prioridad() Then
                Return False
            End If
            Args.Table = "PV_Tipo_Alerta"
            Args.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Args.Into("PV_Tipo_Alerta_Nombre", New TValue(_Cols.Nombre))
            Args.Into("PV_Tipo_Alerta_Prioridad", New TValue(_Cols.Prioridad))
            Args.Into("PV_Tipo_Alerta_Activa", New TValue(_Cols.Activa))
            ' The update timestamp comes from the application clock, not from the database.
            Args.Into("PV_Tipo_Alerta_Fec_Actualizacion", New TValue(Now))

            If Not Args.Execute Then
                Save_Msg(Me, Args.MSG_Error, "Insert")
                _MsgError = Args.MSG_Error
                Return False
            End If
            ' @@IDENTITY gives the last identity this connection generated. If this query
            ' does not open, Insert returns False with the reason in _MsgError.
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("@@IDENTITY"))
            If Q1.Open Then
                ' Rows(0)(0) is the single selected value; if no identity was produced, the cast
                ' to Integer throws and the Catch reports it.
                _Cols.Tipo_Alerta_Id = CType(Q1.Data.Rows(0)(0), Integer)
            Else
                Save_Msg(Me, Q1.MSG_Error, "Insert")
                _MsgError = Q1.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim fechaActual As DateTime = Now
            ' The transaction wraps both the priority check and the update; every exit path,
            ' including the refusal and the Catch, ends in Commit.
            _Transaccion.BeginTransaction()
            Dim Arg As New TUpdate(_Transaccion.Conexion)

            ' A refused priority returns False with the message set by the check, and the update
            ' never runs.
            If Validar_Existe_Prioridad() Then
                _Transaccion.Commit()
                Return False
            End If

            Arg.Table = "PV_Tipo_Alerta"
            Arg.SetValue("PV_Tipo_Alerta_Nombre", New TValue(_Cols.Nombre))
            Arg.SetValue("PV_Tipo_Alerta_Prioridad", New TValue(_Cols.Prioridad))
            Arg.SetValue("PV_Tipo_Alerta_Activa", New TValue(_Cols.Activa))
            Arg.SetValue("PV_Tipo_Alerta_Fec_Actualizacion", New TValue(Now))
            ' Emp_Id and Tipo_Alerta_Id form the filter and are not updated, so Modify cannot move
            ' a record to another company or ID. For example, Emp_Id 2 with ID 5 changes only that
            ' row.
            Arg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Arg.Where(New TField("PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Alerta_Id))

            ' A failed update becomes an exception, so the Catch records it in the log and in
            ' _MsgError.
            If Not Arg.Execute Then Throw New Exception(Arg.MSG_Error)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.Commit()
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Try
            'graba los datos en la bitácora antes de borrar el registro
            _Transaccion.BeginTransaction()

            ' The log concept is the runtime class name, which is TPVTipoAlerta here or the name
            ' of a derived class.
            _Bitacora.Concepto = Me.GetType().Name
            ' Key rows are logged before the delete, while the lookup query can still find them;
            ' after the delete nothing would match.
            If Not GuardarBitacoraBorrar() Then Throw New Exception(_MsgError)

            Dim Arg As New TDelete(_Transaccion.Conexion)
            Arg.Table = "PV_Tipo_Alerta"
            Arg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Arg.Where(New TField("PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Alerta_Id))

            If Not Arg.Execute Then Throw New Exception(Arg.MSG_Error)

            ' Arg.SQL is the statement that just ran, so the log holds the exact delete that was
            ' executed.
            _Bitacora.Add("PV_Tipo_Alerta", Arg.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' The delete and the audit log are committed together. If Guardar fails,
            ' the rollback also undoes the delete.
            If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            ' Undoes whatever this transaction had already written, whether the key log, the
            ' delete or the audit entry.
            _Transaccion.RollBack()

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one record by its full key, which is Emp_Id plus Tipo_Alerta_Id taken from Col, and
    ''' Record_Load copies the row back into Col. For example, Emp_Id 2 with ID 5 and no such row
    ''' returns False, sets Eof and resets Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "Emp_Id"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Id"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Nombre"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Prioridad"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Fec_Actualizacion"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Activa"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("A", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Alerta_Id))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so this result must be the first table held in
                    ' _Data.
                    _Data.Tables.Add(Q1.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query that fails to open leaves _Eof and Col as they were.
                Save_Msg(Me, Q1.MSG_Error, "ListKey")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch e As Exception
            Save_Msg(Me, e.Message, e.Source)
            _MsgError = e.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the query opens, even with no rows, so callers check Eof to detect an
    ''' empty result. The rows stay in the inherited data set with only Id and Nombre, and Col is
    ''' reset so that no single record is current.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Id", "Id"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Nombre", "Nombre"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' A TipoFiltro other than Nombre or Id adds no filter, so every alert type of the
            ' company is listed.
            If Param.TipoFiltro = TParam.Nombre Then
                Q1.Where(New TField("A", "PV_Tipo_Alerta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Q1.Where(New TField("A", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            If Q1.Open Then
                _Eof = Q1.RowCount <= 0
                Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filtering as List but also returns priority and the active flag, ordered by
    ''' name and mapped into new records. No rows give an empty list. A failed query, or a NULL in a
    ''' mapped column, raises an exception and returns Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPVTipoAlerta)
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim qResult As New List(Of TRegPVTipoAlerta)
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Id", "Id"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Nombre", "Nombre"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Prioridad", "Prioridad"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Activa", "Activa"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))

            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Q1.Where(New TField("A", "PV_Tipo_Alerta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Q1.Where(New TField("A", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Q1.OrdenBy(New TField("A", "PV_Tipo_Alerta_Nombre"), TipoOrden.Ninguno)

            If Q1.Open Then
                ' Emp_Id is not selected, so the records built here carry only ID, name, priority
                ' and active flag.
                qResult = (From A In Q1.Data.Rows
                           Select New TRegPVTipoAlerta With {.Tipo_Alerta_Id = CInt(A("Id")),
                                                             .Nombre = CStr(A("Nombre")),
                                                             .Prioridad = CInt(A("Prioridad")),
                                                             .Activa = CBool(A("Activa"))}).ToList
            Else
                Throw New Exception(Q1.MSG_Error)
            End If
            Return qResult
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lists the company's alert types whose active flag equals pParam.Estado, returning only ID
    ''' and name, ordered by name. When no row matches, the result stays Nothing, which is the same
    ''' value the Catch returns on failure.
    ''' </summary>
    Public Function Lista_Por_Estado(ByVal pParam As ParamFilter) As List(Of TRegPVTipoAlerta)
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim qResult As List(Of TRegPVTipoAlerta) = Nothing
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Id", "Id"))
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Nombre", "Nombre"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))

            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Q1.Where(New TField("PV_Tipo_Alerta_Activa"), OperadoresFiltros.Igual, New TValue(pParam.Estado))

            Q1.OrdenBy(New TField("A", "PV_Tipo_Alerta_Nombre"), TipoOrden.Ninguno)

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    qResult = (From A In Q1.Data.Rows
                               Select New TRegPVTipoAlerta With {.Tipo_Alerta_Id = CInt(A("Id")),
                                                                 .Nombre = CStr(A("Nombre"))}).ToList
                End If
            Else
                Throw New Exception(Q1.MSG_Error)
            End If

            Return qResult
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True means "refuse". A matching row counts only when its ID differs from the current
    ''' one. For example, if type 5 holds priority 3, saving type 5 with priority 3 passes, but
    ''' type 7 with priority 3 is refused. The lookup is limited to the current Emp_Id and compares only
    ''' the first row returned. An exception also returns True, so a failed check blocks the
    ''' write.
    ''' </summary>
    Private Function Validar_Existe_Prioridad() As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "PV_Tipo_Alerta_Id"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("A", "PV_Tipo_Alerta_Prioridad"), OperadoresFiltros.Igual, New TValue(_Cols.Prioridad))
            ' If the query fails to open, no duplicate is found and the check returns False, so
            ' the write goes ahead.
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    If Q1.Data.Rows(0)("PV_Tipo_Alerta_Id") <> _Cols.Tipo_Alerta_Id Then
                        _MsgError = "Ya se encuentra registrado un tipo de alerta con la misma prioridad"
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Sets only the update timestamp of the record keyed by Col's Emp_Id and Tipo_Alerta_Id to the
    ''' given date. On failure it returns False with the reason in _MsgError and writes nothing to
    ''' the log.
    ''' </summary>
    Private Function Modificar_Fecha_PV_Tipo_Alerta(pFecha_Act As Date) As Boolean
        Try
            Dim Args As New TUpdate(_Transaccion.Conexion)
            Args.Table = "PV_Tipo_Alerta"
            Args.SetValue("PV_Tipo_Alerta_Fec_Actualizacion", New TValue(pFecha_Act))
            Args.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Args.Where(New TField("PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Alerta_Id))

            If Args.Execute Then
                Return True
            End If

            _MsgError = Args.MSG_Error
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one deleted-table entry for each row found under Col's key, holding the table name
    ''' and that row's ID as Consecutivo. If no row matches, nothing is written and it still returns
    ''' True, so Remove goes on to the delete.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Try
            Dim TablaBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("PV_Tipo_Alerta_Id"))
            Q1.From(New TFrom("PV_Tipo_Alerta", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("A", "PV_Tipo_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Alerta_Id))

            If Not Q1.Open Then
                Throw New Exception(Q1.MSG_Error)
            End If

            For Each DRow As DataRow In Q1.Data.Rows
                ' The same TablaBorrar object is reused, and its fields are overwritten before
                ' each Insert.
                TablaBorrar.Col.Tabla_Nombre = "PV_Tipo_Alerta"
                TablaBorrar.Col.Consecutivo = CType(DRow("PV_Tipo_Alerta_Id"), Long)
                If Not TablaBorrar.Insert() Then
                    Throw New Exception(TablaBorrar.MSG_Error)
                End If
            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assumes Tables(0) holds at least one row with all six columns, which ListKey ensures by
    ''' checking RowCount first; a NULL in any column makes its CType conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Ro As DataRow
        ' Initialize runs first so that any property not set below is reset instead of keeping a
        ' value from a previous record.
        _Cols.Initialize()
        Ro = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CType(Ro("Emp_Id"), Integer)
        _Cols.Tipo_Alerta_Id = CType(Ro("PV_Tipo_Alerta_Id"), Integer)
        _Cols.Nombre = CType(Ro("PV_Tipo_Alerta_Nombre"), String)
        _Cols.Prioridad = CType(Ro("PV_Tipo_Alerta_Prioridad"), Integer)
        _Cols.Fecha_Actualizacion = CType(Ro("PV_Tipo_Alerta_Fec_Actualizacion"), DateTime)
        _Cols.Activa = CType(Ro("PV_Tipo_Alerta_Activa"), Boolean)
        Ro = Nothing
    End Sub

    ''' <summary>
    ''' Next ID is the per-company maximum plus one. For example, if the maximum is 7, it
    ''' returns 8. MAX over no rows is NULL, which gives 1. A failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "PV_Tipo_Alerta_Id"), "Maximo"))
        Q.From(New TFrom("PV_Tipo_Alerta", "A", True))
        Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Q.Open Then
            If IsDBNull(Q.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0)("Maximo") + 1
            End If
        End If
        Throw New Exception(Q.MSG_Error)
    End Function

End Class
