' Keeps rows of the Monedero_Tarjetas table in step with the Cliente table and with the card
' movement tables, using the WELVAVEX.AccesoTablas query builders over the connection held by
' _Transaccion. The shared record _Cols is both input and output. Callers set its Emp_id and
' MonederoTarj_id, and the other fields for writes, before Insert, Modify, ListKey, List or the
' movement queries. The load methods put result tables into _Data and copy the first row back into
' _Cols through Record_Load. Insert and Modify run all their writes in one transaction and roll it
' back on any thrown error. Public methods do not raise failures; they return False, 0 or an empty
' result, mostly with the text in _MsgError and, for the two card checks, in _Cols.MSG.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TMonederoTarjeta
    Inherits TManagerTable

    ''' <summary>
    ''' The current card record. Insert, Modify, ListKey, List and the movement queries read their
    ''' key (Emp_id plus MonederoTarj_id) from here, and every load overwrites it, either with the
    ''' loaded row or, on a miss, with an initialized record.
    ''' </summary>
    Private _Cols As TRegMonederoTarjeta
    ''' <summary>
    ''' The connection goes to the base class, and _Cols is created here so the writes and Col never
    ''' meet an empty reference on a fresh instance.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegMonederoTarjeta
    End Sub
    ''' <summary>
    ''' Callers fill this record before a write or keyed lookup; a later load replaces its contents
    ''' field by field.
    ''' </summary>
    Public Property Col() As TRegMonederoTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMonederoTarjeta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one card row from _Cols. In the same transaction it links the card to its client when
    ''' _Cols.Principal is set, and it records an opening movement when _Cols.Saldo is positive. Any
    ''' failing step throws into the Catch, which rolls back, so the card row, client link and
    ''' movement are committed or undone together. Callers get True or False and read _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim record As Integer = -1
            Dim blnStatus As Boolean = False
            ' The update builder is prepared up front but only used when the card is principal.
            Dim objInsert As New TInsert(_Transaccion.Conexion)
            Dim objUpdate As New TUpdate(_Transaccion.Conexion)
            ' The transaction opens before any statement, so the later Cliente update and movement
            ' insert on the same connection commit or roll back with the card row.
            _Transaccion.BeginTransaction()
            objInsert.Table = "Monedero_Tarjetas"
            objInsert.Into("Emp_Id", New TValue(_Cols.Emp_id))
            objInsert.Into("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
            objInsert.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
            objInsert.Into("MonederoTarj_Cliente_Id", New TValue(_Cols.MonederoTarj_ClienteId))
            objInsert.Into("MonederoTarj_Ingreso", New TValue(_Cols.Ingreso))
            ' An activation date is stamped only for a card created active; an inactive card gets
            ' its inactivation date further down instead, so exactly one of the two dates is
            ' written at creation.
            If _Cols.Activa Then
                objInsert.Into("MonederoTarj_Activacion", New TValue(Now))
            End If

            objInsert.Into("MonederoTarj_Suc_Id", New TValue(_Cols.MonederoTarj_Suc_id))
            objInsert.Into("MonederoTarj_Caja_Id", New TValue(_Cols.MonederoTarj_Caja_id))
            objInsert.Into("MonederoTarj_Usuario_Id", New TValue(_Cols.MonederoTarj_Usuario_id))
            ' Accumulated and balance columns always start at 0 whatever _Cols holds. A starting
            ' amount in _Cols.Saldo is written as a movement row by Insertar_Registro_Movimiento,
            ' not into MonederoTarj_Saldo.
            objInsert.Into("MonederoTarj_Acumulado", New TValue(0))
            objInsert.Into("MonederoTarj_Cancelado", New TValue(_Cols.Cancelado))
            objInsert.Into("MonederoTarj_Saldo", New TValue(0))
            objInsert.Into("MonederoTarj_UltCompra", New TValue(_Cols.UltCompra))
            objInsert.Into("MonederoTarj_Mon_Compra", New TValue(_Cols.Mon_Compra))
            objInsert.Into("MonederoTarj_Activa", New TValue(_Cols.Activa))
            ' Now comes from the application machine's clock, unlike the getdate() expressions in
            ' Modify, which use the database server's clock.
            objInsert.Into("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
            objInsert.Into("Monedero_Numero_Formulario", New TValue(_Cols.Numero_Formulario))
            objInsert.Into("Monedero_Primer_Nombre", New TValue(_Cols.Primer_Nombre))
            objInsert.Into("Monedero_Segundo_Nombre", New TValue(_Cols.Segundo_Nombre))
            objInsert.Into("Monedero_Primer_Apellido", New TValue(_Cols.Primer_Apellido))
            objInsert.Into("Monedero_Segundo_Apellido", New TValue(_Cols.Segundo_Apellido))
            objInsert.Into("Monedero_Identificacion", New TValue(_Cols.Identificacion))
            objInsert.Into("Monedero_Fecha_Nacimiento", New TValue(_Cols.Fecha_Nacimiento))
            objInsert.Into("Monedero_Genero", New TValue(_Cols.Genero))
            objInsert.Into("Monedero_Nivel1", New TValue(_Cols.Nivel1_Id))
            objInsert.Into("Monedero_Nivel2", New TValue(_Cols.Nivel2_Id))
            objInsert.Into("Monedero_Nivel3", New TValue(_Cols.Nivel3_Id))
            objInsert.Into("Monedero_Nivel4", New TValue(_Cols.Nivel4_Id))
            objInsert.Into("Monedero_Telefono", New TValue(_Cols.Telefono))
            objInsert.Into("Monedero_Celular", New TValue(_Cols.Celular))
            objInsert.Into("Monedero_Email", New TValue(_Cols.Email))
            objInsert.Into("Monedero_Formato_Identificacion", New TValue(_Cols.FormatoId))
            objInsert.Into("MonederoTarj_Suc_Act", New TValue(_Cols.MonederoTarj_Suc_Act))
            objInsert.Into("MonederoTarj_Caja_Act", New TValue(_Cols.MonederoTarj_Caja_Act))
            objInsert.Into("MonederoTarj_Usuario_Act", New TValue(_Cols.MonederoTarj_Usuario_Act))

            If _Cols.Activa = False Then
                objInsert.Into("Monedero_Tarj_Fec_Inactivacion", New TValue(Now))
            End If
            ' A failed card insert throws a fixed message; the builder's own MSG_Error is not part
            ' of it.
            If objInsert.Execute() Then

                ' A principal card becomes its client's current card: Cliente.MonederoTarj_Id for
                ' the client in _Cols is pointed at this card id. The filter is on Emp_id and
                ' Cliente_Id only, so whatever card that client referenced before is replaced.
                If _Cols.Principal Then
                    objUpdate.Table = "Cliente"
                    objUpdate.SetValue("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
                    objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                    objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_ClienteId))
                    If objUpdate.Execute() Then
                        blnStatus = True
                    Else
                        ' Throwing rather than returning is what routes the failure through the
                        ' rollback in the Catch.
                        Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                    End If
                End If

                ' Only a positive starting amount creates a movement. Saldo 50 writes one
                ' Monedero_Tarjetas_Mov row with Mov_Acumula 50, while 0 or a negative value
                ' writes none.
                If _Cols.Saldo > 0 Then
                    If Not Insertar_Registro_Movimiento() Then
                        ' Insertar_Registro_Movimiento catches its own errors and only leaves the
                        ' text in _MsgError, so the text is rethrown here to reach the rollback.
                        Throw New Exception(_MsgError)
                    End If
                End If
            Else
                Throw New Exception("Error al Insertar Tarjeta Monedero")
            End If
            ' Reaching this line means every step above succeeded or was skipped, so the status is
            ' set regardless of the branches taken.
            blnStatus = True
            _Transaccion.Commit()
            Return blnStatus
        Catch ex As Exception
            ' Logs under the name Insert, keeps the message for the caller and undoes every
            ' statement issued since BeginTransaction.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable columns of an existing card, then reconciles the
    ''' Cliente.MonederoTarj_Id links for the card's client, all in one transaction. Emp_Id and
    ''' MonederoTarj_Id appear only in the Where, so this method cannot change the key. Returns
    ''' False with _MsgError after rolling back on any failure.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim blnStatus As Boolean = False
        Try
            Dim record As Integer = -1

            Dim objUpdate As New TUpdate(_Transaccion.Conexion)
            _Transaccion.BeginTransaction()
            objUpdate.Table = "Monedero_Tarjetas"
            ' MonederoTarj_Suc_Id, Caja_Id, Usuario_Id, Acumulado, Cancelado, Saldo, UltCompra and
            ' Mon_Compra are not in this SET list, so edits to them in _Cols are not written here.
            objUpdate.SetValue("Monedero_Id", New TValue(_Cols.Monedero_Id))
            objUpdate.SetValue("MonederoTarj_Cliente_Id", New TValue(_Cols.MonederoTarj_ClienteId))
            objUpdate.SetValue("MonederoTarj_Ingreso", New TValue(_Cols.Ingreso))
            ' The database evaluates the CASE against the row as it was before this update. A row
            ' stored with MonederoTarj_Activa = 0 gets getdate() as its new activation date. A row
            ' already stored as active keeps its date, even though MonederoTarj_Activa is written
            ' in the same statement.
            If _Cols.Activa Then
                objUpdate.SetValue("MonederoTarj_Activacion", New TField("CASE WHEN MonederoTarj_Activa = 1 THEN MonederoTarj_Activacion ELSE getdate()  END"))
            Else
                ' For an inactive card, the activation date is written back from _Cols.Activacion,
                ' normally the value Record_Load loaded. The inactivation date is stamped with
                ' getdate() only when the stored row was still active, so a card already inactive
                ' keeps its original inactivation date.
                objUpdate.SetValue("MonederoTarj_Activacion", New TValue(_Cols.Activacion))
                objUpdate.SetValue("Monedero_Tarj_Fec_Inactivacion", New TField("CASE  WHEN MonederoTarj_Activa = 0 THEN Monedero_Tarj_Fec_Inactivacion  ELSE Getdate() END"))
            End If


            objUpdate.SetValue("Monedero_Numero_Formulario", New TValue(_Cols.Numero_Formulario))
            objUpdate.SetValue("Monedero_Primer_Nombre", New TValue(_Cols.Primer_Nombre))
            objUpdate.SetValue("Monedero_Segundo_Nombre", New TValue(_Cols.Segundo_Nombre))
            objUpdate.SetValue("Monedero_Primer_Apellido", New TValue(_Cols.Primer_Apellido))
            objUpdate.SetValue("Monedero_Segundo_Apellido", New TValue(_Cols.Segundo_Apellido))
            objUpdate.SetValue("Monedero_Identificacion", New TValue(_Cols.Identificacion))
            ' Formatting to yyyy/MM/dd and parsing back drops the time of day, so 12 May 1990 at
            ' 14:30 is stored as 12 May 1990 at midnight.
            objUpdate.SetValue("Monedero_Fecha_Nacimiento", New TValue(CDate(_Cols.Fecha_Nacimiento.ToString("yyyy/MM/dd"))))
            objUpdate.SetValue("Monedero_Genero", New TValue(_Cols.Genero))
            objUpdate.SetValue("Monedero_Nivel1", New TValue(_Cols.Nivel1_Id))
            objUpdate.SetValue("Monedero_Nivel2", New TValue(_Cols.Nivel2_Id))
            objUpdate.SetValue("Monedero_Nivel3", New TValue(_Cols.Nivel3_Id))
            objUpdate.SetValue("Monedero_Nivel4", New TValue(_Cols.Nivel4_Id))
            objUpdate.SetValue("Monedero_Telefono", New TValue(_Cols.Telefono))
            objUpdate.SetValue("Monedero_Celular", New TValue(_Cols.Celular))
            objUpdate.SetValue("Monedero_Email", New TValue(_Cols.Email))
            objUpdate.SetValue("Monedero_Formato_Identificacion", New TValue(_Cols.FormatoId))
            objUpdate.SetValue("MonederoTarj_Activa", New TValue(_Cols.Activa))
            objUpdate.SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
            objUpdate.SetValue("MonederoTarj_Suc_Act", New TValue(_Cols.MonederoTarj_Suc_Act))
            objUpdate.SetValue("MonederoTarj_Caja_Act", New TValue(_Cols.MonederoTarj_Caja_Act))
            objUpdate.SetValue("MonederoTarj_Usuario_Act", New TValue(_Cols.MonederoTarj_Usuario_Act))

            objUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            objUpdate.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))

            If objUpdate.Execute Then

                ' A principal card must be the one its client references. The code first finds
                ' which client currently references this card id. Verifica_Existe_Tarjeta_Cliente
                ' returns that client's id or -1, and it throws on a query failure, which also
                ' lands in the rollback.
                If _Cols.Principal Then
                    record = Verifica_Existe_Tarjeta_Cliente(_Cols.Emp_id, _Cols.MonederoTarj_id)

                    ' No client references the card yet, so only the card's own client is pointed
                    ' at it.
                    If record = -1 Then
                        ' The builder is cleared before each reuse so every Cliente statement is
                        ' built from its own table, values and filters rather than those of the
                        ' card update.
                        objUpdate.Clear()
                        objUpdate.Table = "Cliente"
                        objUpdate.SetValue("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
                        objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                        objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                        objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_ClienteId))
                        If objUpdate.Execute() Then
                            blnStatus = True
                        Else
                            Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                        End If
                    Else
                        ' Another client references the card, so that client's link is reset to 0
                        ' before the card's own client is pointed at it. For example, card 900
                        ' referenced by client 12 but saved with client 15 leaves client 12 with
                        ' MonederoTarj_Id 0 and client 15 with 900.
                        If record <> _Cols.MonederoTarj_ClienteId Then
                            objUpdate.Clear()
                            objUpdate.Table = "Cliente"
                            objUpdate.SetValue("MonederoTarj_Id", New TValue(0))
                            objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                            objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                            objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(record))
                            If Not objUpdate.Execute Then
                                Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                            End If
                            objUpdate.Clear()

                            objUpdate.Table = "Cliente"
                            objUpdate.SetValue("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
                            objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                            objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                            objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_ClienteId))
                            If objUpdate.Execute() Then
                                blnStatus = True
                            Else
                                Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                            End If
                        Else
                            ' The card's own client already references it; the link is written
                            ' again, which also refreshes Cliente_Fec_Actualizacion.
                            objUpdate.Clear()
                            objUpdate.Table = "Cliente"
                            objUpdate.SetValue("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
                            objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                            objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                            objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_ClienteId))
                            If objUpdate.Execute() Then
                                blnStatus = True
                            Else
                                Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                            End If
                        End If
                    End If
                Else
                    ' A card that is no longer principal is unlinked by setting its client's
                    ' MonederoTarj_Id to 0. The filter is on the client only, so that client ends
                    ' with no card reference whichever card it pointed at.
                    objUpdate.Clear()
                    objUpdate.Table = "Cliente"
                    objUpdate.SetValue("MonederoTarj_Id", New TValue(0))
                    objUpdate.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                    objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    objUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_ClienteId))
                    If Not objUpdate.Execute Then
                        Throw New Exception("Error al Actualizar Cliente Tarjeta Monedero: " + objUpdate.MSG_Error)
                    End If

                End If
            Else
                ' A failed card update stops here, before any Cliente change, and the builder's
                ' message is what the caller sees in _MsgError.
                Throw New Exception(objUpdate.MSG_Error)
            End If

            ' Every path reaching this point has completed its statements, so the result is True
            ' and the whole transaction is committed.
            blnStatus = True
            _Transaccion.Commit()
        Catch ex As Exception
            ' Logged under the name Update. The rollback also undoes a client link that was reset
            ' to 0 before a later step failed.
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Cards cannot be deleted through this class: the method returns False without touching the
    ''' database or _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Loads the full card identified by _Cols.Emp_id and _Cols.MonederoTarj_id into _Data, then
    ''' into _Cols through Record_Load, which also derives Principal. Returns True only when the
    ''' card exists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            ' This column list must cover everything Record_Load reads; dropping one here would
            ' make Record_Load fail on the missing column.
            objMaster.Selected(New TField("A", "Emp_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Id"))
            objMaster.Selected(New TField("A", "Monedero_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Cliente_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Ingreso"))
            objMaster.Selected(New TField("A", "MonederoTarj_Activacion"))
            objMaster.Selected(New TField("A", "MonederoTarj_Suc_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Caja_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Usuario_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Acumulado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Cancelado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Saldo"))
            objMaster.Selected(New TField("A", "MonederoTarj_UltCompra"))
            objMaster.Selected(New TField("A", "MonederoTarj_Mon_Compra"))
            objMaster.Selected(New TField("A", "MonederoTarj_Activa"))
            objMaster.Selected(New TField("A", "Monedero_Tarj_Fec_Actualizacion"))
            objMaster.Selected(New TField("A", "Monedero_Numero_Formulario"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Identificacion"))
            objMaster.Selected(New TField("A", "Monedero_Fecha_Nacimiento"))
            objMaster.Selected(New TField("A", "Monedero_Genero"))
            objMaster.Selected(New TField("A", "Monedero_Nivel1"))
            objMaster.Selected(New TField("A", "Monedero_Nivel2"))
            objMaster.Selected(New TField("A", "Monedero_Nivel3"))
            objMaster.Selected(New TField("A", "Monedero_Nivel4"))
            objMaster.Selected(New TField("A", "Monedero_Telefono"))
            objMaster.Selected(New TField("A", "Monedero_Celular"))
            objMaster.Selected(New TField("A", "Monedero_Email"))
            objMaster.Selected(New TField("A", "Monedero_Formato_Identificacion"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            objMaster.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))

            If objMaster.Open() Then
                ' Record_Load reads _Data.Tables(0), so the result has to be the first table in
                ' _Data when it runs; Clear is called before the table is added for that reason.
                If objMaster.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(objMaster.Data)
                    Record_Load()
                    Return True
                Else
                    ' On a miss, _Cols is initialized, which also wipes the key the caller set, so
                    ' the key must be set again before another lookup. _Eof True marks the empty
                    ' result.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query failure leaves _Eof and _Cols as they were; only the message is kept.
                Save_Msg(Me, objMaster.MSG_Error, "ListKey")
                _MsgError = objMaster.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the card matching the key in _Cols, using a shorter column list than
    ''' ListKey and leaving _Cols initialized instead of loaded. It returns True even for zero rows,
    ''' so callers detect an empty result through _Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            ' This list leaves out Monedero_Id, MonederoTarj_Cliente_Id, MonederoTarj_Activacion,
            ' MonederoTarj_Activa and Monedero_Formato_Identificacion, so Record_Load cannot be
            ' run on the table this method produces.
            objMaster.Selected(New TField("A", "Emp_id"))
            objMaster.Selected(New TField("A", "MonederoTarj_id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Ingreso"))
            objMaster.Selected(New TField("A", "MonederoTarj_Suc_id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Caja_id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Usuario_id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Acumulado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Cancelado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Saldo"))
            objMaster.Selected(New TField("A", "MonederoTarj_UltCompra"))
            objMaster.Selected(New TField("A", "MonederoTarj_Mon_Compra"))
            objMaster.Selected(New TField("A", "Monedero_Numero_Formulario"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Identificacion"))
            objMaster.Selected(New TField("A", "Monedero_Fecha_Nacimiento"))
            objMaster.Selected(New TField("A", "Monedero_Genero"))
            objMaster.Selected(New TField("A", "Monedero_Nivel1"))
            objMaster.Selected(New TField("A", "Monedero_Nivel2"))
            objMaster.Selected(New TField("A", "Monedero_Nivel3"))
            objMaster.Selected(New TField("A", "Monedero_Nivel4"))
            objMaster.Selected(New TField("A", "Monedero_Telefono"))
            objMaster.Selected(New TField("A", "Monedero_Celular"))
            objMaster.Selected(New TField("A", "Monedero_Email"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))

            objMaster.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            objMaster.Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))
            If objMaster.Open Then
                ' An empty result still counts as success: _Eof carries the emptiness, and the
                ' return value only reports query errors.
                _Eof = objMaster.RowCount <= 0
                Clear()
                _Data.Tables.Add(objMaster.Data)
                _MsgError = ""
                ' _Cols is reset here, so after List the data is only in _Data, not in Col.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, objMaster.MSG_Error, "List")
                _MsgError = objMaster.MSG_Error
                Return False

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a searchable card list for one company as the union of two queries with the same five
    ''' output columns: Codigo, Cliente_Id, Cliente, Activacion and Saldo. Cards with no client
    ''' (MonederoTarj_Cliente_Id = 0) are described by the names stored on the card. Cards with a
    ''' client are described by the joined Cliente row. Param.TipoFiltro chooses how both halves are
    ''' narrowed.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As Boolean
        Try
            Dim objLista As New TUnion(_Transaccion.Conexion)
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            ' Cid_1 through Ccliente chain TConcat calls that join the card id, converted to text,
            ' with the four name columns of the card, passing "-" as the separator. The last link
            ' is named Cliente_Id so it lines up with the column of that name in the second query.
            Dim Cid_1 As New TConcat(New TConvertToString(New TField("A", "MonederoTarj_id")), New TField("A", "Monedero_Primer_Nombre"), "-")
            Dim Cid_2 As New TConcat(Cid_1, New TField("A", "Monedero_Segundo_Nombre"), "-")
            Dim Cid_3 As New TConcat(Cid_2, New TField("A", "Monedero_Primer_Apellido"), "-")
            Dim Ccliente As New TConcat(Cid_3, New TField("A", "Monedero_Segundo_Apellido"), "Cliente_Id", "-")
            
            ' A union needs the same number and order of columns in both queries; Codigo, the
            ' Cliente_Id text, Cliente, Activacion and Saldo appear in that order in each.
            objMaster.Selected(New TField("A", "MonederoTarj_id", "Codigo"))
            objMaster.Selected(Ccliente)
            ' For unlinked cards, the Cliente column is the first name and first surname joined
            ' with a space.
            objMaster.Selected(New TConcat("A", "Monedero_Primer_Nombre", "A", "Monedero_Primer_Apellido", "Cliente", " "))
            objMaster.Selected(New TField("A", "MonederoTarj_Activacion", "Activacion"))
            ' Saldo is rounded to two decimals in SQL, the same way in both halves.
            objMaster.Selected(New TRound(New TField("A", "MonederoTarj_Saldo"), 2, "Saldo"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' This half takes only cards with no client and the second half only cards with one,
            ' so a card appears in at most one half.
            objMaster.Where(New TField("A", "MonederoTarj_Cliente_Id"), OperadoresFiltros.Igual, New TValue(0))
            ' When filtering by code, the single value Param.MonederoTarj_Id is tested against
            ' both the card id and the first name, so a typed value can match either. When
            ' filtering by name, the set in Param.Nombre is tested against the first name stored
            ' on the card.
            If Param.TipoFiltro = TParam.iTarjetaCodigo Then
                objMaster.WhereOR(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.En, New TConjunto(Param.MonederoTarj_Id))
                objMaster.WhereOR(New TField("A", "Monedero_Primer_Nombre"), OperadoresFiltros.En, New TConjunto(Param.MonederoTarj_Id))
            ElseIf Param.TipoFiltro = TParam.iTarjetaNombre Then
                objMaster.Where(New TField("A", "Monedero_Primer_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            ' The join is a left join, so a linked card whose Cliente row is missing still
            ' appears; TIsNull then turns the absent Cliente_Id and Cliente_Nombre into empty
            ' strings instead of nulls.
            Dim objRelCliente As New TJoin(TTipoJoin.Left, "Cliente", "B", True)
            objRelCliente.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            objRelCliente.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "MonederoTarj_Cliente_Id"))

            Dim objMaster1 As New TQuery(_Transaccion.Conexion)
            ' Here the Cliente_Id text is the client id and client name joined with "-", taken
            ' from the Cliente row rather than from the card's own name columns.
            Dim Ccliente1 As New TConcat(New TConvertToString(New TIsNull(New TField("B", "Cliente_Id"), New TValue(String.Empty))), New TIsNull(New TField("B", "Cliente_Nombre"), New TValue(String.Empty)), "Cliente_Id", "-")
            objMaster1.Selected(New TField("A", "MonederoTarj_id", "Codigo"))
            objMaster1.Selected(Ccliente1)
            objMaster1.Selected(New TIsNull(New TField("B", "Cliente_Nombre"), New TValue(String.Empty), "Cliente"))
            objMaster1.Selected(New TField("A", "MonederoTarj_Activacion", "Activacion"))
            objMaster1.Selected(New TRound(New TField("A", "MonederoTarj_Saldo"), 2, "Saldo"))
            objMaster1.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster1.From(objRelCliente)
            objMaster1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            objMaster1.Where(New TField("A", "MonederoTarj_Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
            If Param.TipoFiltro = TParam.iTarjetaCodigo Then
                objMaster1.WhereOR(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.En, New TConjunto(Param.MonederoTarj_Id))
                objMaster1.WhereOR(New TField("A", "Monedero_Primer_Nombre"), OperadoresFiltros.En, New TConjunto(Param.MonederoTarj_Id))
            ElseIf Param.TipoFiltro = TParam.iTarjetaNombre Then
                ' For linked cards, a name filter applies to Cliente_Nombre from the join, not to
                ' the names stored on the card.
                objMaster1.Where(New TField("B", "Cliente_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            ' Param.Cliente narrows only the linked-card half; unlinked cards of the company are
            ' still returned alongside the chosen client's cards.
            If Param.Cliente > 0 Then
                objMaster1.Where(New TField("A", "MonederoTarj_Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            End If


            ' The unlinked-card query is added first and the linked-card query second.
            objLista.AddSql(objMaster)
            objLista.AddSql(objMaster1)

            ' As in List, an empty union is a success marked by _Eof, and _Cols is left
            ' initialized.
            If objLista.Open Then
                _Eof = objLista.RowCount <= 0
                Clear()
                _Data.Tables.Add(objLista.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Failures here are logged under the name List, not Lista.
                Save_Msg(Me, objLista.MSG_Error, "List")
                _MsgError = objLista.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up card pMonederoTarj_id of company pEmp_id and accepts it only when the plan named by
    ''' the card's Monedero_Id is active, assigned to branch pSuc_id and valid today. On success,
    ''' the card is loaded into _Cols together with the plan's Acumula, Monto_Maximo_Acumulado and
    ''' Monedero_Nombre. _Cols.MSG is empty on success and holds the reason otherwise, which is how
    ''' callers of this Sub learn the outcome.
    ''' </summary>
    Public Sub Verificar_Tarjeta(ByVal pEmp_id As Integer _
                                 , ByVal pSuc_id As Integer _
                                 , ByVal pCaja_id As Integer _
                                 , ByVal pUser_id As Integer _
                                 , ByVal pMonederoTarj_id As String)
        Try
            Dim blnAcumula As Boolean
            Dim intSaldo As Integer = 0
            Dim strNombre As String = ""
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            Dim objPlan As New TQuery(_Transaccion.Conexion)
            ' The record is reset first, so every failure path leaves an initialized _Cols whose
            ' only content is MSG.
            _Cols.Initialize()
            _MsgError = ""
            objMaster.Selected(New TField("A", "Emp_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Id"))
            objMaster.Selected(New TField("A", "Monedero_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Cliente_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Ingreso"))
            objMaster.Selected(New TField("A", "MonederoTarj_Activacion"))
            objMaster.Selected(New TField("A", "MonederoTarj_Suc_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Caja_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Usuario_Id"))
            objMaster.Selected(New TField("A", "MonederoTarj_Acumulado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Cancelado"))
            objMaster.Selected(New TField("A", "MonederoTarj_Saldo"))
            objMaster.Selected(New TField("A", "MonederoTarj_UltCompra"))
            objMaster.Selected(New TField("A", "MonederoTarj_Mon_Compra"))
            objMaster.Selected(New TField("A", "MonederoTarj_Activa"))
            objMaster.Selected(New TField("A", "Monedero_Tarj_Fec_Actualizacion"))
            objMaster.Selected(New TField("A", "Monedero_Numero_Formulario"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Nombre"))
            objMaster.Selected(New TField("A", "Monedero_Primer_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Segundo_Apellido"))
            objMaster.Selected(New TField("A", "Monedero_Identificacion"))
            objMaster.Selected(New TField("A", "Monedero_Fecha_Nacimiento"))
            objMaster.Selected(New TField("A", "Monedero_Genero"))
            objMaster.Selected(New TField("A", "Monedero_Nivel1"))
            objMaster.Selected(New TField("A", "Monedero_Nivel2"))
            objMaster.Selected(New TField("A", "Monedero_Nivel3"))
            objMaster.Selected(New TField("A", "Monedero_Nivel4"))
            objMaster.Selected(New TField("A", "Monedero_Telefono"))
            objMaster.Selected(New TField("A", "Monedero_Celular"))
            objMaster.Selected(New TField("A", "Monedero_Email"))
            objMaster.Selected(New TField("A", "Monedero_Formato_Identificacion"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            objMaster.Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_id))
            If objMaster.Open Then
                If objMaster.RowCount > 0 Then
                    objPlan.Selected(New TField("A", "Monedero_id"))
                    objPlan.Selected(New TField("A", "Monedero_Nombre"))
                    objPlan.Selected(New TField("A", "Monedero_Acum_Sig_Compra"))
                    objPlan.Selected(New TField("A", "Monedero_Monto_Maximo_Acumulado"))
                    objPlan.From(New TFrom("Monedero_Plan", "A", True))
                    objPlan.From(New TFrom("Monedero_Plan_Sucursal", "B", True))
                    objPlan.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    objPlan.Where(New TField("B", "Monedero_id"), OperadoresFiltros.Igual, New TField("A", "Monedero_id"))
                    objPlan.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    ' The plan is chosen by the Monedero_Id of the card row just read, so a card
                    ' is accepted only under its own plan.
                    objPlan.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(objMaster.Data.Rows(0)("Monedero_Id")))
                    ' Monedero_Estado must be true, and the plan must be tied to the branch
                    ' through Monedero_Plan_Sucursal.
                    objPlan.Where(New TField("A", "Monedero_Estado"), OperadoresFiltros.Igual, New TValue(True))
                    objPlan.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                    ' Today is truncated to midnight before comparing, so a plan is valid from its
                    ' Monedero_Desde day through its Monedero_Limite_Uso day. At 15:00, a plan
                    ' whose limit is that same day at 00:00 still matches.
                    objPlan.Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MenorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
                    objPlan.Where(New TField("A", "Monedero_Limite_Uso"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
                    If objPlan.Open Then
                        If objPlan.RowCount > 0 Then
                            ' Only the first plan row is read.
                            With objPlan.Data.Rows(0)
                                blnAcumula = .Item("Monedero_Acum_Sig_Compra")
                                ' Monto_Maximo_Acumulado passes through an Integer, so a
                                ' fractional maximum reaches _Cols rounded by the implicit
                                ' conversion.
                                intSaldo = .Item("Monedero_Monto_Maximo_Acumulado")
                                strNombre = .Item("Monedero_Nombre")
                            End With
                            ' Record_Load starts with _Cols.Initialize, so the plan values are
                            ' copied into _Cols after it; copied before, they would be wiped.
                            _Eof = False
                            Clear()
                            _Data.Tables.Add(objMaster.Data)
                            Record_Load()
                            _Cols.Acumula = blnAcumula
                            _Cols.Monto_Maximo_Acumulado = intSaldo
                            _Cols.Monedero_Nombre = strNombre
                        Else
                            ' The card exists but no plan matches, so _Cols stays initialized and
                            ' the card data is not loaded.
                            _MsgError = "No Existe Plan de monedero Activo"
                        End If
                    Else
                        Save_Msg(Me, objPlan.MSG_Error, "Verificar_Tarjeta")
                        _MsgError = objPlan.MSG_Error
                    End If
                Else
                    ' A card id with no row ends here, and the plan query is never run.
                    _MsgError = "NO EXISTE TARJETA"
                End If
            Else
                Save_Msg(Me, objMaster.MSG_Error, "Verificar_Tarjeta")
                _MsgError = objMaster.MSG_Error
            End If
            ' On success _MsgError is still the empty string set at the start, so MSG becomes
            ' empty.
            _Cols.MSG = _MsgError
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Cols.MSG = _MsgError
        End Try
    End Sub
    ''' <summary>
    ''' Variant of Verificar_Tarjeta that checks the plan first and the card second. The plan query
    ''' is not tied to the card: any active plan of the company at branch pSuc_id that is valid
    ''' today lets the card load, and that plan's Monedero_Acum_Sig_Compra becomes _Cols.Acumula.
    ''' Monto_Maximo_Acumulado and Monedero_Nombre are not filled.
    ''' </summary>
    Public Sub Verificar_TarjetaDigitadoPantallaFP(ByVal pEmp_id As Integer _
                                 , ByVal pSuc_id As Integer _
                                 , ByVal pCaja_id As Integer _
                                 , ByVal pUser_id As Integer _
                                 , ByVal pMonederoTarj_id As String)
        Try
            Dim blnAcumula As Boolean
            Dim objPlan As New TQuery(_Transaccion.Conexion)
            Dim objMonederoTarjeta As New TQuery(_Transaccion.Conexion)

            _Cols.Initialize()
            _MsgError = ""
            objPlan.Selected(New TField("A", "Monedero_id"))
            objPlan.Selected(New TField("A", "Monedero_Acum_Sig_Compra"))
            objPlan.From(New TFrom("Monedero_Plan", "A", True))
            objPlan.From(New TFrom("Monedero_Plan_Sucursal", "B", True))
            objPlan.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            objPlan.Where(New TField("B", "Monedero_id"), OperadoresFiltros.Igual, New TField("A", "Monedero_id"))
            objPlan.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            objPlan.Where(New TField("A", "Monedero_Estado"), OperadoresFiltros.Igual, New TValue(True))
            objPlan.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            objPlan.Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MenorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))
            objPlan.Where(New TField("A", "Monedero_Limite_Uso"), OperadoresFiltros.MayorOIgual, New TValue(CDate(Now.ToString("yyyy/MM/dd"))))

            If objPlan.Open Then
                If objPlan.RowCount > 0 Then

                    ' When several plans qualify, the flag comes from the first row returned.
                    blnAcumula = objPlan.Data.Rows(0)("Monedero_Acum_Sig_Compra")
                    objPlan.Clear()

                    objMonederoTarjeta.Selected(New TField("A", "Emp_id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_id"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Ingreso"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Cliente_Id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Activacion"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Activa"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Suc_id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Caja_id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Usuario_id"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Acumulado"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Cancelado"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Saldo"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_UltCompra"))
                    objMonederoTarjeta.Selected(New TField("A", "MonederoTarj_Mon_Compra"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Numero_Formulario"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Primer_Nombre"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Segundo_Nombre"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Primer_Apellido"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Segundo_Apellido"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Identificacion"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Fecha_Nacimiento"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Genero"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Nivel1"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Nivel2"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Nivel3"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Nivel4"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Telefono"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Celular"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Email"))
                    objMonederoTarjeta.Selected(New TField("A", "Monedero_Formato_Identificacion"))
                    objMonederoTarjeta.From(New TFrom("Monedero_Tarjetas", "A", True))
                    objMonederoTarjeta.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    objMonederoTarjeta.Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_id))

                    If objMonederoTarjeta.Open Then
                        If objMonederoTarjeta.RowCount > 0 Then
                            _Eof = False
                            Clear()
                            _Data.Tables.Add(objMonederoTarjeta.Data)
                            Record_Load()
                            ' Acumula is assigned after Record_Load, whose Initialize would
                            ' otherwise erase it.
                            _Cols.Acumula = blnAcumula
                        Else
                            _MsgError = "NO EXISTE TARJETA"
                            ' MSG is set again from _MsgError at the end of the Try, so both
                            ' assignments leave the same text.
                            _Cols.MSG = _MsgError
                        End If

                    Else
                        ' Failures are logged under the name Verificar_Tarjeta, the same label the
                        ' method above uses.
                        Save_Msg(Me, objMonederoTarjeta.MSG_Error, "Verificar_Tarjeta")
                        _MsgError = objMonederoTarjeta.MSG_Error
                    End If

                Else
                    _MsgError = "No Existe Plan de monedero Activo"
                End If
            Else
                Save_Msg(Me, objPlan.MSG_Error, "Verificar_Tarjeta")
                _MsgError = objPlan.MSG_Error
            End If
            _Cols.MSG = _MsgError
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Cols.MSG = _MsgError

        End Try
    End Sub
    ''' <summary>
    ''' Applies one sale to a card in a single UPDATE. pPorAcumular is added to
    ''' MonederoTarj_Acumulado, pUtilizado to MonederoTarj_Cancelado, and the purchase amount and
    ''' time are stored. It opens no transaction itself and returns False with _MsgError when the
    ''' update fails.
    ''' </summary>
    Public Function Aplicar_Venta(ByVal pEmp_id As Integer _
                                  , ByVal pTarjeta As Long _
                                  , ByVal pMontoCompra As Double _
                                  , ByVal pPorAcumular As Double _
                                  , ByVal pUtilizado As Double) As Boolean
        Try
            Dim Tupdate As New TUpdate(_Transaccion.Conexion)
            Tupdate.Table = "Monedero_Tarjetas"
            Tupdate.SetValue("MonederoTarj_Acumulado", New TExpOperation(New TField("MonederoTarj_Acumulado"), OperacionExp.Suma, New TValue(pPorAcumular)))
            Tupdate.SetValue("MonederoTarj_Cancelado", New TExpOperation(New TField("MonederoTarj_Cancelado"), OperacionExp.Suma, New TValue(pUtilizado)))
            ' The balance is built from the old column values plus the deltas, because the
            ' database evaluates every SET expression against the row before the update. Acumulado
            ' 100 and Cancelado 30, with pPorAcumular 10 and pUtilizado 20, give Acumulado 110,
            ' Cancelado 50 and Saldo 110 - 50 = 60.
            Tupdate.SetValue("MonederoTarj_Saldo", New TExpOperation(New TExpOperation(New TField("MonederoTarj_Acumulado"), OperacionExp.Suma, New TValue(pPorAcumular)), OperacionExp.Resta, New TExpOperation(New TField("MonederoTarj_Cancelado"), OperacionExp.Suma, New TValue(pUtilizado))))
            Tupdate.SetValue("MonederoTarj_UltCompra", New TValue(Now))
            Tupdate.SetValue("MonederoTarj_Mon_Compra", New TValue(pMontoCompra))
            'Se agrega la fecha de actualización del monedero
            Tupdate.SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))

            Tupdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Tupdate.Where(New TField("MonederoTarj_id"), OperadoresFiltros.Igual, New TValue(pTarjeta))
            If Tupdate.Execute Then
                ' Exit Function returns the True just assigned.
                Aplicar_Venta = True
                Exit Function
            Else
                Save_Msg(Me, Tupdate.MSG_Error, "Aplicar_Venta")
                _MsgError = Tupdate.MSG_Error
                Aplicar_Venta = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Aplicar_Venta = False
        End Try
    End Function
    ''' <summary>
    ''' Tells whether any card of the company already carries identification pIdentificacion. A
    ''' failed query also returns False, with no log entry or message, so False alone does not show
    ''' that the identification is free.
    ''' </summary>
    Public Function Existe_Identificacion(ByVal pEmp_Id As Integer,
                                       ByVal pIdentificacion As String) As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)

            objMaster.Selected(New TField("A", "MonederoTarj_Id"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            objMaster.Where(New TField("Monedero_Identificacion"), OperadoresFiltros.Igual, New TValue(pIdentificacion))
            If objMaster.Open Then
                If objMaster.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when card pTarjetaId of the company itself carries identification
    ''' pIdentificacion; other cards are not examined. As in Existe_Identificacion, a failed query
    ''' returns False silently.
    ''' </summary>
    Public Function ValidaIdentificacionOtraTarjeta(ByVal pEmp_Id As Integer,
                                       ByVal pTarjetaId As String, ByVal pIdentificacion As String) As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)

            objMaster.Selected(New TField("A", "MonederoTarj_Id"))
            objMaster.From(New TFrom("Monedero_Tarjetas", "A", True))
            objMaster.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            objMaster.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pTarjetaId))
            objMaster.Where(New TField("Monedero_Identificacion"), OperadoresFiltros.Igual, New TValue(pIdentificacion))
            If objMaster.Open Then
                If objMaster.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the company has a Cliente row with id pCliente_Id. The selected MonederoTarj_Id is
    ''' not inspected, so the result says nothing about whether that client has a card.
    ''' </summary>
    Private Function Verifica_Tarjeta_Cliente(ByVal pEmp_Id As Integer,
                                     ByVal pCliente_Id As Integer) As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)

            objMaster.Selected(New TField("A", "MonederoTarj_Id"))
            objMaster.From(New TFrom("Cliente", "A", True))
            objMaster.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            objMaster.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))

            If objMaster.Open Then
                If objMaster.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the Cliente_Id of a client whose MonederoTarj_Id equals the card id, or -1 when none
    ''' does. There is no Try, so a query failure is thrown to the caller; Modify and the methods
    ''' that call Record_Load catch it and abort. When several clients reference the card, the first
    ''' returned row decides.
    ''' </summary>
    Private Function Verifica_Existe_Tarjeta_Cliente(ByVal pEmp_Id As Integer,
                                     ByVal pTarjeta_Id As String) As Integer
        Dim objMaster As New TQuery(_Transaccion.Conexion)
        objMaster.Selected(New TField("A", "Cliente_Id"))
        objMaster.From(New TFrom("Cliente", "A", True))
        objMaster.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        objMaster.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pTarjeta_Id))

        If objMaster.Open Then
            If objMaster.RowCount > 0 Then
                ' The value is converted implicitly to the Integer return type.
                Return objMaster.Data.Rows(0)("Cliente_Id")
            Else
                Return -1
            End If
        Else
            Throw New Exception(objMaster.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Same lookup as Verifica_Existe_Tarjeta_Cliente but typed As String, so the client id comes
    ''' back as text and the no-client case as "-1".
    ''' </summary>
    Private Function Verifica_Existe_Cliente_Tarjeta(ByVal pEmp_Id As Integer,
                                     ByVal pTarjeta_Id As String) As String
        Dim objMaster As New TQuery(_Transaccion.Conexion)
        objMaster.Selected(New TField("A", "Cliente_Id"))
        objMaster.From(New TFrom("Cliente", "A", True))
        objMaster.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        objMaster.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pTarjeta_Id))

        If objMaster.Open Then
            If objMaster.RowCount > 0 Then
                Return objMaster.Data.Rows(0)("Cliente_Id")
            Else
                Return -1
            End If
        Else
            Throw New Exception(objMaster.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Adds up Mov_Acumula for the card in _Cols over the last 24 hours from two tables:
    ''' Monedero_Tarjetas_Mov_Histo_Temporal, dated by Factura_Fecha_Doc_Origen, and
    ''' Monedero_Tarjetas_Mov, dated by Factura_Fecha. For example, 40 in the first and 25 in the
    ''' second give 65. Any failure returns 0 with the text in _MsgError, so 0 alone does not mean
    ''' there was no activity.
    ''' </summary>
    Public Function Obtiene_MontoAcumulado_24Horas() As Double
        Dim dblAcumulado As Double = 0
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            With objMaster

                ' ISNULL around SUM makes the aggregate return 0 instead of null when no movement
                ' falls in the window, so the Double below always receives a number.
                .Selected(New TIsNull(New TSum(New TField("MTMHT", "Mov_Acumula")), New TValue(0), "Acumulado"))

                .From(New TFrom("Monedero_Tarjetas_Mov_Histo_Temporal", "MTMHT", True))
                .Where(New TField("MTMHT", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("MTMHT", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))
                ' The window start comes from the database clock, not the application's Now: at
                ' 10:00 it counts movements from 10:00 the day before onward.
                .Where(New TField("MTMHT", "Factura_Fecha_Doc_Origen"), OperadoresFiltros.MayorOIgual, New TField("", "DATEADD(hh, -24, GetDate())"))

                If .Open Then
                    If .RowCount > 0 Then
                        Clear()
                        dblAcumulado = .Data.Rows(0)("Acumulado")
                        _MsgError = String.Empty
                    Else
                        dblAcumulado = 0
                    End If
                Else
                    Throw New Exception("Obtiene_MontoAcumulado_24Horas: " + .MSG_Error)
                End If

            End With

            ' A separate query object keeps the first table's alias and filters from carrying over
            ' to the movement table.
            Dim objMaster2 As New TQuery(_Transaccion.Conexion)
            With objMaster2

                .Selected(New TIsNull(New TSum(New TField("MTM", "Mov_Acumula")), New TValue(0), "Acumulado"))
                .From(New TFrom("Monedero_Tarjetas_Mov", "MTM", True))
                .Where(New TField("MTM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("MTM", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))
                .Where(New TField("MTM", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TField("", "DATEADD(hh, -24, GetDate())"))

                If .Open Then
                    If .RowCount > 0 Then
                        Clear()
                        ' The second sum is added to the first, not assigned, so both sources
                        ' count.
                        dblAcumulado += .Data.Rows(0)("Acumulado")
                        _MsgError = String.Empty
                    Else
                        dblAcumulado += 0
                    End If
                Else
                    Throw New Exception("Obtiene_MontoAcumulado_24Horas: " + .MSG_Error)
                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            dblAcumulado = 0
        End Try
        Return dblAcumulado
    End Function
    ''' <summary>
    ''' Tells whether the card in _Cols has any activity: True when a Monedero_Tarjetas_Mov row
    ''' exists, otherwise whether a Ticket_Cola_Acumulados row exists. A query failure on either
    ''' table returns False, with the text in _MsgError and the log entry under the name
    ''' ListDetalle_Mov.
    ''' </summary>
    Public Function Verificar_MonederoTieneMov() As Boolean
        Try
            Dim objMaster As New TQuery(_Transaccion.Conexion)
            objMaster.Selected(New TField("A", "Emp_id"))
            objMaster.From(New TFrom("Monedero_Tarjetas_Mov", "A", True))
            objMaster.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            objMaster.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))

            If objMaster.Open Then
                If objMaster.RowCount > 0 Then
                    Return True
                Else
                    ' The same query object is reset and pointed at the second table, so the
                    ' fallback is consulted only when the first table has no rows for the card.
                    objMaster.Clear()
                    objMaster.Selected(New TField("A", "Emp_Id"))
                    objMaster.From(New TFrom("Ticket_Cola_Acumulados", "A", True))
                    objMaster.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    objMaster.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_id))

                    If objMaster.Open Then
                        Return objMaster.RowCount > 0
                    Else
                        Throw New Exception(objMaster.MSG_Error)
                    End If
                End If
            Else
                Throw New Exception(objMaster.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListDetalle_Mov")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the opening movement for a new card. Mov_Acumula carries _Cols.Saldo, Mov_Cancela is
    ''' 0, and the document, branch, register and invoice ids are written as 0. It is called only
    ''' from Insert, inside that transaction on the same connection. It reports failure by returning
    ''' False with _MsgError rather than throwing or logging, leaving the logging and rollback to
    ''' Insert.
    ''' </summary>
    Private Function Insertar_Registro_Movimiento() As Boolean
        Try

            Dim objInsert As New TInsert(_Transaccion.Conexion)
            With objInsert
                .Table = "Monedero_Tarjetas_Mov"
                .Into("Emp_Id", New TValue(_Cols.Emp_id))
                .Into("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_id))
                .Into("TipoDoc_Id", New TValue(0))
                .Into("Suc_Id", New TValue(0))
                .Into("Caja_Id", New TValue(0))
                .Into("Factura_Id", New TValue(0))
                .Into("Mov_Fecha", New TValue(Now))
                .Into("Mov_Acumula", New TValue(_Cols.Saldo))
                .Into("Mov_Cancela", New TValue(0))
                .Into("Mov_Origen", New TValue(_Cols.Origen))
                .Into("Usuario_Id", New TValue(_Cols.MonederoTarj_Usuario_id))
                .Into("Monedero_Id", New TValue(_Cols.Monedero_Id))


                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols, so the first table in _Data must hold at least
    ''' one row with every column read here; ListKey and both Verificar_Tarjeta methods supply such
    ''' a table. Initialize runs first, so fields set earlier, such as Acumula, do not survive a
    ''' load.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' Emp_id, the card, plan and client ids, Activacion, the branch, register and user
            ' ids, and Activa are read without a DBNull check, so those columns must hold values
            ' in the loaded row.
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.MonederoTarj_id = .Item("MonederoTarj_id")
            _Cols.Monedero_Id = .Item("Monedero_Id")
            _Cols.MonederoTarj_ClienteId = .Item("MonederoTarj_Cliente_Id")
            ' IIf evaluates both arguments. A null column is replaced by an empty string (by 0 for
            ' Formato_Identificacion) before the implicit conversion to the _Cols property's type.
            _Cols.Ingreso = IIf(Not IsDBNull(.Item("MonederoTarj_Ingreso")), .Item("MonederoTarj_Ingreso"), "")
            _Cols.Fecha_Nacimiento = IIf(Not IsDBNull(.Item("Monedero_Fecha_Nacimiento")), .Item("Monedero_Fecha_Nacimiento"), "")
            _Cols.Activacion = .Item("MonederoTarj_Activacion")
            _Cols.MonederoTarj_Suc_id = .Item("MonederoTarj_Suc_id")
            _Cols.MonederoTarj_Caja_id = .Item("MonederoTarj_Caja_id")
            _Cols.MonederoTarj_Usuario_id = .Item("MonederoTarj_Usuario_id")
            _Cols.Acumulado = IIf(Not IsDBNull(.Item("MonederoTarj_Acumulado")), .Item("MonederoTarj_Acumulado"), "")

            _Cols.Cancelado = IIf(Not IsDBNull(.Item("MonederoTarj_Cancelado")), .Item("MonederoTarj_Cancelado"), "")

            _Cols.Saldo = IIf(Not IsDBNull(.Item("MonederoTarj_Saldo")), .Item("MonederoTarj_Saldo"), "")
            _Cols.UltCompra = IIf(Not IsDBNull(.Item("MonederoTarj_UltCompra")), .Item("MonederoTarj_UltCompra"), "")
            _Cols.Mon_Compra = IIf(Not IsDBNull(.Item("MonederoTarj_Mon_Compra")), .Item("MonederoTarj_Mon_Compra"), "")
            _Cols.Activa = .Item("MonederoTarj_Activa")
            ' Principal is not a stored column; it is derived with a Cliente query. Card 900 saved
            ' with client 15 is principal when client 15 references card 900. When no client
            ' references it, the lookup gives -1, which differs from 15, so Principal is False. A
            ' failure of that query throws out of Record_Load.
            _Cols.Principal = (Verifica_Existe_Tarjeta_Cliente(_Cols.Emp_id, _Cols.MonederoTarj_id) = _Cols.MonederoTarj_ClienteId)
            _Cols.Numero_Formulario = IIf(Not IsDBNull(.Item("Monedero_Numero_Formulario")), .Item("Monedero_Numero_Formulario"), "")
            _Cols.Primer_Nombre = IIf(Not IsDBNull(.Item("Monedero_Primer_Nombre")), .Item("Monedero_Primer_Nombre"), "")
            _Cols.Segundo_Nombre = IIf(Not IsDBNull(.Item("Monedero_Segundo_Nombre")), .Item("Monedero_Segundo_Nombre"), "")
            _Cols.Primer_Apellido = IIf(Not IsDBNull(.Item("Monedero_Primer_Apellido")), .Item("Monedero_Primer_Apellido"), "")
            _Cols.Segundo_Apellido = IIf(Not IsDBNull(.Item("Monedero_Segundo_Apellido")), .Item("Monedero_Segundo_Apellido"), "")
            _Cols.Identificacion = IIf(Not IsDBNull(.Item("Monedero_Identificacion")), .Item("Monedero_Identificacion"), "")
            _Cols.Genero = IIf(Not IsDBNull(.Item("Monedero_Genero")), .Item("Monedero_Genero"), "")
            _Cols.Nivel1_Id = IIf(Not IsDBNull(.Item("Monedero_Nivel1")), .Item("Monedero_Nivel1"), "")
            _Cols.Nivel2_Id = IIf(Not IsDBNull(.Item("Monedero_Nivel2")), .Item("Monedero_Nivel2"), "")
            _Cols.Nivel3_Id = IIf(Not IsDBNull(.Item("Monedero_Nivel3")), .Item("Monedero_Nivel3"), "")
            _Cols.Nivel4_Id = IIf(Not IsDBNull(.Item("Monedero_Nivel4")), .Item("Monedero_Nivel4"), "")
            _Cols.Telefono = IIf(Not IsDBNull(.Item("Monedero_Telefono")), .Item("Monedero_Telefono"), "")
            _Cols.Celular = IIf(Not IsDBNull(.Item("Monedero_Celular")), .Item("Monedero_Celular"), "")
            _Cols.Email = IIf(Not IsDBNull(.Item("Monedero_Email")), .Item("Monedero_Email"), "")

            _Cols.FormatoId = IIf(Not IsDBNull(.Item("Monedero_Formato_Identificacion")), .Item("Monedero_Formato_Identificacion"), 0)

        End With
    End Sub
    ''' <summary>
    ''' Always returns 1; Insert takes the card id from _Cols.MonederoTarj_id, not from this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
