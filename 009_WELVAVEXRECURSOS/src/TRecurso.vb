' Keeps rows of the Recurso table and runs the request workflow for each resource. Col is the
' shared working record: callers fill it before a write or workflow call, and ListKey with
' Record_Load refills it from the database. Each workflow step (request, pending, authorize, deny,
' return) begins a transaction on _Transaccion, updates the Recurso row, then writes
' Recurso_Bitacora and, for the later steps, Recurso_Bitacora_Detalle. It commits only when both
' writes succeed and otherwise rolls back. Private helpers report failure by returning False with
' a reason in _MsgError, which the public methods throw so that the rollback path runs.
' Consultar_Recurso turns Col into the display record Col_Consulta, resolving ids to names through
' lookup queries.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRecurso
    Inherits TManagerTable

    ''' <summary>
    ''' Working record shared by every method. Its Emp_id and Recurso_id select the row for Modify,
    ''' Remove, ListKey and the workflow updates. Its other fields supply the values written.
    ''' ListKey overwrites it with what the database holds.
    ''' </summary>
    Private _Cols As New TRegRecurso
    ''' <summary>
    ''' Display copy holding text values such as the state name, user names and the formatted date.
    ''' Only Consultar_Recurso fills it, so its content reflects the last successful call of that
    ''' method.
    ''' </summary>
    Private _Cols_Consulta As New TRegConsultarRecurso

    ''' <summary>
    ''' State code that Actualizar_Bitacora_Devolucion writes to Recurso_Bitacora, whatever state
    ''' the caller put in Col. It matches Case 5 in Actualizar_Bitacora.
    ''' </summary>
    Private Const _Estado_Devuelto As Integer = 5

    ''' <summary>
    ''' The connection is handed to TManagerTable. Every statement in this class is built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing Col swaps the object that every method reads and writes, so a caller can hand in a
    ''' fully prepared record.
    ''' </summary>
    Public Property Col() As TRegRecurso
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegRecurso)
            _Cols = value
        End Set
    End Property

    Public Property Col_Consulta() As TRegConsultarRecurso
        Get
            Return _Cols_Consulta
        End Get
        Set(ByVal value As TRegConsultarRecurso)
            _Cols_Consulta = value
        End Set
    End Property

#Region "Metodos"

