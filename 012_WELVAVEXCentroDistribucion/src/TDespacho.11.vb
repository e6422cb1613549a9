' Reads and writes the dispatch records of one sub-order through the shared transaction
' connection. Every statement is keyed by the company, branch, distribution-center, order and
' sub-order ids held in _Cols. One query loads the sub-order's detail lines into _Data, joined to
' article, unit and article-by-warehouse position data and sorted by position. The update methods
' write header totals and audit or count stamps, rewrite all detail quantities from the first
' table in _Data, or change a single line and then hand off to the lot update. Every method turns
' a failure into a False result and leaves the message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Partial Public Class TDespacho
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Variables"
#End Region 'Variables


#Region "Metodos"

    ''' <summary>
    ''' Loads the detail lines in the accepted states into _Data as the table "Detalle", with
    ''' aliased columns such as Id, Nombre, Pedida, Picking, Bultos and Posicion1 to Posicion3.
    ''' </summary>
    Private Function Obtener_Detalle_Despacho_HandHeld(pEstado As String) As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Articulo_Id", "Id"))
            q.Selected(New TField("A", "Detalle_Id", "Detalle_Id"))
            q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            q.Selected(New TField("B", "Articulo_Codigo_Principal", "Equivalente"))
            q.Selected(New TField("B", "Articulo_Factor_Unidades", "Factor"))
            q.Selected(New TField("D", "Unidad_Nombre", "Unidad"))
            ' Empaques is not read from any table; every row gets the integer constant 0 in that
            ' column.
            q.Selected(New TCast(New TValue(0), TypeField.Int, "Empaques"))
            q.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Pedida"))
            q.Selected(New TField("A", "detalle_Cantidad_Picking", "Picking"))
            q.Selected(New TField("A", "Detalle_Bulto", "Bultos"))
            q.Selected(New TField("B", "Articulo_Decimales", "Decimales"))
            q.Selected(New TField("E", "AxB_Posicion_A1", "Posicion1"))
            q.Selected(New TField("E", "AxB_Posicion_A2", "Posicion2"))
            q.Selected(New TField("E", "AxB_Posicion_A3", "Posicion3"))

            ' The four sources are linked only through the equality conditions below, so a detail
            ' line with no matching article, unit or article-by-warehouse row is left out of the
            ' result.
            q.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            q.From(New TFrom("Articulo", "B", True))
            q.From(New TFrom("Articulo_x_Bodega", "E", True))
            q.From(New TFrom("Unidad", "D", True))

            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            q.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            q.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            q.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            ' The WhereOR conditions list the accepted Detalle_Estado values: PR, the audited
            ' state held in _Desp_Estado_Auditado, PK and CO.
            q.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("PR"))
            q.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue(_Desp_Estado_Auditado))
            q.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("PK"))
            q.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("CO"))
            q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The article-by-warehouse row is matched on its Suc_Id against the line's CEDI_Id,
            ' not the line's Suc_Id, and only for Bodega_Id 1, so positions come from that single
            ' warehouse row.
            q.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            q.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(1))
            q.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' The unit comes from the article's Unidad_Id, not from anything stored on the detail
            ' line.
            q.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            q.Where(New TField("D", "Unidad_Id"), OperadoresFiltros.Igual, New TField("B", "Unidad_Id"))

            ' Lines come out in order of the three position fields; articles sharing all three
            ' positions fall back to alphabetical order by name.
            q.OrdenBy("E", "AxB_Posicion_A1", TipoOrden.Ascendente)
            q.OrdenBy("E", "AxB_Posicion_A2", TipoOrden.Ascendente)
            q.OrdenBy("E", "AxB_Posicion_A3", TipoOrden.Ascendente)
            q.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If q.Open Then
                ' If _Data already holds a table named Detalle, Tables.Add throws, and the Catch
                ' below turns that into a False result.
                q.Data.TableName = "Detalle"
                _Data.Tables.Add(q.Data)
                Return True
            Else
                ' Query failures are logged through Save_Msg under the name
                ' Obtener_Detalle_Despacho and also stored in _MsgError for the caller.
                Metodos.Save_Msg(Me, q.MSG_Error, "Obtener_Detalle_Despacho")
                _MsgError = q.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the comment, state, audit stamp, dispatched line and quantity totals, and transport
    ''' fields from _Cols onto the header matched by the five key columns. A failed Execute is
    ''' rethrown only so the Catch stores its message; unlike the query, nothing is logged through
    ''' Save_Msg.
    ''' </summary>
    Private Function Actualizar_Encabezado() As Boolean
        Try

            Dim u As New TUpdate(Me._Transaccion.Conexion)

            u.Table = "Inv_Despacho_Encabezado"
            u.SetValue("Desp_Comentario", New TValue(_Cols.Comentario))

            u.SetValue("Desp_Estado", New TValue(_Cols.Estado))

            u.SetValue("Desp_Fecha_Auditoria", New TValue(_Cols.Fecha_Auditoria))
            u.SetValue("Desp_Usuario_Auditoria", New TValue(_Cols.Usuario_Auditoria))

            u.SetValue("Desp_Despachado_Lineas", New TValue(_Cols.Despachado_Lineas))
            u.SetValue("Desp_Despachado_Cantidad", New TValue(_Cols.Despachado_Cantidad))

            u.SetValue("Desp_Transporte", New TValue(_Cols.Transporte))
            u.SetValue("Desp_Fecha_Transporte", New TValue(_Cols.Fecha_Transporte))

            u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            u.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            u.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            u.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If u.Execute Then
                Return True
            Else
                Throw New Exception(u.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Header update for the web picking flow. State, totals and transport date are always written,
    ''' while Comentario and Transporte are left untouched, unlike Actualizar_Encabezado.
    ''' </summary>
    Private Function Actualizar_Encabezado_PickingWeb(pPicking_Audita As Integer) As Boolean
        Try

            Dim u As New TUpdate(Me._Transaccion.Conexion)

            u.Table = "Inv_Despacho_Encabezado"

            u.SetValue("Desp_Estado", New TValue(_Cols.Estado))
            ' Only the value 1 adds the audit date and user; any other value writes just the count
            ' stamp.
            If pPicking_Audita = 1 Then
                u.SetValue("Desp_Fecha_Auditoria", New TValue(_Cols.Fecha_Auditoria))
                u.SetValue("Desp_Usuario_Auditoria", New TValue(_Cols.Usuario_Auditoria))
                u.SetValue("Desp_Fecha_Conteo", New TValue(_Cols.Fecha_Conteo))
                u.SetValue("Desp_Usuario_Conteo", New TValue(_Cols.Usuario_Conteo))
            Else
                u.SetValue("Desp_Fecha_Conteo", New TValue(_Cols.Fecha_Conteo))
                u.SetValue("Desp_Usuario_Conteo", New TValue(_Cols.Usuario_Conteo))
            End If
            u.SetValue("Desp_Despachado_Lineas", New TValue(_Cols.Despachado_Lineas))
            u.SetValue("Desp_Despachado_Cantidad", New TValue(_Cols.Despachado_Cantidad))
            u.SetValue("Desp_Fecha_Transporte", New TValue(_Cols.Fecha_Transporte))

            u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            u.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            u.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            u.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If u.Execute Then
                Return True
            Else
                Throw New Exception(u.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Rewrites all detail quantities of the sub-order in two passes over the same TUpdate. First
    ''' every line is reset to zero picking and bultos, plus zero audited quantity in audit mode.
    ''' Then each row of the first table in _Data writes its own values back.
    ''' </summary>
    Private Function Actualizar_Detalle_PickingWeb(pPicking_Audita As Integer, pEsAplicar As Boolean) As Boolean
        Try
            Dim rw As DataRow = Nothing
            Dim u As New TUpdate(Me._Transaccion.Conexion)

            u.Table = "Inv_Despacho_Detalle"

            u.SetValue("Detalle_Cantidad_Picking", New TValue(0))
            If pPicking_Audita = 1 Then
                u.SetValue("Detalle_Cantidad_Auditada", New TValue(0))
            End If
            u.SetValue("Detalle_Bulto", New TValue(0))

            u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            u.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            u.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            u.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            ' Because of the reset, any line with no row in _Data.Tables(0) keeps zero quantities.
            ' An empty table leaves the whole sub-order at zero and still returns True.
            If u.Execute Then

                ' Each row must carry the columns Id, Detalle_Id, Auditada, Picking_Cero and
                ' Bultos. The source is Tables(0), whichever table was added to _Data first.
                For Each rw In Me._Data.Tables(0).Rows

                    ' After Clear, the table name and all seven filters are set again for this
                    ' row; Articulo_Id and Detalle_Id narrow the update to one line.
                    u.Clear()
                    u.Table = "Inv_Despacho_Detalle"
                    ' The counted amount always comes from Auditada. With pPicking_Audita = 1, a
                    ' row with Auditada 5 sets both the audited and picking quantities to 5.
                    ' Otherwise only picking becomes 5, and the audited quantity keeps its value,
                    ' since the reset in that mode did not touch it.
                    If pPicking_Audita = 1 Then
                        u.SetValue("Detalle_Cantidad_Auditada", New TValue(rw("Auditada")))
                        u.SetValue("Detalle_Cantidad_Picking", New TValue(rw("Auditada")))
                    Else
                        u.SetValue("Detalle_Cantidad_Picking", New TValue(rw("Auditada")))
                    End If
                    ' Only when applying is the line state moved to PR; otherwise the state is
                    ' left as it was.
                    If pEsAplicar Then
                        u.SetValue("Detalle_Estado", New TValue("PR"))
                    End If
                    u.SetValue("Detalle_Cantidad_Picking_Cero", New TValue(rw("Picking_Cero")))
                    u.SetValue("Detalle_Bulto", New TValue(rw("Bultos")))

                    u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    u.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                    u.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                    u.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                    u.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(rw("Id")))
                    u.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(rw("Detalle_Id")))

                    ' A failed row stops the loop, so later rows are not written and the method
                    ' returns False with the message. Rows already updated are not undone here.
                    If Not u.Execute Then
                        Throw New Exception(u.MSG_Error)
                    End If

                Next
            Else
                Throw New Exception(u.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Updates one detail line, matched by article and Detalle_Id within the sub-order, with a
    ''' counted quantity and its zero-picking flag, then runs the lot update for that article. With
    ''' pPicking_Audita = 1 the count goes to both the audited and picking quantities, otherwise to
    ''' picking only. Bultos and Detalle_Estado are not changed.
    ''' </summary>
    Public Function Actualizar_Detalle_Linea_PickingWeb(pPicking_Audita As Integer, pCantidad_Conteo As Double, pArticulo_Id As String, pDetalle_Id As Integer, pPicking_Cero As Integer) As Boolean
        Try
            Dim u As New TUpdate(Me._Transaccion.Conexion)

            u.Table = "Inv_Despacho_Detalle"

            If pPicking_Audita = 1 Then
                u.SetValue("Detalle_Cantidad_Auditada", New TValue(pCantidad_Conteo))
                u.SetValue("Detalle_Cantidad_Picking", New TValue(pCantidad_Conteo))
            Else
                u.SetValue("Detalle_Cantidad_Picking", New TValue(pCantidad_Conteo))
            End If
            u.SetValue("Detalle_Cantidad_Picking_Cero", New TValue(pPicking_Cero))

            u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            u.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            u.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            u.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            u.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            u.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            u.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(pDetalle_Id))

            If u.Execute Then
                ' The lot routine reports failure through _MsgError, which is wrapped in a new
                ' exception so the Catch keeps the same text. The method then returns False even
                ' though the line update has already run.
                If Not Actualiza_Despacho_Detalle_Lote(pArticulo_Id) Then
                    Throw New Exception(_MsgError)
                End If
                Return True
            Else
                Throw New Exception(u.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region 'Metodos

End Class 'TDespacho
