' Manages the Video catalog table for one company at a time: inserting, updating, deleting,
' loading by key and listing videos, plus finding the video that is scheduled to play at a branch
' at a given moment. Every method reads its inputs from or writes its results into the shared
' _Cols record, so callers fill _Cols (at least Emp_Id, and Video_Id for keyed calls) before
' calling. Query results are also kept in the inherited _Data set with _Eof telling whether rows
' came back. Failures are never thrown to the caller; they are logged through Save_Msg and exposed
' in _MsgError, with the method returning False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar

Public Class TVideo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: input for Insert, Modify, Remove and ListKey, and output of ListKey and
    ''' ListVideoActivo.
    ''' </summary>
    Private _Cols As New TRegVideo
    ''' <summary>
    ''' Audit log writer, used only by Remove to record the executed DELETE statement.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegVideo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVideo)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' The new id is computed from _Cols.Emp_Id before the insert, so Emp_Id must already
            ' be set; the id is written back into _Cols so the caller can read the key of the new
            ' row. If the id query fails it throws and the Catch below turns that into a False
            ' result.
            Dim Cmd As New TInsert(_Transaccion.Conexion)
            Cmd.Table = "Video"
            _Cols.Video_Id = GetNext_Identity()
            Cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))

            ' Video_Archivo is not part of this insert, nor of Modify; only the name, active and
            ' mute flags are stored here.
            Cmd.Into("Video_Id", New TValue(_Cols.Video_Id))
            Cmd.Into("Video_Nombre", New TValue(_Cols.Nombre))
            Cmd.Into("Video_Activo", New TValue(_Cols.Activo))
            Cmd.Into("Video_Mute", New TValue(_Cols.Mute))
            Cmd.Into("Video_Fec_Actualizacion", New TValue(Now))

            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            ' Only the descriptive columns and the update timestamp change; Emp_Id and Video_Id
            ' form the key that selects the row and are never rewritten.
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Video"

            Cmd.SetValue("Video_Nombre", New TValue(_Cols.Nombre))
            Cmd.SetValue("Video_Activo", New TValue(_Cols.Activo))
            Cmd.SetValue("Video_Mute", New TValue(_Cols.Mute))
            Cmd.SetValue("Video_Fec_Actualizacion", New TValue(Now))

            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        ' Dependent rows in TVideoFS for the same company and video are removed first, before the
        ' Video row itself is deleted. This runs outside the Try, so an exception here is not
        ' caught by this method.
        Dim oFList As New TVideoFS(_Transaccion.Conexion)
        oFList.Col.Emp_Id = _Cols.Emp_Id
        oFList.Col.Video_Id = _Cols.Video_Id
        oFList.Remove()
        Try
            _Bitacora.Concepto = Me.GetType.Name

            Dim Cmd As New TDelete(_Transaccion.Conexion)
            Cmd.Table = "Video"
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))
            If Cmd.Execute Then
                ' The log entry stores the SQL text that was just executed, together with the
                ' company id and zero placeholders for the other numeric fields.
                _Bitacora.Add("Video", Cmd.SQL, _Cols.Emp_Id,
                            0, 0, 0,
                            "")
                Try
                    ' Saving the log runs inside its own transaction; if it fails, the log write
                    ' is rolled back and the message stored, but the method still returns True
                    ' because the delete itself has already executed.
                    _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar() Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()
                Catch ex As Exception
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                End Try
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Remove")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            ' Loads a single video by its full key (Emp_Id, Video_Id), both taken from _Cols.
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Video_Id"))
            Cmd.Selected(New TField("A", "Video_Nombre"))
            Cmd.Selected(New TField("A", "Video_Archivo"))
            Cmd.Selected(New TField("A", "Video_Activo"))
            Cmd.Selected(New TField("A", "Video_Mute"))

            Cmd.From(New TFrom("Video", "A"))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If Cmd.Open Then
                ' With a row found, the result table replaces any earlier data and Record_Load
                ' copies its first row into _Cols; with no rows, _Cols is reset and False is
                ' returned with _Eof set.
                If Cmd.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Cmd.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Cmd.MSG_Error, "ListKey")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)

            ' Columns are aliased (Id, Nombre, Archivo) so the result table shown to callers has
            ' short names; Record_Load expects the raw column names and is therefore not used
            ' here.
            Cmd.Selected(New TField("A", "Video_Id", "Id"))
            Cmd.Selected(New TField("A", "Video_Nombre", "Nombre"))
            Cmd.Selected(New TField("A", "Video_Archivo", "Archivo"))

            Cmd.From(New TFrom("Video", "A"))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' TipoFiltro picks one extra condition: a pattern match on the name, or an exact id.
            ' Any other value leaves only the company filter, listing all of that company's
            ' videos.
            If Param.TipoFiltro = TParam.Nombre Then
                Cmd.Where(New TField("A", "Video_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Cmd.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Cmd.OrdenBy(New TField("A", "Video_Nombre"))
            If Cmd.Open() Then
                ' An empty result still returns True; callers tell "no rows" apart from a failure
                ' by _Eof rather than by the return value. _Cols is reset because the list does
                ' not represent one current record.
                _Eof = Cmd.RowCount <= 0
                Clear()
                _Data.Tables.Add(Cmd.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "List")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same filtering as List, but returns typed records holding only Id and Name instead of
    ''' filling _Data. No matching rows gives an empty list, while a failed query gives Nothing, so
    ''' callers can tell the two apart.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegVideo)
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Dim oLisVideo As New List(Of TRegVideo)
            Cmd.Selected(New TField("A", "Video_Id", "Id"))
            Cmd.Selected(New TField("A", "Video_Nombre", "Nombre"))

            Cmd.From(New TFrom("Video", "A"))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                Cmd.Where(New TField("A", "Video_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Cmd.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Cmd.OrdenBy(New TField("A", "Video_Nombre"))
            If Cmd.Open() Then
                oLisVideo = (From A In Cmd.Data.Rows Select New TRegVideo With {.Video_Id = A("Id"), _
                                                                                  .Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(Cmd.MSG_Error)
            End If
            Return oLisVideo
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ListVideoActivo(ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pFecha As Date, ByVal pDia As String) As TRegVideo
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            ' The weekday text picks the schedule column to test, for example pDia "Lunes" makes
            ' the column name Video_DiaLunes.
            Dim _dia = "Video_Dia" & pDia
            ' The date is cut to midnight so it can be compared against the start and end dates of
            ' a program, while the time of day is placed on the fixed base day written in the
            ' code, so that 14:30 on any day compares as 14:30 against the hour columns.
            Dim vFecha As Date = pFecha.ToShortDateString & " 00:00:00"
            Dim vHora As Date = "1900/01/01" & " " & pFecha.ToShortTimeString

            Cmd.Selected(New TField("A", "Video_Id", "Id"))
            Cmd.Selected(New TField("A", "Video_Nombre", "Nombre"))
            Cmd.Selected(New TField("A", "Video_Archivo", "Archivo"))
            Cmd.Selected(New TField("A", "Video_Activo", "Activo"))
            Cmd.Selected(New TField("A", "Video_Mute", "Silencio"))

            ' Three tables are joined through the Where conditions: the video, its programs
            ' (matched on company and video) and the branch assignment of each program (matched on
            ' company and program).
            Cmd.From(New TFrom("Video", "A"))
            Cmd.From(New TFrom("Video_Programa", "B"))
            Cmd.From(New TFrom("Video_Programa_x_Sucursal", "C"))

            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
            Cmd.Where(New TField("A", "Video_Activo"), OperadoresFiltros.Igual, New TValue(1))
            ' Only active videos that have a file name are candidates.
            Cmd.Where(New TField("A", "Video_Archivo"), OperadoresFiltros.Diferente, New TValue(""))

            Cmd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Cmd.Where(New TField("B", "Video_Id"), OperadoresFiltros.Igual, New TField("A", "Video_Id"))
            Cmd.Where(New TField("B", _dia), OperadoresFiltros.Igual, New TValue(1))
            ' The moment must fall inside the date range and inside the daily hour range of the
            ' program, with both bounds inclusive.
            Cmd.Where(New TField("B", "Video_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(vFecha))
            Cmd.Where(New TField("B", "Video_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(vFecha))
            Cmd.Where(New TField("B", "Video_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(vHora))
            Cmd.Where(New TField("B", "Video_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(vHora))

            Cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Cmd.Where(New TField("C", "Programa_Id"), OperadoresFiltros.Igual, New TField("B", "Programa_Id"))
            Cmd.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucID))


            If Cmd.Open() Then
                _Eof = Cmd.RowCount <= 0
                Clear()
                _Data.Tables.Add(Cmd.Data)
                _MsgError = ""
                _Cols.Initialize()
                ' No ordering is set, so when several programs match, the video returned is
                ' whichever row the query returns first. The Activo test repeats the Video_Activo
                ' filter above, so a row read here is normally active.
                If Cmd.RowCount > 0 Then
                    With Cmd.Data.Rows(0)
                        _Cols.Video_Id = .Item("Id")
                        _Cols.Activo = .Item("Activo")
                        _Cols.Nombre = .Item("Nombre")
                        _Cols.Archivo = .Item("Archivo")
                        _Cols.Mute = .Item("Silencio")
                        If _Cols.Activo Then
                            Return _Cols
                        Else
                            Return Nothing
                        End If

                    End With
                End If
                ' Reached when nothing is scheduled; callers receive Nothing both for "no video"
                ' and for an error, with _MsgError empty only in the first case.
                Return Nothing
            Else
                Save_Msg(Me, Cmd.MSG_Error, "ListVideoActivo")
                _MsgError = Cmd.MSG_Error
                Return Nothing
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the loaded table into _Cols, so it assumes _Data holds at least one
    ''' row with the raw column names selected by ListKey. Null columns get defaults: an empty name
    ''' or file, and True for the active and mute flags.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Video_Id = .Item("Video_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Video_Nombre")), .Item("Video_Nombre"), "")
            _Cols.Archivo = IIf(Not IsDBNull(.Item("Video_Archivo")), .Item("Video_Archivo"), "")
            _Cols.Activo = IIf(Not IsDBNull(.Item("Video_Activo")), .Item("Video_Activo"), True)
            _Cols.Mute = IIf(Not IsDBNull(.Item("Video_Mute")), .Item("Video_Mute"), True)

        End With
    End Sub
    ''' <summary>
    ''' Video ids are numbered per company: the next id is that company's highest Video_Id plus one.
    ''' For example, a maximum of 7 gives 8. A company with no videos (MAX is NULL) gives 1, and a
    ''' failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Cmd As New TQuery(_Transaccion.Conexion)
        Cmd.Selected(New TMax(New TField("A", "Video_id"), "Maximo"))
        Cmd.From(New TFrom("Video", "A"))
        Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Cmd.Open Then
            If Not IsDBNull(Cmd.Data.Rows(0).Item("Maximo")) Then
                Return Cmd.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        End If
        Throw New Exception(Cmd.MSG_Error)
    End Function
End Class