#Region "Metodos Heredados"

    ''' <summary>
    ''' Builds an INSERT of every Recurso column from Col. It returns False with _MsgError set if
    ''' the statement fails or anything throws. That includes GetNext_Identity when its MAX query
    ''' cannot open.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sentencia As New TInsert(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.Into("Emp_id", New TValue(_Cols.Emp_id))
            ' The id comes from GetNext_Identity and is stored in _Cols.Recurso_id, so after the
            ' insert Col.Recurso_id holds the new id.
            _Cols.Recurso_id = GetNext_Identity()
            Sentencia.Into("Recurso_id", New TValue(_Cols.Recurso_id))
            Sentencia.Into("Recurso_Nombre", New TValue(_Cols.Nombre))
            Sentencia.Into("Recurso_Estado", New TValue(_Cols.Estado))
            Sentencia.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            Sentencia.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            Sentencia.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            Sentencia.Into("Recurso_Marca", New TValue(_Cols.Marca))
            Sentencia.Into("Recurso_Modelo", New TValue(_Cols.Modelo))
            Sentencia.Into("Recurso_Serie", New TValue(_Cols.Serie))
            Sentencia.Into("Recurso_Version_Aplica", New TValue(_Cols.Version_Aplica))
            Sentencia.Into("Recurso_Version_Major", New TValue(_Cols.Version_Major))
            Sentencia.Into("Recurso_Version_Minor", New TValue(_Cols.Version_Minor))
            Sentencia.Into("Recurso_Version_Revision", New TValue(_Cols.Version_Revision))
            Sentencia.Into("Recurso_Aprobacion", New TValue(_Cols.Aprobacion))
            Sentencia.Into("Usuario_id_Administrador", New TValue(_Cols.Usuario_id_Administrador))
            Sentencia.Into("Usuario_id_Actual", New TValue(_Cols.Usuario_id_Actual))
            Sentencia.Into("Uso_id_Actual", New TValue(_Cols.Uso_id_Actual))
            Sentencia.Into("Recurso_Fec_Ultimo_Uso", New TValue(_Cols.Fec_Ultimo_Uso))
            Sentencia.Into("Fec_Ultima_Actualizacion", New TValue(_Cols.Ultima_Actualizacion))

            ' Execute reports failure by returning False. The error text is logged through
            ' MENSAJES and also kept in _MsgError so callers can show it.
            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Insert")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column of the row keyed by Col.Emp_id and Col.Recurso_id. The key columns
    ''' are also in the SET list with the same values as the WHERE, so they keep their value. All
    ''' other columns are written from Col as they stand, so Col must be fully loaded, for example
    ''' by ListKey.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sentencia As New TUpdate(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.SetValue("Emp_id", New TValue(_Cols.Emp_id))
            Sentencia.SetValue("Recurso_id", New TValue(_Cols.Recurso_id))
            Sentencia.SetValue("Recurso_Nombre", New TValue(_Cols.Nombre))
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))
            Sentencia.SetValue("Nivel1_id", New TValue(_Cols.Nivel1_id))
            Sentencia.SetValue("Nivel2_id", New TValue(_Cols.Nivel2_id))
            Sentencia.SetValue("Nivel3_id", New TValue(_Cols.Nivel3_id))
            Sentencia.SetValue("Recurso_Marca", New TValue(_Cols.Marca))
            Sentencia.SetValue("Recurso_Modelo", New TValue(_Cols.Modelo))
            Sentencia.SetValue("Recurso_Serie", New TValue(_Cols.Serie))
            Sentencia.SetValue("Recurso_Version_Aplica", New TValue(_Cols.Version_Aplica))
            Sentencia.SetValue("Recurso_Version_Major", New TValue(_Cols.Version_Major))
            Sentencia.SetValue("Recurso_Version_Minor", New TValue(_Cols.Version_Minor))
            Sentencia.SetValue("Recurso_Version_Revision", New TValue(_Cols.Version_Revision))
            Sentencia.SetValue("Recurso_Aprobacion", New TValue(_Cols.Aprobacion))
            Sentencia.SetValue("Usuario_id_Administrador", New TValue(_Cols.Usuario_id_Administrador))
            Sentencia.SetValue("Usuario_id_Actual", New TValue(_Cols.Usuario_id_Actual))
            Sentencia.SetValue("Uso_id_Actual", New TValue(_Cols.Uso_id_Actual))
            Sentencia.SetValue("Recurso_Fec_Ultimo_Uso", New TValue(_Cols.Fec_Ultimo_Uso))
            Sentencia.SetValue("Fec_Ultima_Actualizacion", New TValue(_Cols.Ultima_Actualizacion))
            ' Emp_id and Recurso_id together identify the row. If no row matches, nothing changes
            ' and Execute's result decides the return value.
            Sentencia.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Update")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching Col's Emp_id and Recurso_id. No other field of Col is used, and
    ''' this method writes nothing to Recurso_Bitacora.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sentencia As New TDelete(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Remove")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the row for Col's Emp_id and Recurso_id into _Data and Col. Only those two fields need
    ''' to be set before the call, because the rest of Col is replaced.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Emp_id"))
            Sentencia.Selected(New TField("A", "Recurso_id"))
            Sentencia.Selected(New TField("A", "Recurso_Nombre"))
            Sentencia.Selected(New TField("A", "Recurso_Estado"))
            Sentencia.Selected(New TField("A", "Nivel1_id"))
            Sentencia.Selected(New TField("A", "Nivel2_id"))
            Sentencia.Selected(New TField("A", "Nivel3_id"))
            Sentencia.Selected(New TField("A", "Recurso_Marca"))
            Sentencia.Selected(New TField("A", "Recurso_Modelo"))
            Sentencia.Selected(New TField("A", "Recurso_Serie"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Aplica"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Major"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Minor"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Revision"))
            Sentencia.Selected(New TField("A", "Recurso_Aprobacion"))
            Sentencia.Selected(New TField("A", "Usuario_id_Administrador"))
            Sentencia.Selected(New TField("A", "Usuario_id_Actual"))
            Sentencia.Selected(New TField("A", "Uso_id_Actual"))
            Sentencia.Selected(New TField("A", "Recurso_Fec_Ultimo_Uso"))
            Sentencia.Selected(New TField("A", "Fec_Ultima_Actualizacion"))
            Sentencia.From(New TFrom("Recurso", "A"))
            Sentencia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("A", "Recurso_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            ' There are three outcomes. If rows are found, Record_Load refills Col and _Eof is set
            ' False. If there are no rows, Col is reset, _Eof is set True and the method returns
            ' False with No hay datos. If the query fails, it returns False and leaves Col and
            ' _Data unchanged.
            If Sentencia.Open Then
                If Sentencia.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the new table is added because Record_Load reads
                    ' Tables(0), so this result must be the first table.
                    Me.Clear()
                    _Data.Tables.Add(Sentencia.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "ListKey")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not used. The query has no WHERE, so every Recurso row of every Emp_id comes back
    ''' into _Data. Zero rows still returns True, with _Eof True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Emp_id"))
            Sentencia.Selected(New TField("A", "Recurso_id"))
            Sentencia.Selected(New TField("A", "Recurso_Nombre"))
            Sentencia.Selected(New TField("A", "Recurso_Estado"))
            Sentencia.Selected(New TField("A", "Nivel1_id"))
            Sentencia.Selected(New TField("A", "Nivel2_id"))
            Sentencia.Selected(New TField("A", "Nivel3_id"))
            Sentencia.Selected(New TField("A", "Recurso_Marca"))
            Sentencia.Selected(New TField("A", "Recurso_Modelo"))
            Sentencia.Selected(New TField("A", "Recurso_Serie"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Aplica"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Major"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Minor"))
            Sentencia.Selected(New TField("A", "Recurso_Version_Revision"))
            Sentencia.Selected(New TField("A", "Recurso_Aprobacion"))
            Sentencia.Selected(New TField("A", "Usuario_id_Administrador"))
            Sentencia.Selected(New TField("A", "Usuario_id_Actual"))
            Sentencia.Selected(New TField("A", "Uso_id_Actual"))
            Sentencia.Selected(New TField("A", "Recurso_Fec_Ultimo_Uso"))
            Sentencia.Selected(New TField("A", "Fec_Ultima_Actualizacion"))
            Sentencia.From(New TFrom("Recurso", "A"))

            If Sentencia.Open Then
                _Eof = Sentencia.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Sentencia.Data)
                _MsgError = ""
                ' Col is reset because a list has no single current row, so the results live only
                ' in _Data.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "List")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos Propios"

    ''' <summary>
    ''' Records a request. Col must already hold the key, the requested state, Usuario_id_Actual,
    ''' Uso_id_Actual and Fec_Ultimo_Uso. The Recurso row is updated first, then a log entry is
    ''' inserted from the reloaded row. A helper's False turns its _MsgError into an exception so
    ''' the Catch rolls back.
    ''' </summary>
    Public Function Recurso_Solicitar() As Boolean

        Try

            _Transaccion.BeginTransaction()

            If Not Establecer_Recurso_Solicitado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Registrar_Solicitud_Bitacora() Then
                Throw New Exception(_MsgError)
            End If

            ' Commit is reached only when both helpers returned True.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Solicitar_Recurso")
            _MsgError = ex.Message
            ' Rollback runs after the message is saved, so a failure in either step undoes the
            ' work done inside this transaction.
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Moves a request to the state the caller placed in Col.Estado, after checking
    ''' Usuario_id_Actual against Recurso_Usuario_Aprueba. The body matches Recurso_Autorizar and
    ''' Recurso_Denegar. Which log columns are filled depends only on Col.Estado inside
    ''' Actualizar_Bitacora. pBitacora_Id is the Consecutivo_id of the Recurso_Bitacora row to
    ''' update.
    ''' </summary>
    Public Function Recurso_Pendiente(ByVal pBitacora_Id As Integer) As Boolean

        Try

            _Transaccion.BeginTransaction()


            If Usuario_Autorizado() Then
                If Not Cambiar_Estado_Solicitud() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Actualizar_Bitacora(pBitacora_Id) Then
                    Throw New Exception(_MsgError)
                End If
            Else
                ' When the user is not approved, Usuario_Autorizado has already put the reason in
                ' _MsgError. That reason becomes the exception text, and no update runs.
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Recurso_Pendiente")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as Recurso_Pendiente. With Col.Estado at 3, Actualizar_Bitacora fills the
    ''' Usuario_Id_Autorizado and Bitacora_Fecha_Autorizado columns.
    ''' </summary>
    Public Function Recurso_Autorizar(ByVal pBitacora_Id As Integer) As Boolean

        Try

            _Transaccion.BeginTransaction()

            If Usuario_Autorizado() Then
                If Not Cambiar_Estado_Solicitud() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Actualizar_Bitacora(pBitacora_Id) Then
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Recurso_AutorizarRecurso_Autorizar")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as Recurso_Pendiente. With Col.Estado at 4, Actualizar_Bitacora fills the
    ''' Denegado columns. An Estado outside 2 to 6 makes Actualizar_Bitacora return False, and the
    ''' transaction rolls back.
    ''' </summary>
    Public Function Recurso_Denegar(ByVal pBitacora_Id As Integer) As Boolean

        Try

            _Transaccion.BeginTransaction()

            If Usuario_Autorizado() Then
                If Not Cambiar_Estado_Solicitud() Then
                    Throw New Exception(_MsgError)
                End If

                If Not Actualizar_Bitacora(pBitacora_Id) Then
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Recurso_Denegar")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a resource without the approver check. The Recurso row takes Col.Estado, plus the
    ''' version numbers when pCambiar_Version is True. The log row pBitacora_Id is then set to
    ''' _Estado_Devuelto with the returning user and the current time. After the call, Col.Estado
    ''' holds 5 whatever it held before.
    ''' </summary>
    Public Function Recurso_Devolver(ByVal pBitacora_Id As Integer, ByVal pCambiar_Version As Boolean) As Boolean

        Try

            _Transaccion.BeginTransaction()

            ' This step must run first. Actualizar_Bitacora_Devolucion overwrites Col.Estado with
            ' 5, so reversing the order would also write 5 to the Recurso row.
            If Not Cambiar_Estado_Solicitud_Devuelto(pCambiar_Version) Then
                Throw New Exception(_MsgError)
            End If

            If Not Actualizar_Bitacora_Devolucion(pBitacora_Id, pCambiar_Version) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Recurso_Denegar")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with one concatenated column built from Recurso_id and Recurso_Nombre with the
    ''' "-" argument, ordered by name. The rows are limited to Col's Emp_id and its exact Nivel1_id,
    ''' Nivel2_id and Nivel3_id. Col is reset afterwards, so the filter fields must be set again
    ''' before another call.
    ''' </summary>
    Public Function Lista() As Boolean
        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TConcat("A", "Recurso_id",
                                           "A", "Recurso_Nombre",
                                           "Recurso", "-"))
            Sentencia.From(New TFrom("Recurso", "A"))
            Sentencia.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Nivel1_id))
            Sentencia.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Nivel2_id))
            Sentencia.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Nivel3_id))

            Sentencia.OrdenBy("A", "Recurso_Nombre", TipoOrden.ASCENDENTE)

            If Sentencia.Open Then
                _Eof = Sentencia.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Sentencia.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "List")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the display record: ListKey loads Col, then each coded field is turned into text. If
    ''' ListKey fails or finds no row, the method returns False and Col_Consulta keeps its earlier
    ''' content.
    ''' </summary>
    Public Function Consultar_Recurso() As Boolean
        Try
            If ListKey() Then

                With _Cols_Consulta
                    .Emp_id = _Cols.Emp_id
                    .Recurso_id = _Cols.Recurso_id
                    ' Estado codes 0 to 5 map to fixed labels; any other code, such as 6, shows
                    ' Indefinido.
                    Select Case _Cols.Estado
                        Case 0
                            .Estado = "Liberado"
                        Case 1
                            .Estado = "Solicitado"
                        Case 2
                            .Estado = "Pendiente"
                        Case 3
                            .Estado = "Autorizado"
                        Case 4
                            .Estado = "Denegado"
                        Case 5
                            .Estado = "Recibido"
                        Case Else
                            .Estado = "Indefinido"
                    End Select
                    .Nivel1_id = _Cols.Nivel1_id
                    .Nivel2_id = _Cols.Nivel2_id
                    .Nivel3_id = _Cols.Nivel3_id
                    ' Each lookup returns fallback text instead of failing, so a missing user, use
                    ' or log row still lets this method return True.
                    .Administrador = Me.Obtener_Nombre_Administrador
                    .Usuario_Actual = Me.Obtener_Nombre_Usuario_Actual
                    .Uso_Actual = Me.Obtener_Uso_Actual
                    .Bitacora_Actual = Me.Obtener_Bitacora_Actual
                    .Marca = _Cols.Marca
                    .Modelo = _Cols.Modelo
                    .Serie = _Cols.Serie
                    ' IIf gives Sí for a true Version_Aplica and No otherwise.
                    .Version_Aplica = IIf(_Cols.Version_Aplica, "Sí", "No")
                    .Version_Major = _Cols.Version_Major
                    .Version_Minor = _Cols.Version_Minor
                    .Version_Revision = _Cols.Version_Revision
                    ' The dd/MM/yyyy pattern gives a two-digit day and month and a four-digit
                    ' year, separated by slashes.
                    .Ultima_Actualizacion = Format(_Cols.Ultima_Actualizacion, "dd/MM/yyyy")
                    .Requiere_Aprobacion = _Cols.Aprobacion
                End With


                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a Seg_Bitacora_Ingreso row for Col.Usuario_id_Actual with the current time, at most
    ''' once per calendar day as judged by Usuario_Registrado. It opens no transaction of its own.
    ''' </summary>
    Public Function Registrar_Primer_Ingreso() As Boolean

        Try
            ' Usuario_Registrado also returns False when its query fails, so a lookup error leads
            ' to an insert attempt rather than a skip.
            If Not Usuario_Registrado() Then
                Dim Sentencia As New TInsert(_Transaccion.Conexion)
                Sentencia.Table = "Seg_Bitacora_Ingreso"
                Sentencia.Into("Usuario_Id", New TValue(_Cols.Usuario_id_Actual))
                Sentencia.Into("Bitacora_Fecha", New TValue(Now))

                If Sentencia.Execute Then
                    Return True
                Else
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Registrar_Primer_Ingreso")
                    _MsgError = Sentencia.MSG_Error
                    Return False
                End If
            Else
                Return True
            End If


        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Registrar_Primer_Ingreso")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Metodos Complementarios"

    ''' <summary>
    ''' Resets Col, then copies row 0 of table 0 into it. The row must exist, and ListKey calls this
    ''' only when RowCount is above zero. With several rows, only the first is used.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Recurso_id = .Item("Recurso_id")
            _Cols.Nombre = .Item("Recurso_Nombre")
            _Cols.Estado = .Item("Recurso_Estado")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nivel2_id = .Item("Nivel2_id")
            _Cols.Nivel3_id = .Item("Nivel3_id")
            _Cols.Marca = .Item("Recurso_Marca")
            _Cols.Modelo = .Item("Recurso_Modelo")
            _Cols.Serie = .Item("Recurso_Serie")
            _Cols.Version_Aplica = .Item("Recurso_Version_Aplica")
            _Cols.Version_Major = .Item("Recurso_Version_Major")
            _Cols.Version_Minor = .Item("Recurso_Version_Minor")
            _Cols.Version_Revision = .Item("Recurso_Version_Revision")
            _Cols.Aprobacion = .Item("Recurso_Aprobacion")
            _Cols.Usuario_id_Administrador = .Item("Usuario_id_Administrador")
            _Cols.Usuario_id_Actual = .Item("Usuario_id_Actual")
            _Cols.Uso_id_Actual = .Item("Uso_id_Actual")
            _Cols.Fec_Ultimo_Uso = .Item("Recurso_Fec_Ultimo_Uso")
            _Cols.Ultima_Actualizacion = .Item("Fec_Ultima_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Computes the next Recurso_Id from MAX over the whole table. A failed query throws instead of
    ''' returning a value, so Insert's Catch reports it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sentencia As New TQuery(_Transaccion.Conexion)
        Sentencia.Selected(New TMax(New TField("A", "Recurso_Id"), "Maximo"))
        Sentencia.From(New TFrom("Recurso", "A"))

        If Sentencia.Open Then
            If IsDBNull(Sentencia.Data.Rows(0).Item("Maximo")) Then
                ' An empty table gives a NULL maximum, so the first id is 1. Otherwise the id is
                ' the maximum plus one, for example 41 becomes 42. The maximum covers every row of
                ' Recurso, not just one Emp_id.
                Return 1
            Else
                Return Sentencia.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sentencia.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Finds the resource's log row whose Recurso_Estado is neither 4 nor 6 and pads its
    ''' Consecutivo_Id to four digits: 37 becomes #0037, while 12345 stays #12345. No ORDER BY is
    ''' given, so with several such rows the first row returned is used.
    ''' </summary>
    Private Function Obtener_Bitacora_Actual() As String

        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Consecutivo_Id", "Bitacora"))
            Sentencia.From(New TFrom("Recurso_Bitacora", "A"))
            Sentencia.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))
            Sentencia.Where(New TField("Recurso_Estado"), OperadoresFiltros.Diferente, New TValue(4))
            Sentencia.Where(New TField("Recurso_Estado"), OperadoresFiltros.Diferente, New TValue(6))

            If Sentencia.Open Then
                If Sentencia.RowCount > 0 Then
                    Return "#" & Format(Sentencia.Data.Rows(0).Item("Bitacora"), "0000")
                Else
                    ' No log row outside states 4 and 6 gives No Aplica.
                    Return "No Aplica"
                End If

            Else
                Return "No se pudo obtener la bitácora"
            End If

        Catch ex As Exception
            ' Errors are neither logged nor stored in _MsgError here; the returned text is the
            ' only signal.
            Return "No se pudo obtener la bitácora"
        End Try

    End Function

    ''' <summary>
    ''' Resolves Col.Uso_id_Actual to its name in Recurso_Uso. An unknown id gives Indefinido, and a
    ''' failed or throwing query gives the fixed error text.
    ''' </summary>
    Private Function Obtener_Uso_Actual() As String

        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Uso_Nombre", "Nombre"))
            Sentencia.From(New TFrom("Recurso_Uso", "A"))
            Sentencia.Where(New TField("Uso_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Uso_id_Actual))

            If Sentencia.Open Then
                If Sentencia.RowCount > 0 Then
                    Return Sentencia.Data.Rows(0).Item("Nombre")
                Else
                    Return "Indefinido"
                End If
            Else
                Return "No se pudo obtener el usuario"
            End If

        Catch ex As Exception
            Return "No se pudo obtener el usuario"
        End Try

    End Function

    ''' <summary>
    ''' Resolves Col.Usuario_id_Actual to Usuario_Nombre in Seg_Usuario, with the same fallbacks as
    ''' the use lookup.
    ''' </summary>
    Private Function Obtener_Nombre_Usuario_Actual() As String

        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Usuario_Nombre", "Nombre"))
            Sentencia.From(New TFrom("Seg_Usuario", "A"))
            Sentencia.Where(New TField("Usuario_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Usuario_id_Actual))

            If Sentencia.Open Then
                If Sentencia.RowCount > 0 Then
                    Return Sentencia.Data.Rows(0).Item("Nombre")
                Else
                    Return "Indefinido"
                End If
            Else
                Return "No se pudo obtener el usuario"
            End If

        Catch ex As Exception
            Return "No se pudo obtener el usuario"
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as for the current user, but for Col.Usuario_id_Administrador.
    ''' </summary>
    Private Function Obtener_Nombre_Administrador() As String

        Try
            Dim Sentencia As New TQuery(_Transaccion.Conexion)
            Sentencia.Selected(New TField("A", "Usuario_Nombre", "Nombre"))
            Sentencia.From(New TFrom("Seg_Usuario", "A"))
            Sentencia.Where(New TField("Usuario_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Usuario_id_Administrador))

            If Sentencia.Open Then
                If Sentencia.RowCount > 0 Then
                    Return Sentencia.Data.Rows(0).Item("Nombre")
                Else
                    Return "Indefinido"
                End If
            Else
                Return "No se pudo obtener el administrador"
            End If

        Catch ex As Exception
            Return "No se pudo obtener el administrador"
        End Try

    End Function

    ''' <summary>
    ''' Writes only the request fields from Col: state, current user, use and last-use date. The
    ''' other columns of the row stay as they were.
    ''' </summary>
    Private Function Establecer_Recurso_Solicitado() As Boolean
        Try
            Dim Sentencia As New TUpdate(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))
            Sentencia.SetValue("Usuario_id_Actual", New TValue(_Cols.Usuario_id_Actual))
            Sentencia.SetValue("Uso_id_Actual", New TValue(_Cols.Uso_id_Actual))
            Sentencia.SetValue("Recurso_Fec_Ultimo_Uso", New TValue(_Cols.Fec_Ultimo_Uso))
            Sentencia.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Establecer_Recurso_Solicitado")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Establecer_Recurso_Solicitado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only Recurso_Estado from Col for the row keyed by Col. The pending, authorize and
    ''' deny steps use it.
    ''' </summary>
    Private Function Cambiar_Estado_Solicitud() As Boolean
        Try
            Dim Sentencia As New TUpdate(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))
            Sentencia.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Cambiar_Estado_Solicitud")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Cambiar_Estado_Solicitud")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Col.Estado and, when pCambia_Version is True, the three version numbers from Col.
    ''' With False, the stored version is left unchanged.
    ''' </summary>
    Private Function Cambiar_Estado_Solicitud_Devuelto(ByVal pCambia_Version As Boolean) As Boolean
        Try
            Dim Sentencia As New TUpdate(_Transaccion.Conexion)
            Sentencia.Table = "Recurso"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))

            If pCambia_Version Then
                Sentencia.SetValue("Recurso_Version_Major", New TValue(_Cols.Version_Major))
                Sentencia.SetValue("Recurso_Version_Minor", New TValue(_Cols.Version_Minor))
                Sentencia.SetValue("Recurso_Version_Revision", New TValue(_Cols.Version_Revision))
            End If

            Sentencia.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Sentencia.Where(New TField("Recurso_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Recurso_id))

            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Cambiar_Estado_Solicitud")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Cambiar_Estado_Solicitud")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reloads Col with ListKey so the log entry copies the stored row rather than the caller's
    ''' values, then inserts a TRecursoBitacora built from it. When ListKey returns False, the
    ''' function reaches its end and yields the Boolean default False, with ListKey's _MsgError.
    ''' </summary>
    Private Function Registrar_Solicitud_Bitacora() As Boolean
        Try
            If ListKey() Then
                Dim Solicitud As New TRecursoBitacora(_Transaccion.Conexion)

                With Solicitud.Col
                    .Fecha = Now
                    .Estado = _Cols.Estado
                    .Emp_id = _Cols.Emp_id
                    .Recurso_id = _Cols.Recurso_id
                    .Uso_id = _Cols.Uso_id_Actual
                    .Usuario_id_Solicitado = _Cols.Usuario_id_Actual
                    ' The request date comes from the reloaded Fec_Ultimo_Uso. The later stage
                    ' dates all start at the same fixed literal in the code.
                    .Fecha_Solicitado = _Cols.Fec_Ultimo_Uso
                    .Fecha_Pendiente = #1/1/1900#
                    .Fecha_Autorizado = #1/1/1900#
                    .Fecha_Denegado = #1/1/1900#
                    .Fecha_Devuelto = #1/1/1900#
                    .Fecha_Recibido = #1/1/1900#
                    ' An empty result from the e-mail lookup does not stop the insert; the log row
                    ' then carries an empty address.
                    .Email_Notificacion = Me.Obtener_Email_Administrador
                    .Version_Major = _Cols.Version_Major
                    .Version_Minor = _Cols.Version_Minor
                    .Version_Revision = _Cols.Version_Revision
                End With

                If Solicitud.Insert Then
                    Return True
                Else
                    _MsgError = Solicitud.MSG_Error
                    Return False
                End If
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Registrar_Solicitud_Bitacora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Recurso_Estado from Col on every Recurso_Bitacora_Detalle row whose Consecutivo_id
    ''' equals pBitacora_Id. It runs only after the Recurso_Bitacora update succeeded, and its
    ''' result becomes the caller's result.
    ''' </summary>
    Private Function Actualizar_Detalle_Bitacora(ByVal pBitacora_Id As Integer) As Boolean
        Try
            Dim Sentencia As New TUpdate(_Transaccion.Conexion)
            Sentencia.Table = "Recurso_Bitacora_Detalle"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))

            Sentencia.Where(New TField("Consecutivo_id"), OperadoresFiltros.IGUAL, New TValue(pBitacora_Id))


            If Sentencia.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Actualizar_Detalle_Bitacora")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Actualizar_Detalle_Bitacora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the log row pBitacora_Id as returned: state _Estado_Devuelto, the returning user from
    ''' Col.Usuario_id_Actual and the current time. When pCambiar_Version is True, it also writes
    ''' the version numbers into the _Nueva columns.
    ''' </summary>
    Private Function Actualizar_Bitacora_Devolucion(ByVal pBitacora_Id As Integer, ByVal pCambiar_Version As Boolean) As Boolean
        Try
            Dim lOKey As Boolean = True

            Dim Sentencia As New TUpdate(_Transaccion.Conexion)


            ' Overwriting Col.Estado here also makes Actualizar_Detalle_Bitacora write 5 to the
            ' detail rows, because that method reads Col.Estado.
            _Cols.Estado = _Estado_Devuelto

            Sentencia.Table = "Recurso_Bitacora"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))

            If pCambiar_Version Then
                Sentencia.SetValue("Recurso_Version_Major_Nueva", New TValue(_Cols.Version_Major))
                Sentencia.SetValue("Recurso_Version_Minor_Nueva", New TValue(_Cols.Version_Minor))
                Sentencia.SetValue("Recurso_Version_Revision_Nueva", New TValue(_Cols.Version_Revision))
            End If

            Sentencia.SetValue("Usuario_Id_Devuelto", New TValue(_Cols.Usuario_id_Actual))
            Sentencia.SetValue("Bitacora_Fecha_Devuelto", New TValue(Now))

            Sentencia.Where(New TField("Consecutivo_id"), OperadoresFiltros.IGUAL, New TValue(pBitacora_Id))

            If Sentencia.Execute Then
                Return Actualizar_Detalle_Bitacora(pBitacora_Id)
            Else
                MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Actualizar_Bitacora_Devolucion")
                _MsgError = Sentencia.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Actualizar_Bitacora_Devolucion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the log row pBitacora_Id for the state in Col.Estado, choosing which user and date
    ''' columns to fill. For example, Estado 2 sets Usuario_Id_Pendiente to Col.Usuario_id_Actual
    ''' and Bitacora_Fecha_Pendiente to the current time. The detail rows are then set to the same
    ''' state.
    ''' </summary>
    Private Function Actualizar_Bitacora(ByVal pBitacora_Id As Integer) As Boolean
        Try
            Dim lOKey As Boolean = True

            Dim Sentencia As New TUpdate(_Transaccion.Conexion)


            Sentencia.Table = "Recurso_Bitacora"
            Sentencia.SetValue("Recurso_Estado", New TValue(_Cols.Estado))

            Select Case _Cols.Estado
                Case 2
                    Sentencia.SetValue("Usuario_Id_Pendiente", New TValue(_Cols.Usuario_id_Actual))
                    Sentencia.SetValue("Bitacora_Fecha_Pendiente", New TValue(Now))
                Case 3
                    Sentencia.SetValue("Usuario_Id_Autorizado", New TValue(_Cols.Usuario_id_Actual))
                    Sentencia.SetValue("Bitacora_Fecha_Autorizado", New TValue(Now))
                Case 4
                    Sentencia.SetValue("Usuario_Id_Denegado", New TValue(_Cols.Usuario_id_Actual))
                    Sentencia.SetValue("Bitacora_Fecha_Denegado", New TValue(Now))
                Case 5
                    Sentencia.SetValue("Usuario_Id_Devuelto", New TValue(_Cols.Usuario_id_Actual))
                    Sentencia.SetValue("Bitacora_Fecha_Devuelto", New TValue(Now))
                Case 6
                    Sentencia.SetValue("Usuario_Id_Recibido", New TValue(_Cols.Usuario_id_Actual))
                    Sentencia.SetValue("Bitacora_Fecha_Recibido", New TValue(Now))
                Case Else
                    ' An Estado outside 2 to 6 skips the update and returns False without setting
                    ' _MsgError. The caller's exception then carries whatever message was stored
                    ' before.
                    lOKey = False
            End Select

            Sentencia.Where(New TField("Consecutivo_id"), OperadoresFiltros.IGUAL, New TValue(pBitacora_Id))

            If lOKey Then
                If Sentencia.Execute Then
                    Return Actualizar_Detalle_Bitacora(pBitacora_Id)
                Else
                    MENSAJES.Save_Msg(Me, Sentencia.MSG_Error, "Actualizar_Bitacora")
                    _MsgError = Sentencia.MSG_Error
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Actualizar_Bitacora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks up the e-mail of Col.Usuario_id_Administrador in Seg_Usuario. It returns an empty
    ''' string when no user matches or the query fails, and only the failure paths set _MsgError.
    ''' </summary>
    Private Function Obtener_Email_Administrador() As String

        Try
            Dim lSQL As New TQuery(_Transaccion.Conexion)
            lSQL.Selected(New TField("Usuario_Email"))
            lSQL.From(New TFrom("Seg_Usuario"))
            lSQL.Where(New TField("Usuario_Id"), OperadoresFiltros.IGUAL,
                       New TValue(Me._Cols.Usuario_id_Administrador))

            If lSQL.Open Then
                If lSQL.RowCount > 0 Then
                    Return lSQL.Data.Rows(0).Item("Usuario_Email")
                Else
                    Return ""
                End If
            Else
                MENSAJES.Save_Msg(Me, lSQL.MSG_Error, "Obtener_Email_Administrador")
                _MsgError = lSQL.MSG_Error
                Return ""
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Obtener_Email_Administrador")
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Approval check for the workflow steps. It is True only when Recurso_Usuario_Aprueba has a
    ''' row for Col's Emp_id, Recurso_id and Usuario_id_Actual. Every False path leaves a reason in
    ''' _MsgError for the caller to throw.
    ''' </summary>
    Private Function Usuario_Autorizado() As Boolean

        Try
            Dim lSQL As New TQuery(_Transaccion.Conexion)

            lSQL.Selected(New TField("Recurso_Id"))
            lSQL.From(New TFrom("Recurso_Usuario_Aprueba"))
            lSQL.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL,
                        New TValue(_Cols.Emp_id))
            lSQL.Where(New TField("Recurso_Id"), OperadoresFiltros.IGUAL,
                       New TValue(_Cols.Recurso_id))
            lSQL.Where(New TField("Usuario_Id"), OperadoresFiltros.IGUAL,
                       New TValue(_Cols.Usuario_id_Actual))

            If lSQL.Open Then
                If lSQL.RowCount > 0 Then
                    Return True
                Else
                    _MsgError = "El Usuario no está autorizado a efectuar esta acción"
                    Return False
                End If
            Else
                _MsgError = lSQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks whether Col.Usuario_id_Actual has an ingress row dated today or later. Both sides
    ''' become YYYYMMdd strings, so the time of day is ignored and string order follows date order.
    ''' For example, an entry at 08:00 today and a check at 17:00 today compare as equal.
    ''' </summary>
    Private Function Usuario_Registrado() As Boolean

        Try
            Dim sQL As New TQuery(_Transaccion.Conexion)
            sQL.Selected(New TField("Bitacora_Id"))
            sQL.From(New TFrom("Seg_Bitacora_Ingreso"))
            sQL.Where(New TField("Usuario_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Usuario_id_Actual))
            sQL.Where(New TDateTOString(New TField("Bitacora_Fecha"), FormatoFechas.YYYYMMdd),
                      OperadoresFiltros.MayorOIgual,
                      New TDateTOString(New TValue(Now), FormatoFechas.YYYYMMdd))

            If sQL.Open Then
                If sQL.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, sQL.MSG_Error, "Usuario_Registrado")
                _MsgError = sQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Usuario_Registrado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
