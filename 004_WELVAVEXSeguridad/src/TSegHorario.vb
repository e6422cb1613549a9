' Keeps the Seg_Horario schedule table and its Seg_Horario_Detalle day rows in step, building
' insert, update, delete and select statements from the record held in Col. GuardarHorario is the
' composite save: it copies the header row of a DataSet into Col, inserts when the id is 0 or else
' deletes the old detail rows and updates, then inserts each detail row under the header id.
' Remove first checks Seg_Horario_x_Usuario and refuses when any user references the schedule,
' then deletes the detail rows before the header. Most operations report failure by returning
' False or Nothing, logging through Save_Msg and leaving the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
    Public Class TSegHorario
        Inherits TManagerTable

        ''' <summary>
        ''' Current record. It is the input of Insert, Modify, Remove and ListKey, and the output of
        ''' ListKey through Record_Load; List, an empty ListKey and a refused
        ''' Validar_Seg_Horario_x_Usuario reset it with Initialize.
        ''' </summary>
        Private _Cols As New WELVAVEX.AccesoTablas.TRegSegHorario

        ''' <summary>
        ''' Every statement below is built on _Transaccion.Conexion, inherited from the base class,
        ''' rather than on pConexion directly.
        ''' </summary>
        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)

        End Sub
        ''' <summary>
        ''' Setting Col replaces the whole holder, so callers fill its fields before calling Insert,
        ''' Modify, Remove or ListKey.
        ''' </summary>
        Public Property Col() As WELVAVEX.AccesoTablas.TRegSegHorario
            Get
                Return _Cols
            End Get
            Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegHorario)
                _Cols = value
            End Set
        End Property
        ''' <summary>
        ''' Any Horario_Id the caller set is overwritten by GetNext_Identity, so after success
        ''' Col.Horario_Id holds the new key; GuardarHorario depends on that for the detail rows. If
        ''' GetNext_Identity throws, the Catch turns it into False. The update timestamp comes from
        ''' Now, not from Col.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try

                Dim objsql As New TInsert(_Transaccion.Conexion)

                _Cols.Horario_Id = GetNext_Identity()

                objsql.Table = "Seg_Horario"
                objsql.Into("Horario_ID", New TValue(_Cols.Horario_Id))
                objsql.Into("Horario_Nombre", New TValue(_Cols.Nombre))
                objsql.Into("Horario_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                objsql.Into("Horario_Fecha_Final", New TValue(_Cols.Fecha_Final))
                objsql.Into("Horario_Fec_Actualizacion", New TValue(Now))

                If objsql.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "Insert")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Rewrites only the name, the two dates and the timestamp of the row whose Horario_ID
        ''' equals Col.Horario_Id; the key itself is never changed.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try

                Dim objsql As New TUpdate(_Transaccion.Conexion)

                objsql.Table = "Seg_Horario"

                objsql.SetValue("Horario_Nombre", New TValue(_Cols.Nombre))
                objsql.SetValue("Horario_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                objsql.SetValue("Horario_Fecha_Final", New TValue(_Cols.Fecha_Final))
                objsql.SetValue("Horario_Fec_Actualizacion", New TValue(Now))

                objsql.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                If objsql.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "Modify")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' The order is check, then details, then header. If users reference the schedule, nothing
        ''' is deleted and _MsgError carries the reason set by the check.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try

                If Validar_Seg_Horario_x_Usuario() Then
                    ' If the detail delete fails, the header delete is not attempted.
                    If Not BorrarDetalle() Then Return False
                    Dim objsql As New TDelete(_Transaccion.Conexion)
                    objsql.Table = "Seg_Horario"

                    objsql.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                    If objsql.Execute Then
                        Return True
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "Remove")
                        _MsgError = objsql.MSG_Error
                        Return False
                    End If

                Else
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Loads one schedule by Col.Horario_Id. When rows come back, Clear drops the cached tables
        ''' before the new one is added, so Record_Load always reads this result as table 0.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try

                Dim objsql As New TQuery(_Transaccion.Conexion)

                objsql.Selected(New TField("A", "Horario_ID"))
                objsql.Selected(New TField("A", "Horario_Nombre"))
                objsql.Selected(New TField("A", "Horario_Fecha_Inicio"))
                objsql.Selected(New TField("A", "Horario_Fecha_Final"))


                objsql.From(New TFrom("Seg_Horario", "A", True))
                objsql.Where(New TField("A", "Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                If objsql.Open Then

                    If objsql.RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(objsql.Data)
                        Record_Load()
                        Return True
                    Else
                        ' An empty result is a failure here (False, "No hay datos"), unlike List,
                        ' which returns True and signals emptiness only through _Eof.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "ListKey")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Columns are aliased Id and Nombre for display. Rows with id 0 are always excluded. A
        ''' TipoFiltro other than Id or Nombre adds no further filter, so every non-zero schedule is
        ''' listed.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Dim objsql As New TQuery(_Transaccion.Conexion)

                objsql.Selected(New TField("A", "Horario_ID", "Id"))
                objsql.Selected(New TField("A", "Horario_Nombre", "Nombre"))

                objsql.From(New TFrom("Seg_Horario", "A", True))

                objsql.Where(New TField("A", "Horario_Id"), OperadoresFiltros.Diferente, New TValue(0))

                If Param.TipoFiltro = TParam.Id Then
                    objsql.Where(New TField("A", "Horario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    objsql.Where(New TField("A", "Horario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                objsql.OrdenBy(New TField("A", "Horario_Nombre"), TipoOrden.Ascendente)

                If objsql.Open Then
                    ' _Eof is True exactly when zero rows matched; the call still succeeds.
                    _Eof = If(objsql.RowCount > 0, False, True)
                    Me.Clear()
                    Me._Data.Tables.Add(objsql.Data)
                    _MsgError = ""
                    ' Col is reset, so after List it does not reflect any listed row.
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "List")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads only row 0 of the "Encabezado" table, and the "Detalle" table must also be
        ''' present. If pDatos is Nothing, no branch returns, so the function yields the Boolean
        ''' default False without setting _MsgError.
        ''' </summary>
        Public Function GuardarHorario(ByVal pDatos As DataSet) As Boolean
            Try
                If Not IsNothing(pDatos) Then
                    _Cols.Horario_Id = pDatos.Tables("Encabezado").Rows(0).Item("Horario_Id")
                    _Cols.Nombre = pDatos.Tables("Encabezado").Rows(0).Item("Horario_Nombre")
                    _Cols.Fecha_Inicio = pDatos.Tables("Encabezado").Rows(0).Item("Horario_Fecha_Inicio")
                    _Cols.Fecha_Final = pDatos.Tables("Encabezado").Rows(0).Item("Horario_Fecha_Final")

                    ' An id of 0 marks a new schedule. For an existing one, the old detail rows
                    ' are deleted before the update, and the loop below re-inserts the full set,
                    ' so the detail is replaced wholesale rather than merged.
                    If _Cols.Horario_Id = 0 Then
                        If Not Insert() Then Return False
                    Else
                        If Not BorrarDetalle() Then Return False
                        If Not Modify() Then Return False
                    End If

                    ' The loop stops at the first failed detail insert; rows already written by
                    ' earlier steps are not undone here. An empty "Detalle" table saves the header
                    ' with no days.
                    For Each dr As DataRow In pDatos.Tables("Detalle").Rows
                        If Not InsertarDetalle(dr) Then
                            Return False
                        End If
                    Next

                    Return True
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Runs the same query as List but returns TRegSegHorario objects with only Horario_Id and
        ''' Nombre filled. No rows gives an empty list, while a failure gives Nothing, so callers
        ''' can tell the two apart; _Data and _Eof are untouched.
        ''' </summary>
        Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegSegHorario)
            Dim pLista As New List(Of TRegSegHorario)
            Try
                Dim objsql As New TQuery(_Transaccion.Conexion)

                objsql.Selected(New TField("A", "Horario_ID", "Id"))
                objsql.Selected(New TField("A", "Horario_Nombre", "Nombre"))
                objsql.From(New TFrom("Seg_Horario", "A", True))
                objsql.Where(New TField("A", "Horario_Id"), OperadoresFiltros.Diferente, New TValue(0))

                If Param.TipoFiltro = TParam.Id Then
                    objsql.Where(New TField("A", "Horario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    objsql.Where(New TField("A", "Horario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                objsql.OrdenBy(New TField("A", "Horario_Nombre"), TipoOrden.Ascendente)

                If objsql.Open Then
                    For Each dr As DataRow In objsql.Data.Rows
                        Dim pdato As New TRegSegHorario
                        pdato.Horario_Id = dr("Id")
                        pdato.Nombre = dr("Nombre")
                        pLista.Add(pdato)
                    Next
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "List")
                    _MsgError = objsql.MSG_Error
                    Return Nothing
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
            Return pLista
        End Function

        ''' <summary>
        ''' Precondition: table 0 has at least one row, which ListKey guarantees before calling.
        ''' Initialize runs first, so fields not read below keep their default values. The column
        ''' names match ListKey's unaliased select.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            Dim pR As DataRow
            _Cols.Initialize()

            pR = _Data.Tables(0).Rows(0)
            _Cols.Horario_Id = pR.Item("Horario_Id")
            _Cols.Nombre = pR.Item("Horario_Nombre")
            _Cols.Fecha_Inicio = pR.Item("Horario_Fecha_Inicio")
            _Cols.Fecha_Final = pR.Item("Horario_Fecha_Final")

            pR = Nothing

        End Sub
        ''' <summary>
        ''' Next key is MAX(Horario_Id) + 1. With existing ids 3 and 5 it returns 6; on an empty
        ''' table MAX is DBNull, so it returns 1. On query failure it throws instead of returning,
        ''' leaving the error to the caller's Catch.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long

            Dim objsql As New TQuery(_Transaccion.Conexion)
            objsql.Selected(New TMax(New TField("A", "Horario_Id"), "Maximo"))
            objsql.From(New TFrom("Seg_Horario", "A", True))

            If objsql.Open Then
                If IsDBNull(objsql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return objsql.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(objsql.MSG_Error)
            End If
        End Function

        ''' <summary>
        ''' Uses the current _Cols.Horario_Id, so it must run after Insert or Modify has fixed the
        ''' header key. A failure here is logged, but _MsgError is not set by this method; the
        ''' result of pDetalle.Insert is returned as is.
        ''' </summary>
        Private Function InsertarDetalle(ByVal pDr As DataRow) As Boolean
            Try
                Dim pDetalle As New TSegHorarioDetalle(_Transaccion.Conexion)

                pDetalle.Col.Horario_Id = _Cols.Horario_Id
                pDetalle.Col.Dia = pDr("Horario_Dia")
                pDetalle.Col.Hora_Entrada = pDr("Horario_Hora_Entrada")
                pDetalle.Col.Hora_Salida = pDr("Horario_Hora_Salida")
                pDetalle.Col.Fec_Actualizacion = Now

                Return pDetalle.Insert

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Deletes every detail row of the current Horario_Id. Both Remove and GuardarHorario call
        ''' it before touching the header.
        ''' </summary>
        Private Function BorrarDetalle() As Boolean
            Try
                Dim objsql As New TDelete(_Transaccion.Conexion)
                objsql.Table = "Seg_Horario_Detalle"
                objsql.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                If objsql.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "BorrarDetalle")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when the query succeeds and no Seg_Horario_x_Usuario row references
        ''' the schedule. A reference sets _Eof, stores the refusal message and resets Col. Success
        ''' calls Clear, discarding any cached tables.
        ''' </summary>
        Public Function Validar_Seg_Horario_x_Usuario() As Boolean
            Try
                Dim objsql As New TQuery(_Transaccion.Conexion)

                objsql.Selected(New TField("A", "Horario_ID"))

                objsql.From(New TFrom("[Seg_Horario_x_Usuario]", "A", True))
                objsql.Where(New TField("A", "Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

                If objsql.Open Then

                    If objsql.RowCount > 0 Then
                        _Eof = True
                        _MsgError = "El Horario esta Asignado a Usuarios y no se puede Eliminiar"
                        _Cols.Initialize()
                        Return False
                    Else
                        _Eof = False
                        Clear()
                        Return True
                    End If

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, objsql.MSG_Error, "Validar_Seg_Horario_x_Usuario")
                    _MsgError = objsql.MSG_Error
                    Return False
                End If

            Catch ex As Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

    End Class
End Namespace
