' Keeps the rows of Factura_Observacion_Grupo, one observation group per company, in step with an
' in-memory record, building each insert, update, delete and select with the query builder classes
' on the shared transaction connection. Every method takes its keys from the _Cols record, so
' Col.Emp_Id and Col.GrupoObs_Id must be set before Modify, ListKey or Remove. Insert assigns the
' id itself. ListKey fills the inherited _Data set and copies its first row into _Cols through
' Record_Load. List only fills _Data, and Lista returns new record objects instead. Failures are
' logged with Save_Msg and left in _MsgError, and the caller gets False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TObservacionGrupo
    Inherits TManagerTable
    ''' <summary>
    ''' The current row; keys for every command are read from it, and ListKey and Record_Load
    ''' overwrite its fields.
    ''' </summary>
    Private _Cols As New TRegObservacionGrupo
    Public Property Col() As TRegObservacionGrupo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegObservacionGrupo)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Every method here builds its commands on _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Overrides Function Insert() As Boolean
        Try
            Dim _SQL As New TInsert(_Transaccion.Conexion)
            ' The computed id is written into _Cols before the insert, so after success
            ' Col.GrupoObs_Id holds the new key. If GetNext_Identity throws, the Catch below logs
            ' the error and returns False.
            _Cols.GrupoObs_Id = GetNext_Identity()
            _SQL.Table = "Factura_Observacion_Grupo"
            _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _SQL.Into("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
            _SQL.Into("GrupoObs_Nombre", New TValue(_Cols.Nombre))
            _SQL.Into("GrupoObs_Preventa", New TValue(_Cols.Preventa))
            _SQL.Into("GrupoObs_Tipo", New TValue(_Cols.Tipo))
            ' The update stamp comes from the local clock via Now; _Cols.Fec_Actualizacion is
            ' ignored on write.
            _SQL.Into("GrupoObs_Fec_Actualizacion", New TValue(Now))
            If _SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Insert")
                _MsgError = _SQL.MSG_Error : Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert") : _MsgError = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id and GrupoObs_Id are used only as filter keys and are never changed. The result
    ''' depends only on Execute, so any check that a row matched is left to TUpdate.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _SQL As New TUpdate(_Transaccion.Conexion)
            _SQL.Table = "Factura_Observacion_Grupo"
            _SQL.SetValue("GrupoObs_Nombre", New TValue(_Cols.Nombre))
            _SQL.SetValue("GrupoObs_Preventa", New TValue(_Cols.Preventa))
            _SQL.SetValue("GrupoObs_Tipo", New TValue(_Cols.Tipo))
            _SQL.SetValue("GrupoObs_Fec_Actualizacion", New TValue(Now))
            _SQL.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(_Cols.Emp_Id))
            _SQL.Where(new TField("GrupoObs_Id"), OperadoresFiltros.Igual, new TValue(_Cols.GrupoObs_Id))
            If _SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "Update")
                _MsgError = _SQL.MSG_Error : Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update") : _MsgError = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: association check, removal of the group's items, reload of
    ''' the row, delete, then a deletion log entry. _MsgError is cleared first so the else branch
    ''' can tell whether Esta_Grupo_Asociado left a query error.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _MsgError = ""
            ' Esta_Grupo_Asociado also returns True when its query fails, so an unknown state
            ' blocks the deletion.
            If Not Esta_Grupo_Asociado() Then
                Dim _BorraItem As New TObservacionXGrupos(_Transaccion.Conexion)
                _BorraItem.Col.Emp_Id = _Cols.Emp_Id
                _BorraItem.Col.GrupoObs_Id = _Cols.GrupoObs_Id
                ' The items go before the parent row. If their removal fails, False is returned
                ' with _MsgError still empty, because the item manager's own error is not copied
                ' here.
                If Not _BorraItem.Remove_Grupo Then
                    Return False
                End If
                ' Reloading the row refreshes _Cols from the database, including Consecutivo for
                ' the log entry. If the row is gone, the association message is reported.
                If ListKey() Then
                    Dim _SQL As New TDelete(_Transaccion.Conexion)
                    _SQL.Table = "Factura_Observacion_Grupo"
                    _SQL.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(_Cols.Emp_Id))
                    _SQL.Where(new TField("GrupoObs_Id"), OperadoresFiltros.Igual, new TValue(_Cols.GrupoObs_Id))
                    If _SQL.Execute Then
                        ' After a successful delete, the table name and the row's Consecutivo are
                        ' recorded through TBitTablaBorrar. A failure there throws, so the Catch
                        ' returns False with that message.
                        Dim _Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                        _Bit.Col.Tabla_Nombre = "Factura_Observacion_Grupo"
                        _Bit.Col.Consecutivo = _Cols.Consecutivo
                        If Not _Bit.Insert() Then
                            Throw New Exception(_Bit.MSG_Error)
                        End If
                    Else
                        Throw New Exception(_SQL.MSG_Error)
                    End If
                Else
                    _MsgError = "El grupo de observación se encuentra asociado a uno o más clientes."
                    Return False
                End If
            Else
                ' A query error kept from Esta_Grupo_Asociado takes priority over the generic
                ' association message.
                If _MsgError = "" Then
                    _MsgError = "El grupo de observación se encuentra asociado a uno o más clientes."
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove") : _MsgError = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row matching Emp_Id and GrupoObs_Id. When nothing matches it sets _Eof,
    ''' stores "No hay datos", resets _Cols and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(new TField("A", "Emp_Id"))
            _SQL.Selected(new TField("A", "GrupoObs_Id"))
            _SQL.Selected(new TField("A", "GrupoObs_Nombre"))
            _SQL.Selected(new TField("A", "GrupoObs_Preventa"))
            _SQL.Selected(new TField("A", "GrupoObs_Tipo"))
            _SQL.Selected(new TField("A", "GrupoObs_Fec_Actualizacion"))
            _SQL.Selected(new TField("A", "Consecutivo"))
            _SQL.From(new TFrom("Factura_Observacion_Grupo", "A", True))
            _SQL.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(_Cols.Emp_Id))
            _SQL.Where(new TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, new TValue(_Cols.GrupoObs_Id))
            If _SQL.Open Then
                If _SQL.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes this query's table _Data.Tables(0), which is the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_SQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True : _MsgError = "No hay datos" : _Cols.Initialize() : Return False
                End If
            Else
                Save_Msg(Me, _SQL.MSG_Error, "ListKey")
                _MsgError = _SQL.MSG_Error : Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey") : _MsgError = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' The result is always limited to Param.Empresa. TipoFiltro Nombre adds a Parecido match on
    ''' the name, Codigo adds an exact id match, and any other value lists the whole company.
    ''' Columns are aliased (Id, Nombre, Preventa, Tipo), so this table does not fit Record_Load,
    ''' and _Cols is reset instead. An empty result still returns True, with _Eof set.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(new TField("A", "GrupoObs_Id", "Id"))
            _SQL.Selected(new TField("A", "GrupoObs_Nombre", "Nombre"))
            _SQL.Selected(new TField("A", "GrupoObs_Preventa", "Preventa"))
            _SQL.Selected(new TField("A", "GrupoObs_Tipo", "Tipo"))
            _SQL.From(new TFrom("Factura_Observacion_Grupo", "A", True))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(new TField("A", "GrupoObs_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                _SQL.Where(new TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, new TValue(Param.Id))
            End If
            If _SQL.Open Then
                _Eof = _SQL.RowCount <= 0
                Clear()
                _Data.Tables.Add(_SQL.Data)
                _MsgError = "" : _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _SQL.MSG_Error, "List")
                _MsgError = _SQL.MSG_Error : Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List") : _MsgError = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters like List, with an extra Estado option that matches GrupoObs_Tipo. It leaves _Data,
    ''' _Eof and _Cols untouched. Emp_Id is not set on the returned records. On failure it returns
    ''' Nothing rather than an empty list, and it logs ex.Source instead of a method name.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegObservacionGrupo)
        Try
            Dim result As New List(Of TRegObservacionGrupo)
            Dim _SQL As New TQuery(_Transaccion.Conexion)
            _SQL.Selected(New TField("A", "GrupoObs_Id", "Id"))
            _SQL.Selected(New TField("A", "GrupoObs_Nombre", "Nombre"))
            _SQL.Selected(New TField("A", "GrupoObs_Preventa", "Preventa"))
            _SQL.Selected(New TField("A", "GrupoObs_Tipo", "Tipo"))
            _SQL.From(New TFrom("Factura_Observacion_Grupo", "A", True))
            _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _SQL.Where(New TField("A", "GrupoObs_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                _SQL.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Estado Then
                _SQL.Where(New TField("A", "GrupoObs_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If
            If _SQL.Open Then
                ' Each row is mapped through its alias names into a new record, keeping the
                ' query's row order.
                result = (From A In _SQL.Data.Rows
                          Select New TRegObservacionGrupo With {
                              .GrupoObs_Id = A("Id"),
                              .Nombre = A("Nombre"),
                              .Preventa = A("Preventa"),
                              .Tipo = A("Tipo")
                          }).ToList()
            Else
                Throw New Exception(_SQL.MSG_Error)
            End If
            Return result
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, by the unaliased column names that ListKey
    ''' selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.GrupoObs_Id = .Item("GrupoObs_Id")
            _Cols.Nombre = .Item("GrupoObs_Nombre")
            _Cols.Preventa = .Item("GrupoObs_Preventa")
            _Cols.Tipo = .Item("GrupoObs_Tipo")
            _Cols.Fec_Actualizacion = .Item("GrupoObs_Fec_Actualizacion")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub

    ''' <summary>
    ''' Gives MAX(GrupoObs_Id) + 1 within the current company. A company with no groups starts at 1;
    ''' a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _SQL As New TQuery(_Transaccion.Conexion)
        _SQL.Selected(New TMax(New TField("A", "GrupoObs_Id"), "Maximo"))
        _SQL.From(New TFrom("Factura_Observacion_Grupo", "A", True))
        _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _SQL.Open Then
            ' MAX over zero rows still yields one row holding NULL, which is why DBNull means no
            ' groups yet. Otherwise existing ids 1, 2 and 5 give 6; gaps are never reused.
            If IsDBNull(_SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(_SQL.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' True means at least one Cliente_Tipo_Observacion row for this company references the group.
    ''' A failed query or an exception also returns True, with _MsgError set, so callers treat an
    ''' unknown state as associated.
    ''' </summary>
    Public Function Esta_Grupo_Asociado() As Boolean
        Try
            Dim _Select As New TQuery(_Transaccion.Conexion)
            _Select.Selected(new TField("A", "GrupoObs_Id", "GrupoObsId"))
            _Select.From(New TFrom("Cliente_Tipo_Observacion", "A", True))
            _Select.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(_Cols.Emp_Id))
            _Select.Where(new TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, new TValue(_Cols.GrupoObs_Id))
            If _Select.Open Then
                If _Select.RowCount > 0 Then Return True Else Return False
            Else
                Save_Msg(Me, _Select.MSG_Error, "Esta_Grupo_Asociado")
                _MsgError = _Select.MSG_Error : Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message : Return True
        End Try
    End Function
End Class
