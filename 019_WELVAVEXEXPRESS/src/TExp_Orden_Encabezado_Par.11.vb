' Answers picking questions about one order by querying its suborder headers, and for the audit
' check their detail lines, through the shared transaction connection. Every method builds a
' TQuery filtered by company, call center and order, sometimes also by branch, opens it, and
' decides from the row count. Each sets _Eof to True when nothing matches and to False, followed
' by Clear(), when rows exist. On a failed open or an exception the error goes to Save_Msg and
' _MsgError, and the method returns False or Nothing, which callers cannot tell apart from a
' negative answer without checking _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True when the order has no detail line still in picking status "PE" at the given
    ''' branch, so the answer is the inverse of finding rows. Because failures also return False, a
    ''' False result means either pending lines or an error.
    ''' </summary>
    Public Function Picking_Suborden_Esta_Auditada(ByVal ordenId As Integer, ByVal empresaId As Integer, ByVal callCenterId As Integer, ByVal sucursalId As Integer) As Boolean
        Picking_Suborden_Esta_Auditada = False
        Try

            ' Each detail row is tied to its suborder header on all four key columns, so details
            ' from another branch or call center with the same order number are excluded.
            Dim _LnkChild As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Detalle_Par", "D", True)
            _LnkChild.Where(New TField("SO", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            _LnkChild.Where(New TField("SO", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            _LnkChild.Where(New TField("SO", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            _LnkChild.Where(New TField("SO", "CC_ID"), OperadoresFiltros.Igual, New TField("D", "CC_ID"))

            Dim _Qry As New TQuery(_Transaccion.Conexion)
            ' Distinct over D.* only removes identical detail rows; the method looks only at
            ' whether any row exists, not at how many.
            _Qry.Distinct = True
            _Qry.Selected(New TField("D", "*"))
            _Qry.From(New TFrom("Exp_Suborden_Encabezado_Par", "SO", True))
            _Qry.From(_LnkChild)

            _Qry.Where(New TField("SO", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            _Qry.Where(New TField("SO", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            _Qry.Where(New TField("SO", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            _Qry.Where(New TField("SO", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
            'modificación 02/08/2018 - 18:37
            _Qry.Where(New TField("D", "Estatus_Picking"), OperadoresFiltros.Igual, New TValue("PE"))
            ' The row count here is the number of pending detail lines after the "PE" filter. For
            ' example, 3 detail lines still in "PE" give 3 rows and a result of False, while 0
            ' rows means every line has left "PE" and the result is True.
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Picking_Suborden_Esta_Auditada = False
                Else
                    _Eof = True
                    Picking_Suborden_Esta_Auditada = True
                End If
            Else
                ' An open failure returns False, the same value as the "still pending" case, so
                ' _MsgError is the only way to tell the two apart.
                Save_Msg(Me, _Qry.MSG_Error, "Picking_Suborden_Esta_Auditada")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Suborden_Esta_Auditada")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The parameters and the return value are untyped Objects, so callers must convert the
    ''' Suborden_Mov_Id result themselves and handle Nothing, which is returned on no data, on a
    ''' failed open and on an exception.
    ''' </summary>
    Public Function Picking_Obtener_Movimiento_Suborden(ByVal empresaId, ByVal callCenterId, ByVal ordenId, ByVal sucursalOrdenId)
        Picking_Obtener_Movimiento_Suborden = Nothing
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Suborden_Mov_Id"))
            _Qry.From(New TFrom("Exp_Suborden_Encabezado_Par", "A", True))
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            _Qry.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            _Qry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalOrdenId))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' If several suborder headers match, each pass overwrites the result, so the
                    ' value from the last row enumerated is returned. No ordering is applied to
                    ' the query.
                    For Each _Row As DataRow In _Qry.Data.Rows
                        Picking_Obtener_Movimiento_Suborden = _Row("Suborden_Mov_Id")
                    Next

                    _Eof = False
                    Clear()
                Else
                    _Eof = True
                    ' Unlike the Boolean checks, this method records "No hay datos" in _MsgError
                    ' when nothing matches, so an empty result also looks like an error to a
                    ' caller that checks _MsgError.
                    _MsgError = "No hay datos"
                    Picking_Obtener_Movimiento_Suborden = Nothing
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Picking_Obtener_Movimiento_Suborden")
                _MsgError = _Qry.MSG_Error
                Picking_Obtener_Movimiento_Suborden = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Obtener_Movimiento_Suborden")
            _MsgError = ex.Message
            Picking_Obtener_Movimiento_Suborden = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when at least one suborder header of the order at this branch has a Suborden_Mov_Id
    ''' other than 0. For example, headers with ids 0 and 57 give one matching row and return True,
    ''' while all zeros return False.
    ''' </summary>
    Public Function Picking_Suborden_Requiere_Traslado(ByVal empresaId As Integer, ByVal sucursalId As Integer, ByVal callCenterId As Integer, ByVal ordenId As Integer) As Boolean
        Picking_Suborden_Requiere_Traslado = False
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("SO", "*"))
            _Qry.From(New TFrom("exp_suborden_encabezado_par", "SO", True))
            _Qry.Where(New TField("SO", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            _Qry.Where(New TField("SO", "Suc_Id"), OperadoresFiltros.Igual, New TValue(sucursalId))
            _Qry.Where(New TField("SO", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            _Qry.Where(New TField("SO", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            _Qry.Where(New TField("SO", "Suborden_Mov_Id"), OperadoresFiltros.Diferente, New TValue(0))
            'modificación 26/07/2018 - 11:34
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Picking_Suborden_Requiere_Traslado = True
                Else
                    _Eof = True
                    Picking_Suborden_Requiere_Traslado = False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Picking_Orden_Requiere_Traslado")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Orden_Requiere_Traslado")
            _MsgError = ex.Message
            Picking_Suborden_Requiere_Traslado = False
        End Try
    End Function

    ''' <summary>
    ''' Same test as Picking_Suborden_Requiere_Traslado but with no branch filter, so a nonzero
    ''' Suborden_Mov_Id on any branch's suborder makes the whole order return True.
    ''' </summary>
    Public Function Picking_Orden_Requiere_Traslado(ByVal empresaId As Integer, ByVal callCenterId As Integer, ByVal ordenId As Integer) As Boolean
        Picking_Orden_Requiere_Traslado = False
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("SO", "*"))
            _Qry.From(New TFrom("exp_suborden_encabezado_par", "SO", True))
            _Qry.Where(New TField("SO", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            _Qry.Where(New TField("SO", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            _Qry.Where(New TField("SO", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            _Qry.Where(New TField("SO", "Suborden_Mov_Id"), OperadoresFiltros.Diferente, New TValue(0))
            'modificación 26/07/2018 - 12:06

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Picking_Orden_Requiere_Traslado = True
                Else
                    _Eof = True
                    Picking_Orden_Requiere_Traslado = False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Picking_Orden_Requiere_Traslado")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Orden_Requiere_Traslado")
            _MsgError = ex.Message
            Picking_Orden_Requiere_Traslado = False
        End Try
    End Function

    ''' <summary>
    ''' Checks Estatus_Picking on the suborder headers, not on the detail lines as the audit check
    ''' does, across every branch of the order. It is True if any header is still "PE".
    ''' </summary>
    Public Function Picking_Orden_Esta_Pendiente(ByVal empresaId As Integer, ByVal callCenterId As Integer, ByVal ordenId As Integer) As Boolean
        Picking_Orden_Esta_Pendiente = False
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Distinct = True
            ' The table has no alias, so the fields use an empty prefix. Distinct on Orden_Id with
            ' the order fixed gives at most one row, however many headers are pending.
            _Qry.Selected(New TField("", "Orden_Id"))
            _Qry.From(New TFrom("Exp_Suborden_Encabezado_Par", True))
            _Qry.Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresaId))
            _Qry.Where(New TField("", "CC_Id"), OperadoresFiltros.Igual, New TValue(callCenterId))
            _Qry.Where(New TField("", "Orden_Id"), OperadoresFiltros.Igual, New TValue(ordenId))
            _Qry.Where(New TField("", "Estatus_Picking"), OperadoresFiltros.Igual, New TValue("PE"))
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Picking_Orden_Esta_Pendiente = True
                Else
                    _Eof = True
                    Picking_Orden_Esta_Pendiente = False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Picking_Orden_Esta_Pendiente")
                _MsgError = _Qry.MSG_Error
                ' A failed open returns False, the same value as "not pending", so callers relying
                ' on False to proceed should check _MsgError first.
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Orden_Esta_Pendiente")
            _MsgError = ex.Message
            Picking_Orden_Esta_Pendiente = False
        End Try
    End Function

End Class
