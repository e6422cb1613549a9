''' <summary>
''' Keeps the rows of table articulo_especif_grupo, keyed by Emp_Id plus GrupoEsp_Id, under the
''' inherited TManagerTable contract, with the Col record as the state callers fill before a write
''' and read back after ListKey. Insert takes the next id within the company from GetNext_Identity,
''' while Modify and Remove address a row by both key columns. Remove first asks Esta_Grupo_Asociado
''' whether any Articulo row still uses the group. Every query runs on the connection of the
''' inherited _Transaccion. The public query methods catch their own failures and report them as
''' False or Nothing, leaving the text in _MsgError, and most also pass it to
''' MENSAJES.Metodos.Save_Msg.
''' </summary>
Public Class TEspecificacionGrupo
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: it is the input of Insert, Modify, Remove and Esta_Grupo_Asociado, and
    ''' Record_Load fills it after ListKey. Insert overwrites its GrupoEsp_Id with the generated
    ''' one.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegEspecificacionGrupo

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' The setter swaps the whole record object, so a caller still holding the old instance won't
    ''' see the id written by Insert or the values loaded by ListKey.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegEspecificacionGrupo
        Get
            Return (Me._Cols)
        End Get
        Set(ByVal value As AccesoTablas.TRegEspecificacionGrupo)
            Me._Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim Query As New AccesoDatos.TInsert(Me._Transaccion.Conexion)

            ' Emp_Id must already be set, because the maximum is taken only within that company.
            ' If the lookup throws, the Catch below returns False and GrupoEsp_Id keeps its
            ' previous value.
            Me._Cols.GrupoEsp_Id = CInt(GetNext_Identity())

            Query.Table = "articulo_especif_grupo"
            Query.Into("Emp_Id", New AccesoDatos.TValue(Me._Cols.Emp_Id))
            Query.Into("GrupoEsp_Id", New AccesoDatos.TValue(Me._Cols.GrupoEsp_Id))
            Query.Into("GrupoEsp_Nombre", New AccesoDatos.TValue(Me._Cols.Nombre))
            ' The timestamp comes from the application's clock through Now, not from the database
            ' server. Modify stamps it the same way.
            Query.Into("GrupoEsp_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            If Query.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Insert")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Query As New AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            Query.Table = "articulo_especif_grupo"
            ' Only the name and timestamp change. Emp_Id and GrupoEsp_Id identify the row and
            ' appear only in the Where.
            Query.SetValue("GrupoEsp_Nombre", New AccesoDatos.TValue(Me._Cols.Nombre))
            Query.SetValue("GrupoEsp_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            Query.Where(New AccesoDatos.TField("Emp_Id"), New AccesoDatos.TValue(Me._Cols.Emp_Id))
            Query.Where(New AccesoDatos.TField("GrupoEsp_Id"), New AccesoDatos.TValue(Me._Cols.GrupoEsp_Id))

            If Query.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Update")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            ' Any True result blocks the delete, including the True that Esta_Grupo_Asociado gives
            ' when its own lookup fails. In that case the query error it stored is replaced by the
            ' association message below.
            If Not Esta_Grupo_Asociado() Then
                Dim Query As New AccesoDatos.TDelete(Me._Transaccion.Conexion)

                Query.Table = "articulo_especif_grupo"
                Query.Where(New AccesoDatos.TField("Emp_Id"), New AccesoDatos.TValue(Me._Cols.Emp_Id))
                Query.Where(New AccesoDatos.TField("GrupoEsp_Id"), New AccesoDatos.TValue(Me._Cols.GrupoEsp_Id))

                If Query.Execute() Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Remove")
                    Me._MsgError = Query.MSG_Error
                    Return False
                End If
            Else
                ' Unlike the other failure paths, this one sets _MsgError without calling
                ' Save_Msg.
                Me._MsgError = "El grupo de especificación se encuentra asociado a uno o más artículos."
                Return False
            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Id"))
            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Nombre"))
            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Fec_Actualizacion"))
            Query.From(New AccesoDatos.TFrom("articulo_especif_grupo", "A", True))
            Query.Where(New AccesoDatos.TField("A", "Emp_Id"), New AccesoDatos.TValue(Me._Cols.Emp_Id))
            ' Both key values come from Col, so the caller sets Emp_Id and GrupoEsp_Id before
            ' calling ListKey.
            Query.Where(New AccesoDatos.TField("A", "GrupoEsp_Id"), New AccesoDatos.TValue(Me._Cols.GrupoEsp_Id))

            If Query.Open() Then
                ' Zero rows gives False with _Eof True, _MsgError "No hay datos" and a reset Col.
                ' A failed Open also gives False but leaves _Eof unchanged, so _Eof tells "not
                ' found" apart from a query error.
                If Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Query.Data)
                    ' Record_Load copies only row 0. With both key columns filtered, that row is
                    ' the one requested.
                    Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                Me._MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try

            Dim Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Id", "Id"))
            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Nombre", "Nombre"))
            Query.From(New AccesoDatos.TFrom("articulo_especif_grupo", "A", True))
            Query.Where(New AccesoDatos.TField("A", "Emp_Id"), New AccesoDatos.TValue(Param.Empresa))
            ' TipoFiltro picks at most one extra condition: a Parecido match on the name, or
            ' equality on the id. Any other value lists every group of the company.
            If Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                Query.Where(New AccesoDatos.TField("A", "GrupoEsp_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Id Then
                Query.Where(New AccesoDatos.TField("A", "GrupoEsp_Id"), New AccesoDatos.TValue(Param.Id))
            End If

            If Query.Open() Then
                ' List returns True even when nothing matched, and only _Eof shows that the result
                ' is empty. Col is reset rather than loaded, so the rows exist only in _Data, with
                ' their columns renamed Id and Nombre.
                Me._Eof = Query.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Applies the same filters as List, but returns typed objects instead of filling _Data. The
    ''' Nombre column goes into Espec_Nombre.
    ''' </summary>
    Public Function Lista(ByVal Param As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegEspecificacionesXGrupos)
        Try

            Dim Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim lEspecificacioneXG As New List(Of AccesoTablas.TRegEspecificacionesXGrupos)

            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Id", "Id"))
            Query.Selected(New AccesoDatos.TField("A", "GrupoEsp_Nombre", "Nombre"))
            Query.From(New AccesoDatos.TFrom("articulo_especif_grupo", "A", True))
            Query.Where(New AccesoDatos.TField("A", "Emp_Id"), New AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                Query.Where(New AccesoDatos.TField("A", "GrupoEsp_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Id Then
                Query.Where(New AccesoDatos.TField("A", "GrupoEsp_Id"), New AccesoDatos.TValue(Param.Id))
            End If

            If Query.Open() Then
                ' Zero rows returns an empty list. A failed Open returns Nothing without setting
                ' _MsgError. An exception returns Nothing and does set the message.
                If Query.RowCount > 0 Then
                    lEspecificacioneXG = (From A In Query.Data.Rows _
                                          Select New AccesoTablas.TRegEspecificacionesXGrupos With {.GrupoEsp_Id = A("Id"), _
                                                                                        .Espec_Nombre = A("Nombre")}).ToList
                End If
            Else
                lEspecificacioneXG = Nothing
            End If

            Return (lEspecificacioneXG)

        Catch ex As Exception
            ' ex.Source is logged in the slot where the other methods pass their own name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads only row 0 of the first table. Its caller in this class, ListKey, invokes it only
    ''' after checking that the query returned rows.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = CInt(.Item("Emp_Id"))
            Me._Cols.GrupoEsp_Id = CInt(.Item("GrupoEsp_Id"))
            Me._Cols.Nombre = CStr(.Item("GrupoEsp_Nombre"))
            Me._Cols.Fec_Actualizacion = CDate(.Item("GrupoEsp_Fec_Actualizacion"))
        End With
    End Sub

    ''' <summary>
    ''' Returns MAX(GrupoEsp_Id)+1 within the current Emp_Id. A company with no groups makes MAX
    ''' return NULL, which yields 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim objQuery As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
        objQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "GrupoEsp_Id"), "Maximo"))
        objQuery.From(New AccesoDatos.TFrom("articulo_especif_grupo", "A", True))
        objQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), New AccesoDatos.TValue(Me._Cols.Emp_Id))
        If objQuery.Open Then
            If IsDBNull(objQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' For example, with existing ids 1, 2 and 5, Maximo is 5 and the new id is 6. Gaps
                ' below the maximum are never reused.
                Return objQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed lookup is reported as an error rather than falling back to 1.
            Throw New Exception(objQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Counts Articulo rows of the same company whose Grupo_Esp_ID equals the current GrupoEsp_Id.
    ''' Any single row means the group is in use.
    ''' </summary>
    Public Function Esta_Grupo_Asociado() As Boolean
        Try
            Dim Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New AccesoDatos.TField("A", "Grupo_Esp_ID", "Grupo_Esp_ID"))
            Query.From(New AccesoDatos.TFrom("Articulo", "A", True))
            Query.Where(New AccesoDatos.TField("A", "Emp_Id"), New AccesoDatos.TValue(Me._Cols.Emp_Id))
            Query.Where(New AccesoDatos.TField("A", "Grupo_Esp_ID"), New AccesoDatos.TValue(Me._Cols.GrupoEsp_Id))
            If Query.Open() Then
                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Esta_Grupo_Asociado")
                Me._MsgError = Query.MSG_Error
                ' A failed lookup answers True, so Remove treats an unknown state as "associated"
                ' and deletes nothing. The exception path below does the same.
                Return True
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return True
        End Try
    End Function


End Class
