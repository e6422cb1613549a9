' Stores, reads and deletes commission bands in the Servicio_Externo_Comision table. Each row is
' keyed by Emp_Id, Servicio_Id, Autorizador_Id and Comision_Id. The class inherits from
' TManagerTable and builds every statement with TInsert, TUpdate, TDelete, TQuery or TUnion on the
' connection of the inherited _Transaccion. All methods share _Cols, the current record: it
' supplies the key and values on the way in and receives the loaded row on the way out. Query
' results go into _Data, with _Eof marking an empty result. Failures are caught, logged through
' Save_Msg and kept in _MsgError, and the method returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TServicioExternoComision
    Inherits TManagerTable
    ''' <summary>
    ''' The one current record the methods share. Its key fields filter Modify, Remove, ListKey,
    ''' List_Servicio, Lista, Elimina_Comisiones and GetNext_Identity, and its other fields supply
    ''' the values for Insert and Modify. Record_Load overwrites it. List, ValidarRango and an empty
    ''' ListKey clear it with Initialize.
    ''' </summary>
    Private _Cols As New TRegServicioExternoComision

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegServicioExternoComision
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegServicioExternoComision)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts _Cols as a new row. Emp_Id, Servicio_Id and Autorizador_Id must be set first,
    ''' because the new Comision_Id is numbered within that triple.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim ins As New TInsert(_Transaccion.Conexion)

            ' The id is computed before the row is built and replaces any Comision_Id the caller
            ' set. If GetNext_Identity throws, the Catch below returns False with its message.
            _Cols.Comision_Id = CInt(GetNext_Identity())

            With ins
                .Table = "Servicio_Externo_Comision"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Comision_Id", New TValue(_Cols.Comision_Id))
                .Into("Comision_Tipo", New TValue(_Cols.Comision_Tipo))
                .Into("Comision_Monto_Minimo", New TValue(_Cols.Comision_Monto_Minimo))
                .Into("Comision_Monto_Maximo", New TValue(_Cols.Comision_Monto_Maximo))
                .Into("Comision_Porcentaje", New TValue(_Cols.Comision_Porcentaje))
                .Into("Comision_Monto_Fijo", New TValue(_Cols.Comision_Monto_Fijo))
                .Into("Comision_Nombre", New TValue(_Cols.Comision_Nombre))
                .Into("Comision_Porcentaje_Monto_Minimo", New TValue(_Cols.Comision_Porcentaje_Monto_Minimo))

                ' When Execute returns False, the message is logged under "Insert" and copied to
                ' _MsgError, so the caller can read why the insert failed.
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the descriptive and amount columns of the row that matches the full four-column key
    ''' in _Cols. The key columns are never changed here, so a band can only move to another key by
    ''' Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim upd As New TUpdate(_Transaccion.Conexion)

            With upd
                .Table = "Servicio_Externo_Comision"
                .SetValue("Comision_Tipo", New TValue(_Cols.Comision_Tipo))
                .SetValue("Comision_Monto_Minimo", New TValue(_Cols.Comision_Monto_Minimo))
                .SetValue("Comision_Monto_Maximo", New TValue(_Cols.Comision_Monto_Maximo))
                .SetValue("Comision_Porcentaje", New TValue(_Cols.Comision_Porcentaje))
                .SetValue("Comision_Monto_Fijo", New TValue(_Cols.Comision_Monto_Fijo))
                .SetValue("Comision_Nombre", New TValue(_Cols.Comision_Nombre))
                .SetValue("Comision_Porcentaje_Monto_Minimo", New TValue(_Cols.Comision_Porcentaje_Monto_Minimo))
                ' The update time comes from the local clock at the moment of the call. Insert
                ' does not write this column at all.
                .SetValue("Comision_Fec_Actualizacion", New TValue(Now))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))


                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row that matches all four key columns held in _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)

            With del
                .Table = "Servicio_Externo_Comision"

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by its full key into both _Data and _Cols. It returns True only when a row is
    ''' found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)

            With qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Comision_Id"))
                .Selected(New TField("A", "Comision_Tipo"))
                .Selected(New TField("A", "Comision_Monto_Minimo"))
                .Selected(New TField("A", "Comision_Monto_Maximo"))
                .Selected(New TField("A", "Comision_Porcentaje"))
                .Selected(New TField("A", "Comision_Monto_Fijo"))
                .Selected(New TField("A", "Comision_Nombre"))
                .Selected(New TField("A", "Comision_Porcentaje_Monto_Minimo"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Comision_Id"), , New TValue(_Cols.Comision_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads row 0 of Tables(0), so the new result must become the
                        ' first table in _Data. That is why Clear runs before the table is added.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' An empty result returns False with "No hay datos". Initialize also wipes
                        ' the key the caller had set, so a retry must set the key fields again.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    save_msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If


            End With

        Catch ex As Exception
            save_msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every band for the triple in Param, with display column names. Unlike ListKey, it
    ''' filters by Param and not by _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)

            With qry
                .Selected(New TField("A", "Comision_Id", "Id"))
                ' The minimum is labelled "Mayor que" and the maximum "Menor o igual que". This
                ' matches the band rule that ValidarRango checks, where a band starts just above
                ' its minimum and ends at its maximum.
                .Selected(New TField("A", "Comision_Monto_Minimo", "[Mayor que]"))
                .Selected(New TField("A", "Comision_Monto_Maximo", "[Menor o igual que]"))
                .Selected(New TField("A", "Comision_Porcentaje", "[Porcentaje]"))
                .Selected(New TField("A", "Comision_Monto_Fijo", "[Monto Fijo]"))
                .Selected(New TField("A", "Comision_Porcentaje_Monto_Minimo", "[Monto Minimo]"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("Servicio_Id"), , New TValue(Param.Servicio))
                .Where(New TField("Autorizador_Id"), , New TValue(Param.Autorizador))

                ' Ordering by the lower bound shows the bands in ascending order, for example
                ' 0–100, 100–500, 500–1000.
                .OrdenBy("A", "Comision_Monto_Minimo")

                If .Open Then
                    ' The method returns True even when no rows come back, so callers must test
                    ' _Eof to tell an empty list apart.
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    Me._Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' _Cols is reset rather than loaded, so the rows are available only through
                    ' _Data.
                    _Cols.Initialize()
                    Return True
                Else
                    save_msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If


            End With

        Catch ex As Exception
            save_msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every band of the Emp_Id, Servicio_Id and Autorizador_Id triple held in _Cols into
    ''' _Data. It returns False with "No hay datos" when there are none.
    ''' </summary>
    Public Function List_Servicio() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)

            With qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Comision_Id"))
                .Selected(New TField("A", "Comision_Tipo"))
                .Selected(New TField("A", "Comision_Monto_Minimo"))
                .Selected(New TField("A", "Comision_Monto_Maximo"))
                .Selected(New TField("A", "Comision_Porcentaje"))
                .Selected(New TField("A", "Comision_Monto_Fijo"))
                .Selected(New TField("A", "Comision_Nombre"))
                .Selected(New TField("A", "Comision_Porcentaje_Monto_Minimo"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))

                If .Open Then
                    ' On success only _Data is replaced. _Cols is not filled from the rows.
                    If .RowCount > 0 Then
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' A failed Open is rethrown so that the shared Catch logs it and returns
                    ' False.
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            save_msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks for stored bands of Param's triple that overlap the range from ValorMinimo to
    ''' ValorMaximo. A True result only means the query ran: overlapping Comision_Ids are left in
    ''' _Data, and _Eof is False when at least one was found. Rows are not filtered by Comision_Id,
    ''' so a row being edited is compared against its own stored span as well.
    ''' </summary>
    Public Function ValidarRango(ByVal Param As ParamFilter) As Boolean

        Try
            Dim Sql_Union As New TUnion(_Transaccion.Conexion)
            Dim qrya As New TQuery(_Transaccion.Conexion)
            Dim qryb As New TQuery(_Transaccion.Conexion)
            Dim qryc As New TQuery(_Transaccion.Conexion)

            With qrya
                .Selected(New TField("A", "Comision_Id"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("Servicio_Id"), , New TValue(Param.Servicio))
                .Where(New TField("Autorizador_Id"), , New TValue(Param.Autorizador))
                ' First branch: an existing row whose span holds ValorMinimo, with the upper
                ' end exclusive. Existing 100–500 with a new minimum of 400 matches, because 100
                ' <= 400 and 500 > 400.
                .Where(New TField("A", "Comision_Monto_Minimo"), OperadoresFiltros.MenorOIgual, New TValue(Param.ValorMinimo))
                .Where(New TField("A", "Comision_Monto_Maximo"), OperadoresFiltros.Mayor, New TValue(Param.ValorMinimo))


            End With

            With qryb
                .Selected(New TField("A", "Comision_Id"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("Servicio_Id"), , New TValue(Param.Servicio))
                .Where(New TField("Autorizador_Id"), , New TValue(Param.Autorizador))
                ' Second branch: an existing row whose span holds ValorMaximo, with the upper
                ' end exclusive. Existing 100–500 with a new maximum of 200 matches. A new
                ' maximum equal to an existing minimum of 100 does not, because bands start
                ' above their minimum.
                .Where(New TField("A", "Comision_Monto_Minimo"), OperadoresFiltros.Menor, New TValue(Param.ValorMaximo))
                .Where(New TField("A", "Comision_Monto_Maximo"), OperadoresFiltros.Mayor, New TValue(Param.ValorMaximo))


            End With

            With qryc
                .Selected(New TField("A", "Comision_Id"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("Servicio_Id"), , New TValue(Param.Servicio))
                .Where(New TField("Autorizador_Id"), , New TValue(Param.Autorizador))
                ' Third branch: an existing row lying wholly inside the new range.
                .Where(New TField("A", "Comision_Monto_Minimo"), OperadoresFiltros.MayorOIgual, New TValue(Param.ValorMinimo))
                .Where(New TField("A", "Comision_Monto_Maximo"), OperadoresFiltros.MenorOIgual, New TValue(Param.ValorMaximo))
            End With

            ' The three branches are combined into one result. A stored band that overlaps in more
            ' than one way can satisfy more than one branch.
            Sql_Union.AddSql(qrya)
            Sql_Union.AddSql(qryb)
            Sql_Union.AddSql(qryc)

            If Sql_Union.Open Then
                ' Example with a stored band of 100–500 and a new range of 500–800. Branch one
                ' fails because 500 > 500 is false. Branch two fails because 500 > 800 is false.
                ' Branch three fails because 100 >= 500 is false. No row comes back, _Eof is True,
                ' and touching bands are therefore accepted.
                _Eof = (Sql_Union.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql_Union.Data)
                _MsgError = String.Empty
                ' _Cols is cleared here too, so the caller must set it again before any Insert
                ' that follows.
                _Cols.Initialize()
                Return True
            Else
                save_msg(Me, Sql_Union.MSG_Error, "List")
                _MsgError = Sql_Union.MSG_Error
                Return False
            End If


        Catch ex As Exception
            save_msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the bands of the triple in _Cols as ClsComisionServExterno objects, without touching
    ''' _Data or _Eof.
    ''' </summary>
    Public Function Lista() As List(Of ClsComisionServExterno)
        Dim lstComisiones As New List(Of ClsComisionServExterno)

        Try
            Dim qryA As New TQuery(_Transaccion.Conexion)

            With qryA
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Comision_Id"))
                .Selected(New TField("A", "Comision_Tipo"))
                .Selected(New TField("A", "Comision_Monto_Minimo"))
                .Selected(New TField("A", "Comision_Monto_Maximo"))
                .Selected(New TField("A", "Comision_Porcentaje"))
                .Selected(New TField("A", "Comision_Monto_Fijo"))
                .Selected(New TField("A", "Comision_Nombre"))
                .Selected(New TField("A", "Comision_Porcentaje_Monto_Minimo"))

                .From(New TFrom("Servicio_Externo_Comision", "A", True))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Each column value is assigned straight from the DataRow. A value that
                        ' cannot convert to its property raises an exception, and the Catch below
                        ' then discards the list built so far.
                        For Each dr As DataRow In .Data.Rows
                            Dim dato As New ClsComisionServExterno
                            With dato
                                .Emp_Id = dr("Emp_Id")
                                .Servicio_Id = dr("Servicio_Id")
                                .Autorizador_Id = dr("Autorizador_Id")
                                .Comision_Id = dr("Comision_Id")
                                .Comision_Tipo = dr("Comision_Tipo")
                                .Comision_Monto_Minimo = dr("Comision_Monto_Minimo")
                                .Comision_Monto_Maximo = dr("Comision_Monto_Maximo")
                                .Comision_Porcentaje = dr("Comision_Porcentaje")
                                .Comision_Monto_Fijo = dr("Comision_Monto_Fijo")
                                .Comision_Nombre = dr("Comision_Nombre")
                                .Comision_Porcentaje_Monto_Minimo = dr("Comision_Porcentaje_Monto_Minimo")
                            End With
                            lstComisiones.Add(dato)

                        Next
                        Return lstComisiones
                    Else
                        ' Returns Nothing rather than an empty list, both here when there are no
                        ' rows and on any error. Callers must check for Nothing.
                        Return Nothing
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            save_msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every band of the Emp_Id, Servicio_Id and Autorizador_Id triple, whatever its
    ''' Comision_Id. Once the triple is empty, the next Insert numbers from 1 again.
    ''' </summary>
    Public Function Elimina_Comisiones() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)

            With del
                .Table = "Servicio_Externo_Comision"

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
                .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))


                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Elimina_Comisiones")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts _Cols exactly as Insert does, including the new Comision_Id. Because Insert catches
    ''' its own errors, this method returns Insert's result.
    ''' </summary>
    Public Function Actualizacion_DatosWinServices() As Boolean
        Try

            If Not Insert() Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into a freshly initialised _Cols. ListKey
    ''' calls it only after checking that RowCount is above zero.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Servicio_Id = .Item("Servicio_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Comision_Id = .Item("Comision_Id")
            _Cols.Comision_Tipo = .Item("Comision_Tipo")
            _Cols.Comision_Monto_Minimo = .Item("Comision_Monto_Minimo")
            _Cols.Comision_Monto_Maximo = .Item("Comision_Monto_Maximo")
            _Cols.Comision_Porcentaje = .Item("Comision_Porcentaje")
            _Cols.Comision_Monto_Fijo = .Item("Comision_Monto_Fijo")
            _Cols.Comision_Nombre = .Item("Comision_Nombre")
            _Cols.Comision_Porcentaje_Monto_Minimo = .Item("Comision_Porcentaje_Monto_Minimo")
        End With
    End Sub

    ''' <summary>
    ''' Numbers are per Emp_Id, Servicio_Id and Autorizador_Id, not table-wide: MAX(Comision_Id)
    ''' + 1 within that triple. Existing ids 1, 2 and 5 give 6. No rows yields DBNull and so 1,
    ''' and a failed query raises its error. Two inserts for the same triple that both read MAX
    ''' before either writes get the same id.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        With New TQuery(_Transaccion.Conexion)

            .Selected(New TMax(New TField("A", "Comision_Id"), "Maximo"))
            .From(New TFrom("Servicio_Externo_Comision", "A", True))

            .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("Servicio_Id"), , New TValue(_Cols.Servicio_Id))
            .Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            'El Rango No Porque Puede Ser Overlap Si Mayor que es una numeracion de acuerdo al sql server


            If .Open Then
                ' MAX over no rows still returns one row, with a DBNull value, so row 0 exists
                ' whenever Open succeeds.
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    ' The stored maximum plus one becomes the next id. For example, a stored
                    ' maximum of 5 gives 6, and Insert narrows it to Integer with CInt.
                    Return (.Data.Rows(0)("Maximo") + 1)
                End If
            Else
                ' Insert catches this exception and reports the query error through _MsgError.
                Throw New Exception(.MSG_Error)
            End If

        End With
    End Function

End Class
