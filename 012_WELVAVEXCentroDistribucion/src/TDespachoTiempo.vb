' Records the preparation-state timeline of a dispatch sub-order in a log table and keeps the
' dispatch header in step with it. Callers fill Col with the key (company, distribution center,
' branch, order, sub-order) plus the requested state and user, then call Insertar_Estado or
' Insertar_Estado_Sin_Autenticar. These read the header through TDespacho, check the transition
' against its current state and preparer, and call Realizar_Cambio_Estados, which appends a log
' row and rewrites the header in one transaction. ListKey reads the newest log row, and List
' returns the whole log with readable state names. Every operation takes its key from the shared
' _Cols record.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports System.Data.SqlClient

Public Class TDespachoTiempo
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record that is both the input of every operation (key, requested state, credentials,
    ''' user id) and the output of ListKey and Record_Load, so callers must set the key fields
    ''' before calling any query or state method.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegDespachoTiempo
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the shared record; assigning it replaces the object, so a caller keeping the old
    ''' reference no longer affects later calls.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegDespachoTiempo
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegDespachoTiempo)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites one log entry addressed by the full six-part key, including Detalle_Id; the key
    ''' columns themselves are never changed, only Consecutivo, user, state code and date.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim mUpdate As New TUpdate(_Transaccion.Conexion)

            mUpdate.Table = "Inv_Despacho_Tiempo"

            mUpdate.SetValue("Consecutivo", New TValue(_Cols.Consecutivo))
            mUpdate.SetValue("Detalle_Usuario_Id", New TValue(_Cols.Detalle_Usuario_Id))
            mUpdate.SetValue("Detalle_Estado", New TValue(_Cols.Estado))
            mUpdate.SetValue("Detalle_Fecha", New TValue(_Cols.Fecha))

            ' Without all six conditions the update would reach other entries of the same
            ' sub-order, since Detalle_Id is unique only inside one sub-order.
            mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpdate.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            mUpdate.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            ' A failed execution is reported through MSG_Error and logged under "Modify";
            ' exceptions are logged with their source instead, and both paths leave the text in
            ' _MsgError.
            If mUpdate.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mUpdate.MSG_Error, "Modify")
                _MsgError = mUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes exactly one log entry, matched on the same six key columns as Modify; deleting the
    ''' highest Detalle_Id changes which entry ListKey reports as latest.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            mDelete.Table = "Inv_Despacho_Tiempo"
            mDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mDelete.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mDelete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mDelete.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            mDelete.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            If mDelete.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mDelete.MSG_Error, "Remove")
                _MsgError = mDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the newest log entry of the sub-order, meaning the one with the highest Detalle_Id,
    ''' into Col and reports whether the sub-order exists at all.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim nInstruc As New TQuery(_Transaccion.Conexion)

            nInstruc.Selected(New TField("A", "Consecutivo"))
            nInstruc.Selected(New TField("A", "Emp_Id"))
            nInstruc.Selected(New TField("A", "CEDI_Id"))
            nInstruc.Selected(New TField("A", "Suc_Id"))
            nInstruc.Selected(New TField("A", "Pedido_Id"))
            nInstruc.Selected(New TField("A", "SubPedido_Id"))
            nInstruc.Selected(New TField("A", "Detalle_Id"))
            nInstruc.Selected(New TField("A", "Detalle_Usuario_Id"))
            nInstruc.Selected(New TField("A", "Detalle_Estado"))
            nInstruc.Selected(New TField("A", "Detalle_Fecha"))

            nInstruc.From(New TFrom("Inv_Despacho_Tiempo", "A", True))

            nInstruc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            nInstruc.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            nInstruc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            nInstruc.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            nInstruc.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            ' GetNext_Identity returns the maximum plus one, so subtracting one gives the current
            ' maximum: with entries 1 to 7 the next id is 8 and the filter is Detalle_Id = 7. With
            ' no entries it returns 1 and the filter becomes 0, which matches nothing and leads to
            ' the empty branch below.
            nInstruc.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(GetNext_Identity - 1))

            If nInstruc.Open Then
                If nInstruc.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added because Record_Load always reads
                    ' table 0, row 0.
                    Clear()
                    _Data.Tables.Add(nInstruc.Data)
                    Record_Load()
                    Return True
                Else
                    ' No log entry yet: if the dispatch header exists the call still succeeds with
                    ' an empty Estado and _Eof set, so callers can tell an existing sub-order
                    ' without history from a missing one. The remaining key fields keep the values
                    ' the caller set.
                    _Eof = True
                    If pedidoExiste() Then
                        _Cols.Estado = ""
                        Return True
                    Else
                        ' Only a sub-order missing from the header as well is reported as failure,
                        ' and the record is reset so no stale values remain.
                        _Cols.Initialize()
                        _MsgError = "No hay datos"
                        Return False
                    End If
                End If
            Else
                _MsgError = nInstruc.MSG_Error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, nInstruc.MSG_Error, "ListKey")
                Return False
            End If
        Catch ex As Exception
            ' This also catches the exception GetNext_Identity throws when its MAX query fails.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every log entry of the sub-order named in Param, with the state code translated to a
    ''' label and the name of the user who made each entry.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim mSelect As New TQuery(_Transaccion.Conexion)

            ' The CASE replaces the two-letter codes stored by Realizar_Cambio_Estados with
            ' labels, for example "PA" becomes "EN PAUSA"; the column keeps the name
            ' Detalle_Estado, so readers of the result see the label rather than the code.
            Dim mCase As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Estado"), Nothing, "Detalle_Estado")
            mCase.AddWhen(New TValue("IN"), New TValue("INICIADO"))
            mCase.AddWhen(New TValue("FI"), New TValue("FINALIZADO"))
            mCase.AddWhen(New TValue("AP"), New TValue("APLICADO"))
            mCase.AddWhen(New TValue("PA"), New TValue("EN PAUSA"))
            mCase.AddWhen(New TValue("CA"), New TValue("CAMBIADO"))

            mSelect.Selected(New TField("A", "Emp_Id"))
            mSelect.Selected(New TField("A", "CEDI_Id"))
            mSelect.Selected(New TField("A", "Suc_Id"))
            mSelect.Selected(New TField("A", "Pedido_Id"))
            mSelect.Selected(New TField("A", "SubPedido_Id"))
            mSelect.Selected(New TField("A", "Detalle_Id"))
            mSelect.Selected(New TField("A", "Detalle_Usuario_Id"))
            mSelect.Selected(mCase)
            mSelect.Selected(New TField("A", "Detalle_Fecha"))
            mSelect.Selected(New TField("U", "Usuario_Nombre"))

            mSelect.From(New TFrom("Inv_Despacho_Tiempo", "A", True))
            ' Listing Seg_Usuario as a second source and linking it in the WHERE below acts as an
            ' inner join: an entry whose Detalle_Usuario_Id has no matching user row is left out
            ' of the result.
            mSelect.From(New TFrom("Seg_Usuario", "U", True))

            mSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mSelect.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            mSelect.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            mSelect.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))
            mSelect.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Param.SubPedido))
            mSelect.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Detalle_Usuario_Id"))

            If mSelect.Open Then
                ' An empty result still returns True; only _Eof tells the caller there were no
                ' rows.
                _Eof = (mSelect.RowCount <= 0)
                Clear()
                _Data.Tables.Add(mSelect.Data)
                _MsgError = ""
                ' The record is reset after loading, so Col does not hold any of the listed rows;
                ' the data is read from the table added to _Data.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSelect.MSG_Error, "List")
                _MsgError = mSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates and applies a state change requested in Col.Estado, authenticating the acting user
    ''' from Col.Usuario and Col.Password. Returns an empty string on success and a message on any
    ''' rejection or error, so callers must test for "" rather than a Boolean.
    ''' </summary>
    Public Function Insertar_Estado() As String
        Try
            Dim mDespacho As New TDespacho(_Transaccion.Conexion)
            Dim mSegUser As New TSegUsuario(_Transaccion.Conexion)
            mDespacho.Col.Emp_Id = _Cols.Emp_Id
            mDespacho.Col.Suc_Id = _Cols.Suc_Id
            mDespacho.Col.CEDI_Id = _Cols.CEDI_Id
            mDespacho.Col.Pedido_Id = _Cols.Pedido_Id
            mDespacho.Col.SubPedido_Id = _Cols.SubPedido_Id

            ' The sub-order must exist in the dispatch header, and its general state, trimmed and
            ' upper-cased, must not be "PD"; both checks run before authentication.
            If Not mDespacho.ListKey Then
                Return "El SubPedido N° " & _Cols.Pedido_Id.ToString & " - " & _Cols.SubPedido_Id.ToString & ", No existe!"
            Else
                If mDespacho.Col.Estado.Trim.ToUpper = "PD" Then
                    Return "El SubPedido N° " & _Cols.Pedido_Id.ToString & " - " & _Cols.SubPedido_Id.ToString & ", se encuentra en estado PRE-DESPACHO, no se puede continuar con la opción seleccionada."
                End If
            End If

            ' A valid login whose Usuario_Id is still 0 is refused with the message the user
            ' lookup left in Mensaje.
            If mSegUser.Usuario_Valido(_Cols.Usuario, _Cols.Password) Then
                If mSegUser.Col.Usuario_Id <> 0 Then
                    Dim miEstado = ""

                    ' "IN" starts preparation, or resumes it: header states "NO" and "PA" both
                    ' pass here, so a paused sub-order is continued by requesting "IN" again. A
                    ' header already at "IN" or "FI" is refused.
                    If _Cols.Estado = "IN" Then
                        If mDespacho.Col.Estado_Despacho = "IN" Then
                            Return "El SubPedido, ya INICIO su preparacion!"
                        ElseIf mDespacho.Col.Estado_Despacho = "FI" Then
                            Return "El SubPedido, FINALIZADO anteriormente!"
                        Else
                            miEstado = "IN"

                            If Realizar_Cambio_Estados(mSegUser.Col.Usuario_Id, miEstado) Then
                                Return ""
                            Else
                                Return _MsgError
                            End If
                        End If

                    ElseIf _Cols.Estado = "CA" Then
                        If mDespacho.Col.Estado_Despacho = "NO" Then
                            Return "El SubPedido, no ha INICIADO su preparacion!"
                        ElseIf mDespacho.Col.Estado_Despacho = "FI" AndAlso mDespacho.Col.Estado <> "PK" Then
                            Return "El SubPedido, FINALIZADO anteriormente!"
                        ElseIf mDespacho.Col.Usuario_Despacha = _Cols.Detalle_Usuario_Id Then
                            Return "El nuevo usuario es el preparador actual!"
                        Else
                            miEstado = "CA"

                            ' Two entries are written: "CA" under the current preparer, then "IN"
                            ' under the new one. Each call commits its own transaction, so if the
                            ' second fails the "CA" entry and header change from the first remain.
                            If Realizar_Cambio_Estados(mDespacho.Col.Usuario_Despacha, miEstado) Then
                                If Realizar_Cambio_Estados(_Cols.Detalle_Usuario_Id, "IN") Then
                                    Return ""
                                Else
                                    Return _MsgError
                                End If
                            Else
                                Return _MsgError
                            End If
                        End If

                    ElseIf _Cols.Estado = "PA" Then
                        If mDespacho.Col.Estado_Despacho = "NO" Then
                            Return "El SubPedido, no ha INICIADO su preparacion!"
                        ElseIf mDespacho.Col.Estado_Despacho = "FI" Then
                            Return "El SubPedido, FINALIZADO anteriormente!"
                        ElseIf mDespacho.Col.Estado_Despacho = "PA" Then
                            Return "El SubPedido, PAUSADO anteriormente!"
                        ElseIf mDespacho.Col.Usuario_Despacha <> mSegUser.Col.Usuario_Id Then
                            Return "El usuario no corresponde al preparador del SubPedido!"
                        Else
                            miEstado = "PA"

                            If Realizar_Cambio_Estados(mSegUser.Col.Usuario_Id, miEstado) Then
                                Return ""
                            Else
                                Return _MsgError
                            End If

                        End If
                    Else
                        If mDespacho.Col.Estado_Despacho = "NO" Then
                            Return "El SubPedido no ha INICIADO su preparacion!"
                        ElseIf mDespacho.Col.Estado_Despacho = "FI" Then
                            Return "El SubPedido se ha FINALIZADO anteriormente!"
                        ElseIf mDespacho.Col.Estado_Despacho = "PA" Then
                            Return "El SubPedido se encuentra PAUSADO!"
                        ElseIf mDespacho.Col.Usuario_Despacha <> mSegUser.Col.Usuario_Id Then
                            Return "El usuario no corresponde al preparador del SubPedido!"
                        Else
                            miEstado = "FI"

                            If Realizar_Cambio_Estados(mSegUser.Col.Usuario_Id, miEstado) Then

                                ' The stored procedure runs after the "FI" transaction has
                                ' committed, so if it fails the returned message comes from it
                                ' while the "FI" entry and header update are already saved.
                                Dim mSpFinEstado As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

                                mSpFinEstado.SpName = "INV_Despacho_Fin_Estado"

                                ' The five key values are passed in the order company,
                                ' distribution center, branch, order, sub-order.
                                mSpFinEstado.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Output)
                                mSpFinEstado.Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Output)
                                mSpFinEstado.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Output)
                                mSpFinEstado.Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Output)
                                mSpFinEstado.Param(New TValue(_Cols.SubPedido_Id), TTipoParamSP.Output)

                                If Not mSpFinEstado.Execute Then
                                    Return mSpFinEstado.MSG_Error
                                Else
                                    Return ""
                                End If
                            Else
                                Return _MsgError
                            End If
                        End If
                    End If
                Else
                    Return mSegUser.Col.Mensaje
                End If
            Else
                Return "El usuario no es valido!"
            End If
        Catch ex As Exception
            ' Exceptions are returned as message text rather than rethrown, which keeps the ""
            ' means success contract.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same transitions as Insertar_Estado, but the acting user is taken from
    ''' Col.Detalle_Usuario_Id without any credential check, and 0 is refused. One rule differs:
    ''' here starting ("IN") is also allowed on a header at "FI" whose general state is "PK", and
    ''' pausing follows the same exception.
    ''' </summary>
    Public Function Insertar_Estado_Sin_Autenticar() As String
        Try
            Dim mDespacho As New TDespacho(_Transaccion.Conexion)

            mDespacho.Col.Emp_Id = _Cols.Emp_Id
            mDespacho.Col.Suc_Id = _Cols.Suc_Id
            mDespacho.Col.CEDI_Id = _Cols.CEDI_Id
            mDespacho.Col.Pedido_Id = _Cols.Pedido_Id
            mDespacho.Col.SubPedido_Id = _Cols.SubPedido_Id

            If Not mDespacho.ListKey Then
                Return "El SubPedido N° " & _Cols.Pedido_Id.ToString & " - " & _Cols.SubPedido_Id.ToString & ", No existe!"
            Else
                If mDespacho.Col.Estado.Trim.ToUpper = "PD" Then
                    Return "El SubPedido N° " & _Cols.Pedido_Id.ToString & " - " & _Cols.SubPedido_Id.ToString & ", se encuentra en estado PRE-DESPACHO, no se puede continuar con la opción seleccionada."
                End If
            End If

            ' Zero is the only user id refused; whether the id belongs to a real user is not
            ' checked here.
            If _Cols.Detalle_Usuario_Id = 0 Then
                Return "El Id del Usuario deber ser diferente de 0"
            End If

            Dim miEstado = ""

            If _Cols.Estado = "IN" Then
                If mDespacho.Col.Estado_Despacho = "IN" Then
                    Return "El SubPedido, ya INICIO su preparacion!"
                ElseIf mDespacho.Col.Estado_Despacho = "FI" AndAlso mDespacho.Col.Estado <> "PK" Then
                    Return "El SubPedido, FINALIZADO anteriormente!"
                Else
                    miEstado = "IN"

                    If Realizar_Cambio_Estados(_Cols.Detalle_Usuario_Id, miEstado) Then
                        Return ""
                    Else
                        Return _MsgError
                    End If
                End If

            ElseIf _Cols.Estado = "CA" Then
                If mDespacho.Col.Estado_Despacho = "NO" Then
                    Return "El SubPedido, no ha INICIADO su preparacion!"
                ElseIf mDespacho.Col.Estado_Despacho = "FI" AndAlso mDespacho.Col.Estado <> "PK" Then
                    Return "El SubPedido, FINALIZADO anteriormente!"
                ElseIf mDespacho.Col.Usuario_Despacha = _Cols.Detalle_Usuario_Id Then
                    Return "El nuevo usuario es el preparador actual!"
                Else
                    miEstado = "CA"

                    ' As in Insertar_Estado, the handover commits the "CA" entry for the current
                    ' preparer before trying the "IN" entry for the new user.
                    If Realizar_Cambio_Estados(mDespacho.Col.Usuario_Despacha, miEstado) Then
                        If Realizar_Cambio_Estados(_Cols.Detalle_Usuario_Id, "IN") Then
                            Return ""
                        Else
                            Return _MsgError
                        End If
                    Else
                        Return _MsgError
                    End If
                End If

            ElseIf _Cols.Estado = "PA" Then
                If mDespacho.Col.Estado_Despacho = "NO" Then
                    Return "El SubPedido, no ha INICIADO su preparacion!"
                ElseIf mDespacho.Col.Estado_Despacho = "FI" AndAlso mDespacho.Col.Estado <> "PK" Then
                    Return "El SubPedido, FINALIZADO anteriormente!"
                ElseIf mDespacho.Col.Estado_Despacho = "PA" Then
                    Return "El SubPedido, PAUSADO anteriormente!"
                ElseIf mDespacho.Col.Usuario_Despacha <> _Cols.Detalle_Usuario_Id Then
                    Return "El usuario no corresponde al preparador del SubPedido!"
                Else
                    miEstado = "PA"

                    If Realizar_Cambio_Estados(_Cols.Detalle_Usuario_Id, miEstado) Then
                        Return ""
                    Else
                        Return _MsgError
                    End If

                End If
            Else
                If mDespacho.Col.Estado_Despacho = "NO" Then
                    Return "El SubPedido no ha INICIADO su preparacion!"
                ElseIf mDespacho.Col.Estado_Despacho = "FI" Then
                    Return "El SubPedido se ha FINALIZADO anteriormente!"
                ElseIf mDespacho.Col.Estado_Despacho = "PA" Then
                    Return "El SubPedido se encuentra PAUSADO!"
                ElseIf mDespacho.Col.Usuario_Despacha <> _Cols.Detalle_Usuario_Id Then
                    Return "El usuario no corresponde al preparador del SubPedido!"
                Else
                    miEstado = "FI"

                    If Realizar_Cambio_Estados(_Cols.Detalle_Usuario_Id, miEstado) Then

                        ' The procedure runs outside the committed state change, so its failure is
                        ' reported without undoing the "FI" entry.
                        Dim mSpFinEstado As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)

                        mSpFinEstado.SpName = "INV_Despacho_Fin_Estado"

                        mSpFinEstado.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Output)
                        mSpFinEstado.Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Output)
                        mSpFinEstado.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Output)
                        mSpFinEstado.Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Output)
                        mSpFinEstado.Param(New TValue(_Cols.SubPedido_Id), TTipoParamSP.Output)

                        If Not mSpFinEstado.Execute Then
                            Return mSpFinEstado.MSG_Error
                        Else
                            Return ""
                        End If
                    Else
                        Return _MsgError
                    End If
                End If
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into _Cols; callers run it only after a query has
    ''' returned at least one row and Clear has removed earlier tables.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.CEDI_Id = .Item("CEDI_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Pedido_Id = .Item("Pedido_Id")
            _Cols.SubPedido_Id = .Item("SubPedido_Id")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Detalle_Usuario_Id = .Item("Detalle_Usuario_Id")
            ' The table column Detalle_Estado maps to Col.Estado, and Detalle_Fecha to Col.Fecha;
            ' Modify writes them back the same way.
            _Cols.Estado = .Item("Detalle_Estado")
            _Cols.Fecha = .Item("Detalle_Fecha")
        End With
    End Sub

    ''' <summary>
    ''' Next Detalle_Id within one sub-order. MAX over no rows gives a single NULL row, so the first
    ''' entry gets 1. With an existing maximum of 7 the next is 8. A failed query throws with the
    ''' query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Runs on the same connection as the caller, so inside Realizar_Cambio_Estados it sees the
        ' open transaction and its exception triggers that method's rollback.
        Dim nInstruc As New TQuery(_Transaccion.Conexion)

        nInstruc.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        nInstruc.From(New TFrom("Inv_Despacho_Tiempo", "A", True))
        nInstruc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        nInstruc.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
        nInstruc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        nInstruc.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
        nInstruc.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

        If nInstruc.Open Then
            If IsDBNull(nInstruc.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return nInstruc.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(nInstruc.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Appends one log entry and rewrites the dispatch header with the new state and user inside a
    ''' single transaction, so both change or neither does. It returns False with the error in
    ''' _MsgError after rolling back.
    ''' </summary>
    Private Function Realizar_Cambio_Estados(pUsuario_Id As Integer, pNuevo_Estado As String) As Boolean
        Try
            ' The transaction starts before GetNext_Identity is called, so reading the maximum
            ' Detalle_Id and inserting the next one happen in the same transaction.
            _Transaccion.Conexion.BeginTransaction()

            Dim mInsert As New TInsert(_Transaccion.Conexion)

            mInsert.Table = "Inv_Despacho_Tiempo"
            mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mInsert.Into("CEDI_Id", New TValue(_Cols.CEDI_Id))
            mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            mInsert.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
            mInsert.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
            ' The new entry gets the next number in the sub-order: with entries 1 to 7 present it
            ' is 8, and a first entry gets 1.
            mInsert.Into("Detalle_Id", New TValue(GetNext_Identity))
            mInsert.Into("Detalle_Usuario_Id", New TValue(pUsuario_Id))
            mInsert.Into("Detalle_Estado", New TValue(pNuevo_Estado))
            ' Now is read separately here and again for the header, so the two timestamps can
            ' differ slightly.
            mInsert.Into("Detalle_Fecha", New TValue(Now))

            If Not mInsert.Execute Then
                Throw New Exception(mInsert.MSG_Error)
            Else
                Dim mUpdate As New TUpdate(_Transaccion.Conexion)

                mUpdate.Table = "Inv_Despacho_Encabezado"
                mUpdate.SetValue("Desp_Estado_Despacho", New TValue(pNuevo_Estado))
                mUpdate.SetValue("Desp_Usuario_Despacha", New TValue(pUsuario_Id))
                ' Desp_Fecha_Fin_Preparado is overwritten on every state change, not only on "FI",
                ' so it always holds the time of the latest change.
                mUpdate.SetValue("Desp_Fecha_Fin_Preparado", New TValue(Now))
                mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' The header is matched on the same five key values as the log, so every log entry
                ' of the sub-order updates the one header row.
                mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

                If Not mUpdate.Execute Then
                    Throw New Exception(mUpdate.MSG_Error)
                Else
                    ' Commit runs only after both statements succeed; any earlier failure is
                    ' turned into an exception so the Catch performs the rollback.
                    _Transaccion.Conexion.Commit()
                    Return True
                End If
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _Transaccion.Conexion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the dispatch header holds the sub-order in _Cols; ListKey uses it to tell a
    ''' sub-order without log entries from one that does not exist.
    ''' </summary>
    Private Function pedidoExiste() As Boolean
        Dim mDespacho As New TDespacho(_Transaccion.Conexion)
        mDespacho.Col.Emp_Id = _Cols.Emp_Id
        mDespacho.Col.Suc_Id = _Cols.Suc_Id
        mDespacho.Col.CEDI_Id = _Cols.CEDI_Id
        mDespacho.Col.Pedido_Id = _Cols.Pedido_Id
        mDespacho.Col.SubPedido_Id = _Cols.SubPedido_Id

        ' The result depends only on TDespacho.ListKey succeeding; the loaded header data is
        ' discarded.
        If mDespacho.ListKey Then
            Return True
        End If

        Return False
    End Function

End Class
