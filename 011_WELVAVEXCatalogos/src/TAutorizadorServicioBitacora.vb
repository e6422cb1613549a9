' Records and queries entries in the Autorizador_Servicio_Bitacora table, a log of requests sent
' to service authorizers, using the query-builder objects inherited through TManagerTable. Insert
' writes a full entry from Col and reads back its database identity, which Modify then uses to
' update that same row with the authorizer's reply. ListKey loads matching rows into the inherited
' _Data set and copies the first one into Col through Record_Load. The list and query methods fill
' _Data but reset Col. Every method returns a Boolean, and on failure it stores the error text in
' _MsgError and passes it to Save_Msg instead of raising it to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TAutorizadorServicioBitacora
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by all methods: Insert and Modify read from it, ListKey and
    ''' Record_Load write into it, and the list methods clear it through Initialize.
    ''' </summary>
    Private _Cols As New TRegAutorizadorServicioBitacora
    ''' <summary>
    ''' The setter replaces the whole record object, so a reference taken earlier no longer sees
    ''' values loaded later by ListKey or Record_Load.
    ''' </summary>
    Public Property Col As TRegAutorizadorServicioBitacora
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAutorizadorServicioBitacora)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Hands the connection to the base class. Every statement below is built on
    ''' _Transaccion.Conexion, so they all share that connection.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Writes every column except Bitacora_Operador, which only Modify sets. Bitacora_Id is not
    ''' sent because the database generates it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Autorizador_Servicio_Bitacora"
            Ins.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Ins.Into("Suc_id", New TValue(_Cols.Suc_id))
            Ins.Into("Caja_id", New TValue(_Cols.Caja_id))
            Ins.Into("Factura_Id", New TValue(_Cols.Factura_Id))
            Ins.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            Ins.Into("Bitacora_Referencia", New TValue(_Cols.Referencia))
            Ins.Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
            Ins.Into("Bitacora_Usuario", New TValue(_Cols.Usuario))
            Ins.Into("Bitacora_CodigoInterno", New TValue(_Cols.CodigoInterno))
            Ins.Into("Bitacora_Monto", New TValue(_Cols.Monto))
            Ins.Into("Bitacora_CodigoRespuesta", New TValue(_Cols.CodigoRespuesta))
            Ins.Into("Bitacora_Autorizacion", New TValue(_Cols.Autorizacion))
            Ins.Into("Bitacora_ImpresionTicket", New TValue(_Cols.ImpresionTicket))
            Ins.Into("Bitacora_Mensaje1", New TValue(_Cols.Mensaje1))
            Ins.Into("Bitacora_Mensaje2", New TValue(_Cols.Mensaje2))
            Ins.Into("Bitacora_Estado", New TValue(_Cols.Estado))
            ' The request date is taken from Col, not from the server clock, so the caller must
            ' fill Fecha before calling Insert.
            Ins.Into("Bitacora_Fecha", New TValue(_Cols.Fecha))
            Ins.Into("Bitacora_Fecha_Respuesta", New TValue(_Cols.Fecha_Respuesta))
            Ins.Into("Servicio_Codigo_Externo", New TValue(_Cols.Servicio_Codigo_Externo))
            Ins.Into("Caja_Id_Inicial", New TValue(_Cols.Caja_Id_Inicial))
            Ins.Into("Factura_Servicio_Externo", New TValue(_Cols.Factura_Servicio_Externo))
            Ins.Into("Bitacora_Origen", New TValue(_Cols.Origen_Transaccion))
            Ins.Into("Bitacora_Fecha_Respuesta_Autorizador", New TValue(_Cols.Fecha_Respuesta_Autorizador))
            ' Bitacora_Id is read back only after a successful insert, through @@identity on the
            ' same connection. Modify locates the row by that id.
            If Ins.Execute = True Then
                Dim Q As New TQuery(_Transaccion.Conexion)
                Q.Selected(New TField("@@identity"))
                ' If this read-back query fails, Insert still returns True and Bitacora_Id keeps
                ' whatever value Col held before.
                If Q.Open Then
                    ' The first cell of the identity query is assigned with implicit conversion to
                    ' the Bitacora_Id property type.
                    _Cols.Bitacora_Id = Q.Data.Rows(0)(0)
                End If
                Return True
            Else
                ' The operation tag passed to Save_Msg lets the log tell Insert failures apart
                ' from failures of the other methods on this class.
                Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of Upd.Execute. It does not check whether any row matched Bitacora_Id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Only the authorizer's reply fields, the status and the origin change here. Company,
            ' branch, register, ticket, amount and request date stay as inserted. The row is found
            ' by _Cols.Bitacora_Id, so that id must be set first by Insert.
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Autorizador_Servicio_Bitacora"
            Upd.SetValue("Bitacora_CodigoRespuesta", New TValue(_Cols.CodigoRespuesta))
            Upd.SetValue("Bitacora_Autorizacion", New TValue(_Cols.Autorizacion))
            Upd.SetValue("Bitacora_ImpresionTicket", New TValue(_Cols.ImpresionTicket))
            ' Bitacora_Operador is written for the first time here, since Insert leaves it out.
            Upd.SetValue("Bitacora_Operador", New TValue(_Cols.Operador))
            Upd.SetValue("Bitacora_Mensaje1", New TValue(_Cols.Mensaje1))
            Upd.SetValue("Bitacora_Mensaje2", New TValue(_Cols.Mensaje2))
            Upd.SetValue("Bitacora_Fecha_Respuesta", New TValue(_Cols.Fecha_Respuesta))
            Upd.SetValue("Bitacora_Estado", New TValue(_Cols.Estado))
            ' Unlike the other columns, the origin is not overwritten with a plain TValue. It is
            ' built with TConcat from the column's current value and the new Origen_Transaccion,
            ' so each Modify call builds on what is already stored.
            Upd.SetValue("Bitacora_Origen", New TConcat(New TField("Bitacora_Origen"), New TValue(_Cols.Origen_Transaccion), ""))
            Upd.SetValue("Bitacora_Fecha_Respuesta_Autorizador", New TValue(_Cols.Fecha_Respuesta_Autorizador))
            Upd.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
            If Upd.Execute = True Then
                Return True
            Else
                Save_Msg(Me, Upd.MSG_Error, "Update")
                _MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by company and authorizer, not by Bitacora_Id, so one call removes every log entry
    ''' of that authorizer in that company.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Autorizador_Servicio_Bitacora"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            If Del.Execute = True Then
                Return True
            Else
                Save_Msg(Me, Del.MSG_Error, "Remove")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same two-key filter as Remove, so several rows can match. All of them are kept in
    ''' _Data, but only the first one reaches Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Bitacora_Id"))
            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Suc_id"))
            Q.Selected(New TField("A", "Caja_id"))
            Q.Selected(New TField("A", "Factura_Id"))
            Q.Selected(New TField("A", "Autorizador_Id"))
            Q.Selected(New TField("A", "Bitacora_Referencia"))
            Q.Selected(New TField("A", "Servicio_Id"))
            Q.Selected(New TField("A", "Bitacora_Usuario"))
            Q.Selected(New TField("A", "Bitacora_CodigoInterno"))

            Q.Selected(New TField("A", "Bitacora_Monto"))
            Q.Selected(New TField("A", "Bitacora_CodigoRespuesta"))
            Q.Selected(New TField("A", "Bitacora_Autorizacion"))
            Q.Selected(New TField("A", "Bitacora_ImpresionTicket"))
            Q.Selected(New TField("A", "Bitacora_Operador"))
            Q.Selected(New TField("A", "Bitacora_Mensaje1"))
            Q.Selected(New TField("A", "Bitacora_Mensaje2"))
            Q.Selected(New TField("A", "Bitacora_Estado"))
            Q.Selected(New TField("A", "Bitacora_Fecha"))
            Q.Selected(New TField("A", "Bitacora_Fecha_Respuesta"))
            Q.Selected(New TField("A", "Servicio_Codigo_Externo"))
            Q.Selected(New TField("A", "Caja_Id_Inicial"))
            Q.Selected(New TField("A", "Factura_Servicio_Externo"))
            Q.Selected(New TField("A", "Bitacora_Origen"))
            Q.Selected(New TField("A", "Bitacora_Fecha_Respuesta_Autorizador"))

            Q.From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added so that Tables(0), which
                    ' Record_Load reads, is this query's result and not an older one.
                    Clear()
                    _Data.Tables.Add(Q.Data)
                    ' Safe to read Rows(0) here only because RowCount was checked above.
                    Record_Load()
                    Return True
                Else
                    ' An empty result returns False with a message but is not sent to Save_Msg, so
                    ' "no data" is not logged as an error. Col is reset so no previous record
                    ' lingers.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the authorizer catalog Autorizador_Servicio, not the log table, and filters by
    ''' Param.Empresa only. Columns are renamed to Id and Nombre.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Autorizador_Id", "Id"))
            Q.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
            Q.From(New TFrom("Autorizador_Servicio", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Q.Open Then
                ' An empty result still returns True. Callers must check _Eof to tell "no rows"
                ' apart from "rows loaded".
                _Eof = (Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no access modifier, so Visual Basic makes it Public like the other list methods. It
    ''' fills _Data with log rows joined to the authorizer name, for display.
    ''' </summary>
    Function List_Consulta(Param As ParamFilter) As Boolean
        Try

            ' Turns the two-letter status codes into readable labels in a computed column named
            ' Estado, so the raw Bitacora_Estado code is not returned by this query.
            Dim CaseState As New TCase(New TField("A", "Bitacora_Estado"), "Estado")
            With CaseState
                .AddWhen(New TValue("TE"), New TValue("Terminado"))
                .AddWhen(New TValue("TO"), New TValue("Error con Reversa"))
                .AddWhen(New TValue("ER"), New TValue("Error en Recarga"))
                .AddWhen(New TValue("PE"), New TValue("Recarga Pendiente"))
                .AddWhen(New TValue("RA"), New TValue("Reversa Aceptada"))
                .AddWhen(New TValue("RE"), New TValue("Reversa Pendiente"))
            End With

            Dim Q As New TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "Bitacora_Id", "Bitacora"))
                .Selected(New TField("A", "Caja_id", "Caja"))
                .Selected(New TField("A", "Factura_Id", "Ticket"))
                .Selected(New TField("A", "Servicio_Id", "Servicio"))
                .Selected(New TField("B", "Autorizador_Nombre", "ServicioNombre"))
                .Selected(New TField("A", "Bitacora_Monto", "Monto"))
                .Selected(New TField("A", "Bitacora_Autorizacion", "Autorizacion"))
                .Selected(New TField("A", "Bitacora_ImpresionTicket", "ImpresionTicket"))
                .Selected(New TField("A", "Bitacora_Operador", "Operador"))
                .Selected(CaseState)
                .Selected(New TField("A", "Bitacora_Fecha", "Fecha"))

                .From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
                ' Listing two tables in From, with the two field-to-field conditions at the end of
                ' the Where list, joins each log row to its authorizer on company and authorizer
                ' id.
                .From(New TFrom("Autorizador_Servicio", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                ' Every filter is an equality on a ParamFilter value with no optional branch, so
                ' the caller must supply company, branch, authorizer and reference for any row to
                ' match.
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
                .Where(New TField("A", "Bitacora_Referencia"), OperadoresFiltros.Igual, New TValue(Param.Referencia))
                ' The date column is turned into a string in year-month-day order before
                ' comparing. That makes string order match date order, drops the time part, and
                ' keeps both bounds inclusive. FechaDesde and FechaHasta must therefore use the
                ' same YYYYMMdd format.
                .Where(New TDateTOString(New TField("A", "Bitacora_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                .Where(New TDateTOString(New TField("A", "Bitacora_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))
            End With
            If Q.Open Then
                _Eof = (Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error, "List_Consulta")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List_Consulta")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the log rows of one ticket on one register, branch and authorizer, newest first. It
    ''' can show every attempt made for that ticket.
    ''' </summary>
    Public Function List_Transacciones(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Bitacora_CodigoRespuesta", "CodigoRespuesta"))
                .Selected(New TField("A", "Bitacora_Mensaje1", "Mensaje"))
                .Selected(New TField("A", "Bitacora_Mensaje2", "MensajeAux"))
                .Selected(New TField("A", "Bitacora_Autorizacion", "Autorizacion"))
                .Selected(New TField("A", "Servicio_Codigo_Externo", "Operadora"))
                .Selected(New TField("A", "Bitacora_Estado", "Estado"))

                .From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Factura))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))

                .OrdenBy(New TField("A", "Bitacora_Fecha"), TipoOrden.Descendente)
                ' Bitacora_Id breaks ties between rows with the same Fecha, so the most recently
                ' inserted row comes first.
                .OrdenBy(New TField("A", "Bitacora_Id"), TipoOrden.Descendente)
            End With
            If Q.Open Then
                _Eof = (Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = String.Empty
                _Cols.Initialize()
                Return True
            Else
                ' Throwing here sends an open failure into the Catch block, so Save_Msg and
                ' _MsgError are handled in one place with the query's error text.
                Throw New Exception(Q.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List_Transacciones")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads only id, company, authorizer and status from the first row. All other columns keep the
    ''' values set by Initialize.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that fields not read below do not keep values from a previously
        ' loaded record.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Bitacora_Id = .Item("Bitacora_Id")
            ' The name lookup still finds the column ListKey selects as Emp_id, because DataRow
            ' lookup by column name falls back to a case-insensitive match.
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Estado = .Item("Bitacora_Estado")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. Insert does not call it and takes the real key from the database identity
    ''' instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
