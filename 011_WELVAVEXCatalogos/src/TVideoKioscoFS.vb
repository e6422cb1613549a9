' Reads and writes rows of the Kiosco_Video_FS table: inserting a video, renaming it or moving it
' to another kiosk, replacing its bytes, deleting it, loading one row, and listing every row with
' its kiosk name. The _Cols record is the shared state. Callers fill it before Insert, Remove,
' Actualizar or Actualizar_Video, and ListKey fills it from the database. Insert and both updates
' each open their own SqlConnection from the connection string. Remove instead runs inside
' _Transaccion. Failures are logged, the message is kept in _MsgError, and the method returns
' False or Nothing. Both updates first call ExisteVideoNombre so that a name stays unique within a
' kiosk.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES

Public Class TVideoKioscoFS
    Inherits TManagerTable

    ''' <summary>
    ''' Record buffer read and written by every method. Col hands out this same instance, so a
    ''' caller's edits go straight into the next call.
    ''' </summary>
    Private _Cols As New TRegKioscoVideoFS
    Private _Conexion As Acceso_Generico
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegKioscoVideoFS
        Get
            Return _Cols
        End Get
        Set(value As TRegKioscoVideoFS)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The statement does not supply Id or Consecutivo. The update timestamp comes from the server
    ''' clock through GETDATE().
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The command runs on a new connection built from the transaction's connection string,
            ' so it is not part of any transaction begun on _Transaccion.
            Using conn As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim comando As New SqlCommand("INSERT INTO [dbo].[Kiosco_Video_FS]([Kiosco_Id],[Video],[Video_Nombre],[Video_Fec_Actualizacion],[Video_Duracion]) VALUES(@Kiosco_Id, @Video, @Nombre,GETDATE(),@Video_Duracion)", conn)
                ' The parameter size is the byte length of the array. If _Cols.Video is Nothing,
                ' .Length throws, and the catch makes the method return False.
                comando.Parameters.Add("@Video", SqlDbType.VarBinary, _Cols.Video.Length).Value = _Cols.Video

                comando.Parameters.Add("@Kiosco_Id", SqlDbType.Int).Value = _Cols.Kiosco_Id
                comando.Parameters.Add("@Nombre", SqlDbType.VarChar).Value = _Cols.Nombre
                comando.Parameters.Add("@Video_Duracion", SqlDbType.Int).Value = _Cols.Video_Duracion
                comando.Connection.Open()
                comando.ExecuteNonQuery()
            End Using
            ' The Using block has already disposed its own connection. This line also closes the
            ' connection held by _Transaccion.
            _Transaccion.Conexion.Close()
            Return True
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row whose Consecutivo equals _Cols.Consecutivo. It fills only Kiosco_Id,
    ''' Consecutivo, Video and Nombre, so Video_Duracion and Nombre_kiosco keep their earlier
    ''' values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oData As New TQuery(_Transaccion.Conexion)
            oData.Selected(New TField("A", "Id"))
            oData.Selected(New TField("A", "Consecutivo"))
            oData.Selected(New TField("A", "Kiosco_Id"))
            oData.Selected(New TField("A", "Video"))
            oData.Selected(New TField("A", "Video_Nombre"))
            oData.From(New TFrom("Kiosco_Video_FS", "A", True))
            oData.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))
            ' If Open fails, the method returns False and _Cols keeps whatever it held
            ' before.
            If oData.Open Then
                _Eof = False
                Clear()
                Dim orow As DataRow
                _Data.Tables.Add(oData.Data)
                ' When no row matches, Rows(0) throws, and the method logs the error and returns
                ' False.
                orow = _Data.Tables(0).Rows(0)
                _Cols.Kiosco_Id = CInt(orow("Kiosco_Id"))
                _Cols.Consecutivo = CInt(orow("Consecutivo"))
                _Cols.Video = orow("Video")
                _Cols.Nombre = CStr(orow("Video_Nombre"))
                orow = Nothing
            Else
                ' The throw sends the query's own error text to the catch, which logs it and
                ' returns False.
                Throw New Exception(oData.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    ''' <summary>
    ''' Deletes by Consecutivo alone, whatever the kiosk, inside a transaction. A successful Execute
    ''' commits. A failed Execute or an exception rolls back, and both failure paths record the
    ''' message.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim oSql As New TDelete(_Transaccion.Conexion)
            oSql.Table = "Kiosco_Video_FS"
            oSql.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))
            If oSql.Execute Then
                _Transaccion.Commit()
                Return True
            End If
            Save_Msg(Me, oSql.MSG_Error, "Remove")
            _MsgError = oSql.MSG_Error
            _Transaccion.RollBack()
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function
    ''' <summary>
    ''' Returns the rows of every kiosk, ordered by Consecutivo. The Video bytes are not selected,
    ''' so the entries carry metadata only. Because of the inner join, a video whose Kiosco_Id has
    ''' no Kiosco row is left out. On failure the result is Nothing, not an empty list.
    ''' </summary>
    Public Function Lista() As List(Of TRegKioscoVideoFS)
        Try
            Dim oData As New TQuery(_Transaccion.Conexion)
            Dim oJoinKiosco As New TJoin(TTipoJoin.Inner, "Kiosco", "K", True)
            oJoinKiosco.Where(New TField("K", "Kiosco_Id"), OperadoresFiltros.Igual, New TField("A", "Kiosco_Id"))
            Dim oLista As New List(Of TRegKioscoVideoFS)
            oData.Selected(New TField("A", "Id"))
            oData.Selected(New TField("A", "Consecutivo"))
            oData.Selected(New TField("A", "Kiosco_Id"))
            oData.Selected(New TField("K", "Kiosco_Nombre"))
            oData.Selected(New TField("A", "Video_Nombre"))
            oData.From(New TFrom("Kiosco_Video_FS", "A", True))
            oData.From(oJoinKiosco)
            oData.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Ascendente)
            If oData.Open Then
                oLista = (From A In oData.Data.Rows Select New TRegKioscoVideoFS With {
                    .Consecutivo = A("Consecutivo"),
                    .Kiosco_Id = A("Kiosco_Id"),
                    .Nombre_kiosco = A("Kiosco_Nombre"),
                    .Nombre = A("Video_Nombre")}).ToList
            Else
                Throw New Exception(oData.MSG_Error)
            End If
            Return oLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Changes the kiosk and name of row Consecutivo and stamps it with the client clock (Now), not
    ''' the server's. The stored bytes and duration are left as they are.
    ''' </summary>
    Public Function Actualizar() As Boolean
        Try
            ' If another video of the kiosk has this name, nothing is updated and the method
            ' returns False.
            If Not ExisteVideoNombre(_Cols.Kiosco_Id, _Cols.Consecutivo, _Cols.Nombre) Then
                Using conn As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    Dim comando As New SqlCommand("UPDATE [dbo].[Kiosco_Video_FS] SET
                                                 [Kiosco_Id] = @Kiosco_Id,
                                                 [Video_Nombre] = @Video_Nombre,
                                                 [Video_Fec_Actualizacion] = @Video_Fec_Actualizacion
                                                 WHERE 
                                                 Consecutivo = @Consecutivo", conn)
                    comando.Parameters.Add("@Consecutivo", SqlDbType.Int).Value = _Cols.Consecutivo
                    comando.Parameters.Add("@Kiosco_Id", SqlDbType.Int).Value = _Cols.Kiosco_Id
                    comando.Parameters.Add("@Video_Nombre", SqlDbType.NVarChar).Value = _Cols.Nombre
                    comando.Parameters.Add("@Video_Fec_Actualizacion", SqlDbType.DateTime).Value = Now
                    comando.Connection.Open()
                    comando.ExecuteNonQuery()
                End Using
                _Transaccion.Conexion.Close()
            Else
                _MsgError = "Ya existe un video registrado con ese nombre."
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the bytes and duration and keeps the name. The name check still uses _Cols.Nombre,
    ''' so it must hold the row's current name. If it holds the name of another video of the kiosk,
    ''' the upload is refused.
    ''' </summary>
    Public Function Actualizar_Video() As Boolean
        Try
            If Not ExisteVideoNombre(_Cols.Kiosco_Id, _Cols.Consecutivo, _Cols.Nombre) Then
                Using conn As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                    Dim comando As New SqlCommand("UPDATE [dbo].[Kiosco_Video_FS] SET
                                                 [Video] = @Video,
                                                 [Video_Fec_Actualizacion] = @Video_Fec_Actualizacion,
                                                 [Video_Duracion] = @Video_Duracion
                                                 WHERE 
                                                 Consecutivo = @Consecutivo", conn)
                    comando.Parameters.Add("@Consecutivo", SqlDbType.Int).Value = _Cols.Consecutivo
                    ' _Cols.Video must not be Nothing, or .Length throws and the method returns
                    ' False.
                    comando.Parameters.Add("@Video", SqlDbType.VarBinary, _Cols.Video.Length).Value = _Cols.Video
                    comando.Parameters.Add("@Video_Fec_Actualizacion", SqlDbType.DateTime).Value = Now
                    comando.Parameters.Add("@Video_Duracion", SqlDbType.Int).Value = _Cols.Video_Duracion
                    comando.Connection.Open()
                    comando.ExecuteNonQuery()
                End Using
                ' The command's own connection was disposed by Using. This closes the _Transaccion
                ' connection as well.
                _Transaccion.Conexion.Close()
            Else
                _MsgError = "Ya existe un video registrado con ese nombre."
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets _Cols, then copies only Consecutivo and Kiosco_Id from the first row of _Data. The
    ''' other fields keep the defaults set by Initialize, and an empty table throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim orow As DataRow
        orow = _Data.Tables(0).Rows(0)
        _Cols.Consecutivo = CInt(orow("Consecutivo"))
        _Cols.Kiosco_Id = CInt(orow("Kiosco_Id"))
        orow = Nothing
    End Sub
    ''' <summary>
    ''' Returns the current maximum Consecutivo for the kiosk, not the next one. For example, a
    ''' kiosk holding 1 to 4 gets 4. It returns 1 when the kiosk has no rows; a failed query raises.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Z As New TQuery(_Transaccion.Conexion)
        Z.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
        Z.From(New TFrom("Kiosco_Video_FS", "A", True))
        Z.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
        If Z.Open Then
            ' MAX over zero rows still returns one row holding NULL, which is why the code tests
            ' for DBNull rather than for an empty result.
            If IsDBNull(Z.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Maximo is converted implicitly to Long.
                Return Z.Data.Rows(0).Item("Maximo")
            End If
        Else
            Throw New Exception(Z.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Deletes only when both Kiosco_Id and Consecutivo match. It neither begins nor ends a
    ''' transaction and logs nothing; a failure only sets _MsgError and returns False.
    ''' </summary>
    Private Function RemoveExist(pKiosco_Id As Integer, pConsecutivo As Integer) As Boolean
        Try
            Dim oSql As New TDelete(_Transaccion.Conexion)
            oSql.Table = "Kiosco_Video_FS"
            oSql.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(pKiosco_Id))
            oSql.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pConsecutivo))
            If Not oSql.Execute Then
                Throw New Exception(oSql.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The result is True when another row (Consecutivo &lt;&gt; pConsecutivo) of kiosk
    ''' pKiosco_Id has the name pNombre. Errors are logged, and the method returns False.
    ''' </summary>
    Public Function ExisteVideoNombre(pKiosco_Id As Integer, pConsecutivo As Integer, pNombre As String) As Boolean
        Dim oSql As TQuery
        Dim vExist As Boolean = False
        Try
            oSql = New TQuery(_Transaccion.Conexion)
            oSql.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            oSql.From(New TFrom("Kiosco_Video_FS", "A", True))
            ' Leaving out the row's own Consecutivo means that saving a row under the name it
            ' already has is not counted as a clash. For example, row 3 renamed to its own name
            ' finds no other row.
            oSql.Where(New TField("Consecutivo"), OperadoresFiltros.Diferente, New TValue(pConsecutivo))
            oSql.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(pKiosco_Id))
            ' Matches the name by equality only; there is no pattern or partial match.
            oSql.Where(New TField("Video_Nombre"), OperadoresFiltros.Igual, New TValue(pNombre))
            If oSql.Open Then
                ' Any matching row makes the result True; how many match does not matter.
                vExist = (oSql.Data.Rows.Count > 0)
            Else
                Throw New Exception(oSql.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        ' vExist starts as False and is only set after a successful query, so any error yields
        ' False.
        Return vExist
    End Function
End Class
