' Reads and writes the rows of the Exp_Parametros table, each keyed by the pair Emp_id and CC_Id,
' for call-center settings such as colors, classes, timings, counters and map keys. A caller puts
' the key, and for writes every other value, into the record exposed by Col, then calls Insert,
' Modify, Remove, ListKey or List. Each call builds its command on the inherited transaction
' connection. ListKey fills the record from the single matching row through Record_Load; List
' leaves the rows in the inherited data set and blanks the record. No method throws: each failure
' goes to the message log and to _MsgError, and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Uses the TManagerTable lifecycle: the base class supplies _Transaction, _Data, _Eof, _MsgError
''' and Clear, and calls the overridden Insert, Modify, Remove, ListKey, List, Record_Load and
''' GetNext_Identity.
''' </summary>
Public Class TParametroCallCenter
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the one current record. It is the source of every value written and every key filtered
    ''' on, and the target that ListKey fills and List resets.
    ''' </summary>
    Private _Cols As New TRegParametroCallCenter

    ''' <summary>
    ''' The connection goes to the base class, which is where the _Transaccion.Conexion used by
    ''' every query below comes from.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Get returns the live record rather than a copy, so a caller can set fields directly, for
    ''' example Col.Emp_id = 1 and Col.CC_Id = 3 before ListKey. Set replaces the record object
    ''' outright.
    ''' </summary>
    Public Property Col As TRegParametroCallCenter
        Set(value As TRegParametroCallCenter)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    ''' <summary>
    ''' Writes one new row from every field of _Cols, key included. Espera_x_repartidor,
    ''' ParRepartidorActivaTracking, ParGoogle_Maps_Key and Parametro_Fec_Actualizacion are not
    ''' among the columns written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The insert runs on the connection of the current transaction, so it commits or rolls
            ' back with whatever else that transaction holds.
            Dim q As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            q.Table = "Exp_Parametros"
            ' Each column name is paired with the value from the same-named field of _Cols and
            ' wrapped in TValue as a literal value, unlike the TField used for GETDATE() in
            ' Modify.
            q.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            q.Into("CC_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.CC_Id))
            q.Into("Monto_x_repartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.Monto_x_repartidor))
            q.Into("Orden_x_repartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_x_repartidor))
            q.Into("ParBackColor_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_I))
            q.Into("ParBackColor_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_M))
            q.Into("ParBackColor_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_T))
            q.Into("ParBackColor_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_N))
            q.Into("ParBackColor_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_E))
            q.Into("ParForeColor_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_I))
            q.Into("ParForeColor_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_M))
            q.Into("ParForeColor_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_T))
            q.Into("ParForeColor_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_N))
            q.Into("ParForeColor_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_E))
            q.Into("ParClase_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_I))
            q.Into("ParClase_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_M))
            q.Into("ParClase_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_T))
            q.Into("ParClase_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_N))
            q.Into("ParClase_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_E))
            q.Into("ParTiempoEspera", New WELVAVEX.AccesoDatos.TValue(_Cols.ParTiempoEspera))
            q.Into("ParRefrescaMonitoreo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParRefrescaMonitoreo))
            q.Into("ParOrdenesHistoria", New WELVAVEX.AccesoDatos.TValue(_Cols.ParOrdenesHistoria))
            q.Into("ParDiasMonitoreo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParDiasMonitoreo))
            q.Into("con_num_reclamo", New WELVAVEX.AccesoDatos.TValue(_Cols.con_num_reclamo))
            q.Into("con_num_orden", New WELVAVEX.AccesoDatos.TValue(_Cols.con_num_orden))
            q.Into("con_num_orden_temp", New WELVAVEX.AccesoDatos.TValue(_Cols.con_num_orden_temp))
            q.Into("ParClienteDefault", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClienteDefault))
            q.Into("ParArticuloFlete", New WELVAVEX.AccesoDatos.TValue(_Cols.ParArticuloFlete))
            q.Into("Par_Forma_Pago", New WELVAVEX.AccesoDatos.TValue(_Cols.Par_Forma_Pago))
            q.Into("Par_Mov_Interbodega", New WELVAVEX.AccesoDatos.TValue(_Cols.Par_Mov_Interbodega))
            q.Into("Servicio_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Servicio_Id))
            q.Into("Flete_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.Flete_Monto))
            q.Into("ParMontoRepartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.ParMontoRepartidor))
            q.Into("ParBing_Maps_Key", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBing_Maps_Key))
            q.Into("ParPais_Servicio_Activo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParPais_Servicio_Activo))
            q.Into("ParUrl_Localizacion_Cliente", New WELVAVEX.AccesoDatos.TValue(_Cols.ParUrl_Localizacion_Cliente))
            q.Into("ParEmail_Alias", New WELVAVEX.AccesoDatos.TValue(_Cols.ParEmail_Alias))
            ' A False from Execute is a reported failure rather than an exception; its text is
            ' logged under the tag "Insert" and kept in _MsgError for the caller.
            If q.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Insert")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' An exception while building or running the insert is handled the same way as a
            ' failed Execute, so callers only ever see False plus _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose Emp_id and CC_Id match _Cols, overwriting the listed columns. The key
    ''' columns and the three con_num_* counters are not in the SET list, so this method leaves them
    ''' unchanged.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Every column in the SET list takes its value from _Cols, so a record that was not
            ' filled first (for example by ListKey) would write its initial values over the stored
            ' ones.
            Dim q As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            q.Table = "Exp_Parametros"
            q.SetValue("Monto_x_repartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.Monto_x_repartidor))
            q.SetValue("Orden_x_repartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_x_repartidor))
            q.SetValue("ParBackColor_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_I))
            q.SetValue("ParBackColor_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_M))
            q.SetValue("ParBackColor_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_T))
            q.SetValue("ParBackColor_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_N))
            q.SetValue("ParBackColor_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBackColor_E))
            q.SetValue("ParForeColor_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_I))
            q.SetValue("ParForeColor_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_M))
            q.SetValue("ParForeColor_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_T))
            q.SetValue("ParForeColor_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_N))
            q.SetValue("ParForeColor_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParForeColor_E))
            q.SetValue("ParClase_I", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_I))
            q.SetValue("ParClase_M", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_M))
            q.SetValue("ParClase_T", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_T))
            q.SetValue("ParClase_N", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_N))
            q.SetValue("ParClase_E", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClase_E))
            q.SetValue("ParTiempoEspera", New WELVAVEX.AccesoDatos.TValue(_Cols.ParTiempoEspera))
            q.SetValue("ParRefrescaMonitoreo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParRefrescaMonitoreo))
            q.SetValue("ParOrdenesHistoria", New WELVAVEX.AccesoDatos.TValue(_Cols.ParOrdenesHistoria))
            q.SetValue("ParDiasMonitoreo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParDiasMonitoreo))
            q.SetValue("ParClienteDefault", New WELVAVEX.AccesoDatos.TValue(_Cols.ParClienteDefault))
            q.SetValue("ParArticuloFlete", New WELVAVEX.AccesoDatos.TValue(_Cols.ParArticuloFlete))
            q.SetValue("Par_Forma_Pago", New WELVAVEX.AccesoDatos.TValue(_Cols.Par_Forma_Pago))
            q.SetValue("Par_Mov_Interbodega", New WELVAVEX.AccesoDatos.TValue(_Cols.Par_Mov_Interbodega))
            q.SetValue("Servicio_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Servicio_Id))
            q.SetValue("Flete_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.Flete_Monto))
            q.SetValue("ParMontoRepartidor", New WELVAVEX.AccesoDatos.TValue(_Cols.ParMontoRepartidor))
            ' TField passes GETDATE() as an expression rather than a quoted value, so the update
            ' time comes from the database server clock, not from this machine.
            q.SetValue("Parametro_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TField("GETDATE()"))
            q.SetValue("ParBing_Maps_Key", New WELVAVEX.AccesoDatos.TValue(_Cols.ParBing_Maps_Key))
            q.SetValue("ParPais_Servicio_Activo", New WELVAVEX.AccesoDatos.TValue(_Cols.ParPais_Servicio_Activo))
            q.SetValue("ParUrl_Localizacion_Cliente", New WELVAVEX.AccesoDatos.TValue(_Cols.ParUrl_Localizacion_Cliente))
            q.SetValue("ParEmail_Alias", New WELVAVEX.AccesoDatos.TValue(_Cols.ParEmail_Alias))

            ' Both key columns are filtered with Igual, so only the row for this company and
            ' call-center pair is targeted, for example Emp_id = 1 and CC_Id = 3.
            q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            q.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            If q.Execute Then
                Return True
            Else
                ' Modify logs under the tag "Update" rather than its own method name, so log
                ' searches for this operation should use that word.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Update")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same two-column key as Modify. Only Emp_id and CC_Id in _Cols matter here;
    ''' the other fields are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim q As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            q.Table = "Exp_Parametros"
            ' The delete is limited by the same two Igual filters on Emp_id and CC_Id that Modify
            ' uses.
            q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            q.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            If q.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Remove")

                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")

            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the single row for the key in _Cols into the record. It returns True only when at
    ''' least one row is found, and False both for a missing row and for a query error; _Eof tells
    ''' the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim q As WELVAVEX.AccesoDatos.TQuery
        Try
            q = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' All columns carry alias A to match the TFrom alias below. The list includes
            ' Espera_x_repartidor, ParRepartidorActivaTracking and ParGoogle_Maps_Key, which
            ' Insert and Modify never write but Record_Load reads.
            q.Selected(New TField("A", "Emp_id"))
            q.Selected(New TField("A", "CC_Id"))
            q.Selected(New TField("A", "Monto_x_repartidor"))
            q.Selected(New TField("A", "Orden_x_repartidor"))
            q.Selected(New TField("A", "Espera_x_repartidor"))
            q.Selected(New TField("A", "ParBackColor_I"))
            q.Selected(New TField("A", "ParBackColor_M"))
            q.Selected(New TField("A", "ParBackColor_T"))
            q.Selected(New TField("A", "ParBackColor_N"))
            q.Selected(New TField("A", "ParBackColor_E"))
            q.Selected(New TField("A", "ParForeColor_I"))
            q.Selected(New TField("A", "ParForeColor_M"))
            q.Selected(New TField("A", "ParForeColor_T"))
            q.Selected(New TField("A", "ParForeColor_N"))
            q.Selected(New TField("A", "ParForeColor_E"))
            q.Selected(New TField("A", "ParTiempoEspera"))
            q.Selected(New TField("A", "ParRefrescaMonitoreo"))
            q.Selected(New TField("A", "ParOrdenesHistoria"))
            q.Selected(New TField("A", "ParDiasMonitoreo"))
            q.Selected(New TField("A", "con_num_reclamo"))
            q.Selected(New TField("A", "con_num_orden"))
            q.Selected(New TField("A", "con_num_orden_temp"))
            q.Selected(New TField("A", "ParClienteDefault"))
            q.Selected(New TField("A", "ParArticuloFlete"))
            q.Selected(New TField("A", "Par_Forma_Pago"))
            q.Selected(New TField("A", "Par_Mov_Interbodega"))
            q.Selected(New TField("A", "Servicio_Id"))
            q.Selected(New TField("A", "Flete_Monto"))
            q.Selected(New TField("A", "ParMontoRepartidor"))
            q.Selected(New TField("A", "ParClase_I"))
            q.Selected(New TField("A", "ParClase_M"))
            q.Selected(New TField("A", "ParClase_T"))
            q.Selected(New TField("A", "ParClase_N"))
            q.Selected(New TField("A", "ParClase_E"))
            q.Selected(New TField("A", "ParBing_Maps_Key"))
            q.Selected(New TField("A", "ParRepartidorActivaTracking"))
            q.Selected(New TField("A", "ParPais_Servicio_Activo"))
            q.Selected(New TField("A", "ParUrl_Localizacion_Cliente"))
            q.Selected(New TField("A", "ParEmail_Alias"))
            q.Selected(New TField("A", "ParGoogle_Maps_Key"))

            ' The alias A given here must match the alias on every selected and filtered field
            ' above.
            q.From(New TFrom("Exp_Parametros", "A", True))

            q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            ' Open failing is a query error, handled like Execute failures elsewhere. A successful
            ' Open with zero rows is handled separately as "no data".
            If q.Open Then
                If q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result table is added, and Record_Load then reads
                    ' table 0, row 0 of _Data. If several rows ever matched the key, only the
                    ' first would reach _Cols.
                    Clear()
                    _Data.Tables.Add(q.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no matching row, _Eof is set and the record is re-initialized, so stale
                    ' values from an earlier load cannot be written back by a later Modify.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Logged under "ListKey"; _Eof is not changed on this path, so it keeps whatever
                ' value it had before the call.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not used: the query is filtered by the key in _Cols, just as in ListKey. Unlike
    ''' ListKey, it returns True even when no row matches.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Dim q As TQuery
        Try
            ' This column list is shorter than the one in ListKey: it omits Servicio_Id,
            ' Flete_Monto, ParRepartidorActivaTracking and ParGoogle_Maps_Key.
            q = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_id"))
            q.Selected(New TField("A", "CC_Id"))
            q.Selected(New TField("A", "Monto_x_repartidor"))
            q.Selected(New TField("A", "Orden_x_repartidor"))
            q.Selected(New TField("A", "Espera_x_repartidor"))
            q.Selected(New TField("A", "ParBackColor_I"))
            q.Selected(New TField("A", "ParBackColor_M"))
            q.Selected(New TField("A", "ParBackColor_T"))
            q.Selected(New TField("A", "ParBackColor_N"))
            q.Selected(New TField("A", "ParBackColor_E"))
            q.Selected(New TField("A", "ParForeColor_I"))
            q.Selected(New TField("A", "ParForeColor_M"))
            q.Selected(New TField("A", "ParForeColor_T"))
            q.Selected(New TField("A", "ParForeColor_N"))
            q.Selected(New TField("A", "ParForeColor_E"))
            q.Selected(New TField("A", "ParTiempoEspera"))
            q.Selected(New TField("A", "ParRefrescaMonitoreo"))
            q.Selected(New TField("A", "ParOrdenesHistoria"))
            q.Selected(New TField("A", "ParDiasMonitoreo"))
            q.Selected(New TField("A", "con_num_reclamo"))
            q.Selected(New TField("A", "con_num_orden"))
            q.Selected(New TField("A", "con_num_orden_temp"))
            q.Selected(New TField("A", "ParClienteDefault"))
            q.Selected(New TField("A", "ParArticuloFlete"))
            q.Selected(New TField("A", "Par_Forma_Pago"))
            q.Selected(New TField("A", "Par_Mov_Interbodega"))
            q.Selected(New TField("A", "ParMontoRepartidor"))
            q.Selected(New TField("A", "ParClase_I"))
            q.Selected(New TField("A", "ParClase_M"))
            q.Selected(New TField("A", "ParClase_T"))
            q.Selected(New TField("A", "ParClase_N"))
            q.Selected(New TField("A", "ParClase_E"))
            q.Selected(New TField("A", "ParBing_Maps_Key"))
            q.Selected(New TField("A", "ParPais_Servicio_Activo"))
            q.Selected(New TField("A", "ParUrl_Localizacion_Cliente"))
            q.Selected(New TField("A", "ParEmail_Alias"))

            q.From(New TFrom("Exp_Parametros", "A", True))

            q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            If q.Open Then
                ' Zero rows gives _Eof = True while the method still returns True; for example, an
                ' unknown CC_Id yields an empty table in _Data and a True result.
                _Eof = (q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""
                ' After List the rows live only in _Data; _Cols is reset to its initial values and
                ' is not loaded from them, so callers read the result from the data set.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data, so that table must exist and
    ''' have at least one row. Here it is called only from ListKey after the row count has been
    ''' checked.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' The record is initialized first, so any field not assigned below keeps its initial value
        ' instead of a value left from a previous row.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Monto_x_repartidor = .Item("Monto_x_repartidor")
            _Cols.Orden_x_repartidor = .Item("Orden_x_repartidor")
            _Cols.Espera_x_repartidor = .Item("Espera_x_repartidor")
            _Cols.ParBackColor_I = .Item("ParBackColor_I")
            _Cols.ParBackColor_M = .Item("ParBackColor_M")
            _Cols.ParBackColor_T = .Item("ParBackColor_T")
            _Cols.ParBackColor_N = .Item("ParBackColor_N")
            _Cols.ParBackColor_E = .Item("ParBackColor_E")
            _Cols.ParForeColor_I = .Item("ParForeColor_I")
            _Cols.ParForeColor_M = .Item("ParForeColor_M")
            _Cols.ParForeColor_T = .Item("ParForeColor_T")
            _Cols.ParForeColor_N = .Item("ParForeColor_N")
            _Cols.ParForeColor_E = .Item("ParForeColor_E")
            _Cols.ParTiempoEspera = .Item("ParTiempoEspera")
            _Cols.ParRefrescaMonitoreo = .Item("ParRefrescaMonitoreo")
            _Cols.ParOrdenesHistoria = .Item("ParOrdenesHistoria")
            _Cols.ParDiasMonitoreo = .Item("ParDiasMonitoreo")
            _Cols.con_num_reclamo = .Item("con_num_reclamo")
            _Cols.con_num_orden = .Item("con_num_orden")
            _Cols.con_num_orden_temp = .Item("con_num_orden_temp")
            _Cols.ParClienteDefault = .Item("ParClienteDefault")
            _Cols.ParArticuloFlete = .Item("ParArticuloFlete")
            _Cols.Par_Forma_Pago = .Item("Par_Forma_Pago")
            _Cols.Par_Mov_Interbodega = .Item("Par_Mov_Interbodega")
            _Cols.Servicio_Id = .Item("Servicio_Id")
            _Cols.Flete_Monto = .Item("Flete_Monto")
            _Cols.ParMontoRepartidor = .Item("ParMontoRepartidor")
            _Cols.ParClase_I = .Item("ParClase_I")
            _Cols.ParClase_M = .Item("ParClase_M")
            _Cols.ParClase_T = .Item("ParClase_T")
            _Cols.ParClase_N = .Item("ParClase_N")
            _Cols.ParClase_E = .Item("ParClase_E")
            _Cols.ParBing_Maps_Key = .Item("ParBing_Maps_Key")
            _Cols.ParRepartidorActivaTracking = .Item("ParRepartidorActivaTracking")
            _Cols.ParPais_Servicio_Activo = .Item("ParPais_Servicio_Activo")

            ' Only this column and ParEmail_Alias are checked for DBNull; a database NULL becomes
            ' an empty string, for example a missing alias yields "". The other columns are
            ' assigned as returned.
            _Cols.ParUrl_Localizacion_Cliente = IIf(Not IsDBNull(.Item("ParUrl_Localizacion_Cliente")), .Item("ParUrl_Localizacion_Cliente"), "")

            _Cols.ParEmail_Alias = IIf(Not IsDBNull(.Item("ParEmail_Alias")), .Item("ParEmail_Alias"), "")
            ' ParGoogle_Maps_Key is read here but is not in List's select, so Record_Load depends
            ' on the wider ListKey query.
            _Cols.ParGoogle_Maps_Key = .Item("ParGoogle_Maps_Key")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1 whatever the table holds. Rows here are identified by the Emp_id and CC_Id
    ''' pair set by the caller, not by a generated number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
