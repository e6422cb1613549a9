''' <summary>
''' Keeps the Cadena_Tarjeta_Cuenta_Conta table, which links an accounting account number and name
''' to each Emp_id, Cadena_id and Tarjeta_id triple, in step with the caller's data. Insert takes
''' the rows the caller placed in _Data.Tables(0) and upserts each one inside a single transaction.
''' Modify, Remove and ListKey act on the single record held in _Cols, matching all three ids.
''' ListKey and List read from the table into _Data; ListKey then copies the first row into _Cols
''' through Record_Load, while List leaves _Cols reset. Errors return False with the message in
''' _MsgError, and database or exception failures also go to MENSAJES.Save_Msg.
''' </summary>
Public Class TTarjeta_Cuenta_Conta
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: Modify, Remove and ListKey take their three key values from it, ListKey
    ''' fills it from the query result, and List and an empty ListKey reset it with Initialize.
    ''' </summary>
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegTarjeta_Cuenta_Conta

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Get and Set both work on the same _Cols field, so assigning a new record here changes the
    ''' key that Modify, Remove and ListKey use next.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegTarjeta_Cuenta_Conta
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegTarjeta_Cuenta_Conta)
            _Cols = value
        End Set


    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' Every row's update and insert in the loop below runs inside this one transaction, so
            ' a failure on any row rolls back the rows already written during this call.
            _Transaccion.BeginTransaction()

            Dim Q_Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim Q_Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Row As DataRow
            ' Each row must carry the columns Emp_id, Cadena_id, Tarjeta_id, Cuenta_ID,
            ' Cuenta_Nombre, Fecha and Usuario_Id. These names differ from the Tarjeta_ columns
            ' that List loads into _Data. A missing column makes Row.Item throw, which ends in the
            ' rollback.
            For Each Row In _Data.Tables(0).Rows

                'Buscar si ya existe la relacion con ese id de Empresa
                Q_Update.Clear()
                ' The update runs first and only writes the modification columns, so an existing
                ' link keeps its creation date and user.
                Q_Update.Table = "Cadena_Tarjeta_Cuenta_Conta"
                Q_Update.SetValue("Tarjeta_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(Row.Item("Cuenta_ID")))
                Q_Update.SetValue("Tarjeta_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(Row.Item("Cuenta_Nombre")))
                Q_Update.SetValue("Tarjeta_Fecha_Modifica", New WELVAVEX.AccesoDatos.TValue(Row.Item("Fecha")))
                Q_Update.SetValue("Tarjeta_Usuario_Modifica", New WELVAVEX.AccesoDatos.TValue(Row.Item("Usuario_Id")))
                ' Tarjeta_Fec_Actualizacion takes the local clock of the machine running this
                ' code, not the Fecha value supplied in the row.
                Q_Update.SetValue("Tarjeta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))
                Q_Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), , New WELVAVEX.AccesoDatos.TValue(Row.Item("Emp_id")))
                Q_Update.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), , New WELVAVEX.AccesoDatos.TValue(Row.Item("Cadena_id")))
                Q_Update.Where(New WELVAVEX.AccesoDatos.TField("Tarjeta_id"), , New WELVAVEX.AccesoDatos.TValue(Row.Item("Tarjeta_id")))
                If Q_Update.Execute Then
                    ' Zero affected rows is how a missing link is detected. For example, Emp_id 1,
                    ' Cadena_id 5, Tarjeta_id 3 with no stored row updates nothing and is
                    ' inserted. Running the same call again updates one row and skips the insert.
                    If Q_Update.RowAfected = 0 Then

                        ' Si el registro no existe se inserta
                        Q_Insert.Clear()
                        ' The insert path fills the creation date and user from the row's Fecha
                        ' and Usuario_Id and leaves the modification columns unset.
                        Q_Insert.Table = "Cadena_Tarjeta_Cuenta_Conta"
                        Q_Insert.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(Row.Item("Emp_id")))
                        Q_Insert.Into("Cadena_id", New WELVAVEX.AccesoDatos.TValue(Row.Item("Cadena_id")))
                        Q_Insert.Into("Tarjeta_id", New WELVAVEX.AccesoDatos.TValue(Row.Item("Tarjeta_id")))
                        Q_Insert.Into("Tarjeta_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(Row.Item("Cuenta_ID")))
                        Q_Insert.Into("Tarjeta_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(Row.Item("Cuenta_Nombre")))
                        Q_Insert.Into("Tarjeta_Fecha_Crea", New WELVAVEX.AccesoDatos.TValue(Row.Item("Fecha")))
                        Q_Insert.Into("Tarjeta_Usuario_Crea", New WELVAVEX.AccesoDatos.TValue(Row.Item("Usuario_Id")))
                        Q_Insert.Into("Tarjeta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))

                        If Not Q_Insert.Execute Then
                            ' Failures are raised as exceptions so that the Catch below rolls back
                            ' the whole batch instead of continuing with the next row.
                            Throw New Exception(Q_Insert.MSG_Error)
                        End If
                    End If
                Else

                    Throw New Exception(Q_Update.MSG_Error)
                End If

            Next
            ' The commit is reached only after every row has been updated or inserted. An empty
            ' table commits without writing anything.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rollback runs after the message is logged, and the method returns False whatever the
            ' point of failure.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Insert, this path starts no transaction and overwrites the creation date and user as
    ''' well as the modification fields with the values in _Cols.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Q_update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            'Datos a Actualizar
            Q_update.Table = "Cadena_Tarjeta_Cuenta_Conta"

            Q_update.SetValue("Tarjeta_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(_Cols.Cuenta_Conta))
            Q_update.SetValue("Tarjeta_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Cuenta_Nombre))
            Q_update.SetValue("Tarjeta_Fecha_Crea", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Crea))
            Q_update.SetValue("Tarjeta_Usuario_Crea", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))
            Q_update.SetValue("Tarjeta_Fecha_Modifica", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Modifica))
            Q_update.SetValue("Tarjeta_Usuario_Modifica", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Modifica))
            Q_update.SetValue("Tarjeta_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))

            Q_update.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Q_update.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
            Q_update.Where(New WELVAVEX.AccesoDatos.TField("Tarjeta_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Tarjeta_id))
            ' Success depends only on Execute, not on RowAfected, so a key in _Cols that matches
            ' no stored row still returns True.
            If Q_update.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Q_update.MSG_Error, "Modify")
                _MsgError = Q_update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes the link matching the three ids in _Cols. As in Modify, a key that matches nothing
    ''' still returns True when Execute succeeds.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Q_Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Q_Delete.Table = "Cadena_Tarjeta_Cuenta_Conta"
            Q_Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Q_Delete.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
            Q_Delete.Where(New WELVAVEX.AccesoDatos.TField("Tarjeta_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Tarjeta_id))
            If Q_Delete.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Q_Delete.MSG_Error, "Remove")
                _MsgError = Q_Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q_List As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Cuenta_Conta"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Cuenta_Nombre"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Fecha_Crea"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Usuario_Crea"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Fecha_Modifica"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Usuario_Modifica"))
            Q_List.From(New WELVAVEX.AccesoDatos.TFrom("Cadena_Tarjeta_Cuenta_Conta", "A", True))
            ' All three key parts are filtered, so at most the one link for that empresa, cadena
            ' and tarjeta is expected back.
            Q_List.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Q_List.Where(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
            Q_List.Where(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Tarjeta_id))

            If Q_List.Open Then
                If Q_List.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so this query's table has to be the one
                    ' at index 0 when it runs.
                    Clear()
                    _Data.Tables.Add(Q_List.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no rows, _Data is not cleared and still holds the tables from the
                    ' previous read. _Cols is reset, and False is returned even though the query
                    ' itself succeeded.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Q_List.MSG_Error, "ListKey")
                _MsgError = Q_List.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Q_List As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_id"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Cuenta_Conta"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Cuenta_Nombre"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Fecha_Crea"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Usuario_Crea"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Fecha_Modifica"))
            Q_List.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tarjeta_Usuario_Modifica"))
            Q_List.From(New WELVAVEX.AccesoDatos.TFrom("Cadena_Tarjeta_Cuenta_Conta", "A", True))
            ' Only empresa and cadena are filtered, so this returns every tarjeta link for
            ' Param.Empresa and the cadena given in Param.Id.
            Q_List.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), , New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Q_List.Where(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"), , New WELVAVEX.AccesoDatos.TValue(Param.Id))
            If Q_List.Open Then
                ' An empty result is still a success: _Eof becomes True, and the empty table is
                ' added to _Data.
                _Eof = Q_List.RowCount <= 0
                Clear()
                _Data.Tables.Add(Q_List.Data)
                _MsgError = ""
                ' Record_Load is not called here, so after List the rows are only in _Data, and
                ' Col holds an initialized, empty record.
                _Cols.Initialize()
                Return True

            Else
                MENSAJES.Save_Msg(Me, Q_List.MSG_Error, "List")
                _MsgError = Q_List.MSG_Error
                Return False

            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Copies only the first row of _Data.Tables(0), which must contain at least one row. A DBNull
    ''' value in a modification column leaves its initialized value; in any other column it makes
    ''' CType throw. In ListKey, that exception is caught and reported.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so the modification fields skipped below on DBNull keep their
        ' initialized values rather than those of an earlier record.
        _Cols.Initialize()
        Dim Row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = CType(Row("Emp_id"), Integer)
        _Cols.Cadena_id = CType(Row("Cadena_id"), Integer)
        _Cols.Tarjeta_id = CType(Row("Tarjeta_id"), Integer)
        _Cols.Cuenta_Conta = CType(Row("Tarjeta_Cuenta_Conta"), String)
        _Cols.Cuenta_Nombre = CType(Row("Tarjeta_Cuenta_Nombre"), String)
        _Cols.Fecha_Crea = CType(Row("Tarjeta_Fecha_Crea"), Date)
        ' Usuario_Crea and Usuario_Modifica are read as Int64, while the three ids are read as
        ' Integer.
        _Cols.Usuario_Crea = CType(Row("Tarjeta_Usuario_Crea"), Int64)
        If Not IsDBNull(Row("Tarjeta_Fecha_Modifica")) Then _Cols.Fecha_Modifica = CType(Row("Tarjeta_Fecha_Modifica"), Date)
        If Not IsDBNull(Row("Tarjeta_Usuario_Modifica")) Then _Cols.Usuario_Modifica = CType(Row("Tarjeta_Usuario_Modifica"), Int64)

        Row = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Always returns 1 without reading the table; the three-part key always comes from the
        ' caller's data.
        Return 1
    End Function
End Class
