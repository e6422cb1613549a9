' Writes a dispatch's header, detail lines and lot rows back to the inventory dispatch tables, and
' can mark a dispatch as not dispatched through a stored procedure. Every method builds its
' statements on _Transaccion.Conexion and filters by the five keys held in _Cols (Emp_Id, Suc_Id,
' CEDI_Id, Pedido_Id, SubPedido_Id), while row values come from the tables in _Data. The detail
' methods first reset quantities for the whole scope and then write back what _Data holds, so
' lines missing from _Data end at zero. Failures are reported by setting _MsgError and returning
' False rather than by throwing. Nothing in these methods commits or rolls back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports System.Data.SqlClient
Imports TConstantes = WELVAVEX.AccesoTablas.Constantes

Partial Public Class TDespacho

    Inherits TManagerTable

    ''' <summary>
    ''' Updates the header's comment, state and dispatched totals, stamps the date and user columns
    ''' that belong to the new state, then copies that state onto every detail line of the same
    ''' dispatch.
    ''' </summary>
    Public Function Actualizar_Encabezado_HandHeld() As Boolean

        Try
            Dim mUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

            mUpdate.Table = "Inv_Despacho_Encabezado"
            mUpdate.SetValue("Desp_Comentario", New TValue(_Cols.Comentario))
            mUpdate.SetValue("Desp_Estado", New TValue(_Cols.Estado))
            mUpdate.SetValue("Desp_Despachado_Lineas", New TValue(_Cols.Despachado_Lineas))
            mUpdate.SetValue("Desp_Despachado_Cantidad", New TValue(_Cols.Despachado_Cantidad))

            ' Only the target columns differ between branches; each one reads Fecha_Conteo and
            ' Usuario_Conteo. For example, Estado "PR" writes Fecha_Conteo into
            ' Desp_Fecha_Prepara. A state outside these four, such as "NO", updates only the
            ' comment, the state and the totals.
            If _Cols.Estado = "CO" Then
                mUpdate.SetValue("Desp_Fecha_Conteo", New TValue(_Cols.Fecha_Conteo))
                mUpdate.SetValue("Desp_Usuario_Conteo", New TValue(_Cols.Usuario_Conteo))
            ElseIf _Cols.Estado = "PR" Then
                mUpdate.SetValue("Desp_Fecha_Prepara", New TValue(_Cols.Fecha_Conteo))
                mUpdate.SetValue("Desp_Usuario_Prepara", New TValue(_Cols.Usuario_Conteo))
            ElseIf _Cols.Estado = _Desp_Estado_Auditado Then
                mUpdate.SetValue("Desp_Fecha_Auditoria", New TValue(_Cols.Fecha_Conteo))
                mUpdate.SetValue("Desp_Usuario_Auditoria", New TValue(_Cols.Usuario_Conteo))
            ElseIf _Cols.Estado = "AP" Then
                mUpdate.SetValue("Desp_Fecha_Aplicado", New TValue(_Cols.Fecha_Conteo))
                mUpdate.SetValue("Desp_Usuario_Aplica", New TValue(_Cols.Usuario_Conteo))
            End If

            ' The update applies to every header row matching all five keys; the same five filters
            ' scope every other statement in this file.
            mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If mUpdate.Execute() = False Then
                ' Throwing only jumps to the Catch, which copies the update's own error text into
                ' _MsgError and returns False. Nothing here commits or rolls back, so statements that
                ' already ran on the connection stay as they are.
                Throw New Exception(mUpdate.MSG_Error)
            End If

            ' The builder is cleared before reuse so the header's columns and filters are not sent
            ' against Inv_Despacho_Detalle.
            mUpdate.Clear()
            mUpdate.Table = "Inv_Despacho_Detalle"
            ' Each detail line takes the header's state, whatever state it had before.
            mUpdate.SetValue("Detalle_Estado", New TValue(_Cols.Estado))
            mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            If mUpdate.Execute() = False Then
                Throw New Exception(mUpdate.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message

            Return False

        End Try

    End Function

    Private Function Actualizar_Detalle() As Boolean

        Try

            Dim mRow As DataRow = Nothing

            Dim mUpdate As New TUpdate(_Transaccion.Conexion)
            mUpdate.Table = "Inv_Despacho_Detalle"
            mUpdate.SetValue("Detalle_Cantidad_Auditada", New TValue(0))
            mUpdate.SetValue("Detalle_Bulto", New TValue(0))
            mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            ' If the reset fails, no row is written and the reset's error is reported instead.
            If mUpdate.Execute = True Then

                'Recorremos las lineas y actualziamos el detalle

                For Each mRow In _Data.Tables("Detalle").Rows
                    mUpdate.Clear()
                    mUpdate.Table = "Inv_Despacho_Detalle"
                    mUpdate.SetValue("Detalle_Cantidad_Auditada", New TValue(mRow.Item("Auditada")))
                    mUpdate.SetValue("Detalle_Bulto", New TValue(mRow.Item("Bultos")))
                    mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                    mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                    mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                    ' The table's "Id" column carries the article. Matching on Detalle_Id as well
                    ' keeps two lines of the same article apart.
                    mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(mRow.Item("Id")))
                    mUpdate.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(mRow.Item("Detalle_Id")))
                    If mUpdate.Execute() = False Then
                        ' A failing row stops the loop, but rows already written stay updated on
                        ' the connection.
                        Throw New Exception(mUpdate.MSG_Error)
                    End If

                Next

            Else

                Throw New Exception(mUpdate.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Replaces the dispatch's lot rows. It deletes every existing one, then inserts one row for
    ''' each entry of "Detalle_Lotes".
    ''' </summary>
    Private Function Actualizar_Detalle_Lotes() As Boolean

        Try

            Dim mRow As DataRow = Nothing
            Dim mLinea As Integer = 1

            Dim mDelete As New TDelete(_Transaccion.Conexion)
            Dim mInsert As New TInsert(_Transaccion.Conexion)

            mDelete.Table = "Inv_Despacho_Detalle_Lote"
            mDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mDelete.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            mDelete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            mDelete.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            If mDelete.Execute = True Then
                ' With no "Detalle_Lotes" table the delete still stands, so the dispatch is left
                ' with no lot rows and the call reports success.
                If _Data.Tables.Contains("Detalle_Lotes") = False Then
                    Return True
                End If
                'Recorremos las lineas y actualziamos el detalle
                For Each mRow In _Data.Tables("Detalle_Lotes").Rows
                    mInsert.Clear()
                    mInsert.Table = "Inv_Despacho_Detalle_Lote"
                    mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    mInsert.Into("Cedi_Id", New TValue(_Cols.CEDI_Id))
                    mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    mInsert.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                    mInsert.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
                    ' mLinea numbers the inserted lots 1, 2, 3… in table order; it is not the
                    ' detail line the lot belongs to. It advances only after a successful insert.
                    mInsert.Into("Detalle_Id", New TValue(mLinea))
                    mInsert.Into("Articulo_Id", New TValue(mRow.Item("Articulo_Id")))
                    mInsert.Into("Lote_Numero", New TValue(mRow.Item("Lote")))
                    mInsert.Into("Lote_Cantidad", New TValue(mRow.Item("Cantidad")))
                    ' The value is turned to text, parsed, reduced to its short date string and
                    ' converted back, which drops any time of day; both conversions use the
                    ' current culture. A value that does not parse as a date throws and ends up in
                    ' _MsgError.
                    Dim mFechaVencimiento As Date = CDate(DateTime.Parse(mRow("Fecha_Vencimiento").ToString).ToShortDateString)
                    mInsert.Into("Lote_Fecha_Vencimiento", New TValue(mFechaVencimiento))
                    ' The lot's user is taken from Usuario_Auditoria, and the update time is the
                    ' local clock at insert.
                    mInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Auditoria))
                    mInsert.Into("Detalle_Existente", New TValue(True))
                    mInsert.Into("Fecha_Actualizacion", New TValue(Now))
                    If mInsert.Execute = False Then
                        Throw New Exception(mInsert.MSG_Error)
                    End If
                    mLinea = mLinea + 1
                Next
            Else
                Throw New Exception(mDelete.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Handles each row of the first table in _Data, taken by position rather than by name. For
    ''' each row it zeroes audited, picking and bundle quantities on every line of that article,
    ''' then writes picking and bundles. The audited quantity is written only when "Audita" is true.
    ''' For example, Id 7 with Auditada 5, Bultos 2 and Audita False leaves picking 5, bundles 2 and
    ''' audited 0.
    ''' </summary>
    Public Function Actualizar_Detalle_HandHeld() As Boolean

        Try
            Dim mRowD As DataRow = Nothing

            For Each mRowD In _Data.Tables(0).Rows
                Dim mUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                mUpdate.Table = "Inv_Despacho_Detalle"
                mUpdate.SetValue("Detalle_Cantidad_Auditada", New TValue(0))
                mUpdate.SetValue("Detalle_Cantidad_Picking", New TValue(0))
                mUpdate.SetValue("Detalle_Bulto", New TValue(0))
                mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                ' Lines are matched by article alone, so an article that appears on several lines
                ' gets the same values on all of them.
                mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(mRowD.Item("Id")))

                If mUpdate.Execute() = True Then

                    mUpdate.Clear()
                    mUpdate.Table = "Inv_Despacho_Detalle"
                    mUpdate.SetValue("Detalle_Cantidad_Picking", New TValue(mRowD.Item("Auditada")))
                    mUpdate.SetValue("Detalle_Bulto", New TValue(mRowD.Item("Bultos")))
                    ' CBool throws on a DBNull or non-boolean value; the Catch turns that into
                    ' _MsgError. Rows handled earlier keep their updates.
                    If CBool(mRowD.Item("Audita")) = True Then
                        mUpdate.SetValue("Detalle_Cantidad_Auditada", New TValue(mRowD.Item("Auditada")))
                    End If
                    mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    mUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                    mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                    mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                    mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(mRowD.Item("Id")))

                    If mUpdate.Execute() = False Then
                        Throw New Exception(mUpdate.MSG_Error)
                    End If

                Else
                    Throw New Exception(mUpdate.MSG_Error)
                End If

            Next

            Return True

        Catch ex As Exception
            _MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Refuses dispatches already received ("RE") or already not dispatched ("NO"), then hands the
    ''' change to the stored procedure INV_Despacho_SubPed_NoDesp. Errors are both logged through
    ''' Metodos.Save_Msg and returned in _MsgError.
    ''' </summary>
    Private Function NoDespacharDocumento(ByVal pUsuario_id As Integer) As Boolean

        Try

            ' These checks run before any database call, so a rejected dispatch sends nothing to
            ' the server.
            If _Cols.Estado = "RE" Then
                Throw New Exception("El despacho del pedido N. " & _Cols.Pedido_Id & ", de la Sucursal " & _Cols.Suc_Id & ", ya fue recibido por la sucursal. No se puede cambiar a no despachar, debe gestionar un traslado de mercadería si necesita reversar el movimiento.")
            ElseIf _Cols.Estado = "NO" Then
                Throw New Exception("El despacho del pedido N. " & _Cols.Pedido_Id & ", de la Sucursal " & _Cols.Suc_Id & ", ya tiene el estado de no despachado.")
            End If
            Dim SP = New TStoreProcedure(_Transaccion.Conexion)
            SP.SpName = "INV_Despacho_SubPed_NoDesp"
            ' Eight input values are passed in this order: company, CEDI, branch, order, suborder,
            ' the caller's user, the current state and the guide.
            SP.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.SubPedido_Id), TTipoParamSP.Input)
            SP.Param(New TValue(pUsuario_id), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Estado), TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Guia_id), TTipoParamSP.Input)
            ' A procedure failure is logged under the method's name, while exceptions below are
            ' logged under ex.Source. Both paths set _MsgError and return False.
            If Not SP.Execute Then
                Metodos.Save_Msg(Me, SP.MSG_Error, "NoDespacharDocumento")
                _MsgError = SP.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception

            ' The two state rejections above also reach this point, so they are logged as well as
            ' returned.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False

        End Try

    End Function

End Class
