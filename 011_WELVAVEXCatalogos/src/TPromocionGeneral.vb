Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TPromocionGeneral
    Inherits TManagerTable

    ''' <summary>
    ''' Current promotion record. Its Emp_Id and Promocion_Id are the key for Insert, Modify,
    ''' Remove, ListKey and the timestamp updates. Guardar_Sucursal_Promocion overwrites both from
    ''' the table it is given, and List, ObtenerNiveles and an empty ListKey reset it through
    ''' Initialize, so set the key again after calling those.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegPromocionGeneral
    ''' <summary>
    ''' Held as a field so that Remove can set Concepto, add one entry per delete statement and then
    ''' write them all with Guardar inside the same transaction.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    ''' <summary>
    ''' All queries in this class run on _Transaccion.Conexion, so they share whatever transaction
    ''' Modify, Remove or SalvarLocalizacionGeneral has begun on it.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' The setter replaces the record object rather than copying into it, so a reference a caller
    ''' took earlier no longer sees what ListKey or Record_Load load afterwards.
    ''' </summary>
    Property Col() As WELVAVEX.AccesoTablas.TRegPromocionGeneral
        Get
            Col = _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegPromocionGeneral)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes only the header row; links to branches are added later through
    ''' SalvarLocalizacionGeneral or Insertar_Lista_Sucursal. No transaction is begun here. An
    ''' exception thrown by GetNext_Identity lands in the catch, and the method then returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim lrslt As Boolean

        Try

            Dim lQuery As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ' GetNext_Identity numbers ids per company from _Cols.Emp_Id, so Emp_Id must be set
            ' before Insert is called. The new id is stored in _Cols so the caller can read it
            ' after a successful insert. It stays there even when the insert fails.
            _Cols.Promocion_Id = GetNext_Identity()

            lQuery.Table = "Promocion_Diaria"

            lQuery.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            lQuery.Into("Promocion_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))
            lQuery.Into("Promocion_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            lQuery.Into("Promocion_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols.Precio))
            lQuery.Into("Promocion_Fecha_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicio))
            lQuery.Into("Promocion_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            lQuery.Into("Promocion_Hora_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Hora_Inicio))
            lQuery.Into("Promocion_Hora_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Hora_Final))
            lQuery.Into("Promocion_Dia1", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia1))
            lQuery.Into("Promocion_Dia2", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia2))
            lQuery.Into("Promocion_Dia3", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia3))
            lQuery.Into("Promocion_Dia4", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia4))
            lQuery.Into("Promocion_Dia5", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia5))
            lQuery.Into("Promocion_Dia6", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia6))
            lQuery.Into("Promocion_Dia7", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia7))
            ' The update timestamp comes from the client clock (Now).
            lQuery.Into("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If lQuery.Execute Then
                Return True
            Else
                ' A failed Execute is logged under the name "Insert" and its message is kept in
                ' _MsgError for the caller.
                Save_Msg(Me, lQuery.MSG_Error, "Insert")
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

        Return lrslt
    End Function

    ''' <summary>
    ''' Updates the header fields and refreshes the timestamp on every link row of the promotion as
    ''' one unit of work. Either both succeed and are committed, or both are rolled back.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim lrslt As Boolean

        Try

            _Transaccion.BeginTransaction()

            ' One timestamp is taken once and passed to both helpers, so the header row and all of
            ' its link rows end with an identical Promocion_Fec_Actualizacion.
            Dim lfecha_act As Date = Now

            'Actualiza promocion
            If Not Modificar_Promocion(lfecha_act) Then
                ' The helpers return False with _MsgError set instead of throwing. Rethrowing that
                ' message sends control to the catch, which rolls back the transaction.
                Throw New Exception(_MsgError)
            End If

            'Actualiza promocion sucursal
            If Not Modificar_Sucursales_Promocion(lfecha_act) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            ' Rolling back here also undoes a header update that already succeeded when the later
            ' link-row update fails.
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try

        Return lrslt
    End Function

    ''' <summary>
    ''' Deletes a promotion and all of its branch links for the key in _Cols. It first copies their
    ''' Consecutivo values into TBitTablaBorrar, then deletes the link rows and then the header, all
    ''' in one transaction.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            _Transaccion.BeginTransaction()

            ' The audit entry is labelled with the runtime class name, which is TPromocionGeneral
            ' unless a subclass calls this.
            _Bitacora.Concepto = Me.GetType().Name

            'Guardar los datos a borrar en la bitacora
            If Not GuardarBitacoraBorrar() Then
                Throw New Exception(_MsgError)
            End If

            ' GuardarBitacoraBorrar has to run before this delete because it reads the Consecutivo
            ' of the rows about to disappear. The link rows are removed before the header so no
            ' links remain for a missing promotion.
            Dim lQuery As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            lQuery.Table = "Promocion_Diaria_Sucursal"
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Promocion_Id))

            If Not lQuery.Execute Then
                Throw New Exception(lQuery.MSG_Error)
            End If

            ' The SQL text of the delete just executed is recorded for the audit log along with
            ' the company id. The other arguments are passed as zeros and an empty string.
            _Bitacora.Add("Promocion_Diaria_Sucursal", lQuery.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' Clear resets the same TDelete, so the table and the two WHERE conditions from the
            ' first delete are not carried into the second one.
            lQuery.Clear()

            lQuery.Table = "Promocion_Diaria"
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Promocion_Id))

            If Not lQuery.Execute Then
                Throw New Exception(lQuery.MSG_Error)
            End If

            ' A second audit entry for the header delete; both entries are written together by
            ' Guardar below.
            _Bitacora.Add("Promocion_Diaria", lQuery.SQL, _Cols.Emp_Id, 0, 0, 0, "")

            ' The audit log is saved before the deletes are committed, so a failed delete never
            ' leaves a log entry, and if saving the log fails the catch rolls back the deletes.
            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If

            ' Commit happens only after both deletes and the audit write have succeeded.
            _Transaccion.Commit()


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one promotion by the Emp_Id and Promocion_Id already in _Cols, puts the result into
    ''' _Data and copies it into _Cols through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        'Lista un registro de la tabla
        Dim lQuery As New TQuery(_Transaccion.Conexion)

        Try

            lQuery.Selected(New TField("A", "Emp_Id"))
            lQuery.Selected(New TField("A", "Promocion_Id"))
            lQuery.Selected(New TField("A", "Promocion_Nombre"))
            lQuery.Selected(New TField("A", "Promocion_Precio"))
            lQuery.Selected(New TField("A", "Promocion_Fecha_Inicio"))
            lQuery.Selected(New TField("A", "Promocion_Fecha_Final"))
            lQuery.Selected(New TField("A", "Promocion_Hora_Inicio"))
            lQuery.Selected(New TField("A", "Promocion_Hora_Final"))
            lQuery.Selected(New TField("A", "Promocion_Dia1"))
            lQuery.Selected(New TField("A", "Promocion_Dia2"))
            lQuery.Selected(New TField("A", "Promocion_Dia3"))
            lQuery.Selected(New TField("A", "Promocion_Dia4"))
            lQuery.Selected(New TField("A", "Promocion_Dia5"))
            lQuery.Selected(New TField("A", "Promocion_Dia6"))
            lQuery.Selected(New TField("A", "Promocion_Dia7"))


            lQuery.From(New TFrom("Promocion_Diaria", "A", True))

            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Promocion_Id))

            If lQuery.Open Then
                ' Clear empties _Data before the result is added, so Record_Load finds this row as
                ' row 0 of Tables(0).
                If lQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(lQuery.Data)
                    Record_Load()
                    Return True
                Else
                    ' When nothing is found, _Cols is reset, which also wipes the key the caller
                    ' had set, and False is returned with _MsgError set to "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, lQuery.MSG_Error, "ListKey")
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with a list of the company's promotions (Id, Nombre, and start and end dates
    ''' turned into ddMMYYYY text), ordered by name. TipoFiltro picks a name filter using Parecido
    ''' or an exact Id filter; any other value lists every promotion of the company.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try

            Dim lQuery As New TQuery(_Transaccion.Conexion)

            lQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            lQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            lQuery.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Inicio"), FormatoFechas.ddMMYYYY, "Inicia"))
            lQuery.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Final"), FormatoFechas.ddMMYYYY, "Finaliza"))

            lQuery.From(New TFrom("Promocion_Diaria", "A", True))
            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                lQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then
                lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))

            End If

            lQuery.OrdenBy(New TField("A", "Promocion_Nombre"), TipoOrden.Ascendente)

            If lQuery.Open Then
                ' An empty result still returns True. Callers tell it apart through _Eof: a
                ' RowCount of 0 gives _Eof = True.
                _Eof = If(lQuery.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                ' _Cols is reset so that a record loaded earlier is not taken for a row of this
                ' list.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List")
                _MsgError = lQuery.MSG_Error
                Return False

            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Regresa una coleccion de todas las promociones existentes por empresa
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegPromocionGeneral)
        ' Same filter and order as List, but the dates keep their raw database values so they can
        ' be assigned to the record's Fecha fields, and _Data is left untouched. Only
        ' Promocion_Id, Nombre, Fecha_Inicio and Fecha_Final are filled; the other fields of each
        ' record keep their defaults.
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            Dim lLista As New List(Of TRegPromocionGeneral)

            lQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            lQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            lQuery.Selected(New TField("A", "Promocion_Fecha_Inicio", "Inicia"))
            lQuery.Selected(New TField("A", "Promocion_Fecha_Final", "Finaliza"))

            lQuery.From(New TFrom("Promocion_Diaria", "A", True))
            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                lQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then
                lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))

            End If

            lQuery.OrdenBy(New TField("A", "Promocion_Nombre"), TipoOrden.Ascendente)

            If lQuery.Open Then

                ' Each result row becomes one new TRegPromocionGeneral. The column names used here
                ' are the aliases given in the Selected calls above.
                lLista = (From fila As Object In lQuery.Data.Rows
                         Select New TRegPromocionGeneral() With {
                             .Promocion_Id = fila("Id"),
                             .Nombre = fila("Nombre"),
                             .Fecha_Inicio = fila("Inicia"),
                             .Fecha_Final = fila("Finaliza")
                         }).ToList
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If

            Return lLista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' On failure the result is Nothing, not an empty list. An empty list means the query
            ' ran but matched no rows.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks Activo True for every branch listed by ObtenerNiveles that has a link row for
    ''' Param.Promocion. One query runs per branch. A failing branch query is logged and that
    ''' branch stays unmarked. The method returns True whenever the branch list loads and no
    ''' exception escapes, so callers should read _Eof and the table.
    ''' </summary>
    Public Function ObtenerLocalizacion(Param As ParamFilter) As Boolean
        Dim lFila As DataRow

        Try
            If ObtenerNiveles(Param) Then


                ' _Eof was set by ObtenerNiveles. With no branches the loop is skipped and the
                ' method returns True with an empty table.
                If Not _Eof Then
                    ' One TQuery object is reused for every branch. Clear at the top of each pass
                    ' drops the previous branch's conditions before the new ones are added.
                    Dim lQuery As New TQuery(_Transaccion.Conexion)

                    For Each lFila In _Data.Tables(0).Rows
                        Try
                            lQuery.Clear()

                            lQuery.Selected(New TField("A", "Emp_Id"))

                            lQuery.From(New TFrom("Promocion_Diaria_Sucursal", "A", True))
                            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
                            ' The column is read as "Suc_id" while ObtenerNiveles selects
                            ' "Suc_Id". DataRow lookup by name falls back to a case-insensitive
                            ' match, so both refer to the same column.
                            lQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(lFila.Item("Suc_id")))
                            lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Promocion))

                            If lQuery.Open Then
                                If lQuery.RowCount > 0 Then
                                    ' This write works because ObtenerNiveles cleared ReadOnly on
                                    ' the Activo column. Rows with no link keep the False they
                                    ' were loaded with.
                                    lFila.Item("Activo") = True
                                End If
                            Else

                                Save_Msg(Me, lQuery.MSG_Error, "ObtenerLocalizacion")

                            End If
                        Catch ex As Exception
                            ' This inner catch keeps the loop going, so one failing branch does
                            ' not stop the others. _MsgError is left holding the last such message
                            ' even though the method returns True.
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                        End Try

                    Next
                End If
            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' pDt must have at least one row and the columns Emp_Id, Promocion_Id, Suc_Id and Activo.
    ''' Every row is treated as belonging to the promotion named in its first row. All three steps
    ''' share one transaction and one timestamp.
    ''' </summary>
    Public Function SalvarLocalizacionGeneral(ByVal pDt As DataTable) As Boolean

        Try
            Dim pFechaActualizacion = Now

            _Transaccion.BeginTransaction()

            'Asignando o eliminando promocion de las sucursales
            If Not Guardar_Sucursal_Promocion(pDt, pFechaActualizacion) Then
                Throw New Exception(_MsgError)
            End If

            'Modificando la fecha de actualización de la promocion para que los puntos de venta se actualizen
            If Not Modificar_Fecha_Promocion(pFechaActualizacion) Then
                Throw New Exception(_MsgError)
            End If

            'Modificando la fecha de actualización del detalle de la promocion para que los puntos de venta de actualizent
            If Not Modificar_Sucursales_Promocion(pFechaActualizacion) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolls back inserted and deleted links as well as the timestamp updates when any of
            ' the three steps fails.
            _Transaccion.RollBack()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns True only when a link row exists for this promotion, branch and company. A query
    ''' that does not open, or an exception, is raised to the caller.
    ''' </summary>
    Private Function ListDetalle_Sucursal(pPromocion_Id As Long, pSuc_Id As Long, pEmp_Id As Long) As Boolean
        'Lista que tan o no hay un dato
        Try
            ' Four columns are selected, but only whether RowCount is above zero decides the
            ' result.
            Dim lQuery As New TQuery(_Transaccion.Conexion)

            lQuery.Selected(New TField("A", "Promocion_Id"))
            lQuery.Selected(New TField("A", "Suc_Id"))
            lQuery.Selected(New TField("A", "Consecutivo"))
            lQuery.Selected(New TField("A", "Promocion_Fec_Actualizacion"))

            lQuery.From(New TFrom("Promocion_Diaria_Sucursal", "A", True))
            lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(pPromocion_Id))
            lQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(pSuc_Id))
            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmp_Id))

            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If
        Catch ex As Exception
            ' Rethrows unchanged; Insertar_Lista_Sucursal catches it and returns False.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Brings each listed branch to its wanted state. Not linked and Activo inserts a link, linked
    ''' and not Activo deletes it, and the other two cases leave it alone. For example, an unlinked
    ''' branch with Activo False is skipped. No transaction is begun here, so an error partway
    ''' through leaves the earlier branches' changes in place unless the caller opened one. The
    ''' first error stops the loop and returns False with _MsgError.
    ''' </summary>
    Public Function Insertar_Lista_Sucursal(pListaSuc As List(Of TRegPromocionDiariaSucursal)) As Boolean
        Try
            For Each lRegTempSucursal As TRegPromocionDiariaSucursal In pListaSuc

                ' A query failure inside ListDetalle_Sucursal is thrown and ends up in this
                ' method's catch.
                If Not ListDetalle_Sucursal(lRegTempSucursal.Promocion_Id, lRegTempSucursal.Sucursal_Id, lRegTempSucursal.Emp_Id) Then
                    If lRegTempSucursal.Activo = True Then
                        If Not Insertar_Sucursal(lRegTempSucursal.Promocion_Id, lRegTempSucursal.Sucursal_Id, lRegTempSucursal.Emp_Id) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Else
                    If lRegTempSucursal.Activo = False Then
                        ' Removes the link through Eliminar_Unica_Sucursal, which, unlike
                        ' BorrarPromocionXSucursal, writes nothing to TBitTablaBorrar first.
                        If Not Eliminar_Unica_Sucursal(lRegTempSucursal.Promocion_Id, lRegTempSucursal.Sucursal_Id, lRegTempSucursal.Emp_Id) Then
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If

            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With an empty pDt, Rows(0) throws, and the method returns False with that message.
    ''' Exceptions from the insert and delete helpers are caught here as well, which turns them into
    ''' a False result for SalvarLocalizacionGeneral.
    ''' </summary>
    Private Function Guardar_Sucursal_Promocion(ByVal pDt As DataTable, pFecha_Act As Date) As Boolean

        Try

            Dim i As Integer = 0
            Dim lSucursal As Integer = 0
            Dim lActivo As Boolean = False

            'obtiene los ID's necesarios de la tabla Temporal
            _Cols.Emp_Id = pDt.Rows(0).Item("Emp_Id")
            _Cols.Promocion_Id = pDt.Rows(0).Item("Promocion_Id")

            For Each lFila As DataRow In pDt.Rows

                ' i advances together with the For Each, so pDt.Rows(i) is always the same row as
                ' lFila.
                lSucursal = pDt.Rows(i).Item("Suc_Id")
                lActivo = pDt.Rows(i).Item("Activo")
                i += 1

                If lActivo = True Then  'Insertar relación Promoción-Sucursal

                    ' The existence check keeps a branch that is already linked from getting a
                    ' second link row when it is saved as active again.
                    If Not EstaPromocionAsociadoSucursal(_Cols.Emp_Id, lSucursal, _Cols.Promocion_Id) Then
                        InsertarPromocionXSucursal(_Cols.Emp_Id, lSucursal, _Cols.Promocion_Id)
                    End If
                Else 'Borrar la relacion Promosión-Sucursal

                    'obtiene el Consecutivo del registro en la tabla Promocion_Diaria_sucursal
                    BorrarPromocionXSucursal(_Cols.Emp_Id, lSucursal, _Cols.Promocion_Id)

                End If
            Next

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable header column from _Cols plus the timestamp. Emp_Id and
    ''' Promocion_Id are used only in the WHERE clause and are never changed. Nothing is logged
    ''' here; on failure _MsgError is set and Modify logs it.
    ''' </summary>
    Private Function Modificar_Promocion(ByVal pFecha_Act As Date) As Boolean
        Dim lrslt As Boolean

        Try

            Dim lQuery As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            lQuery.Table = "Promocion_Diaria"

            lQuery.SetValue("Promocion_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            lQuery.SetValue("Promocion_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols.Precio))
            lQuery.SetValue("Promocion_Fecha_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicio))
            lQuery.SetValue("Promocion_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            lQuery.SetValue("Promocion_Hora_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Hora_Inicio))
            lQuery.SetValue("Promocion_Hora_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Hora_Final))
            lQuery.SetValue("Promocion_Dia1", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia1))
            lQuery.SetValue("Promocion_Dia2", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia2))
            lQuery.SetValue("Promocion_Dia3", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia3))
            lQuery.SetValue("Promocion_Dia4", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia4))
            lQuery.SetValue("Promocion_Dia5", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia5))
            lQuery.SetValue("Promocion_Dia6", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia6))
            lQuery.SetValue("Promocion_Dia7", New WELVAVEX.AccesoDatos.TValue(_Cols.Dia7))
            lQuery.SetValue("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))

            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

            If lQuery.Execute Then
                Return True
            Else
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

        Return lrslt
    End Function

    ''' <summary>
    ''' Touches only the header timestamp. SalvarLocalizacionGeneral uses it so that a change to
    ''' branch links also shows up as a newer Promocion_Fec_Actualizacion on the promotion.
    ''' </summary>
    Private Function Modificar_Fecha_Promocion(ByVal pFecha_Act As Date) As Boolean

        Try

            Dim lQuery As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            'Actualiza promocion
            lQuery.Table = "Promocion_Diaria"
            lQuery.SetValue("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))

            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

            If lQuery.Execute Then
                Return True
            Else
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' There is no Suc_Id condition, so every link row of the promotion in _Cols receives
    ''' pFecha_Act.
    ''' </summary>
    Private Function Modificar_Sucursales_Promocion(ByVal pFecha_Act As Date) As Boolean

        Try

            Dim lQuery As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            'Actualiza promocion sucursal
            lQuery.Table = "Promocion_Diaria_Sucursal"
            lQuery.SetValue("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(pFecha_Act))

            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

            If lQuery.Execute Then
                Return True
            Else
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns False when no link exists, and Guardar_Sucursal_Promocion then inserts. A query
    ''' that does not open, or an exception, is raised to the caller.
    ''' </summary>
    Private Function EstaPromocionAsociadoSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer) As Boolean

        Try

            ' Performs the same three-key existence check as ListDetalle_Sucursal, but takes
            ' Integer ids where that one takes Long.
            Dim lQuery As New TQuery(_Transaccion.Conexion)

            lQuery.Selected(New TField("A", "Promocion_Id"))

            lQuery.From(New TFrom("Promocion_Diaria_Sucursal", "A", True))
            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmpId))
            lQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(pSucId))
            lQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(pPromId))

            If lQuery.Open Then

                If lQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Throw New Exception(lQuery.MSG_Error)
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' There is no return value, so a failed insert sets _MsgError and is raised to the caller.
    ''' </summary>
    Private Sub InsertarPromocionXSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer)
        Dim lQuery As TInsert

        Try
            ' The timestamp set here from Now is replaced when SalvarLocalizacionGeneral later
            ' runs Modificar_Sucursales_Promocion.
            lQuery = New TInsert(_Transaccion.Conexion)

            lQuery.Table = "Promocion_Diaria_Sucursal"
            lQuery.Into("Emp_Id", New TValue(pEmpId))
            lQuery.Into("Promocion_Id", New TValue(pPromId))
            lQuery.Into("Suc_Id", New TValue(pSucId))
            lQuery.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If Not lQuery.Execute Then
                Throw New Exception(lQuery.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Each matching Consecutivo is logged to TBitTablaBorrar before the delete, because the
    ''' rows are gone afterwards. Failures set _MsgError and are raised to the caller.
    ''' </summary>
    Private Sub BorrarPromocionXSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer)
        Dim lTabla As TBitTablaBorrar
        Dim lQuery As TQuery
        Dim lDelete As TDelete

        Try
            lTabla = New TBitTablaBorrar(_Transaccion.Conexion)

            lQuery = New TQuery(_Transaccion.Conexion)

            lQuery.Selected(New TField("Consecutivo"))
            lQuery.From(New TFrom("Promocion_Diaria_Sucursal", "A", True))
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmpId))
            lQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(pPromId))
            lQuery.Where(New TField("Suc_Id"), OperadoresFiltros.IGUAL, New TValue(pSucId))

            If Not lQuery.Open Then
                Throw New Exception(lQuery.MSG_Error)
            End If

            'Llenando tabla de bitacoras borrar
            For Each lFila As DataRow In lQuery.Data.Rows
                ' One TBitTablaBorrar object is reused. Its Col is overwritten for each row before
                ' Insert, so each Consecutivo produces its own log row.
                lTabla.Col.Tabla_Nombre = "Promocion_Diaria_Sucursal"
                lTabla.Col.Consecutivo = lFila.Item("Consecutivo")
                If Not lTabla.Insert() Then
                    Throw New Exception(lTabla.MSG_Error)
                End If
            Next


            ' The delete uses the same three conditions as the select above, so the rows removed
            ' are the rows whose Consecutivo was just logged.
            lDelete = New TDelete(_Transaccion.Conexion)

            lDelete.Table = "Promocion_Diaria_Sucursal"
            lDelete.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmpId))
            lDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(pPromId))
            lDelete.Where(New TField("Suc_Id"), OperadoresFiltros.IGUAL, New TValue(pSucId))
            If Not lDelete.Execute() Then
                Throw New Exception(lDelete.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Builds one row per branch of the company by chaining Empresa, Nivel1, Nivel2, Nivel3 and
    ''' Sucursal through equality conditions in the WHERE clause, and keeps only branches whose
    ''' Suc_CEDI equals Param.EsCedi. There is no Try, so an exception from Open goes to the caller,
    ''' and ObtenerLocalizacion catches it.
    ''' </summary>
    Protected Function ObtenerNiveles(Param As ParamFilter) As Boolean

        Dim lQuery As New TQuery(_Transaccion.Conexion)

        lQuery.Selected(New TField("A", "Emp_Id"))
        lQuery.Selected(New TField("A", "Emp_Nombre"))
        lQuery.Selected(New TField("B", "Nivel1_Id"))
        lQuery.Selected(New TField("B", "Nivel1_Nombre"))
        lQuery.Selected(New TField("C", "Nivel2_Id"))
        lQuery.Selected(New TField("C", "Nivel2_Nombre"))
        lQuery.Selected(New TField("D", "Nivel3_Id"))
        lQuery.Selected(New TField("D", "Nivel3_Nombre"))
        lQuery.Selected(New TField("E", "Suc_Id"))
        lQuery.Selected(New TField("E", "Suc_Nombre"))
        ' A constant False column named Activo is added to each row. ObtenerLocalizacion and the
        ' callers of ObtenerNiveles fill it in afterwards.
        lQuery.Selected(New TValue(False, "Activo"))

        lQuery.From(New TFrom("Empresa", "A", True))
        lQuery.From(New TFrom("Nivel1", "B", True))
        lQuery.From(New TFrom("Nivel2", "C", True))
        lQuery.From(New TFrom("Nivel3", "D", True))
        lQuery.From(New TFrom("Sucursal", "E", True))

        lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
        lQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
        ' At each level, an id of 0 is excluded by these Diferente conditions, so rows carrying id
        ' 0 never appear in the branch tree.
        lQuery.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
        lQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
        lQuery.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.IGUAL, New TField("B", "Nivel1_Id"))
        lQuery.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
        lQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
        lQuery.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.IGUAL, New TField("C", "Nivel1_Id"))
        lQuery.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.IGUAL, New TField("C", "Nivel2_Id"))
        lQuery.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
        lQuery.Where(New TField("E", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("D", "Emp_Id"))
        lQuery.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
        lQuery.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.IGUAL, New TValue(Param.EsCedi))
        lQuery.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.IGUAL, New TField("D", "Nivel1_Id"))
        lQuery.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.IGUAL, New TField("D", "Nivel2_Id"))
        lQuery.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.IGUAL, New TField("D", "Nivel3_Id"))

        ' Sorted by company, then by each level's name, then by branch name, so branches come
        ' grouped under their levels.
        lQuery.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        lQuery.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        lQuery.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        lQuery.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        lQuery.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        If lQuery.Open Then
            _Eof = If(lQuery.RowCount > 0, False, True)
            Clear()
            _Data.Tables.Add(lQuery.Data)

            ' ReadOnly is cleared so that ObtenerLocalizacion and the UI can set Activo in the
            ' loaded rows.
            _Data.Tables(0).Columns("Activo").ReadOnly = False

            _MsgError = ""
            _Cols.Initialize()

            Return True
        Else
            Save_Msg(Me, lQuery.MSG_Error, "ObtenerNiveles")
            _MsgError = lQuery.MSG_Error
            Return False

        End If


    End Function

    ''' <summary>
    ''' Records the Consecutivo of every link row and of the header row of the promotion in _Cols
    ''' into TBitTablaBorrar, so Remove has a record of what it is about to delete. Any failing
    ''' query or insert throws, which makes the method return False, and Remove then rolls back.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean

        Try

            Dim lTabla As New TBitTablaBorrar(_Transaccion.Conexion)
            Dim lQuery As New TQuery(_Transaccion.Conexion)

            lQuery.Selected(New TField("Consecutivo"))
            lQuery.From(New TFrom("Promocion_Diaria_Sucursal", "A", True))
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Promocion_Id))

            If Not lQuery.Open Then
                Throw New Exception(lQuery.MSG_Error)
            End If

            For Each lFila As DataRow In lQuery.Data.Rows
                lTabla.Col.Tabla_Nombre = "Promocion_Diaria_Sucursal"
                lTabla.Col.Consecutivo = lFila.Item("Consecutivo")
                If Not lTabla.Insert() Then
                    Throw New Exception(lTabla.MSG_Error)
                End If
            Next

            ' The same TQuery is cleared and rebuilt for the header table, so the link-table
            ' selection and filters do not carry over.
            lQuery.Clear()

            lQuery.Selected(New TField("Consecutivo"))
            lQuery.From(New TFrom("Promocion_Diaria", "A", True))
            lQuery.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Promocion_Id))

            If Not lQuery.Open Then
                Throw New Exception(lQuery.MSG_Error)
            End If

            For Each lFila As DataRow In lQuery.Data.Rows
                lTabla.Col.Tabla_Nombre = "Promocion_Diaria"
                lTabla.Col.Consecutivo = lFila.Item("Consecutivo")
                If Not lTabla.Insert() Then
                    Throw New Exception(lTabla.MSG_Error)
                End If
            Next

            'Retorna true si se guardó con exito
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads row 0 of _Data.Tables(0), so at least one row has to be loaded first; ListKey checks
    ''' RowCount before calling it. A DBNull in any non-key column is replaced with an empty string.
    ''' IIf evaluates both branches, which does no harm here because reading a DBNull cell does not
    ''' throw. Emp_Id and Promocion_Id are copied without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim lFila As DataRow

        _Cols.Initialize()

        lFila = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = lFila.Item("Emp_Id")
        _Cols.Promocion_Id = lFila.Item("Promocion_Id")
        _Cols.Nombre = IIf(Not IsDBNull(lFila.Item("Promocion_Nombre")), lFila.Item("Promocion_Nombre"), "")
        _Cols.Precio = IIf(Not IsDBNull(lFila.Item("Promocion_Precio")), lFila.Item("Promocion_Precio"), "")
        _Cols.Fecha_Inicio = IIf(Not IsDBNull(lFila.Item("Promocion_Fecha_Inicio")), lFila.Item("Promocion_Fecha_Inicio"), "")
        _Cols.Fecha_Final = IIf(Not IsDBNull(lFila.Item("Promocion_Fecha_Final")), lFila.Item("Promocion_Fecha_Final"), "")
        _Cols.Hora_Inicio = IIf(Not IsDBNull(lFila.Item("Promocion_Hora_Inicio")), lFila.Item("Promocion_Hora_Inicio"), "")
        _Cols.Hora_Final = IIf(Not IsDBNull(lFila.Item("Promocion_Hora_Final")), lFila.Item("Promocion_Hora_Final"), "")
        _Cols.Dia1 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia1")), lFila.Item("Promocion_Dia1"), "")
        _Cols.Dia2 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia2")), lFila.Item("Promocion_Dia2"), "")
        _Cols.Dia3 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia3")), lFila.Item("Promocion_Dia3"), "")
        _Cols.Dia4 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia4")), lFila.Item("Promocion_Dia4"), "")
        _Cols.Dia5 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia5")), lFila.Item("Promocion_Dia5"), "")
        _Cols.Dia6 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia6")), lFila.Item("Promocion_Dia6"), "")
        _Cols.Dia7 = IIf(Not IsDBNull(lFila.Item("Promocion_Dia7")), lFila.Item("Promocion_Dia7"), "")

        lFila = Nothing

    End Sub

    ''' <summary>
    ''' Ids are numbered per company as the highest Promocion_Id + 1. Example: a company with
    ''' ids 1, 2 and 7 gets 8. A company with no promotions gets a NULL MAX and therefore 1. A
    ''' query that fails to open throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim lQuery As New TQuery(_Transaccion.Conexion)

        lQuery.Selected(New TMax(New TField("A", "Promocion_Id"), "Maximo"))

        lQuery.From(New TFrom("Promocion_Diaria", "A", True))
        lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))

        If lQuery.Open Then
            If IsDBNull(lQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The cell is read as Object, so the + 1 is resolved at run time on whatever
                ' numeric type the provider returned.
                Return lQuery.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(lQuery.MSG_Error)

        End If

    End Function

    ''' <summary>
    ''' Used by Insertar_Lista_Sucursal. The timestamp is passed as the raw expression Getdate(), so
    ''' the database server's clock supplies it rather than the client's Now that the other methods
    ''' use.
    ''' </summary>
    Private Function Insertar_Sucursal(pPromocion_Id As Long, pSucId As Long, pEmpresaId As Long) As Boolean
        Dim lrslt As Boolean

        Try

            Dim lQuery As New TInsert(_Transaccion.Conexion)

            lQuery.Table = "Promocion_Diaria_Sucursal"
            lQuery.Into("Promocion_Id", New TValue(pPromocion_Id))
            lQuery.Into("Suc_Id", New TValue(pSucId))
            lQuery.Into("Emp_Id", New TValue(pEmpresaId))
            lQuery.Into("Promocion_Fec_Actualizacion", New TField("Getdate()"))

            If Not lQuery.Execute Then
                Throw New Exception(lQuery.MSG_Error)
            Else
                Return True
            End If

        Catch ex As Exception
            ' Errors are turned into a False return with _MsgError set. The caller,
            ' Insertar_Lista_Sucursal, turns that back into an exception to stop its loop.
            _MsgError = ex.Message
            Return False
        End Try

        Return lrslt
    End Function

    ''' <summary>
    ''' Deletes the single link of one promotion, branch and company. Unlike
    ''' BorrarPromocionXSucursal, it writes nothing to TBitTablaBorrar before deleting.
    ''' </summary>
    Private Function Eliminar_Unica_Sucursal(pPromocion_Id As Long, pSuc_Id As Long, pEmpresaId As Long) As Boolean
        Dim lrslt As Boolean

        Try
            Dim lQuery As New TDelete(_Transaccion.Conexion)

            lQuery.Table = "Promocion_Diaria_Sucursal"
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Promocion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(pPromocion_Id))
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(pSuc_Id))
            lQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.IGUAL, New WELVAVEX.AccesoDatos.TValue(pEmpresaId))

            If Not lQuery.Execute Then
                Throw New Exception(lQuery.MSG_Error)
            Else
                Return True
            End If

        Catch ex As Exception
            ' As in Insertar_Sucursal, a failure is reported as False with _MsgError set, and
            ' Insertar_Lista_Sucursal rethrows it.
            _MsgError = ex.Message
            Return False
        End Try

        Return lrslt
    End Function

End Class
