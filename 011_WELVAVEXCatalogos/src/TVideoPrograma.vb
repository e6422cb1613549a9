' Stores and reads rows of Video_Programa, where each row links a named program of a company
' (Emp_Id) to a video, with a date range, an hour range and seven day columns. Callers fill _Cols
' and then call Insert or Modify, which both run the overlap check against the company's other
' programs before writing. To work on one record, callers set its two keys and call ListKey or
' Remove. List fills the inherited _Data table for display, and Lista returns typed records joined
' to Video for the video name. The public operations catch their own exceptions, pass the message
' to Metodos.Save_Msg and report failure as False or Nothing with _MsgError set.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TVideoPrograma
    Inherits TManagerTable

    ''' <summary>
    ''' The current record is shared by every operation in the class: its fields are read by Insert,
    ''' Modify, Remove and the overlap check, and they are written by Record_Load and by Insert's id
    ''' assignment.
    ''' </summary>
    Private _Cols As TRegVideoPrograma = New TRegVideoPrograma
    ''' <summary>
    ''' Only Remove uses this SQL log, and it sets Concepto on each call before adding entries.
    ''' </summary>
    Private _Bitacora As TBitacoraSQL = New TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting this replaces the record that later calls will read and write, so assign it before
    ''' calling Insert, Modify, Remove or ListKey.
    ''' </summary>
    Public Property Col() As TRegVideoPrograma
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVideoPrograma)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds _Cols as a new row only when Validar_Fechas_Horas_Programa passes. If the check fails,
    ''' control reaches End Function without a Return, so the caller gets False with the conflict or
    ''' query message already in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim str As TInsert = New TInsert(_Transaccion.Conexion)

            If Validar_Fechas_Horas_Programa() Then
                ' The id is taken after validation, so a rejected insert leaves Programa_Id as it
                ' was. The value is MAX+1 within this Emp_Id, so the pair Emp_Id and Programa_Id
                ' is the key that Modify, Remove and ListKey filter on.
                _Cols.Programa_Id = CInt(GetNext_Identity())
                str.Table = "Video_Programa"
                str.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                str.Into("Programa_Id", New TValue(_Cols.Programa_Id))
                str.Into("Programa_Nombre", New TValue(_Cols.Programa_Nombre))
                str.Into("Video_Id", New TValue(_Cols.Video_Id))
                str.Into("Video_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                str.Into("Video_Fecha_Final", New TValue(_Cols.Fecha_Final))
                str.Into("Video_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                str.Into("Video_Hora_Final", New TValue(_Cols.Hora_Final))
                str.Into("Video_Dia1", New TValue(_Cols.Dia1))
                str.Into("Video_Dia2", New TValue(_Cols.Dia2))
                str.Into("Video_Dia3", New TValue(_Cols.Dia3))
                str.Into("Video_Dia4", New TValue(_Cols.Dia4))
                str.Into("Video_Dia5", New TValue(_Cols.Dia5))
                str.Into("Video_Dia6", New TValue(_Cols.Dia6))
                str.Into("Video_Dia7", New TValue(_Cols.Dia7))
                ' The update stamp always comes from the clock at write time and never from _Cols.
                str.Into("Video_Fec_Actualizacion", New TValue(Now))

                ' A failed execute is logged under "Insert", and the builder's message is copied
                ' to _MsgError for the caller.
                If str.Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, str.MSG_Error, "Insert")
                    _MsgError = str.MSG_Error
                    Return False
                End If
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same overlap check as Insert and returns False in the same way when it fails. Only
    ''' the non-key columns are rewritten.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim str As TUpdate = New TUpdate(_Transaccion.Conexion)

            If Validar_Fechas_Horas_Programa() Then
                str.Table = "Video_Programa"
                str.SetValue("Programa_Nombre", New TValue(_Cols.Programa_Nombre))
                str.SetValue("Video_Id", New TValue(_Cols.Video_Id))
                str.SetValue("Video_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                str.SetValue("Video_Fecha_Final", New TValue(_Cols.Fecha_Final))
                str.SetValue("Video_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                str.SetValue("Video_Hora_Final", New TValue(_Cols.Hora_Final))
                str.SetValue("Video_Dia1", New TValue(_Cols.Dia1))
                str.SetValue("Video_Dia2", New TValue(_Cols.Dia2))
                str.SetValue("Video_Dia3", New TValue(_Cols.Dia3))
                str.SetValue("Video_Dia4", New TValue(_Cols.Dia4))
                str.SetValue("Video_Dia5", New TValue(_Cols.Dia5))
                str.SetValue("Video_Dia6", New TValue(_Cols.Dia6))
                str.SetValue("Video_Dia7", New TValue(_Cols.Dia7))
                str.SetValue("Video_Fec_Actualizacion", New TValue(Now))
                ' Emp_Id and Programa_Id appear only in the filter, never in the SET list, so this
                ' method cannot move a program to another company or id.
                str.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                str.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

                If str.Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, str.MSG_Error, "Modify")
                    _MsgError = str.MSG_Error
                    Return False
                End If
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the program's rows from Video_Programa_x_Sucursal first, then the row in
    ''' Video_Programa, and logs each successful delete to the SQL log. If the first delete fails,
    ''' the program row is not touched.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' The class name is recorded as the concept for both log entries written below.
            _Bitacora.Concepto = Me.GetType.Name
            Dim str As TDelete = New TDelete(_Transaccion.Conexion)
            str.Table = "Video_Programa_x_Sucursal"
            str.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            str.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

            If str.Execute Then
                ' Each log entry holds the table name, the SQL text just run and the company id.
                ' The second entry also carries Programa_Id.
                _Bitacora.Add("Video_Programa_x_Sucursal", str.Sql, _Cols.Emp_Id, 0, 0, 0, "")
                _Bitacora.Guardar()

                ' The same TDelete object is pointed at the parent table and given the key filter
                ' again before the second execute.
                str.Table = "Video_Programa"
                str.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                str.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

                If str.Execute Then
                    _Bitacora.Add("Video_Programa", str.Sql, _Cols.Emp_Id, _Cols.Programa_Id, 0, 0, "")
                    _Bitacora.Guardar()
                    Return True
                Else
                    Metodos.Save_Msg(Me, str.MSG_Error, "Remove")
                    _MsgError = str.MSG_Error
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, str.MSG_Error, "Remove")
                _MsgError = str.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one program by Emp_Id and Programa_Id into _Cols through Record_Load and returns True
    ''' if found. When no row matches, it sets _Eof, sets _MsgError to "No hay datos", resets _Cols
    ''' and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim str As TQuery = New TQuery(_Transaccion.Conexion)
            str.Selected(New TField("A", "Emp_Id"))
            str.Selected(New TField("A", "Programa_Id"))
            str.Selected(New TField("A", "Programa_Nombre"))
            str.Selected(New TField("A", "Video_Id"))
            str.Selected(New TField("A", "Video_Fecha_Inicio"))
            str.Selected(New TField("A", "Video_Fecha_Final"))
            str.Selected(New TField("A", "Video_Hora_Inicio"))
            str.Selected(New TField("A", "Video_Hora_Final"))
            str.Selected(New TField("A", "Video_Dia1"))
            str.Selected(New TField("A", "Video_Dia2"))
            str.Selected(New TField("A", "Video_Dia3"))
            str.Selected(New TField("A", "Video_Dia4"))
            str.Selected(New TField("A", "Video_Dia5"))
            str.Selected(New TField("A", "Video_Dia6"))
            str.Selected(New TField("A", "Video_Dia7"))
            str.From(New TFrom("Video_Programa", "A", True))
            str.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            str.Where(New TField("Programa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Programa_Id))

            If str.Open Then
                If str.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(str.Data)
                    ' Record_Load reads row 0 of the table just added, so Clear must come before
                    ' the Add so that table index 0 is this result.
                    Me.Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, str.MSG_Error, "ListKey")
                _MsgError = str.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with a display table of the company's programs, joined to Video on Emp_Id and
    ''' Video_Id to get Video_Nombre. Column aliases such as "[Nombre Programa]" act as grid
    ''' headers.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim str As TQuery = New TQuery(_Transaccion.Conexion)
            str.Selected(New TField("A", "Programa_Id", "Id"))
            str.Selected(New TField("A", "Programa_Nombre", "[Nombre Programa]"))
            str.Selected(New TField("A", "Video_Id", "[Video Id]"))
            str.Selected(New TField("B", "Video_Nombre", "[Nombre Video]"))
            ' Dates and hours are sent as formatted strings, with full date-time for the fechas
            ' and HHmmss for the horas, so the table holds text and not date values.
            str.Selected(New TDateTOString(New TField("A", "Video_Fecha_Inicio"), FormatoFechas.YYYYMMddHHmmss, "[Fecha Inicial]"))
            str.Selected(New TDateTOString(New TField("A", "Video_Hora_Inicio"), FormatoFechas.HHmmss, "[Hora Inicial]"))
            str.Selected(New TDateTOString(New TField("A", "Video_Fecha_Final"), FormatoFechas.YYYYMMddHHmmss, "[Fecha Final]"))
            str.Selected(New TDateTOString(New TField("A", "Video_Hora_Final"), FormatoFechas.HHmmss, "[Hora Final]"))
            str.From(New TFrom("Video_Programa", "A", True))
            str.From(New TFrom("Video", "B", True))
            str.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            str.Where(New TField("A", "Programa_Nombre"), OperadoresFiltros.Parecido, Nothing)
            ' Only programs with Video_Id above 0 that have a matching Video row for the same
            ' company are listed.
            str.Where(New TField("A", "Video_Id"), OperadoresFiltros.Mayor, New TValue(0))
            str.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            str.Where(New TField("B", "Video_Id"), OperadoresFiltros.Igual, New TField("A", "Video_Id"))

            ' TParam.Id narrows to one Programa_Id and TParam.Nombre adds a Parecido match on the
            ' name. Any other TipoFiltro lists every qualifying program of Param.Empresa.
            If Param.TipoFiltro = TParam.Id Then
                str.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                str.Where(New TField("A", "Programa_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If str.Open Then
                ' An empty result still returns True, so callers must check _Eof to tell whether
                ' any rows came back.
                _Eof = str.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(str.Data)
                _MsgError = ""
                ' _Cols is reset because this list does not load a current record.
                _Cols.Initialize()

                Return True
            Else
                Metodos.Save_Msg(Me, str.MSG_Error, "List")
                _MsgError = str.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same joined, filtered query as List but keeps the raw typed columns, and it returns
    ''' a List of TRegVideoPrograma. A query with no matches gives an empty list, and any failure
    ''' gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegVideoPrograma)
        Try
            Dim lst As New List(Of TRegVideoPrograma)
            Dim str As TQuery = New TQuery(_Transaccion.Conexion)
            str.Selected(New TField("A", "Programa_Id", "Id"))
            str.Selected(New TField("A", "Programa_Nombre", "Nombre"))
            str.Selected(New TField("A", "Video_Id"))
            str.Selected(New TField("B", "Video_Nombre"))
            str.Selected(New TField("A", "Video_Fecha_Inicio", "Fecha_Inicial"))
            str.Selected(New TField("A", "Video_Hora_Inicio", "Hora_Inicial"))
            str.Selected(New TField("A", "Video_Fecha_Final", "Fecha_Final"))
            str.Selected(New TField("A", "Video_Hora_Final", "Hora_Final"))

            str.From(New TFrom("Video_Programa", "A", True))
            str.From(New TFrom("Video", "B", True))
            str.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            str.Where(New TField("A", "Programa_Nombre"), OperadoresFiltros.Parecido, Nothing)
            str.Where(New TField("A", "Video_Id"), OperadoresFiltros.Mayor, New TValue(0))
            str.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            str.Where(New TField("B", "Video_Id"), OperadoresFiltros.Igual, New TField("A", "Video_Id"))

            If Param.TipoFiltro = TParam.Id Then
                str.Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                str.Where(New TField("A", "Programa_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If str.Open Then
                ' Each row becomes one record through the aliases chosen above, for example "Id"
                ' to Programa_Id and "Fecha_Inicial" to Fecha_Inicio. Emp_Id and the seven Dia
                ' fields are not in the projection and keep the values a new TRegVideoPrograma
                ' starts with.
                lst = (From row In DirectCast(str.Data.Rows, IEnumerable) _
                                        Select New TRegVideoPrograma With _
                                               {.Fecha_Final = row("Fecha_Final"), _
                                                .Fecha_Inicio = row("Fecha_Inicial"), _
                                                .Hora_Final = row("Hora_Final"), _
                                                .Hora_Inicio = row("Hora_Inicial"), _
                                                .Programa_Id = row("Id"), _
                                                .Programa_Nombre = row("Nombre"), _
                                                .Video_Id = row("Video_Id"), _
                                                .Video_Nombre = row("Video_Nombre")}).ToList
            Else
                Metodos.Save_Msg(Me, str.MSG_Error, "List")
                ' This Throw is caught by the method's own Catch, so callers get Nothing with
                ' _MsgError set and do not see an exception.
                Throw New Exception(str.MSG_Error)
            End If

            Return lst
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data's first table into a freshly initialised _Cols. The key columns and
    ''' name are assigned directly, while the date, hour and day columns turn DBNull into "". For
    ''' example, a NULL Video_Dia3 leaves Dia3 as "".
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Programa_Id = .Item("Programa_Id")
            _Cols.Programa_Nombre = .Item("Programa_Nombre")
            _Cols.Video_Id = .Item("Video_Id")
            _Cols.Fecha_Inicio = IIf(Not IsDBNull(.Item("Video_Fecha_Inicio")), .Item("Video_Fecha_Inicio"), "")
            _Cols.Fecha_Final = IIf(Not IsDBNull(.Item("Video_Fecha_Final")), .Item("Video_Fecha_Final"), "")
            _Cols.Hora_Inicio = IIf(Not IsDBNull(.Item("Video_Hora_Inicio")), .Item("Video_Hora_Inicio"), "")
            _Cols.Hora_Final = IIf(Not IsDBNull(.Item("Video_Hora_Final")), .Item("Video_Hora_Final"), "")
            _Cols.Dia1 = IIf(Not IsDBNull(.Item("Video_Dia1")), .Item("Video_Dia1"), "")
            _Cols.Dia2 = IIf(Not IsDBNull(.Item("Video_Dia2")), .Item("Video_Dia2"), "")
            _Cols.Dia3 = IIf(Not IsDBNull(.Item("Video_Dia3")), .Item("Video_Dia3"), "")
            _Cols.Dia4 = IIf(Not IsDBNull(.Item("Video_Dia4")), .Item("Video_Dia4"), "")
            _Cols.Dia5 = IIf(Not IsDBNull(.Item("Video_Dia5")), .Item("Video_Dia5"), "")
            _Cols.Dia6 = IIf(Not IsDBNull(.Item("Video_Dia6")), .Item("Video_Dia6"), "")
            _Cols.Dia7 = IIf(Not IsDBNull(.Item("Video_Dia7")), .Item("Video_Dia7"), "")
        End With
    End Sub

    ''' <summary>
    ''' Checks the current record against the company's other programs in two steps. Step one
    ''' finds programs whose date range contains the new start date or the new end date, or lies
    ''' inside the new range. Step
    ''' two keeps only those whose hours also overlap. Returns False on the first conflict, or
    ''' when a query fails.
    ''' </summary>
    Private Function Validar_Fechas_Horas_Programa() As Boolean
        Try
            Dim idPrograma As Integer = 0
            Dim str As TQuery = New TQuery(_Transaccion.Conexion)
            Dim str2 As TQuery = New TQuery(_Transaccion.Conexion)
            With str
                .Selected(New TField("A", "Programa_Id"))
                .From(New TFrom("Video_Programa", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Excluding the record's own Programa_Id keeps Modify from clashing with the row
                ' it is rewriting. In Insert the id has not been assigned yet at this point.
                .Where(New TField("A", "Programa_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Programa_Id))
                ' The three groups test the stored Video_Fecha_Inicio and Video_Fecha_Final
                ' against the new dates after they pass through Rutinas.GetDate. All comparisons
                ' are inclusive. For example, stored days 5 to 10 against new days 8 to 12 match
                ' the first group, because 5 <= 8 and 10 >= 8.
                .WhereOR(New TWhere(New TField("A", "Video_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Inicio)), Nothing),
                         New TWhere(New TField("A", "Video_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Inicio)), Nothing), True)
                .WhereOR(New TWhere(New TField("A", "Video_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Final)), Nothing),
                         New TWhere(New TField("A", "Video_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Final)), Nothing), False)
                .WhereOR(New TWhere(New TField("A", "Video_Fecha_Inicio"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Inicio)), Nothing),
                         New TWhere(New TField("A", "Video_Fecha_Final"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(_Cols.Fecha_Final)), Nothing), False)
            End With
            If str.Open Then
                If str.RowCount > 0 Then
                    ' Each date-overlapping program is checked on its own, and the loop stops at
                    ' the first one whose hours also overlap.
                    For Each rs As DataRow In str.Data.Rows
                        idPrograma = rs.Item("Programa_Id")

                        With str2
                            ' Clear resets str2 before each candidate, so the hour query is
                            ' rebuilt for this Programa_Id alone.
                            .Clear()
                            .Selected(New TField("A", "Programa_Id"))
                            .From(New TFrom("Video_Programa", "A", True))
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("A", "Programa_Id"), OperadoresFiltros.Igual, New TValue(idPrograma))
                            ' Two hour ranges overlap when the stored start is no later than the
                            ' new end and the stored end is no earlier than the new start. For
                            ' example, stored 09:00 to 11:00 against new 10:30 to 12:00 conflicts.
                            ' Because both comparisons are inclusive, a range ending at 11:00 also
                            ' conflicts with one starting at 11:00. The Dia columns play no part
                            ' in this check.
                            .Where(New TField("A", "Video_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(_Cols.Hora_Final)))
                            .Where(New TField("A", "Video_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(_Cols.Hora_Inicio)))
                        End With

                        If str2.Open Then
                            If str2.RowCount > 0 Then
                                _MsgError = "Ya existe un programa con este rango de fecha y horas"

                                Return False
                            End If
                        Else
                            _MsgError = str2.MSG_Error

                            Return False
                        End If
                    Next
                End If

                ' Reached when no program matched on dates, or when every date match had hours
                ' that did not overlap.
                Return True
            Else
                _MsgError = str.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns MAX(Programa_Id) + 1 within the current Emp_Id. A company with no programs gets
    ''' 1, since MAX yields NULL. A query that fails to open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim str As TQuery = New TQuery(_Transaccion.Conexion)
        str.Selected(New TMax(New TField("A", "Programa_Id"), "Maximo"))
        str.From(New TFrom("Video_Programa", "A", True))
        ' The filter is on Emp_Id only, so each company numbers its programs separately. Because
        ' the method has no Try, the exception raised below reaches the Catch of Insert, which
        ' then returns False.
        str.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If str.Open Then
            If IsDBNull(str.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Maximo is read as an object and incremented through late binding, so a current
                ' maximum of 7 gives 8.
                Return str.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(str.MSG_Error)
        End If
    End Function
End Class
