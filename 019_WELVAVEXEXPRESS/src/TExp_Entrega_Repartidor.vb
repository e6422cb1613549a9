' Keeps delivery batches for a courier in table Exp_Entrega_Repartidor. The batch record is held
' in _Cols, which the caller fills before writing or searching and which Record_Load refills after
' a search. Modify changes a batch's state and update date. ObtenerOrdenPendiente loads a
' courier's batch that has state "RU". Insertar_Entrega writes a header row and its detail rows in
' one transaction. In that path GetNext_Identity sets the header's consecutive, and the detail
' insert then reads it back from _Cols. Failures are mostly reported by returning False with
' _MsgError set, not by throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TExp_Entrega_Repartidor
    Inherits TManagerTable
    ''' <summary>
    ''' Shared record buffer: it holds the filter values for searches, the values for writes, and
    ''' the row loaded by Record_Load.
    ''' </summary>
    Private _Cols As TRegExp_Entrega_Repartidor

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExp_Entrega_Repartidor
    End Sub

    ''' <summary>
    ''' Replacing this object changes which instance later Modify, search and insert calls read and
    ''' write.
    ''' </summary>
    Public Property Col() As TRegExp_Entrega_Repartidor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegExp_Entrega_Repartidor)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only Entrega_Estado and Entrega_Fec_Actualizacion are written, and only on the row
            ' whose Entrega_Consecutivo equals _Cols.Entrega_Consecutivo, so the caller must set
            ' that key first.
            Dim _updt As New TUpdate(_Transaccion.Conexion)
            _updt.Table = "Exp_Entrega_Repartidor"
            _updt.SetValue("Entrega_Estado", New TValue(_Cols.Entrega_Estado))
            _updt.SetValue("Entrega_Fec_Actualizacion", New TValue(_Cols.Entrega_Fec_Actualizacion))
            _updt.Where(New TField("Entrega_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Entrega_Consecutivo))
            If _updt.Execute() Then
                Return True
            Else
                Save_Msg(Me, _updt.MSG_Error, "Modify")
                _MsgError = _updt.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ObtenerOrdenPendiente() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Entrega_Consecutivo"))
            _Query.Selected(New TField("A", "Emp_id"))
            _Query.Selected(New TField("A", "CC_Id"))
            _Query.Selected(New TField("A", "Suc_id"))
            _Query.Selected(New TField("A", "Repartidor_Id"))
            _Query.Selected(New TField("A", "Entrega_Estado"))
            _Query.Selected(New TField("A", "Entrega_Monto"))
            _Query.Selected(New TField("A", "Entrega_Fec_Actualizacion"))

            _Query.From(New TFrom("Exp_Entrega_Repartidor", "A", True))

            ' All four conditions are applied together: company, courier, cost center and the
            ' fixed state "RU"; Suc_id is returned but not filtered on.
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Query.Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_Id))
            _Query.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _Query.Where(New TField("A", "Entrega_Estado"), OperadoresFiltros.Igual, New TValue("RU"))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads only row 0 of _Data.Tables(0), so when several batches
                    ' match, _Cols receives the first one returned.
                    Clear()
                    _Data.Tables.Add(_Query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' After a miss, _Cols is reinitialized, so the filter values the caller placed
                    ' in Col should not be relied on afterwards.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function Insertar_Entrega(pDetalle As List(Of TRegExp_Entrega_Repartidor_Detalle)) As Boolean
        Try
            ' The transaction starts before the header insert, so the GetNext_Identity read and
            ' all inserts run on _Transaccion.Conexion. The helpers return False rather than
            ' throwing, and the Throw lines turn that into an exception carrying _MsgError so the
            ' catch rolls back everything. For example, if the third detail fails, the header and
            ' the first two details are undone.
            _Transaccion.BeginTransaction()

            If Not (Insertar_Entrega_Repartidor()) Then
                Throw New Exception(_MsgError)
            End If

            If Not (Insertar_Entrega_Repartidor_Detalle(pDetalle)) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rollback runs after the message is recorded, and the method then reports False
            ' instead of rethrowing.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Next batch number is the current maximum plus one, read on the transaction's connection. For
    ''' example, a highest value of 41 gives 42. An empty table gives 1; a query that fails to
    ''' open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Entrega_Consecutivo"), "Maximo"))
        _Query.From(New TFrom("Exp_Entrega_Repartidor", "A", True))

        If _Query.Open Then
            ' MAX over an empty table comes back as DBNull, which is why the first batch gets 1.
            If IsDBNull(_Query.Data.Rows(0)("Maximo")) Then Return 1
            ' The returned value is late-bound Object arithmetic, converted to Long on return.
            Return _Query.Data.Rows(0)("Maximo") + 1
        End If
        ' Reached only when the query fails to open.
        Throw New Exception(_Query.MSG_Error)
    End Function
    Protected Overrides Sub Record_Load()
        ' Every column name read here must be in the select list of ObtenerOrdenPendiente, or
        ' .Item throws when the row is loaded.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Repartidor_Id = .Item("Repartidor_Id")
            _Cols.Entrega_Consecutivo = .Item("Entrega_Consecutivo")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Entrega_Estado = .Item("Entrega_Estado")
            _Cols.Entrega_Monto = .Item("Entrega_Monto")
            _Cols.Entrega_Fec_Actualizacion = .Item("Entrega_Fec_Actualizacion")
        End With
    End Sub

    Private Function Insertar_Entrega_Repartidor() As Boolean
        Try
            Dim _updt As New TInsert(_Transaccion.Conexion)

            ' The consecutive is always overwritten here, even if the caller set one. Because it
            ' is stored in _Cols, the detail insert and the caller both see the new number.
            _Cols.Entrega_Consecutivo = GetNext_Identity()

            _updt.Table = "Exp_Entrega_Repartidor"
            _updt.Into("Entrega_Consecutivo", New TValue(_Cols.Entrega_Consecutivo))
            _updt.Into("Emp_Id", New TValue(_Cols.Emp_id))
            _updt.Into("CC_id", New TValue(_Cols.CC_Id))
            _updt.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _updt.Into("Repartidor_Id", New TValue(_Cols.Repartidor_Id))
            _updt.Into("Entrega_Estado", New TValue(_Cols.Entrega_Estado))
            _updt.Into("Entrega_Monto", New TValue(_Cols.Entrega_Monto))
            _updt.Into("Entrega_Fec_actualizacion", New TValue(_Cols.Entrega_Fec_Actualizacion))
            If _updt.Execute() Then
                Return True
            Else
                Save_Msg(Me, _updt.MSG_Error, "Insertar_Entrega_Repartidor")
                _MsgError = _updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Insertar_Entrega_Repartidor_Detalle(pDetalle As List(Of TRegExp_Entrega_Repartidor_Detalle)) As Boolean
        Try
            ' One TInsert is reused for every detail. It is cleared after each successful Execute,
            ' before the next row's columns are set.
            Dim _updt As New TInsert(_Transaccion.Conexion)
            ' Detail lines are numbered from 1 in list order: a three-item list gives 1, 2 and 3
            ' under the same Entrega_Consecutivo.
            Dim Item As Integer = 1

            ' An empty list inserts nothing and returns True, so Insertar_Entrega then commits a
            ' header with no detail rows.
            For Each det As TRegExp_Entrega_Repartidor_Detalle In pDetalle
                _updt.Table = "Exp_Entrega_Repartidor_Detalle"
                _updt.Into("Entrega_Consecutivo", New TValue(_Cols.Entrega_Consecutivo))
                _updt.Into("Entrega_Consecutivo_Detalle", New TValue(Item))
                _updt.Into("Suc_Id_eCommerce", New TValue(det.Suc_Id_eCommerce))
                _updt.Into("Eco_Venta_Id", New TValue(det.Eco_Venta_Id))
                _updt.Into("Orden_Id", New TValue(det.Orden_Id))
                _updt.Into("Entrega_Nombre", New TValue(det.Entrega_Nombre))
                _updt.Into("Entrega_Direccion", New TValue(det.Entrega_Direccion))
                _updt.Into("Entrega_Localidad", New TValue(det.Entrega_Localidad))
                _updt.Into("Entrega_Telefono", New TValue(det.Entrega_Telefono))
                _updt.Into("Entrega_Observaciones", New TValue(det.Entrega_Observaciones))
                _updt.Into("Entrega_Latitud", New TValue(det.Entrega_Latitud))
                _updt.Into("Entrega_Longitud", New TValue(det.Entrega_Longitud))
                _updt.Into("Entrega_Posicion_Cola", New TValue(det.Entrega_Posicion_Cola))
                _updt.Into("Entrega_Estatus", New TValue(det.Entrega_Estatus))
                _updt.Into("Entrega_Total_Distancia", New TValue(det.Entrega_Total_Distancia))
                _updt.Into("Entrega_Total_Duracion", New TValue(det.Entrega_Total_Duracion))
                _updt.Into("Entrega_Peso_Total", New TValue(det.Entrega_Peso_Total))
                _updt.Into("Entrega_Cubicaje_Total", New TValue(det.Entrega_Cubicaje_Total))
                _updt.Into("Entrega_Tipo_Vehiculo", New TValue(det.Entrega_Tipo_Vehiculo))
                _updt.Into("Entrega_Fecha_Ingreso", New TValue(det.Entrega_Fecha_Ingreso))
                If _updt.Execute() Then
                    _updt.Clear()
                Else
                    Save_Msg(Me, _updt.MSG_Error, "Insertar_Entrega_Repartidor_Detalle")
                    _MsgError = _updt.MSG_Error
                    ' Returning on the first failure skips the remaining items; rows already
                    ' inserted are removed only by the caller's rollback.
                    Return False
                End If
                Item += 1
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
