' Manages the stored video files of a company's Video records. Rows in Video_FS hold the binary
' content, keyed by Emp_Id and Video_Id, while the Video table's Video_Archivo and
' Video_Fec_Actualizacion record the attached file name and when it changed. Callers fill Col
' first, then call Insert, ListKey, Remove or Lista, and each reads its keys from that shared
' record. Failures are reported by returning False or Nothing, with the text left in _MsgError.
' Insert replaces any stored file for the key and refuses a name already used by another video of
' the same company, and Remove clears the name and deletes the content inside one transaction.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TVideoFS
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record: every operation takes Emp_Id and Video_Id from here, and Insert and ListKey
    ''' write their results back into it.
    ''' </summary>
    Private _Cols As New TRegVideoFS
    Private _Conexion As Acceso_Generico

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegVideoFS
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVideoFS)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim lMsgError As String = ""

            ' Runs before anything is deleted, so a name clash leaves the stored file untouched;
            ' if the check itself fails it returns False, and the insert continues.
            If ExisteVideoNombre(_Cols.Emp_Id, _Cols.Video_Id, _Cols.Nombre) Then
                _MsgError = "Ya existe un video registrado con ese nombre."
                Return False
            End If

            'Verifica si existe el registro para eliminarlo
            If RemoveExist(_Cols.Emp_Id, _Cols.Video_Id) Then

                ' Reached only after the old Video_FS rows for this key were deleted; the Video
                ' row receives the new name and time before the content is written.
                Dim lUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                lUpdate.Table = "Video"
                lUpdate.SetValue("Video_Archivo", New TValue(_Cols.Nombre))
                lUpdate.SetValue("Video_Fec_Actualizacion", New TValue(Now))
                lUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                lUpdate.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

                If Not lUpdate.Execute Then
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lUpdate.MSG_Error, "Modify")
                    _MsgError = lUpdate.MSG_Error
                    Return False
                End If

                'Actualizar video
                Using lConn As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    ' The binary is written through its own SqlConnection built from the same
                    ' connection string, so this insert is not part of _Transaccion; the server
                    ' stamps Fecha with GETDATE().
                    Dim lCmd As New SqlClient.SqlCommand("INSERT INTO [dbo].[Video_FS]([Video],[Emp_Id],[Video_Id],[Fecha],[Nombre]) VALUES(@Video, @Emp_Id, @Video_Id, GETDATE(), @Nombre)", lConn)
                    ' The parameter size is the byte count of the content; a Nothing Video raises
                    ' an exception here, and the Catch turns it into False.
                    lCmd.Parameters.Add("@Video", SqlDbType.VarBinary, _Cols.Video.Length).Value = _Cols.Video
                    lCmd.Parameters.Add("@Emp_Id", SqlDbType.Int).Value = _Cols.Emp_Id
                    lCmd.Parameters.Add("@Video_Id", SqlDbType.Int).Value = _Cols.Video_Id
                    lCmd.Parameters.Add("@Nombre", SqlDbType.VarChar).Value = _Cols.Nombre
                    lCmd.Connection.Open()
                    lCmd.ExecuteNonQuery()
                End Using

                _Transaccion.Conexion.Close()
            Else
                ' RemoveExist has already placed its error in _MsgError.
                Return False
            End If

            ' Consecutivo is not among the inserted columns, so the record takes the value
            ' GetNext_Identity reads back; an exception there makes Insert return False even
            ' though the content row is already written.
            _Cols.Consecutivo = Me.GetNext_Identity

            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored file for Col's Emp_Id and Video_Id into _Data and copies Consecutivo, Video
    ''' and Nombre into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim lQuery As TQuery = New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Id"))
            lQuery.Selected(New TField("A", "Consecutivo"))
            lQuery.Selected(New TField("A", "Emp_Id"))
            lQuery.Selected(New TField("A", "Video_Id"))
            lQuery.Selected(New TField("A", "Video"))
            lQuery.Selected(New TField("A", "Nombre"))
            lQuery.From(New TFrom("Video_FS", "A"))
            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If lQuery.Open Then

                _Eof = False

                ' Clear runs before the table is added so that _Data.Tables(0) is this query's
                ' result.
                Call Clear()
                _Data.Tables.Add(lQuery.Data)

                ' With no matching row, Rows(0) throws and the method returns False with the
                ' message; with several rows, only the first is copied.
                With _Data.Tables(0).Rows(0)

                    _Cols.Consecutivo = .Item("Consecutivo")
                    _Cols.Video = .Item("Video")
                    _Cols.Nombre = .Item("Nombre")

                End With
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            ' Both steps share one transaction: if either the Video update or the Video_FS delete
            ' fails, the rollback undoes both.
            _Transaccion.BeginTransaction()

            'Actualizar Video
            Dim lActualizar As New TUpdate(_Transaccion.Conexion)

            lActualizar.Table = "Video"
            ' An empty Video_Archivo marks the video as having no stored file, the reverse of what
            ' Insert writes.
            lActualizar.SetValue("Video_Archivo", New TValue(""))
            lActualizar.SetValue("Video_Fec_Actualizacion", New TValue(Now))
            lActualizar.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lActualizar.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If Not lActualizar.Execute Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lActualizar.MSG_Error, "Modify")
                _MsgError = lActualizar.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            'Eliminar video
            Dim lDelete As New TDelete(_Transaccion.Conexion)

            lDelete.Table = "Video_FS"
            lDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lDelete.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If lDelete.Execute Then
                _Transaccion.Commit()
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lDelete.MSG_Error, "Remove")
                _MsgError = lDelete.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Video_Id (as Id) and Nombre of the company's stored videos sorted by name; an
    ''' empty list means no match, while Nothing means the query failed.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegVideoFS)
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            Dim lRetorno As New List(Of TRegVideoFS)

            lQuery.Selected(New TField("A", "Video_Id", "Id"))
            lQuery.Selected(New TField("A", "Nombre", "Nombre"))
            lQuery.From(New TFrom("Video_FS", "A"))

            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' A filter type other than Nombre or Codigo adds no condition, so every video of the
            ' company is listed.
            If Param.TipoFiltro = TParam.Nombre Then
                lQuery.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                lQuery.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            lQuery.OrdenBy(New TField("A", "Nombre"))

            If lQuery.Open Then
                ' Only Video_Id and Nombre are filled; the Video content is not selected, so the
                ' returned records carry no binary.
                lRetorno = (From A In lQuery.Data.Rows
                            Select New TRegVideoFS() With
                            {
                            .Video_Id = A!Id,
                            .Nombre = A!Nombre
                            }).ToList
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If

            Return lRetorno

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Initialize resets Col, then only the two key fields are refilled from the first row of
    ''' _Data.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Video_Id = .Item("Video_Id")
            _Cols.Emp_Id = .Item("Emp_Id")

        End With
    End Sub

    ''' <summary>
    ''' Returns the company's highest Consecutivo; for example, rows holding 3 and 7 give 7. With no
    ''' rows, MAX is NULL and the result is 1, and a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim lQuery As TQuery = New TQuery(_Transaccion.Conexion)
        lQuery.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
        lQuery.From(New TFrom("Video_FS", "A"))
        lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If lQuery.Open Then
            If IsDBNull(lQuery.Data.Rows(0).Item("Maximo")) Then Return 1
            Return lQuery.Data.Rows(0).Item("Maximo")
        Else
            ' Unlike most methods here, this one throws instead of returning a flag, so the
            ' caller's Catch decides the outcome.
            Throw New Exception(lQuery.MSG_Error)
        End If
    End Function


    ''' <summary>
    ''' Deletes every Video_FS row for the key so the following insert leaves a single stored file
    ''' for it. Success does not depend on a row having existed. On failure it returns False with
    ''' the message in _MsgError, without the logging the other methods do.
    ''' </summary>
    Private Function RemoveExist(pEmp_id As Integer, pVideo_id As Integer) As Boolean
        Try
            Dim lDelete As TDelete = New TDelete(_Transaccion.Conexion)
            lDelete.Table = "Video_FS"
            lDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            lDelete.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(pVideo_id))

            If Not lDelete.Execute Then
                Throw New Exception(lDelete.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Matches rows of the same company with exactly this name but a different Video_Id, so
    ''' re-saving a video under its own name is allowed. For example, video 5 named Intro clashes
    ''' only when another of that company's videos is also named Intro. A failed query is logged and
    ''' yields False.
    ''' </summary>
    Public Function ExisteVideoNombre(pEmp_Id As Integer, pVideo_Id As Integer, pNombre As String) As Boolean
        Dim lRetorno As Boolean = False
        Try
            Dim lQuery As TQuery = New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Video_Id", "Id"))
            lQuery.Selected(New TField("A", "Nombre", "Nombre"))
            lQuery.From(New TFrom("Video_FS", "A"))
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            lQuery.Where(New TField("Video_Id"), OperadoresFiltros.Diferente, New TValue(pVideo_Id))
            lQuery.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(pNombre))

            If lQuery.Open Then
                lRetorno = lQuery.Data.Rows.Count > 0
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return lRetorno
    End Function

End Class
