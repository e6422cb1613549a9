' Inserts and deletes rows of Inv_Despacho_Usuario, keyed by Emp_Id, CEDI_Id and Usuario_Id, and
' builds a per-user listing of pending dispatch work. Callers fill the shared record exposed by
' Col, then call Insert, Remove or Lista. Each of these builds its statement on the inherited
' transaction's connection and reads its values from that record. Errors are not thrown: the
' message goes to Save_Msg and _MsgError, and the method returns False or Nothing. Lista nests
' three queries: pending headers totalled per suborder, each user's latest timing row, and an
' outer query that totals both per user.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas

Public Class TInvDespachoUsuario
    Inherits TManagerTable
    'Constructor
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Shared state for every statement in the class. Insert and Remove read the key columns from
    ''' it, while Lista reads only Emp_Id and CEDI_Id, so set it through Col before calling any of
    ''' them.
    ''' </summary>
    Private _Cols As New TRegInvDespUsuario
    Public Property Col() As TRegInvDespUsuario
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegInvDespUsuario)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The statement runs on the connection of the inherited _Transaccion. If that is not
            ' set, the resulting exception is caught below and Insert returns False.
            Dim S As TInsert = New TInsert(_Transaccion.Conexion)
            S.Table = "Inv_Despacho_Usuario"

            S.Into("Emp_id", New TValue(_Cols.Emp_Id))
            S.Into("CEDI_Id", New TValue(_Cols.CEDI_Id))
            S.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            S.Into("Fecha_Ultima_Actualizacion", New TValue(_Cols.Fecha_Ultima_Actualizacion))

            ' A failed Execute returns False after recording the statement's own error text, so
            ' callers must check the result and read _MsgError.
            If S.Execute() Then
                Return True
            Else
                Save_Msg(Me, S.MSG_Error, "Insert")
                _MsgError = s.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Matches on the same three identity columns that Insert writes.
            ' Fecha_Ultima_Actualizacion plays no part in which rows are deleted.
            Dim S As TDelete = New TDelete(_Transaccion.Conexion)
            S.Table = "Inv_Despacho_Usuario"
            S.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            S.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            S.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If S.Execute() Then
                Return True
            Else
                Save_Msg(Me, S.MSG_Error, "Remove")
                _MsgError = s.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function

    Public Function Lista() As List(Of TRegInvDespUsuario)
        Try
            ' First query, later aliased D. It produces one row per order, suborder and counting
            ' user, with that suborder's original line count and quantity summed.
            Dim CT As New TQuery(_Transaccion.Conexion)
            CT.Selected(New TField("C", "Pedido_Id"))
            CT.Selected(New TField("C", "SubPedido_Id"))
            CT.Selected(New TField("C", "Desp_Usuario_Conteo"))
            CT.Selected(New TField("C", "Emp_Id"))
            CT.Selected(New TField("C", "CEDI_Id"))
            CT.Selected(New TSum(New TField("C", "Desp_Original_Lineas"), "Lineas"))
            CT.Selected(New TSum(New TField("C", "Desp_Original_Cantidad"), "Cantidad"))
            CT.From(New TFrom("Inv_Despacho_Encabezado", "C", True))
            CT.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            CT.Where(New TField("C", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            ' The quotes are part of the set text, so it is placed literally inside the NOT IN
            ' list. Headers in either of these two states count as no longer pending.
            CT.Where(New TField("C", "Desp_Estado"), OperadoresFiltros.No_En, New TConjunto("'PK','CO'"))

            CT.GroupBy("C", "Pedido_Id")
            CT.GroupBy("C", "SubPedido_Id")
            CT.GroupBy("C", "Desp_Usuario_Conteo")
            CT.GroupBy("C", "Emp_Id")
            CT.GroupBy("C", "CEDI_Id")

            ' Because this is an inner join, the outer query keeps only users who have at least
            ' one pending header row in D.
            Dim JCT As New TJoin(TTipoJoin.Inner, CT, "D")
            JCT.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JCT.Where(New TField("D", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            JCT.Where(New TField("D", "Desp_Usuario_Conteo"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            ' DE adds no selected columns to CT2, and as a left join it never removes E rows.
            Dim JDE As New TJoin(TTipoJoin.Left, "Inv_Despacho_Encabezado", "DE", True)
            JDE.Where(New TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            JDE.Where(New TField("DE", "CEDI_Id"), OperadoresFiltros.Igual, New TField("E", "CEDI_Id"))
            JDE.Where(New TField("DE", "Pedido_Id"), OperadoresFiltros.Igual, New TField("E", "Pedido_Id"))
            JDE.Where(New TField("DE", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("E", "SubPedido_Id"))
            JDE.Where(New TField("DE", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            JDE.Where(New TField("DE", "Desp_Usuario_Conteo"), OperadoresFiltros.Igual, New TField("E", "Detalle_Usuario_Id"))

            ' Second query, later aliased F. It holds each user's timing row with the highest
            ' Consecutivo.
            Dim CT2 As New TQuery(_Transaccion.Conexion)
            ' The Top prefix is written into the first field's text so it follows SELECT
            ' directly. Keep it the first Selected column.
            CT2.Selected(New TField(" Top 100 Percent E.Pedido_Id"))
            CT2.Selected(New TField("E", "SubPedido_Id"))
            CT2.Selected(New TField("E", "Suc_Id"))
            CT2.Selected(New TField("E", "Detalle_Estado"))
            CT2.Selected(New TField("E", "Emp_Id"))
            CT2.Selected(New TField("E", "CEDI_Id"))
            CT2.Selected(New TField("E", "Detalle_Usuario_Id"))
            CT2.From(New TFrom("Inv_Despacho_Tiempo", "E", True))
            CT2.From(JDE)
            ' Keeps, for each user, the timing row with the highest Consecutivo.
            CT2.Where(New TField("E", "Consecutivo"), OperadoresFiltros.Igual, New TField("(Select Max(T.Consecutivo) From Inv_Despacho_Tiempo T Where T.Emp_Id = E.Emp_Id And T.CEDI_Id = E.CEDI_Id And T.Detalle_Usuario_Id = E.Detalle_Usuario_Id)"))
            ' Top 100 Percent lets this ordering stay inside the subquery.
            CT2.OrdenBy(New TField("E", "Consecutivo"), TipoOrden.Descendente)

            ' Also an inner join, so a user must have a timing row in Inv_Despacho_Tiempo to
            ' appear in the listing.
            Dim JCT2 As New TJoin(TTipoJoin.Inner, CT2, "F")
            JCT2.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JCT2.Where(New TField("F", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            ' This joins through D's counting user, which already equals A.Usuario_Id through JCT.
            JCT2.Where(New TField("F", "Detalle_Usuario_Id"), OperadoresFiltros.Igual, New TField("D", "Desp_Usuario_Conteo"))

            Dim JU As New TJoin(TTipoJoin.Left, "Seg_Usuario", "B", True)
            JU.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            ' Outer query over Inv_Despacho_Usuario A. It totals D per user and carries F's
            ' current order and state.
            Dim CT3 As New TQuery(_Transaccion.Conexion)
            CT3.Selected(New TField("A", "Usuario_Id"))
            CT3.Selected(New TField("A", "Emp_Id"))
            CT3.Selected(New TField("A", "CEDI_Id"))
            CT3.Selected(New TField("B", "Usuario_Nombre"))
            ' Counts D rows, one per pending suborder. Example: if a user has two pending
            ' suborders with 3 and 5 lines and quantities 10 and 20, and a single current timing
            ' row, the result is Ordenes_Pendientes 2, Lineas 8 and Cantidad 30.
            CT3.Selected(New TCount(New TField("D", "SubPedido_Id"), "Ordenes_Pendientes"))
            CT3.Selected(New TSum(New TIsNull(New TField("D", "Lineas"), New TValue(0)), "Lineas"))
            CT3.Selected(New TSum(New TIsNull(New TField("D", "Cantidad"), New TValue(0)), "Cantidad"))
            ' F columns fall back to an empty state or 0 so that the CType conversions below
            ' receive values of the expected type.
            CT3.Selected(New TIsNull(New TField("F", "Detalle_Estado"), New TValue(""), "Estado_Tiempo_Actual"))
            CT3.Selected(New TIsNull(New TField("F", "Pedido_Id"), New TValue(0), "Pedido_Actual"))
            CT3.Selected(New TIsNull(New TField("F", "SubPedido_Id"), New TValue(0), "SubPedido_Actual"))
            CT3.From(New TFrom("Inv_Despacho_Usuario", "A", True))
            CT3.From(JU)
            CT3.From(JCT)
            CT3.From(JCT2)
            ' These filters come from _Cols. The company and CEDI filters inside D, together with
            ' the join conditions, keep all three levels on the same Emp_Id and CEDI_Id.
            CT3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            CT3.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))

            CT3.GroupBy("A", "Usuario_Id")
            CT3.GroupBy("B", "Usuario_Nombre")
            CT3.GroupBy("A", "Emp_Id")
            CT3.GroupBy("A", "CEDI_Id")
            ' Grouping on F's columns produces one output row per user and current timing row.
            CT3.GroupBy("F", "Detalle_Estado")
            CT3.GroupBy("F", "Pedido_Id")
            CT3.GroupBy("F", "SubPedido_Id")
            ' Orders by the computed alias, so the user with the fewest pending orders comes
            ' first.
            CT3.OrdenBy(New TField("", "Ordenes_Pendientes"), TipoOrden.Ascendente)

            ' A failed Open and an empty result both return Nothing rather than an empty list, so
            ' callers must test for Nothing.
            If CT3.Open AndAlso CT3.RowCount > 0 Then
                ' Each result row becomes a new record. The pending totals and the current order
                ' and state are filled only here and are not written back by Insert.
                Return (From A In CT3.Data.Rows Select New TRegInvDespUsuario With {.Emp_Id = CType(A("Emp_Id"), Integer), .Usuario_Id = CType(A("Usuario_Id"), Integer), .CEDI_Id = CType(A("CEDI_Id"), Integer), .Nombre = CType(A("Usuario_Nombre"), String), .Cant_Ordenes_Pend = CType(A("Ordenes_Pendientes"), Integer), .Cant_Lineas_Pend = CType(A("Lineas"), Integer), .Cant_Items_Pend = CType(A("Cantidad"), Integer), .Pedido_Actual = CType(A("Pedido_Actual"), Integer), .SubPedido_Actual = CType(A("SubPedido_Actual"), Integer), .Estado_Tiempo_Actual = CType(A("Estado_Tiempo_Actual"), String)}).ToList
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
