' Keeps the Cliente_Afiliado rows of one company and client, keyed by Emp_Id, Cliente_Id and
' Afiliado_Id, using the data layer's query and command builders. The _Cols record supplies both
' the key and the values for every call, and reads either refill it or reset it. Insert, Modify
' and Remove write single rows, and Remove only sets Afiliado_Estado to "I". Two calls frame a
' bulk load: CargaArchivoInicio marks the client's "A" rows "T", Insert then reactivates or adds
' the rows it is given, and CargaArchivoFinal sets any row still "T" to "I". Failures are logged
' through Save_Msg and kept in _MsgError.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TClienteAfiliado
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: its Emp_Id, Cliente_Id and Afiliado_Id become the WHERE conditions of every
    ''' single-row command, and its other fields supply the written values. ListKey overwrites it,
    ''' and the list reads reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegClienteAfiliado
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The setter replaces the whole record, so callers must fill in the key fields before calling
    ''' any read or write.
    ''' </summary>
    Public Property Col() As TRegClienteAfiliado
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegClienteAfiliado)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Tries an update first, so an existing key is updated and set back to "A" instead of
    ''' duplicated. Modify returns False both when no row matched and when it failed; only the
    ''' no-match case, which leaves _MsgError empty, falls through to a fresh insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Clearing the message is what lets the next checks tell a Modify that matched no row
            ' (message still empty) from a Modify that failed (message set).
            _MsgError = ""
            If Modify() Then Return True
            ' A failed Modify may already have rolled back the transaction in its Catch, so the
            ' method stops here instead of attempting the insert.
            If _MsgError <> "" Then Return False

            Dim pComando As New TInsert(_Transaccion.Conexion)
            ' The new id replaces whatever Afiliado_Id the caller set and is left in _Cols, so the
            ' caller can read the key that was used. For example, with existing ids 1, 2 and 5 the
            ' row gets 6. If GetNext_Identity throws, the Catch below returns False.
            _Cols.Afiliado_Id = GetNext_Identity()
            pComando.Table = "Cliente_Afiliado"
            pComando.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            pComando.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            pComando.Into("Afiliado_Id", New TValue(_Cols.Afiliado_Id))
            pComando.Into("Afiliado_Nombre", New TValue(_Cols.Afiliado_Nombre))
            pComando.Into("Afiliado_CodigoInterno", New TValue(_Cols.Afiliado_CodigoInterno))
            pComando.Into("Afiliado_Parentesco", New TValue(_Cols.Afiliado_Parentesco))
            ' A new row always starts as "A", whatever state the record carries.
            pComando.Into("Afiliado_Estado", New TValue("A"))
            pComando.Into("Afiliado_Fec_Actualizacion", New TValue(Now))
            ' Unlike Modify, the affected-row count is not checked here; a successful Execute
            ' alone counts as success.
            If pComando.Execute Then
                Return True
            Else
                Save_Msg(Me, pComando.MSG_Error, "Insert")
                _MsgError = pComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only Emp_Id and Cliente_Id of _Cols are used, so every "A" row of that client becomes "T"
    ''' and Afiliado_Fec_Actualizacion is left unchanged. Matching no rows still returns True. Only
    ''' an exception rolls back the transaction; a failed Execute does not.
    ''' </summary>
    Public Function CargaArchivoInicio() As Boolean
        Try
            Dim pComando As New TUpdate(_Transaccion.Conexion)

            pComando.Table = "Cliente_Afiliado"
            pComando.SetValue("Afiliado_Estado", New TValue("T"))
            pComando.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            pComando.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
            pComando.Where(New TField("Afiliado_Estado"), , New TValue("A"))

            If pComando.Execute Then
                Return True
            Else
                Save_Msg(Me, pComando.MSG_Error, "CargaArchivoInicio")
                _MsgError = pComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes the bulk load: rows that Modify set back to "A" after CargaArchivoInicio are
    ''' untouched, and every row still "T" becomes "I" with a fresh timestamp. Called without a
    ''' prior CargaArchivoInicio, it finds no "T" rows and changes nothing.
    ''' </summary>
    Public Function CargaArchivoFinal() As Boolean
        Try
            Dim pComando As New TUpdate(_Transaccion.Conexion)

            pComando.Table = "Cliente_Afiliado"
            pComando.SetValue("Afiliado_Estado", New TValue("I"))
            pComando.SetValue("Afiliado_Fec_Actualizacion", New TValue(Now))
            pComando.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            pComando.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
            pComando.Where(New TField("Afiliado_Estado"), , New TValue("T"))

            If pComando.Execute Then
                Return True
            Else
                Save_Msg(Me, pComando.MSG_Error, "CargaArchivoInicio")
                _MsgError = pComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates by the full key and always forces Afiliado_Estado to "A". As a result, editing a "T"
    ''' or "I" row also reactivates it. An exception rolls back the transaction.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pComando As New TUpdate(_Transaccion.Conexion)
            pComando.Table = "Cliente_Afiliado"

            pComando.SetValue("Afiliado_Estado", New TValue("A"))
            pComando.SetValue("Afiliado_Nombre", New TValue(_Cols.Afiliado_Nombre))
            pComando.SetValue("Afiliado_CodigoInterno", New TValue(_Cols.Afiliado_CodigoInterno))
            pComando.SetValue("Afiliado_Parentesco", New TValue(_Cols.Afiliado_Parentesco))
            pComando.SetValue("Afiliado_Fec_Actualizacion", New TValue(Now))
            pComando.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            pComando.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
            pComando.Where(New TField("Afiliado_Id"), , New TValue(_Cols.Afiliado_Id))

            If pComando.Execute Then
                ' Zero affected rows returns False without setting _MsgError. Insert depends on
                ' exactly this to decide to add a new row.
                If pComando.RowAfected > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, pComando.MSG_Error, "Remove")
                _MsgError = pComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the row "I" rather than deleting it. The method returns True even when no row had that
    ''' key, because RowAfected is not checked. Its Catch does not roll back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pComando As New TUpdate(_Transaccion.Conexion)

            pComando.Table = "Cliente_Afiliado"
            pComando.SetValue("Afiliado_Estado", New TValue("I"))
            pComando.SetValue("Afiliado_Fec_Actualizacion", New TValue(Now))
            pComando.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            pComando.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
            pComando.Where(New TField("Afiliado_Id"), , New TValue(_Cols.Afiliado_Id))

            If pComando.Execute Then
                Return True
            Else
                Save_Msg(Me, pComando.MSG_Error, "Remove")
                _MsgError = pComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads one row by the full key, whatever its state. On a hit, the result becomes the only
    ''' data read by Record_Load. On a miss, _Eof is set, "No hay datos" is stored and _Cols is
    ''' cleared, so its key values are lost as well.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)
            PQuery.Selected(New TField("A", "Emp_Id"))
            PQuery.Selected(New TField("A", "Cliente_Id"))
            PQuery.Selected(New TField("A", "Afiliado_Id"))
            PQuery.Selected(New TField("A", "Afiliado_Nombre"))
            PQuery.Selected(New TField("A", "Afiliado_CodigoInterno"))
            PQuery.Selected(New TField("A", "Afiliado_Parentesco"))
            PQuery.Selected(New TField("A", "Afiliado_Estado"))
            PQuery.From(New TFrom("Cliente_Afiliado", "A", True))
            PQuery.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            PQuery.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
            PQuery.Where(New TField("Afiliado_Id"), , New TValue(_Cols.Afiliado_Id))
            If PQuery.Open Then
                If PQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(PQuery.Data)
                    ' Record_Load reads _Data.Tables(0).Rows(0), so it must run after the table is
                    ' added and only after RowCount was found positive.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, PQuery.MSG_Error, "ListKey")
                _MsgError = PQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads every Parentesco_Nombre from Afiliado_Parentesco into _Data. An empty table still
    ''' returns True, and _Eof reports the emptiness.
    ''' </summary>
    Public Function ListaParetesco() As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)
            PQuery.Selected(New TField("A", "Parentesco_Nombre"))
            PQuery.From(New TFrom("Afiliado_Parentesco", "A", True))
            If PQuery.Open Then
                _Eof = If(PQuery.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(PQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, PQuery.MSG_Error, "ListaParetesco")
                _MsgError = PQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the client's "A" rows into _Data. Afiliado_Id is returned under the alias "Id", so
    ''' Record_Load, which reads "Afiliado_Id", cannot be used on this result.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim PQuery As New TQuery(_Transaccion.Conexion)
            PQuery.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            PQuery.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            PQuery.Selected(New TField("A", "Afiliado_Id", "Id"))
            PQuery.Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
            PQuery.Selected(New TField("A", "Afiliado_CodigoInterno", "Afiliado_CodigoInterno"))
            PQuery.Selected(New TField("A", "Afiliado_Parentesco", "Afiliado_Parentesco"))
            PQuery.From(New TFrom("Cliente_Afiliado", "A", True))
            PQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            PQuery.Where(New TField("A", "Cliente_Id"), , New TValue(Param.Cliente))
            PQuery.Where(New TField("A", "Afiliado_Estado"), , New TValue("A"))

            ' Each blank filter is replaced by a Diferente condition rather than being left out.
            ' Because of the line below, rows with Afiliado_Id 0 are never listed.
            If Param.Identificacion <> "" Then
                PQuery.Where(New TField("A", "Afiliado_Id"), , New TValue(Param.Identificacion))
            Else
                PQuery.Where(New TField("A", "Afiliado_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If
            If Param.CodigoInterno <> "" Then
                PQuery.Where(New TField("A", "Afiliado_CodigoInterno"), , New TValue(Param.CodigoInterno))
            Else
                PQuery.Where(New TField("A", "Afiliado_CodigoInterno"), OperadoresFiltros.Diferente, New TValue("''"))
            End If
            If Param.Nombre.Trim <> "" Then
                ' The text is compared with Parecido against the id converted to varchar, followed
                ' by the internal code and the name, so one search box can match any of the three.
                ' For example, id 12, code "AB" and name "Ana" are tested as "12ABAna".
                PQuery.Where(New TField("convert(varchar,A.Afiliado_Id) + A.Afiliado_CodigoInterno + A.Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                PQuery.Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Diferente, New TValue("''"))
            End If

            If PQuery.Open Then
                ' A query with no rows still returns True; callers must look at _Eof to see that
                ' nothing was found.
                _Eof = If(PQuery.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(PQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, PQuery.MSG_Error, "List")
                _MsgError = PQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same filters as List but builds new TRegClienteAfiliado objects, leaving _Data,
    ''' _Eof and _Cols untouched. An empty result gives an empty list, while any failure returns
    ''' Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegClienteAfiliado)
        Try
            Dim _Lista As New List(Of TRegClienteAfiliado)
            Dim PQuery As New TQuery(_Transaccion.Conexion)
            PQuery.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            PQuery.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            PQuery.Selected(New TField("A", "Afiliado_Id", "Id"))
            PQuery.Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
            PQuery.Selected(New TField("A", "Afiliado_CodigoInterno", "Afiliado_CodigoInterno"))
            PQuery.Selected(New TField("A", "Afiliado_Parentesco", "Afiliado_Parentesco"))
            PQuery.From(New TFrom("Cliente_Afiliado", "A", True))
            PQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            PQuery.Where(New TField("A", "Cliente_Id"), , New TValue(Param.Cliente))
            PQuery.Where(New TField("A", "Afiliado_Estado"), , New TValue("A"))

            If Param.Identificacion <> "" Then
                PQuery.Where(New TField("A", "Afiliado_Id"), , New TValue(Param.Identificacion))
            Else
                PQuery.Where(New TField("A", "Afiliado_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If
            If Param.CodigoInterno <> "" Then
                PQuery.Where(New TField("A", "Afiliado_CodigoInterno"), , New TValue(Param.CodigoInterno))
            Else
                PQuery.Where(New TField("A", "Afiliado_CodigoInterno"), OperadoresFiltros.Diferente, New TValue("''"))
            End If
            If Param.Nombre.Trim <> "" Then
                PQuery.Where(New TField("convert(varchar,A.Afiliado_Id) + A.Afiliado_CodigoInterno + A.Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                PQuery.Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Diferente, New TValue("''"))
            End If

            If PQuery.Open Then
                ' A!Id maps the "Id" alias back to Afiliado_Id. Values are assigned late-bound
                ' straight from the DataRow fields.
                _Lista = (From A In PQuery.Data.Rows
                          Select New TRegClienteAfiliado With {.Emp_Id = A!Emp_Id, .Cliente_Id = A!Cliente_Id,
                                                          .Afiliado_Id = A!Id, .Afiliado_Nombre = A!Afiliado_Nombre,
                                                          .Afiliado_CodigoInterno = A!Afiliado_CodigoInterno,
                                                          .Afiliado_Parentesco = A!Afiliado_Parentesco}).ToList
            Else
                ' Throwing here sends the query error through the same Catch as other exceptions,
                ' which logs it and returns Nothing.
                Throw New Exception(PQuery.MSG_Error)
            End If

            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first table into _Cols after clearing it. The row must exist and
    ''' must carry the column names selected by ListKey.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = row.Item("Emp_Id")
        _Cols.Cliente_Id = row.Item("Cliente_Id")
        _Cols.Afiliado_Id = row.Item("Afiliado_Id")
        _Cols.Afiliado_Nombre = row.Item("Afiliado_Nombre")
        _Cols.Afiliado_CodigoInterno = row.Item("Afiliado_CodigoInterno")
        _Cols.Afiliado_Parentesco = row.Item("Afiliado_Parentesco")
        row = Nothing
    End Sub
    ''' <summary>
    ''' Takes MAX(Afiliado_Id) + 1 within the company and client, counting rows in every state, so
    ''' ids of rows marked "I" are not handed out again. For example, ids 1, 2 and 3 (with 3
    ''' inactive) give 4. A client with no rows yields a null MAX, which becomes 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim PQuery As New TQuery(_Transaccion.Conexion)
        PQuery.Selected(New TMax(New TField("A", "Afiliado_Id"), "Maximo"))
        PQuery.From(New TFrom("Cliente_Afiliado", "A", True))
        PQuery.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
        PQuery.Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))
        If PQuery.Open Then
            ' MAX over zero rows still returns one row holding DBNull, which is why Rows(0) is
            ' always present to read here.
            If IsDBNull(PQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return PQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query is raised as an error instead of handing out a number.
            Throw New Exception(PQuery.MSG_Error)
        End If
    End Function
End Class
