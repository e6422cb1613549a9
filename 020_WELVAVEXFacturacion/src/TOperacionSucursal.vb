''' <summary>
''' Manages a branch's operating sessions in Sucursal_Operacion: it opens one together with its
''' detail rows, reads it back, and closes it. State flows through _Cols. Callers put Emp_id and
''' Suc_id there, along with the opening or closing user and status. The queries read their keys
''' from _Cols, and Record_Load fills it from the first row loaded into _Data. Insert and Cerrar
''' each run their steps in one transaction and roll back when any private helper returns False, and
''' that helper leaves its reason in _MsgError. Open sessions are recognised by Operacion_Estado =
''' "ABIE", and the detail rows are tied to a session by the literals "SUC", "Rec" and "Fac", which
''' the insert and close helpers share.
''' </summary>
Public Class TOperacionSucursal
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record shared by every method. Key filters are read from it, Record_Load overwrites
    ''' it, and Obtener_Operacion_Abierta changes its Operacion_id as a side effect.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegOperacionSucursal
    ''' <summary>
    ''' Setting Col replaces the instance every method reads its keys from, so values set on the old
    ''' instance are no longer seen.
    ''' </summary>
    Public Property Col As AccesoTablas.TRegOperacionSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegOperacionSucursal)
            _Cols = value
        End Set
    End Property

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Opens a new session for _Cols.Emp_id and _Cols.Suc_id. The caller sets those keys plus
    ''' Usuario_Apertura and Estado, while the id, opening date and detail rows are computed here.
    ''' Returns False with the reason in _MsgError when any step fails, after rolling back the
    ''' transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Begun before the id is read, so the id query and all three writes run inside the
            ' same transaction.
            _Transaccion.BeginTransaction()

            ' The id must be computed before InsertEncabezado because the header, both detail rows
            ' and the Sucursal update all use it. If the branch's highest session is 7, the new
            ' one is 8. GetNext_Identity throws when its query fails, which lands in the Catch and
            ' rolls back.
            _Cols.Operacion_id = GetNext_Identity()
            ' Each helper returns False and fills _MsgError instead of throwing, so the message is
            ' rethrown here to reach the single rollback path.
            If Not InsertEncabezado() Then Throw New Exception(_MsgError)
            If Not InsertDetalle() Then Throw New Exception(_MsgError)
            If Not ActualizarSucursal() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Insert = True
        Catch ex As Exception
            ' Undoes every step already executed in this call, for example a header written before
            ' InsertDetalle failed.
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            ' Ends up holding the text the failing helper stored, or the exception message from
            ' GetNext_Identity.
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the five non-key columns of one session, matched by Emp_id, Suc_id and
    ''' Operacion_id from _Cols. Every column is written from _Cols as it stands, so load the row
    ''' first (for example with ListKey) and change only the intended fields, or the others take
    ''' whatever _Cols holds. Unlike Insert and Cerrar, no transaction is begun here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion"

            pQry.SetValue("Operacion_Usuario_Apertura", New AccesoDatos.TValue(_Cols.Usuario_Apertura))
            pQry.SetValue("Operacion_Fecha_Apertura", New AccesoDatos.TValue(_Cols.Fecha_Apertura))
            pQry.SetValue("Operacion_Usuario_Cierre", New AccesoDatos.TValue(_Cols.Usuario_Cierre))
            pQry.SetValue("Operacion_Fecha_Cierre", New AccesoDatos.TValue(_Cols.Fecha_Cierre))
            pQry.SetValue("Operacion_Estado", New AccesoDatos.TValue(_Cols.Estado))

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))


            If pQry.Execute Then
                Return True
            Else
                ' A failed Execute is turned into an exception so logging and _MsgError are
                ' handled in one place.
                Throw New Exception(pQry.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the session matched by the three keys in _Cols. Only Sucursal_Operacion is
    ''' addressed. The Sucursal_Operacion_Detalle rows written by InsertDetalle and the
    ''' Sucursal.Operacion_id set by ActualizarSucursal are not touched by this method. Errors are
    ''' logged under the name "Delete".
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pQry As New AccesoDatos.TDelete(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion"

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))


            If pQry.Execute Then
                Return True
            Else
                Throw New Exception(pQry.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one session by its full key from _Cols. On a hit, the previous _Data is cleared, the
    ''' result table is added, and Record_Load copies its first row into _Cols. With no rows, _Eof
    ''' is set, _MsgError gets "No hay datos" and _Cols is reinitialized, so the keys used for the
    ''' lookup are lost.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

            pQry.Selected(New AccesoDatos.TField("A", "Emp_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Suc_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Estado"))

            pQry.From(New AccesoDatos.TFrom("Sucursal_Operacion", "A", True))

            pQry.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("A", "Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))

            ' A query that fails to open is logged and returns False without touching _Data, _Eof
            ' or _Cols.
            If pQry.Open Then
                If pQry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pQry.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQry.MSG_Error, "ListKey")
                _MsgError = pQry.MSG_Error
                ListKey = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as ListKey but returns True whenever the query opens, even with zero
    ''' rows, which are signalled only through _Eof. The rows stay in _Data for the caller and are
    ''' not copied to _Cols. The filter comes from the keys in _Cols, not from Param.
    ''' </summary>
    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Try

            Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

            pQry.Selected(New AccesoDatos.TField("A", "Emp_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Suc_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Estado"))

            pQry.From(New AccesoDatos.TFrom("Sucursal_Operacion", "A", True))

            pQry.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("A", "Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))

            If pQry.Open Then
                _Eof = (pQry.RowCount <= 0)
                Clear()
                _Data.Tables.Add(pQry.Data)
                _MsgError = ""
                ' After this call _Cols holds no record, so results must be read from _Data.
                _Cols.Initialize()
                List = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQry.MSG_Error, "List")
                _MsgError = pQry.MSG_Error
                List = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks for a session with status "ABIE" for the given company and branch, taken from the
    ''' parameters rather than from _Cols. When one is found, Record_Load fills _Cols from the first
    ''' matching row. When none is found, _Cols is left as it was, unlike in ListKey.
    ''' </summary>
    Public Function OperacionSucursalAbierta(pEmpID As Object, pSucID As Object) As Boolean
        Try

            Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

            pQry.Selected(New AccesoDatos.TField("A", "Emp_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Suc_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_id"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Apertura"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Usuario_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Fecha_Cierre"))
            pQry.Selected(New AccesoDatos.TField("A", "Operacion_Estado"))

            pQry.From(New AccesoDatos.TFrom("Sucursal_Operacion", "A", True))

            pQry.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmpID))
            pQry.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSucID))
            ' "ABIE" is the open-status literal. Obtener_Operacion_Abierta and CerrarEncabezado
            ' filter on the same value, so all three must change together.
            pQry.Where(New AccesoDatos.TField("A", "Operacion_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("ABIE"))

            If pQry.Open Then
                If pQry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pQry.Data)
                    Record_Load()
                    OperacionSucursalAbierta = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    OperacionSucursalAbierta = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQry.MSG_Error, "OperacionSucursalAbierta")
                _MsgError = pQry.MSG_Error
                OperacionSucursalAbierta = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the branch's open session in one transaction. Before calling, set Emp_id, Suc_id,
    ''' Usuario_Cierre and the closing Estado in _Cols; Operacion_id is found here. Returns False
    ''' with the reason in _MsgError when no session is open, a cash box is still pending, or an
    ''' update fails.
    ''' </summary>
    Public Function Cerrar() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Must run first, because through Obtener_Operacion_Abierta it sets _Cols.Operacion_id
            ' to the open session, and the two detail updates below filter on that id. Skipping it
            ' would leave them matching whatever id _Cols held before.
            If Not Verificar_Cajas_Cerradas() Then Throw New Exception(_MsgError)

            ' Runs after the check, so a branch with pending cash boxes is rejected before
            ' anything is written.
            If Not CerrarEncabezado() Then Throw New Exception(_MsgError)

            ' Rec and Fac do not depend on each other; each restamps its own detail line with the
            ' current highest document id.
            If Not CerrarDetalleRec() Then Throw New Exception(_MsgError)
            If Not CerrarDetalleFac() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Cerrar = True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols. Callers invoke it only after
    ''' checking RowCount &gt; 0, since an empty table would make Rows(0) fail. The three key
    ''' columns are read as they are, while nulls in the other five become "", the two date fields
    ''' included.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Operacion_id = .Item("Operacion_id")
            _Cols.Usuario_Apertura = IIf(Not IsDBNull(.Item("Operacion_Usuario_Apertura")), .Item("Operacion_Usuario_Apertura"), "")
            _Cols.Fecha_Apertura = IIf(Not IsDBNull(.Item("Operacion_Fecha_Apertura")), .Item("Operacion_Fecha_Apertura"), "")
            _Cols.Usuario_Cierre = IIf(Not IsDBNull(.Item("Operacion_Usuario_Cierre")), .Item("Operacion_Usuario_Cierre"), "")
            _Cols.Fecha_Cierre = IIf(Not IsDBNull(.Item("Operacion_Fecha_Cierre")), .Item("Operacion_Fecha_Cierre"), "")
            _Cols.Estado = IIf(Not IsDBNull(.Item("Operacion_Estado")), .Item("Operacion_Estado"), "")
        End With
    End Sub

    ''' <summary>
    ''' The next id is MAX(Operacion_ID) + 1, counted separately per Emp_id and Suc_id. For example,
    ''' a branch whose highest id is 7 gets 8. It returns 1 when the branch has no sessions, and
    ''' throws with the query's error when the query fails to open.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

        GetNext_Identity = 1

        pQry.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Operacion_ID"), "Maximo"))
        pQry.From(New AccesoDatos.TFrom("Sucursal_Operacion", "A", True))
        pQry.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
        pQry.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))

        If pQry.Open Then
            If IsDBNull(pQry.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(pQry.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Returns the highest Recibo_ID for the branch as it is, without adding 1, so it names the
    ''' latest existing receipt. It returns 1 both when the branch has no receipts and when the
    ''' query fails to open; in neither case is _MsgError set.
    ''' </summary>
    Protected Function GetMaxRecibo() As Long
        Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

        GetMaxRecibo = 1

        pQry.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Recibo_ID"), "Maximo"))
        pQry.From(New AccesoDatos.TFrom("Recibo", "A", True))
        pQry.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
        pQry.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))

        If pQry.Open Then
            If IsDBNull(pQry.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0).Item("Maximo")
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Works like GetMaxRecibo for invoices, but is also restricted to TipoDoc_id =
    ''' TTipoDoc.Factura, so other document types in Factura_Encabezado are ignored. Invoices 40, 41
    ''' and 42 of that type give 42; none at all gives 1.
    ''' </summary>
    Protected Function GetMaxFactura() As Long
        Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

        GetMaxFactura = 1

        pQry.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Factura_ID"), "Maximo"))
        pQry.From(New AccesoDatos.TFrom("Factura_Encabezado", "A", True))
        pQry.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
        pQry.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(AccesoTablas.TTipoDoc.Factura))
        pQry.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))

        If pQry.Open Then
            If IsDBNull(pQry.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pQry.Data.Rows(0).Item("Maximo")
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Writes the session header. The opening date is the current time, not _Cols.Fecha_Apertura. A
    ''' closing user of 0 and a closing date of Now are written at opening, and CerrarEncabezado
    ''' later overwrites them. Failures set _MsgError and return False without throwing, leaving the
    ''' rollback decision to Insert.
    ''' </summary>
    Private Function InsertEncabezado() As Boolean
        Try
            Dim pQry As New AccesoDatos.TInsert(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion"

            pQry.Into("Emp_id", New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Into("Suc_id", New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Into("Operacion_id", New AccesoDatos.TValue(_Cols.Operacion_id))
            pQry.Into("Operacion_Usuario_Apertura", New AccesoDatos.TValue(_Cols.Usuario_Apertura))
            pQry.Into("Operacion_Fecha_Apertura", New AccesoDatos.TValue(Now))
            pQry.Into("Operacion_Usuario_Cierre", New AccesoDatos.TValue(0))
            pQry.Into("Operacion_Fecha_Cierre", New AccesoDatos.TValue(Now))
            pQry.Into("Operacion_Estado", New AccesoDatos.TValue(_Cols.Estado))

            If pQry.Execute Then
                Return True
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function InsertDetalle() As Boolean
        Try
            Dim pQry As New AccesoDatos.TInsert(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion_Detalle"

            pQry.Into("Emp_id", New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Into("Suc_id", New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Into("Operacion_id", New AccesoDatos.TValue(_Cols.Operacion_id))
            pQry.Into("Linea_id", New AccesoDatos.TValue(1))
            pQry.Into("Detalle_Tipo_Operacion", New AccesoDatos.TValue("APER"))
            pQry.Into("Detalle_Tipo_Entidad", New AccesoDatos.TValue("SUC"))
            pQry.Into("Detalle_Entidad_id", New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Into("Detalle_Tipo_documento", New AccesoDatos.TValue("Rec"))
            pQry.Into("Detalle_Documento_id", New AccesoDatos.TValue(GetMaxRecibo()))

            If pQry.Execute Then

                pQry = New AccesoDatos.TInsert(_Transaccion.Conexion)

                pQry.Table = "Sucursal_Operacion_Detalle"

                pQry.Into("Emp_id", New AccesoDatos.TValue(_Cols.Emp_id))
                pQry.Into("Suc_id", New AccesoDatos.TValue(_Cols.Suc_id))
                pQry.Into("Operacion_id", New AccesoDatos.TValue(_Cols.Operacion_id))
                pQry.Into("Linea_id", New AccesoDatos.TValue(2))
                pQry.Into("Detalle_Tipo_Operacion", New AccesoDatos.TValue("APER"))
                pQry.Into("Detalle_Tipo_Entidad", New AccesoDatos.TValue("SUC"))
                pQry.Into("Detalle_Entidad_id", New AccesoDatos.TValue(_Cols.Suc_id))
                pQry.Into("Detalle_Tipo_documento", New AccesoDatos.TValue("Fac"))
                pQry.Into("Detalle_Documento_id", New AccesoDatos.TValue(GetMaxFactura()))

                If pQry.Execute Then
                    Return True
                Else
                    _MsgError = pQry.MSG_Error
                    Return False
                End If
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Points the Sucursal row at the new session by storing its Operacion_id and stamping
    ''' Suc_Fec_Actualizacion with the current time. It runs last in Insert, after the header and
    ''' detail rows are written.
    ''' </summary>
    Private Function ActualizarSucursal() As Boolean
        Try
            Dim pQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            pQry.Table = "Sucursal"
            pQry.SetValue("Operacion_id", New AccesoDatos.TValue(_Cols.Operacion_id))
            pQry.SetValue("Suc_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))

            If pQry.Execute Then
                Return True
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Finds the open ("ABIE") session for _Cols.Emp_id and _Cols.Suc_id and writes its id into
    ''' _Cols.Operacion_id, leaving the other fields alone. With no open session the id is set to 0
    ''' and False is returned with no message, so Verificar_Cajas_Cerradas supplies its own text.
    ''' Query failures are logged under the name "OperacionSucursalAbierta".
    ''' </summary>
    Public Function Obtener_Operacion_Abierta() As Boolean
        Try

            Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

            pQry.Selected(New AccesoDatos.TField("A", "Operacion_id"))

            pQry.From(New AccesoDatos.TFrom("Sucursal_Operacion", "A", True))

            pQry.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("A", "Operacion_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("ABIE"))

            If pQry.Open Then
                If pQry.RowCount > 0 Then
                    ' With several open sessions, only the first row returned is used.
                    _Cols.Operacion_id = pQry.Data.Rows(0).Item("Operacion_id")
                    Obtener_Operacion_Abierta = True
                Else
                    _Cols.Operacion_id = 0
                    Obtener_Operacion_Abierta = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQry.MSG_Error, "OperacionSucursalAbierta")
                _MsgError = pQry.MSG_Error
                Obtener_Operacion_Abierta = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes only when the branch has an open session and Caja_Cierre holds no row for that
    ''' session whose Cierre_Estado differs from "CLOSE". If the session has three cash box rows,
    ''' two "CLOSE" and one with another status, RowCount is 1 and the close is blocked. A session
    ''' with no Caja_Cierre rows at all passes.
    ''' </summary>
    Private Function Verificar_Cajas_Cerradas() As Boolean
        Try
            If Me.Obtener_Operacion_Abierta Then

                Dim pQry As New AccesoDatos.TQuery(_Transaccion.Conexion)

                pQry.Selected(New AccesoDatos.TField("Cierre_Id"))

                pQry.From(New AccesoDatos.TFrom("Caja_Cierre", True))

                pQry.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
                pQry.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
                pQry.Where(New AccesoDatos.TField("Operacion_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))
                pQry.Where(New AccesoDatos.TField("Cierre_Estado"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue("CLOSE"))

                If pQry.Open Then
                    If pQry.RowCount = 0 Then
                        Return True
                    Else
                        _MsgError = "Aún hay cajas pendientes de cierre, por favor cierre dichas cajas antes de continuar."
                        Return False
                    End If
                Else
                    _MsgError = pQry.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "No hay operaciones abiertas para la sucursal"
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the session closed with the caller's Usuario_Cierre and Estado and the current time.
    ''' The filter is Emp_id, Suc_id and status "ABIE" rather than Operacion_id, so every open
    ''' session of the branch is updated. _Cols.Estado is written as given, and it must differ from
    ''' "ABIE" for the session to stop being found as open.
    ''' </summary>
    Private Function CerrarEncabezado() As Boolean
        Try
            Dim pQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion"
            pQry.SetValue("Operacion_Usuario_Cierre", New AccesoDatos.TValue(_Cols.Usuario_Cierre))
            pQry.SetValue("Operacion_Fecha_Cierre", New AccesoDatos.TValue(Now()))
            pQry.SetValue("Operacion_Estado", New AccesoDatos.TValue(_Cols.Estado))

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("Operacion_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("ABIE"))


            If pQry.Execute Then
                Return True
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restamps the "Fac" detail line of the session found by Verificar_Cajas_Cerradas with the
    ''' branch's current highest invoice id, replacing the value recorded at opening. If the session
    ''' opened at invoice 42 and invoices up to 99 were issued during it, the line goes from 42 to
    ''' 99. The literals "SUC" and "Fac" must match the ones InsertDetalle writes.
    ''' </summary>
    Private Function CerrarDetalleFac() As Boolean
        Try
            Dim pQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion_Detalle"
            pQry.SetValue("Detalle_Documento_Id", New AccesoDatos.TValue(GetMaxFactura()))

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("Detalle_Tipo_Entidad"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("SUC"))
            pQry.Where(New AccesoDatos.TField("Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))
            pQry.Where(New AccesoDatos.TField("Detalle_Tipo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("Fac"))

            If pQry.Execute Then
                Return True
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the opening receipt number with the current highest receipt id. The rows are
    ''' matched by branch, session, entity "SUC" and type "Rec". The literals must match the ones written by
    ''' InsertDetalle.
    ''' </summary>
    Private Function CerrarDetalleRec() As Boolean
        Try
            Dim pQry As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            pQry.Table = "Sucursal_Operacion_Detalle"
            pQry.SetValue("Detalle_Documento_Id", New AccesoDatos.TValue(GetMaxRecibo()))

            pQry.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQry.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_id))
            pQry.Where(New AccesoDatos.TField("Detalle_Tipo_Entidad"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("SUC"))
            pQry.Where(New AccesoDatos.TField("Operacion_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Operacion_id))
            pQry.Where(New AccesoDatos.TField("Detalle_Tipo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("Rec"))

            If pQry.Execute Then
                Return True
            Else
                _MsgError = pQry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
