' Stores and reads rows of the Cliente_Tipo_Observacion table, which are keyed by company, client
' and document type and carry an action code and an observation group. Insert, Modify and Remove
' build TInsert, TUpdate and TDelete commands on the base transaction's connection, using the key
' and values held in Col. ListKey loads one keyed row back into Col through Record_Load. List and
' Lista join in the document type name and the observation group name for a company and client.
' Obtener_Restriccion and Obtener_Grupo resolve one key taken from a ParamFilter, and failures are
' logged through MENSAJES and kept in _MsgError instead of being raised to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TClienteTipoObservacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. Insert, Modify, Remove and ListKey read the key from it, Record_Load fills
    ''' it, and List and ListKey's empty case reset it with Initialize.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegClienteTipoObservacion
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts one row from Col. The update timestamp is always the local Now, never a value from
    ''' Col. On failure it returns False with the error in _MsgError, and neither failure path here
    ''' rolls back the transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Qry As New TInsert(_Transaccion.Conexion)
            Qry.Table = "Cliente_Tipo_Observacion"
            Qry.Into("Emp_Id", New TValue(Col.Emp_Id))
            Qry.Into("Cliente_Id", New TValue(Col.Cliente_Id))
            Qry.Into("Tipo_Id", New TValue(Col.Tipo_Id))
            Qry.Into("Cliente_Tipo_Obser_Tipo", New TValue(Col.Cliente_Tipo_Obser_Tipo))
            Qry.Into("GrupoObs_Id", New TValue(Col.GrupoObs_Id))
            Qry.Into("Cliente_Tipo_Obser_Fec_Actualizacion", New TValue(Now))
            If Qry.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "Insert")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the action code, the group and the timestamp of the row matching the three-part
    ''' key. The key columns themselves are never changed, so moving a row to another key takes a
    ''' Remove and an Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Qry As New TUpdate(_Transaccion.Conexion)
            Qry.Table = "Cliente_Tipo_Observacion"
            Qry.SetValue("Cliente_Tipo_Obser_Tipo", New TValue(Col.Cliente_Tipo_Obser_Tipo))
            Qry.SetValue("GrupoObs_Id", New TValue(Col.GrupoObs_Id))
            Qry.SetValue("Cliente_Tipo_Obser_Fec_Actualizacion", New TValue(Now))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
            Qry.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Col.Cliente_Id))
            Qry.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(Col.Tipo_Id))
            If Qry.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "Modify")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Only this exception path rolls back the transaction. When Execute returns False, the
            ' transaction is left for the caller to handle, as in the other methods.
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose company, client and document type match Col. The same three filters
    ''' identify a record in Modify and ListKey.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Qry As New TDelete(_Transaccion.Conexion)
            Qry.Table = "Cliente_Tipo_Observacion"
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
            Qry.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Col.Cliente_Id))
            Qry.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(Col.Tipo_Id))
            If Qry.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "Remove")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for the key in Col. On success Col is overwritten with the stored
    ''' values, including the action code and group.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField(TField.AllCols, "A", "Emp_Id"))
            Qry.Selected(New TField(TField.AllCols, "A", "Cliente_Id"))
            Qry.Selected(New TField(TField.AllCols, "A", "Tipo_Id"))
            Qry.Selected(New TField(TField.AllCols, "A", "Cliente_Tipo_Obser_Tipo"))
            Qry.Selected(New TField(TField.AllCols, "A", "GrupoObs_Id"))
            Qry.From(New TFrom("Cliente_Tipo_Observacion", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
            Qry.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Col.Cliente_Id))
            Qry.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(Col.Tipo_Id))

            If Qry.Open Then
                ' Prior data is cleared before the new table is added, so Record_Load reads this
                ' result at Tables(0) and copies its first row into Col.
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match returns False, exactly like a failed query. Callers tell the two
                    ' apart by _Eof being True and the message "No hay datos", and Col is reset so
                    ' it no longer holds the searched key.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every observation for the company and client in Param and leaves the rows in the base
    ''' data set. Types and groups are joined through equality filters, so a row whose Tipo_Id or
    ''' GrupoObs_Id has no match in Tipo_Documento or Factura_Observacion_Grupo for the same company
    ''' is left out.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            ' Accion_Nombre is a CASE on the stored action code. A When clause maps "A" to
            ' "Advertencia", and "Bloqueado" is passed as the other value.
            Dim Acc As New TCase(New TField("A", "Cliente_Tipo_Obser_Tipo"), New TValue("Bloqueado"), "Accion_Nombre")
            Acc.AddWhen(New TValue("A"), New TValue("Advertencia"))
            ' Selects the literal 0 aliased as Id, so every row carries the same Id value.
            Qry.Selected(New TField("", "0", "Id"))
            Qry.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Qry.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Qry.Selected(New TField("A", "Tipo_Id", "Tipo_Id"))
            Qry.Selected(New TField("B", "Tipo_Nombre", "Tipo_Nombre"))
            Qry.Selected(New TField("A", "Cliente_Tipo_Obser_Tipo", "Accion_Id"))
            Qry.Selected(Acc)
            Qry.Selected(New TField("C", "GrupoObs_Id", "GrupoObs_Id"))
            Qry.Selected(New TField("C", "GrupoObs_Nombre", "Observacion"))

            Qry.From(New TFrom("Cliente_Tipo_Observacion", "A", True))
            Qry.From(New TFrom("Tipo_Documento", "B", True))
            Qry.From(New TFrom("Factura_Observacion_Grupo", "C", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Qry.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TField("C", "GrupoObs_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))

            If Qry.Open Then
                ' An empty result still returns True. _Eof is the only sign that no rows came
                ' back, and Col is reset because a list has no single current record.
                _Eof = IIf(Qry.RowCount <= 0, True, False)
                Me.Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "List")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same joined query as List but returns new records instead of filling the base data
    ''' set or _Eof. No rows gives an empty list, while any failure gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteTipoObservacion)
        Dim Qry As TQuery = Nothing

        Try
            Qry = New TQuery(Me._Transaccion.Conexion)

            Dim Observacion As List(Of WELVAVEX.AccesoTablas.TRegClienteTipoObservacion) = New List(Of WELVAVEX.AccesoTablas.TRegClienteTipoObservacion)
            Dim Acc As New TCase(New TField("A", "Cliente_Tipo_Obser_Tipo"), New TValue("Bloqueado"), "Accion_Nombre")

            Acc.AddWhen(New TValue("A"), New TValue("Advertencia"))

            Qry.Selected(New TField("", "0", "Id"))
            Qry.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Qry.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Qry.Selected(New TField("A", "Tipo_Id", "Tipo_Id"))
            Qry.Selected(New TField("B", "Tipo_Nombre", "Tipo_Nombre"))
            Qry.Selected(New TField("A", "Cliente_Tipo_Obser_Tipo", "Accion_Id"))
            Qry.Selected(Acc)
            Qry.Selected(New TField("C", "GrupoObs_Id", "GrupoObs_Id"))
            Qry.Selected(New TField("C", "GrupoObs_Nombre", "Observacion"))

            Qry.From(New TFrom("Cliente_Tipo_Observacion", "A", True))
            Qry.From(New TFrom("Tipo_Documento", "B", True))
            Qry.From(New TFrom("Factura_Observacion_Grupo", "C", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Qry.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TField("C", "GrupoObs_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))

            If Qry.Open Then

                ' Rows are read late-bound, and each column is assigned to the record's property
                ' by its alias. Accion_Id goes back into Cliente_Tipo_Obser_Tipo and Observacion
                ' into GrupoObs_Nombre.
                Observacion = (From DataRow As Object In Qry.Data.Rows
                               Select New WELVAVEX.AccesoTablas.TRegClienteTipoObservacion With {
                                        .Emp_Id = DataRow("Emp_Id"),
                                        .Cliente_Id = DataRow("Cliente_Id"),
                                        .Tipo_Id = DataRow("Tipo_Id"),
                                        .Tipo_Nombre = DataRow("Tipo_Nombre"),
                                        .Cliente_Tipo_Obser_Tipo = DataRow("Accion_Id"),
                                        .GrupoObs_Id = DataRow("GrupoObs_Id"),
                                        .GrupoObs_Nombre = DataRow("Observacion")
                            }).ToList
            Else
                ' Raising here sends a failed query through the same Catch as other errors, so it
                ' is logged once and the caller gets Nothing rather than an empty list.
                Throw New Exception(Qry.MSG_Error)
            End If

            Return Observacion

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the stored action code for company, client and document type into a restriction. The
    ''' first row's value is trimmed and uppercased, so "a " gives Advertencia, "B" gives Bloqueo,
    ''' and any other text gives Ninguno.
    ''' </summary>
    Public Function Obtener_Restriccion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Cliente_Tipo_Obser_Tipo", "Restriccion"))

            Qry.From(New TFrom("Cliente_Tipo_Observacion", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Qry.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDocumento))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    ' This replaces the base data set with a one-column table. Data loaded earlier
                    ' by ListKey or List is gone after this call.
                    Me.Clear()
                    _Data.Tables.Add(Qry.Data)

                    Select Case _Data.Tables(0).Rows(0).Item("Restriccion").ToString().Trim().ToUpper()
                        Case "A"
                            Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Advertencia
                        Case "B"
                            Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Bloqueo
                        Case Else
                            Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Ninguno
                    End Select
                Else
                    ' A missing row means no restriction: it returns Ninguno and clears _MsgError.
                    _Eof = True
                    _MsgError = ""
                    Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Ninguno
                End If
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "Obtener_Restriccion")
                Me._MsgError = Qry.MSG_Error
                ' A failed query, and an exception below, return Bloqueo. An error while reading
                ' the restriction therefore ends in the strictest outcome, not in Ninguno.
                Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Bloqueo
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion.Bloqueo
        End Try
    End Function

    ''' <summary>
    ''' Returns the observation group for company, client and document type from the first matching
    ''' row. -1 stands for no row, a failed query and an exception alike, and only _MsgError shows
    ''' which one happened.
    ''' </summary>
    Public Function Obtener_Grupo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Integer
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "GrupoObs_Id", "GrupoObsId"))

            Qry.From(New TFrom("Cliente_Tipo_Observacion", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Qry.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDocumento))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    ' CInt converts the stored value. A value it cannot convert raises an
                    ' exception, which the Catch turns into -1.
                    Return CInt(Qry.Data.Rows(0)("GrupoObsId"))
                Else
                    Return -1
                End If
            Else
                MENSAJES.Save_Msg(Me, Qry.MSG_Error, "Obtener_Grupo")
                Me._MsgError = Qry.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into Col after resetting it. It needs the five
    ''' columns ListKey selects and at least one row, which ListKey checks through RowCount before
    ''' calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim Row As DataRow = _Data.Tables(0).Rows(0)

        Me._Cols.Emp_Id = Row("Emp_Id")
        Me._Cols.Cliente_Id = Row("Cliente_Id")
        Me._Cols.Tipo_Id = Row("Tipo_Id")
        Me._Cols.Cliente_Tipo_Obser_Tipo = Row("Cliente_Tipo_Obser_Tipo")
        Me._Cols.GrupoObs_Id = Row("GrupoObs_Id")

        Row = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1. Rows here are keyed by values supplied in Col, and Insert does not call
    ''' this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
