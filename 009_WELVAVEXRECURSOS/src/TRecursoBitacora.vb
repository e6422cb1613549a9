' Reads and writes one header row of Recurso_Bitacora and its child rows in
' Recurso_Bitacora_Detalle, building each insert, update, delete and select with the query-builder
' classes on the inherited _Transaccion.Conexion. A caller fills Col or Col_Detalle and calls a
' write method, or sets the key fields and calls a ListKey method, which copies the first returned
' row back into that same record. List and List_Observacion instead leave the whole result table
' in the inherited _Data for the caller to read, with _Eof telling whether it is empty. Each
' public query method reports failure by returning False, logging through Save_Msg and keeping the
' text in _MsgError rather than throwing. Both record kinds share _Data, and each load clears it
' before adding its own table, so a later load replaces what an earlier one left there.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRecursoBitacora
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Variables"
    ''' <summary>
    ''' Header record used both as input (column values for Insert and Modify, key for Modify,
    ''' Remove and ListKey) and as output of Record_Load; every method reads this field at call
    ''' time, so whatever Col was last set to is what gets written.
    ''' </summary>
    Private _Cols As TRegRecursoBitacora = New TRegRecursoBitacora
    ''' <summary>
    ''' Detail record; its Consecutivo_id ties a detail row to its header, and together with
    ''' Detalle_id it forms the key that Modify_Observacion, Remove_Observacion and
    ''' ListKey_Observacion filter on.
    ''' </summary>
    Private _Cols_Detalle As TRegBitacoraObservacion = New TRegBitacoraObservacion
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The connection goes to the base class; every query below is built on _Transaccion.Conexion
    ''' rather than on this argument directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the live record object, so property changes made through it are exactly what the
    ''' next Insert or Modify sends.
    ''' </summary>
    Public Property Col() As TRegRecursoBitacora
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegRecursoBitacora)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Same as Col but for the detail record; replacing it also changes which Consecutivo_id
    ''' GetNext_Identity_Observacion numbers against.
    ''' </summary>
    Public Property Col_Detalle() As TRegBitacoraObservacion
        Get
            Return _Cols_Detalle
        End Get
        Set(ByVal value As TRegBitacoraObservacion)
            _Cols_Detalle = value
        End Set
    End Property
#End Region

#Region "Methods"
    '-------------------------------------------------------------------------------------------------------------------
#Region "Commom"
    '-------------------------------------------------------------------------------------------------------------------
    Public Overrides Function Insert() As Boolean
        ' Consecutivo_id is not among the columns written and is not read back afterwards, so
        ' after a successful insert _Cols.Consecutivo_id still holds whatever it held before.
        Try

            Dim qy As TInsert = New TInsert(_Transaccion.Conexion)
            qy.Table = "Recurso_Bitacora"

            ' Column names and record property names differ (Bitacora_Fecha is filled from Fecha,
            ' Recurso_Estado from Estado); this mapping must stay the same in Modify, ListKey and
            ' Record_Load, or values will round-trip into the wrong property.
            qy.Into("Bitacora_Fecha", New TValue(_Cols.Fecha))
            qy.Into("Recurso_Estado", New TValue(_Cols.Estado))

            qy.Into("Emp_id", New TValue(_Cols.Emp_id))
            qy.Into("Recurso_id", New TValue(_Cols.Recurso_id))

            qy.Into("Uso_id", New TValue(_Cols.Uso_id))
            qy.Into("Usuario_id_Solicitado", New TValue(_Cols.Usuario_id_Solicitado))
            qy.Into("Usuario_id_Pendiente", New TValue(_Cols.Usuario_id_Pendiente))
            qy.Into("Usuario_id_Autorizado", New TValue(_Cols.Usuario_id_Autorizado))
            qy.Into("Usuario_id_Denegado", New TValue(_Cols.Usuario_id_Denegado))
            qy.Into("Usuario_id_Recibido", New TValue(_Cols.Usuario_id_Recibido))

            qy.Into("Bitacora_Fecha_Solicitado", New TValue(_Cols.Fecha_Solicitado))
            qy.Into("Bitacora_Fecha_Pendiente", New TValue(_Cols.Fecha_Pendiente))
            qy.Into("Bitacora_Fecha_Autorizado", New TValue(_Cols.Fecha_Autorizado))
            qy.Into("Bitacora_Fecha_Denegado", New TValue(_Cols.Fecha_Denegado))
            qy.Into("Bitacora_Fecha_Devuelto", New TValue(_Cols.Fecha_Devuelto))
            qy.Into("Bitacora_Fecha_Recibido", New TValue(_Cols.Fecha_Recibido))

            qy.Into("Recurso_Aprobacion", New TValue(_Cols.Aprobacion))
            qy.Into("Bitacora_Email_Notificacion", New TValue(_Cols.Email_Notificacion))

            qy.Into("Recurso_Version_Major", New TValue(_Cols.Version_Major))
            qy.Into("Recurso_Version_Minor", New TValue(_Cols.Version_Minor))
            qy.Into("Recurso_Version_Revision", New TValue(_Cols.Version_Revision))
            qy.Into("Recurso_Cambio_Version", New TValue(_Cols.Cambio_Version))
            qy.Into("Recurso_Version_Major_Nueva", New TValue(_Cols.Version_Major_Nueva))
            qy.Into("Recurso_Version_Minor_Nueva", New TValue(_Cols.Version_Minor_Nueva))
            qy.Into("Recurso_Version_Revision_Nueva", New TValue(_Cols.Version_Revision_Nueva))

            ' When Execute returns False, the builder's MSG_Error is both logged and copied to
            ' _MsgError, so a caller that gets False reads the reason from the message rather than
            ' from an exception.
            If qy.Execute() Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Insert")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            ' Any exception while building or executing the statement is turned into a False
            ' return with its message, matching the non-exception failure path.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row whose Consecutivo_id equals _Cols.Consecutivo_id,
    ''' so all properties must hold the intended values (usually by calling ListKey first); a
    ''' property left unset is written over the stored value.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim qy As TUpdate = New TUpdate(_Transaccion.Conexion)
            qy.Table = "Recurso_Bitacora"
            qy.SetValue("Bitacora_Fecha", New TValue(_Cols.Fecha))
            qy.SetValue("Recurso_Estado", New TValue(_Cols.Estado))

            qy.SetValue("Emp_id", New TValue(_Cols.Emp_id))
            qy.SetValue("Recurso_id", New TValue(_Cols.Recurso_id))

            qy.SetValue("Uso_id", New TValue(_Cols.Uso_id))
            qy.SetValue("Usuario_id_Solicitado", New TValue(_Cols.Usuario_id_Solicitado))
            qy.SetValue("Usuario_id_Pendiente", New TValue(_Cols.Usuario_id_Pendiente))
            qy.SetValue("Usuario_id_Autorizado", New TValue(_Cols.Usuario_id_Autorizado))
            qy.SetValue("Usuario_id_Denegado", New TValue(_Cols.Usuario_id_Denegado))
            qy.SetValue("Usuario_id_Recibido", New TValue(_Cols.Usuario_id_Recibido))

            qy.SetValue("Bitacora_Fecha_Solicitado", New TValue(_Cols.Fecha_Solicitado))
            qy.SetValue("Bitacora_Fecha_Pendiente", New TValue(_Cols.Fecha_Pendiente))
            qy.SetValue("Bitacora_Fecha_Autorizado", New TValue(_Cols.Fecha_Autorizado))
            qy.SetValue("Bitacora_Fecha_Denegado", New TValue(_Cols.Fecha_Denegado))
            qy.SetValue("Bitacora_Fecha_Devuelto", New TValue(_Cols.Fecha_Devuelto))
            qy.SetValue("Bitacora_Fecha_Recibido", New TValue(_Cols.Fecha_Recibido))

            qy.SetValue("Recurso_Aprobacion", New TValue(_Cols.Aprobacion))
            qy.SetValue("Bitacora_Email_Notificacion", New TValue(_Cols.Email_Notificacion))

            qy.SetValue("Recurso_Version_Major", New TValue(_Cols.Version_Major))
            qy.SetValue("Recurso_Version_Minor", New TValue(_Cols.Version_Minor))
            qy.SetValue("Recurso_Version_Revision", New TValue(_Cols.Version_Revision))
            qy.SetValue("Recurso_Cambio_Version", New TValue(_Cols.Cambio_Version))
            qy.SetValue("Recurso_Version_Major_Nueva", New TValue(_Cols.Version_Major_Nueva))
            qy.SetValue("Recurso_Version_Minor_Nueva", New TValue(_Cols.Version_Minor_Nueva))
            qy.SetValue("Recurso_Version_Revision_Nueva", New TValue(_Cols.Version_Revision_Nueva))

            ' The single key filter is what limits the update to one header; the key column itself
            ' is never in the SET list.
            qy.Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo_id))
            If qy.Execute() Then Return True
            ' Failures here are logged under the name "Update", not "Modify", which matters when
            ' searching the message log.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Update")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the header row with this Consecutivo_id is deleted; rows in Recurso_Bitacora_Detalle
    ''' are not touched by this method and are removed one by one through Remove_Observacion.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim qy As TDelete = New TDelete(_Transaccion.Conexion)
            qy.Table = "Recurso_Bitacora"
            qy.Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo_id))
            If qy.Execute() Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Remove")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Selects every column Record_Load reads, all from alias A, filtered by the header key; a
    ''' column removed here makes Record_Load fail on the missing name.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Consecutivo_id"))
            Qy.Selected(New TField("A", "Bitacora_Fecha"))
            Qy.Selected(New TField("A", "Recurso_Estado"))

            Qy.Selected(New TField("A", "Emp_id"))
            Qy.Selected(New TField("A", "Recurso_id"))

            Qy.Selected(New TField("A", "Uso_id"))
            Qy.Selected(New TField("A", "Usuario_id_Solicitado"))
            Qy.Selected(New TField("A", "Usuario_id_Pendiente"))
            Qy.Selected(New TField("A", "Usuario_id_Autorizado"))
            Qy.Selected(New TField("A", "Usuario_id_Denegado"))
            Qy.Selected(New TField("A", "Usuario_id_Recibido"))

            Qy.Selected(New TField("A", "Bitacora_Fecha_Solicitado"))
            Qy.Selected(New TField("A", "Bitacora_Fecha_Pendiente"))
            Qy.Selected(New TField("A", "Bitacora_Fecha_Autorizado"))
            Qy.Selected(New TField("A", "Bitacora_Fecha_Denegado"))
            Qy.Selected(New TField("A", "Bitacora_Fecha_Devuelto"))
            Qy.Selected(New TField("A", "Bitacora_Fecha_Recibido"))

            Qy.Selected(New TField("A", "Recurso_Aprobacion"))
            Qy.Selected(New TField("A", "Bitacora_Email_Notificacion"))

            Qy.Selected(New TField("A", "Recurso_Version_Major"))
            Qy.Selected(New TField("A", "Recurso_Version_Minor"))
            Qy.Selected(New TField("A", "Recurso_Version_Revision"))
            Qy.Selected(New TField("A", "Recurso_Cambio_Version"))
            Qy.Selected(New TField("A", "Recurso_Version_Major_Nueva"))
            Qy.Selected(New TField("A", "Recurso_Version_Minor_Nueva"))
            Qy.Selected(New TField("A", "Recurso_Version_Revision_Nueva"))

            Qy.From(New TFrom("Recurso_Bitacora", "A"))

            Qy.Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo_id))
            ' Three outcomes: a row found loads _Cols and returns True; no row sets _Eof, stores
            ' "No hay datos" and returns False; a failed query is logged and returns False with
            ' _Eof unchanged, so _Eof is how a caller tells "not found" from an error.
            If Qy.Open() Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs before Tables.Add to make
                    ' this result the first table.
                    Clear()
                    _Data.Tables.Add(Qy.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' No row is loaded on this branch; _Cols is reinitialised instead of keeping
                    ' the values the caller set for the search.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the headers of one company requested by one user, enriched with resource, three-level
    ''' hierarchy and use names; only Param.Empresa and Param.Id are read from the filter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' Turns the numeric Recurso_Estado into a text column named Estado: codes 1 to 6 map
            ' to SOLICITADO through RECIBIDO, and any other value falls to the default LIBERADO,
            ' e.g. 3 gives AUTORIZADO while 0 or 7 give LIBERADO.
            Dim When1 As TCase = New TCase(New TField("A", "Recurso_Estado"), New TValue("LIBERADO"), "Estado")
            When1.AddWhen(New TValue(1), New TValue("SOLICITADO"))
            When1.AddWhen(New TValue(2), New TValue("PENDIENTE"))
            When1.AddWhen(New TValue(3), New TValue("AUTORIZADO"))
            When1.AddWhen(New TValue(4), New TValue("DENEGADO"))
            When1.AddWhen(New TValue(5), New TValue("DEVUELTO"))
            When1.AddWhen(New TValue(6), New TValue("RECIBIDO"))

            Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)
            ' The header key is returned under the name Bitacora, which is the column name a
            ' caller must read from the result table.
            Qy.Selected(New TField("A", "Consecutivo_id", "Bitacora"))
            Qy.Selected(New TField("E", "Nivel1_Id"))
            Qy.Selected(New TField("E", "Nivel1_Nombre"))
            Qy.Selected(New TField("D", "Nivel2_Id"))
            Qy.Selected(New TField("D", "Nivel2_Nombre"))
            Qy.Selected(New TField("C", "Nivel3_Id"))
            Qy.Selected(New TField("C", "Nivel3_Nombre"))
            Qy.Selected(New TField("B", "Recurso_Id"))
            Qy.Selected(New TField("B", "Recurso_Nombre"))
            Qy.Selected(When1)
            Qy.Selected(New TField("F", "Uso_Nombre"))

            ' The six tables are listed in FROM and linked only by the equality conditions below,
            ' which acts as an inner join: a header with no matching resource, level or use row is
            ' left out of the result.
            Qy.From(New TFrom("Recurso_Bitacora", "A"))
            Qy.From(New TFrom("Recurso", "B"))
            Qy.From(New TFrom("Nivel3", "C"))
            Qy.From(New TFrom("Nivel2", "D"))
            Qy.From(New TFrom("Nivel1", "E"))
            Qy.From(New TFrom("Recurso_Uso", "F"))

            ' These two conditions are the only ones taken from the caller; every Where after them
            ' links one table to another.
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qy.Where(New TField("A", "Usuario_id_Solicitado"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qy.Where(New TField("B", "Recurso_Id"), OperadoresFiltros.Igual, New TField("A", "Recurso_Id"))
            Qy.Where(New TField("B", "Recurso_Id"), OperadoresFiltros.Igual, New TField("A", "Recurso_Id"))
            ' Walks up the hierarchy from the resource: Nivel3 is matched on company and all three
            ' level ids, Nivel2 on company and the first two, Nivel1 on company and the first,
            ' each against the table one step below.
            Qy.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qy.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            Qy.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel2_Id"))
            Qy.Where(New TField("C", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel3_Id"))
            Qy.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Qy.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            Qy.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            Qy.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Qy.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            ' The use table is matched on Uso_id alone, with no company condition.
            Qy.Where(New TField("F", "Uso_id"), OperadoresFiltros.Igual, New TField("A", "Uso_id"))

            ' Unlike ListKey, an empty result still returns True with _Eof set; no row is copied
            ' into _Cols, which is reinitialised, and _MsgError is cleared so an earlier error
            ' does not linger.
            If Qy.Open() Then
                _Eof = True
                If Qy.RowCount > 0 Then _Eof = False
                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "List")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Commom_Observacion"
    ''' <summary>
    ''' Assigns the next Detalle_id for the current Consecutivo_id before building the insert and
    ''' stores it in _Cols_Detalle, so after success the caller can read the new detail's key from
    ''' Col_Detalle; _Cols_Detalle.Consecutivo_id must therefore be set first.
    ''' </summary>
    Public Function Insert_Observacion() As Boolean
        Try
            Dim qy As TInsert = New TInsert(_Transaccion.Conexion)
            ' If numbering throws because its query could not be opened, the catch below turns
            ' that into a False return carrying the query's message, and no insert is attempted.
            _Cols_Detalle.Detalle_id = GetNext_Identity_Observacion()
            qy.Table = "Recurso_Bitacora_Detalle"
            qy.Into("Consecutivo_id", New TValue(_Cols_Detalle.Consecutivo_id))
            qy.Into("Detalle_id", New TValue(_Cols_Detalle.Detalle_id))
            qy.Into("Emp_id", New TValue(_Cols_Detalle.Emp_id))
            qy.Into("Recurso_id", New TValue(_Cols_Detalle.Recurso_id))
            qy.Into("Recurso_Estado", New TValue(_Cols_Detalle.Estado))
            qy.Into("Usuario_id", New TValue(_Cols_Detalle.Usuario_id))
            qy.Into("Detalle_Observacion", New TValue(_Cols_Detalle.Observacion))
            qy.Into("Detalle_Texto", New TValue(_Cols_Detalle.Texto))
            qy.Into("Detalle_Fecha", New TValue(_Cols_Detalle.Fecha))
            If qy.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Insert_Observacion")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert_Observacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the non-key columns of one detail row chosen by both Consecutivo_id and Detalle_id;
    ''' neither key column is changed.
    ''' </summary>
    Public Function Modify_Observacion() As Boolean
        Try
            Dim qy As TUpdate = New TUpdate(_Transaccion.Conexion)
            qy.Table = "Recurso_Bitacora_Detalle"
            qy.SetValue("Emp_id", New TValue(_Cols_Detalle.Emp_id))
            qy.SetValue("Recurso_id", New TValue(_Cols_Detalle.Recurso_id))
            qy.SetValue("Recurso_Estado", New TValue(_Cols_Detalle.Estado))
            qy.SetValue("Usuario_id", New TValue(_Cols_Detalle.Usuario_id))
            qy.SetValue("Detalle_Observacion", New TValue(_Cols_Detalle.Observacion))
            qy.SetValue("Detalle_Texto", New TValue(_Cols_Detalle.Texto))
            qy.SetValue("Detalle_Fecha", New TValue(_Cols_Detalle.Fecha))
            qy.Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Consecutivo_id))
            qy.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Detalle_id))
            If qy.Execute() Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Modify_Observacion")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify_Observacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes exactly one detail row by its two-part key; other details of the same header remain.
    ''' </summary>
    Public Function Remove_Observacion() As Boolean
        Try
            Dim qy As TDelete = New TDelete(_Transaccion.Conexion)
            qy.Table = "Recurso_Bitacora_Detalle"
            qy.Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Consecutivo_id))
            qy.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Detalle_id))
            If qy.Execute() Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qy.MSG_Error, "Remove_Observacion")
            _MsgError = qy.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove_Observacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same three-outcome pattern as ListKey, but filters on the two-part detail key
    ''' and fills _Cols_Detalle through Record_Load_Observacion.
    ''' </summary>
    Public Function ListKey_Observacion() As Boolean
        Try
            Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Consecutivo_id"))
            Qy.Selected(New TField("A", "Detalle_id"))
            Qy.Selected(New TField("A", "Emp_id"))
            Qy.Selected(New TField("A", "Recurso_id"))
            Qy.Selected(New TField("A", "Recurso_Estado"))
            Qy.Selected(New TField("A", "Usuario_id"))
            Qy.Selected(New TField("A", "Detalle_Observacion"))
            Qy.Selected(New TField("A", "Detalle_Texto"))
            Qy.Selected(New TField("A", "Detalle_Fecha"))
            Qy.From(New TFrom("Recurso_Bitacora_Detalle", "A"))
            ' Both key parts are required; with only Consecutivo_id the query could match several
            ' details, and just the first would be loaded.
            Qy.Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Consecutivo_id))
            Qy.Where(New TField("A", "Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Detalle_id))
            If Qy.Open() Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qy.Data)
                    Record_Load_Observacion()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols_Detalle.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey_Observacion")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey_Observacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every detail of one header, filtered only by _Cols_Detalle.Consecutivo_id, returning
    ''' just Detalle_id as Id and Detalle_Observacion as Observacion; the other detail columns are
    ''' not in this result.
    ''' </summary>
    Public Function List_Observacion() As Boolean
        Try
            Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Detalle_id", "Id"))
            Qy.Selected(New TField("A", "Detalle_Observacion", "Observacion"))
            Qy.From(New TFrom("Recurso_Bitacora_Detalle", "A"))
            Qy.Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Consecutivo_id))
            ' An empty result still returns True, with _Eof telling the caller there are no
            ' details.
            If Qy.Open() Then
                _Eof = True
                If Qy.RowCount > 0 Then _Eof = False
                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "List_Observacion")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List_Observacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Friends"
    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into a freshly initialised _Cols; ListKey calls it only
    ''' after placing a non-empty result as that table.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Row As DataRow
        ' Only the first row is read; ListKey filters on the key, so any further rows would be
        ' ignored.
        Row = _Data.Tables(0).Rows(0)

        ' Values are assigned from the row through late-bound conversion, so each column's stored
        ' type must convert to the type of the property it feeds.
        _Cols.Consecutivo_id = Row("Consecutivo_id")
        _Cols.Fecha = Row("Bitacora_Fecha")
        _Cols.Estado = Row("Recurso_Estado")

        _Cols.Emp_id = Row("Emp_id")
        _Cols.Recurso_id = Row("Recurso_id")

        _Cols.Uso_id = Row("Uso_id")
        _Cols.Usuario_id_Solicitado = Row("Usuario_id_Solicitado")
        _Cols.Usuario_id_Pendiente = Row("Usuario_id_Pendiente")
        _Cols.Usuario_id_Autorizado = Row("Usuario_id_Autorizado")
        _Cols.Usuario_id_Denegado = Row("Usuario_id_Denegado")
        _Cols.Usuario_id_Recibido = Row("Usuario_id_Recibido")

        _Cols.Fecha_Solicitado = Row("Bitacora_Fecha_Solicitado")
        _Cols.Fecha_Pendiente = Row("Bitacora_Fecha_Pendiente")
        _Cols.Fecha_Autorizado = Row("Bitacora_Fecha_Autorizado")
        _Cols.Fecha_Denegado = Row("Bitacora_Fecha_Denegado")
        _Cols.Fecha_Devuelto = Row("Bitacora_Fecha_Devuelto")
        _Cols.Fecha_Recibido = Row("Bitacora_Fecha_Recibido")

        _Cols.Aprobacion = Row("Recurso_Aprobacion")
        _Cols.Email_Notificacion = Row("Bitacora_Email_Notificacion")

        _Cols.Version_Major = Row("Recurso_Version_Major")
        _Cols.Version_Minor = Row("Recurso_Version_Minor")
        _Cols.Version_Revision = Row("Recurso_Version_Revision")
        _Cols.Cambio_Version = Row("Recurso_Cambio_Version")
        _Cols.Version_Major_Nueva = Row("Recurso_Version_Major_Nueva")
        _Cols.Version_Minor_Nueva = Row("Recurso_Version_Minor_Nueva")
        _Cols.Version_Revision_Nueva = Row("Recurso_Version_Revision_Nueva")

        Row = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

#Region "Friends_Observacion"
    ''' <summary>
    ''' Detail counterpart of Record_Load: resets _Cols_Detalle and fills it from row 0 of
    ''' _Data.Tables(0), which ListKey_Observacion guarantees is non-empty before calling.
    ''' </summary>
    Protected Sub Record_Load_Observacion()
        _Cols_Detalle.Initialize()
        Dim Row As DataRow
        Row = _Data.Tables(0).Rows(0)
        _Cols_Detalle.Consecutivo_id = Row("Consecutivo_id")
        _Cols_Detalle.Detalle_id = Row("Detalle_id")
        _Cols_Detalle.Emp_id = Row("Emp_id")
        _Cols_Detalle.Recurso_id = Row("Recurso_id")
        _Cols_Detalle.Estado = Row("Recurso_Estado")
        _Cols_Detalle.Usuario_id = Row("Usuario_id")
        _Cols_Detalle.Observacion = Row("Detalle_Observacion")
        _Cols_Detalle.Texto = Row("Detalle_Texto")
        _Cols_Detalle.Fecha = Row("Detalle_Fecha")
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Numbers details per header: takes MAX(Detalle_Id) over rows with the current
    ''' _Cols_Detalle.Consecutivo_id and adds 1, so ids restart at 1 for each header, e.g. existing
    ''' ids 1, 2 and 5 give 6.
    ''' </summary>
    Protected Function GetNext_Identity_Observacion() As Long
        Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)
        Qy.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        Qy.From(New TFrom("Recurso_Bitacora_Detalle", "A"))
        Qy.Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(_Cols_Detalle.Consecutivo_id))
        If Qy.Open() Then
            ' An aggregate over no matching rows still returns one row whose value is null, which
            ' is why Rows(0) can be read directly and DBNull means "no details yet", giving 1.
            If IsDBNull(Qy.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The stored maximum is added to 1 through late binding and the sum is converted
                ' to Long on return, e.g. a maximum of 4 returns 5.
                Return Qy.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' If the query cannot be opened, its error is raised so that the caller records it.
            Throw New Exception(Qy.MSG_Error)
        End If
    End Function
#End Region
#End Region

End Class
