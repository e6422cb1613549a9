' Keeps a TRegProcesos record in step with rows of the Proceso_Definicion table, building each
' statement with the TInsert, TUpdate and TQuery builders on the base class's
' _Transaccion.Conexion. Callers fill Col and then call Insert or Modify. ListKey reads one row by
' Col.ID into _Data and copies it back into Col through Record_Load. List puts a short
' ID/Nombre/Descripcion result set into _Data and resets Col. Every failing path returns False and
' leaves the reason in _MsgError. The state shared across calls is _Cols, _Data, _Eof and
' _MsgError.
Imports System.Data.SqlClient
Imports Welvavex.Parametros.Tablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TProceso
    Inherits TManagerTable
    ''' <summary>
    ''' Single record buffer used by every method: Insert and Modify read their values from it,
    ''' ListKey refills it, and List and a ListKey miss reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegProcesos
    ''' <summary>
    ''' The connection goes to the base class; each method below builds its SQL object on
    ''' _Transaccion.Conexion rather than on pConexion directly.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the buffer object itself, so a reference taken earlier will not see
    ''' values loaded later by ListKey.
    ''' </summary>
    Public Property Col As TRegProcesos
        Get
            Return _Cols
        End Get
        Set(value As TRegProcesos)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes 29 columns from _Cols but no Proceso_ID, so this method neither supplies an ID nor
    ''' updates _Cols.ID after the row is added.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New TInsert(_Transaccion.Conexion)
            Sql.Table = "Proceso_Definicion"
            Sql.Into("Proceso_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("Proceso_Descripcion", New TValue(_Cols.Descripcion))
            Sql.Into("Proceso_Tipo_Origen", New TValue(_Cols.Tipo_Origen))
            Sql.Into("Proceso_Assembly_Origen", New TValue(_Cols.Assembly_Origen))
            Sql.Into("Proceso_Clase_Origen", New TValue(_Cols.Clase_Origen))
            Sql.Into("Proceso_Tipo_Destino", New TValue(_Cols.Tipo_Destino))
            Sql.Into("Proceso_Assembly_Destino", New TValue(_Cols.Assembly_Destino))
            Sql.Into("Proceso_Clase_Destino", New TValue(_Cols.Clase_Destino))
            Sql.Into("Proceso_Tipo", New TValue(_Cols.Tipo))
            Sql.Into("Proceso_Alerta", New TValue(_Cols.Alerta))
            Sql.Into("Proceso_Activo", New TValue(_Cols.Activo))
            Sql.Into("Proceso_FechaHoraInicia", New TValue(_Cols.FechaHoraInicia))
            Sql.Into("Proceso_TipoHorario", New TValue(_Cols.TipoHorario))
            Sql.Into("Proceso_Frecuencia", New TValue(_Cols.Frecuencia))
            Sql.Into("Proceso_Recurrencia", New TValue(_Cols.Recurrencia))
            Sql.Into("Proceso_DiasSemana", New TValue(_Cols.DiasSemana))
            Sql.Into("Proceso_TipoFrecuenciaMensual", New TValue(_Cols.TipoFrecuenciaMensual))
            Sql.Into("Proceso_DiaMes", New TValue(_Cols.DiaMes))
            Sql.Into("Proceso_TipoDiaEventoMensual", New TValue(_Cols.TipoDiaEventoMensual))
            Sql.Into("Proceso_DiaEvento", New TValue(_Cols.DiaEvento))
            Sql.Into("Proceso_FrecuenciaDia", New TValue(_Cols.FrecuenciaDia))
            Sql.Into("Proceso_RecurrenciaDia", New TValue(_Cols.RecurrenciaDia))
            Sql.Into("Proceso_TipoRecurrenciaDia", New TValue(_Cols.TipoRecurrenciaDia))
            Sql.Into("Proceso_FechaHoraFinaliza", New TValue(_Cols.FechaHoraFinaliza))
            Sql.Into("Proceso_NoFinaliza", New TValue(_Cols.NoFinaliza))
            Sql.Into("Proceso_FechaHoraUltimaEjecucion", New TValue(_Cols.FechaHoraUltimaEjecucion))
            Sql.Into("Proceso_FechaHoraSiguienteEjecucion", New TValue(_Cols.FechaHoraSiguienteEjecucion))
            Sql.Into("Proceso_EnEjecucion", New TValue(_Cols.EnEjecucion))
            Sql.Into("Proceso_Destinatario", New TValue(_Cols.Destinatario))
            ' On a failed Execute the error is logged under the "Insertar" tag and copied to
            ' _MsgError, so a caller that gets False can read the reason from there.
            If Sql.Execute = True Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Insertar")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The exception path logs the message with ex.Source as its tag instead of the
            ' operation name.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only a subset of the fields: Tipo_Origen, Clase_Origen, Tipo_Destino, Clase_Destino,
    ''' Tipo, Alerta, EnEjecucion and Destinatario are not set, so changes to those in Col are not
    ''' stored by this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            Sql.Table = "Proceso_Definicion"
            Sql.SetValue("Proceso_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Proceso_Descripcion", New TValue(_Cols.Descripcion))
            Sql.SetValue("Proceso_Assembly_Origen", New TValue(_Cols.Assembly_Origen))
            Sql.SetValue("Proceso_Assembly_Destino", New TValue(_Cols.Assembly_Destino))
            Sql.SetValue("Proceso_Activo", New TValue(_Cols.Activo))
            Sql.SetValue("Proceso_FechaHoraInicia", New TValue(_Cols.FechaHoraInicia))
            Sql.SetValue("Proceso_TipoHorario", New TValue(_Cols.TipoHorario))
            Sql.SetValue("Proceso_Frecuencia", New TValue(_Cols.Frecuencia))
            Sql.SetValue("Proceso_Recurrencia", New TValue(_Cols.Recurrencia))
            Sql.SetValue("Proceso_DiasSemana", New TValue(_Cols.DiasSemana))
            Sql.SetValue("Proceso_TipoFrecuenciaMensual", New TValue(_Cols.TipoFrecuenciaMensual))
            Sql.SetValue("Proceso_DiaMes", New TValue(_Cols.DiaMes))
            Sql.SetValue("Proceso_TipoDiaEventoMensual", New TValue(_Cols.TipoDiaEventoMensual))
            Sql.SetValue("Proceso_DiaEvento", New TValue(_Cols.DiaEvento))
            Sql.SetValue("Proceso_FrecuenciaDia", New TValue(_Cols.FrecuenciaDia))
            Sql.SetValue("Proceso_RecurrenciaDia", New TValue(_Cols.RecurrenciaDia))
            Sql.SetValue("Proceso_TipoRecurrenciaDia", New TValue(_Cols.TipoRecurrenciaDia))
            Sql.SetValue("Proceso_FechaHoraFinaliza", New TValue(_Cols.FechaHoraFinaliza))
            Sql.SetValue("Proceso_NoFinaliza", New TValue(_Cols.NoFinaliza))
            Sql.SetValue("Proceso_FechaHoraUltimaEjecucion", New TValue(_Cols.FechaHoraUltimaEjecucion))
            ' _Cols.FechaHoraSiguienteEjecucion is ignored here; a TGetDate object is passed as
            ' the value instead of a TValue.
            Sql.SetValue("Proceso_FechaHoraSiguienteEjecucion", New TGetDate)
            ' The row is chosen by _Cols.ID alone, so Col must carry the ID of an existing row,
            ' for example as loaded by ListKey, before Modify is called.
            Sql.Where(New TField("Proceso_ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If Sql.Execute = True Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Modificar")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does no database work: it returns False on every call and leaves _MsgError unchanged.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Selects all 30 columns of the row whose ID equals _Cols.ID and, on a hit, loads them into
    ''' Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Proceso_ID"))
            Sql.Selected(New TField("A", "Proceso_Nombre"))
            Sql.Selected(New TField("A", "Proceso_Descripcion"))
            Sql.Selected(New TField("A", "Proceso_Tipo_Origen"))
            Sql.Selected(New TField("A", "Proceso_Assembly_Origen"))
            Sql.Selected(New TField("A", "Proceso_Clase_Origen"))
            Sql.Selected(New TField("A", "Proceso_Tipo_Destino"))
            Sql.Selected(New TField("A", "Proceso_Assembly_Destino"))
            Sql.Selected(New TField("A", "Proceso_Clase_Destino"))
            Sql.Selected(New TField("A", "Proceso_Tipo"))
            Sql.Selected(New TField("A", "Proceso_Alerta"))
            Sql.Selected(New TField("A", "Proceso_Activo"))
            Sql.Selected(New TField("A", "Proceso_FechaHoraInicia"))
            Sql.Selected(New TField("A", "Proceso_TipoHorario"))
            Sql.Selected(New TField("A", "Proceso_Frecuencia"))
            Sql.Selected(New TField("A", "Proceso_Recurrencia"))
            Sql.Selected(New TField("A", "Proceso_DiasSemana"))
            Sql.Selected(New TField("A", "Proceso_TipoFrecuenciaMensual"))
            Sql.Selected(New TField("A", "Proceso_DiaMes"))
            Sql.Selected(New TField("A", "Proceso_TipoDiaEventoMensual"))
            Sql.Selected(New TField("A", "Proceso_DiaEvento"))
            Sql.Selected(New TField("A", "Proceso_FrecuenciaDia"))
            Sql.Selected(New TField("A", "Proceso_RecurrenciaDia"))
            Sql.Selected(New TField("A", "Proceso_TipoRecurrenciaDia"))
            Sql.Selected(New TField("A", "Proceso_FechaHoraFinaliza"))
            Sql.Selected(New TField("A", "Proceso_NoFinaliza"))
            Sql.Selected(New TField("A", "Proceso_FechaHoraUltimaEjecucion"))
            Sql.Selected(New TField("A", "Proceso_FechaHoraSiguienteEjecucion"))
            Sql.Selected(New TField("A", "Proceso_EnEjecucion"))
            Sql.Selected(New TField("A", "Proceso_Destinatario"))
            Sql.From(New TFrom("Proceso_Definicion", "A", True))
            Sql.Where(New TField("A", "Proceso_id"), OperadoresFiltros.Igual, New TValue(_Cols.ID))
            If Sql.Open = True Then
                ' Record_Load reads _Data.Tables(0).Rows(0), so the table must be added before it
                ' runs. If more than one row matched, only the first is copied into _Cols.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Call Record_Load()
                    Return True
                Else
                    ' On a miss Col is reset by Initialize, so its previous values, including the
                    ' ID that was looked up, must not be relied on afterwards.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' An Open failure only sets _MsgError: it is not logged, and _Eof and _Cols keep
                ' their previous values.
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with ID, Nombre and Descripcion for a selection list; unlike ListKey it copies
    ''' nothing into Col.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Proceso_ID", "ID"))
            Sql.Selected(New TField("A", "Proceso_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Proceso_Descripcion", "Descripcion"))
            Sql.From(New TFrom("Proceso_Definicion", "A", True))
            ' TParam.FullName adds a Parecido match of Proceso_Nombre against Param.Nombre.
            ' TParam.Id adds an equality on Proceso_ID with the Id passed as text, so Id = 5 is
            ' sent as "5". Any other TipoFiltro adds no Where, and every row is returned.
            Select Case Param.TipoFiltro
                Case TParam.FullName
                    Sql.Where(New TField("A", "Proceso_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case TParam.Id
                    Sql.Where(New TField("A", "Proceso_ID"), OperadoresFiltros.Igual, New TConjunto(CStr(Param.Id)))
            End Select
            If Sql.Open = True Then
                ' Zero rows still counts as success: the method returns True with _Eof set to
                ' True, and the empty table is still added to _Data.
                _Eof = If(Sql.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' Col is reset after listing so that a record left from an earlier ListKey is not
                ' taken to match the listed rows.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols by column name. Because List renames its
    ''' columns to ID, Nombre and Descripcion and selects only three, only ListKey's result set has
    ''' the names this method reads.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.ID = .Item("Proceso_ID")
            _Cols.Nombre = .Item("Proceso_Nombre")
            _Cols.Descripcion = .Item("Proceso_Descripcion")
            _Cols.Tipo_Origen = .Item("Proceso_Tipo_Origen")
            _Cols.Assembly_Origen = .Item("Proceso_Assembly_Origen")
            _Cols.Clase_Origen = .Item("Proceso_Clase_Origen")
            _Cols.Tipo_Destino = .Item("Proceso_Tipo_Destino")
            _Cols.Assembly_Destino = .Item("Proceso_Assembly_Destino")
            _Cols.Clase_Destino = .Item("Proceso_Clase_Destino")
            _Cols.Tipo = .Item("Proceso_Tipo")
            _Cols.Alerta = .Item("Proceso_Alerta")
            _Cols.Activo = .Item("Proceso_Activo")
            _Cols.FechaHoraInicia = .Item("Proceso_FechaHoraInicia")
            _Cols.TipoHorario = .Item("Proceso_TipoHorario")
            _Cols.Frecuencia = .Item("Proceso_Frecuencia")
            _Cols.Recurrencia = .Item("Proceso_Recurrencia")
            _Cols.DiasSemana = .Item("Proceso_DiasSemana")
            _Cols.TipoFrecuenciaMensual = .Item("Proceso_TipoFrecuenciaMensual")
            _Cols.DiaMes = .Item("Proceso_DiaMes")
            _Cols.TipoDiaEventoMensual = .Item("Proceso_TipoDiaEventoMensual")
            _Cols.DiaEvento = .Item("Proceso_DiaEvento")
            _Cols.FrecuenciaDia = .Item("Proceso_FrecuenciaDia")
            _Cols.RecurrenciaDia = .Item("Proceso_RecurrenciaDia")
            _Cols.TipoRecurrenciaDia = .Item("Proceso_TipoRecurrenciaDia")
            _Cols.FechaHoraFinaliza = .Item("Proceso_FechaHoraFinaliza")
            _Cols.NoFinaliza = .Item("Proceso_NoFinaliza")
            _Cols.FechaHoraUltimaEjecucion = .Item("Proceso_FechaHoraUltimaEjecucion")
            _Cols.FechaHoraSiguienteEjecucion = .Item("Proceso_FechaHoraSiguienteEjecucion")
            _Cols.EnEjecucion = .Item("Proceso_EnEjecucion")
            _Cols.Destinatario = .Item("Proceso_Destinatario")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 without querying Proceso_Definicion, whatever rows the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
