' Reads and rewrites the lot-level detail of a dispatch order, and records contingency numbers on
' invoice headers. Every query is filtered by the order key held in _Cols (Emp_Id, CEDI_Id,
' Suc_Id, Pedido_Id, SubPedido_Id) and runs on _Transaccion.Conexion. Read results either go into
' the shared _Data dataset or are returned to the caller. The lot update methods expect a
' "DataMatrix" table to be loaded in _Data before they are called, and they replace the stored
' lots of one article with its rows. The invoice methods try Ticket_Encabezado first and use
' Factura_Encabezado only when no ticket header row was updated.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos.Log
Imports WELVAVEX.Seguridad

Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica.WCF_FE
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES


Partial Public Class TDespacho
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Metodos de lectura"
    ''' <summary>
    ''' Lista los detalles de los lores asignados al pedido para mostrar en el formulario
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Listar_DetalleLotes_Despachados() As Boolean
        ' Lot rows are joined to Articulo_Info with plain equality filters (an inner join), so a
        ' lot whose article has no Articulo_Info row for the same company is left out;
        ' Consultar_Despacho_Detalle_Lote uses a left join instead.
        Try
            Dim vSelect As New TQuery(_Transaccion.Conexion)

            vSelect.Selected(New TField("A", "Emp_Id"))
            vSelect.Selected(New TField("A", "Cedi_Id"))
            vSelect.Selected(New TField("A", "Suc_Id"))
            vSelect.Selected(New TField("A", "Pedido_Id"))
            vSelect.Selected(New TField("A", "SubPedido_Id"))
            vSelect.Selected(New TField("A", "Detalle_Id"))
            vSelect.Selected(New TField("A", "Articulo_Id"))
            vSelect.Selected(New TField("B", "Articulo_Nombre"))
            vSelect.Selected(New TField("A", "Lote_Numero", "Lote"))
            vSelect.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            vSelect.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
            vSelect.Selected(New TField("B", "Articulo_Decimales"))
            vSelect.Selected(New TField("B", "Articulo_Vence"))
            vSelect.Selected(New TField("B", "Articulo_Dias_Vence"))
            vSelect.Selected(New TField("B", "Articulo_Aplica_Lote"))
            vSelect.Selected(New TField("B", "Articulo_Codigo_Principal"))
            vSelect.From(New TFrom("inv_despacho_detalle_Lote", "A", True))
            vSelect.From(New TFrom("Articulo_Info", "B", True))
            ' The first filter on Emp_Id restricts the lots to the current company; the second
            ' links each lot to its article row within that same company.
            vSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vSelect.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            vSelect.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vSelect.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            vSelect.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            vSelect.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If vSelect.Open Then
                If vSelect.RowCount > 0 Then
                    ' A False _Eof tells callers that the read produced rows they can consume from
                    ' _Data.
                    _Eof = False '<------------------- Cambio de estado del cursor
                    'Agregamos los datos a la propiedad "Data"
                    vSelect.Data.TableName = "DetalleLotes"
                    ' DataTableCollection.Add rejects a second table with the same name, so
                    ' calling this again without removing "DetalleLotes" raises an exception,
                    ' which the Catch turns into False.
                    _Data.Tables.Add(vSelect.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    'Mandamos a inicializar las columnas de la tabla
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When Open fails, the error is only logged and _MsgError keeps its previous
                ' value, unlike the Catch path.
                Call Save_Msg(Me, vSelect.MSG_Error, "ListarDetalleLotes")
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the order's lots as a standalone table instead of adding it to _Data. The aliases
    ''' Lote, Cantidad and Fecha_Vencimiento, plus Articulo_Id, are the column names the lot update
    ''' methods read from "DataMatrix", so a table with this shape can be fed back to them.
    ''' </summary>
    Private Function Consultar_Despacho_Detalle_Lote() As System.Data.DataTable
        Try

            Dim vSelect As New TQuery(_Transaccion.Conexion)

            'Inicio del JOIN, Tabla con el que inicia el Join
            Dim vJoin As New TJoin(TTipoJoin.Left, "Articulo_Info", "B", True)
            ' Both join conditions are needed: articles are keyed per company, so matching on
            ' Articulo_Id alone could pair a lot with another company's article.
            vJoin.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vJoin.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            vSelect.Selected(New TField("A", "Articulo_Id"))
            vSelect.Selected(New TField("B", "Articulo_Nombre"))
            vSelect.Selected(New TField("A", "Lote_Numero", "Lote"))
            vSelect.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            vSelect.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            vSelect.Selected(New TField("B", "Articulo_Decimales"))
            vSelect.Selected(New TField("B", "Articulo_Vence", "Vence"))
            vSelect.Selected(New TField("B", "Articulo_Dias_Vence"))
            vSelect.Selected(New TField("B", "Articulo_Aplica_Lote"))
            vSelect.Selected(New TField("B", "Articulo_Codigo_Principal"))
            vSelect.From(New TFrom("Inv_Despacho_Detalle_Lote", "A", True))
            ' With the left join, lots without article info are still returned, and their B
            ' columns come back as DBNull.
            vSelect.From(vJoin)
            vSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vSelect.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            vSelect.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vSelect.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            vSelect.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            ' Returning Nothing on failure means callers must check for Nothing before using the
            ' result; an empty but valid table means the order has no lots.
            If vSelect.Open Then
                'Agregamos los datos a la propiedad "Data"
                vSelect.Data.TableName = "Consultar_Despacho_Detalle_Lote"
                Return vSelect.Data
            Else
                Call Save_Msg(Me, vSelect.MSG_Error, "Consultar_Despacho_Detalle_Lote")
                Return Nothing
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Consultar_Despacho_Detalle_Lote")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored lots of one article for the current order. The article's old rows are
    ''' deleted, then each "DataMatrix" row is inserted. If "DataMatrix" is absent, nothing is done
    ''' and True is still returned.
    ''' </summary>
    Private Function Actualiza_Despacho_Detalle_Lote(ByVal pArticulo_Id As String) As Boolean
        Dim vDetalle As Integer
        Try
            If _Data.Tables.Contains("DataMatrix") Then
                Dim vRow As DataRow = Nothing
                ' Detalle_Id restarts at 1 on each call and rises only after a successful insert.
                ' For example, three DataMatrix rows are stored as Detalle_Id 1, 2 and 3.
                vDetalle = 1
                Dim vDelete As New TDelete(_Transaccion.Conexion)
                Dim vInsert As New TInsert(_Transaccion.Conexion)
                vDelete.Table = "Inv_Despacho_Detalle_Lote"
                vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                vDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                vDelete.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                vDelete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                vDelete.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                ' The delete is limited to pArticulo_Id, but each insert takes Articulo_Id from
                ' its own row, so the DataMatrix rows are expected to belong to that article.
                vDelete.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                If vDelete.Execute Then
                    ' Rows are inserted in the table's current row order, and that order fixes the
                    ' Detalle_Id each lot receives.
                    For Each vRow In _Data.Tables("DataMatrix").Rows
                        vInsert.Clear()
                        vInsert.Table = "Inv_Despacho_Detalle_Lote"
                        vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        vInsert.Into("Cedi_Id", New TValue(_Cols.CEDI_Id))
                        vInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        vInsert.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                        vInsert.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
                        vInsert.Into("Detalle_Id", New TValue(vDetalle))
                        vInsert.Into("Articulo_Id", New TValue(vRow.Item("Articulo_Id")))
                        vInsert.Into("Lote_Numero", New TValue(vRow.Item("Lote")))
                        vInsert.Into("Lote_Cantidad", New TValue(vRow.Item("Cantidad")))
                        ' The parse uses the current culture. The short-date string is converted
                        ' back to Date implicitly, which Option Strict Off allows, so any time of
                        ' day is dropped and the lot is stored at midnight of its date.
                        Dim vFechaVence As Date = Date.Parse(vRow.Item("Fecha_Vencimiento").ToString).ToShortDateString
                        vInsert.Into("Lote_Fecha_Vencimiento", New TValue(vFechaVence))
                        vInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Prepara))
                        ' Each inserted row is flagged Detalle_Existente = True and stamped with
                        ' the current time and with _Cols.Usuario_Prepara as the user.
                        vInsert.Into("Detalle_Existente", New TValue(True))
                        vInsert.Into("Fecha_Actualizacion", New TValue(Now))
                        If Not vInsert.Execute Then
                            ' The first failed insert stops the loop; the message carries the
                            ' generated SQL, and the Catch logs it and returns False.
                            Throw New Exception("Actualiza_Despacho_Detalle_Lote " & vInsert.MSG_Error & " " & vInsert.SQL)
                        Else
                            vDetalle += 1
                        End If
                    Next
                Else
                    Throw New Exception("Actualiza_Despacho_Detalle_Lote " & vDelete.MSG_Error & " " & vDelete.SQL)
                End If
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Public entry point with the same body as the private Actualiza_Despacho_Detalle_Lote, so
    ''' callers outside the class can replace one article's lots. Its exception messages use the
    ''' same prefix, so log entries from the two methods look identical.
    ''' </summary>
    Public Function Actualiza_Linea_Despacho_Detalle_Lote(ByVal pArticulo_Id As String) As Boolean
        Dim vDetalle As Integer
        Try
            If _Data.Tables.Contains("DataMatrix") Then
                Dim vRow As DataRow = Nothing
                vDetalle = 1
                Dim vDelete As New TDelete(_Transaccion.Conexion)
                Dim vInsert As New TInsert(_Transaccion.Conexion)
                vDelete.Table = "Inv_Despacho_Detalle_Lote"
                vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                vDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                vDelete.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                vDelete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                vDelete.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                vDelete.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
                If vDelete.Execute Then
                    For Each vRow In _Data.Tables("DataMatrix").Rows
                        vInsert.Clear()
                        vInsert.Table = "Inv_Despacho_Detalle_Lote"
                        vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        vInsert.Into("Cedi_Id", New TValue(_Cols.CEDI_Id))
                        vInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        vInsert.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                        vInsert.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
                        vInsert.Into("Detalle_Id", New TValue(vDetalle))
                        vInsert.Into("Articulo_Id", New TValue(vRow.Item("Articulo_Id")))
                        vInsert.Into("Lote_Numero", New TValue(vRow.Item("Lote")))
                        vInsert.Into("Lote_Cantidad", New TValue(vRow.Item("Cantidad")))
                        ' Same conversion as in the private version: the parsed value loses its
                        ' time of day before it is stored.
                        Dim vFechaVence As Date = Date.Parse(vRow.Item("Fecha_Vencimiento").ToString).ToShortDateString
                        vInsert.Into("Lote_Fecha_Vencimiento", New TValue(vFechaVence))
                        vInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Prepara))
                        vInsert.Into("Detalle_Existente", New TValue(True))
                        vInsert.Into("Fecha_Actualizacion", New TValue(Now))
                        If Not vInsert.Execute Then
                            Throw New Exception("Actualiza_Despacho_Detalle_Lote " & vInsert.MSG_Error & " " & vInsert.SQL)
                        Else
                            vDetalle += 1
                        End If
                    Next
                Else
                    Throw New Exception("Actualiza_Despacho_Detalle_Lote " & vDelete.MSG_Error & " " & vDelete.SQL)
                End If
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The factura header is tried only when the ticket header call returns False. The result is
    ''' True if either table accepted the update.
    ''' </summary>
    Private Function Actualiza_Factura(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Integer, pRespuesta As FacturaElectronicaResultado) As Boolean
        Dim vResultado As Boolean = False
        If Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, pRespuesta, "Ticket_Encabezado") Then
            vResultado = True
        ElseIf Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, pRespuesta, "Factura_Encabezado") Then
            vResultado = True
        End If
        Return vResultado
    End Function

    ''' <summary>
    ''' Crea_Query_Actualiza_Factura_Contingencia throws when the update itself fails. Neither
    ''' method catches that exception, so the fallback to Factura_Encabezado happens only when the
    ''' ticket update affected zero rows.
    ''' </summary>
    Private Function Actualiza_Factura_Contingencia(pRow As DataRow) As Boolean
        Dim vResultado As Boolean = False
        If Crea_Query_Actualiza_Factura_Contingencia(pRow, "Ticket_Encabezado") Then
            vResultado = True
        ElseIf Crea_Query_Actualiza_Factura_Contingencia(pRow, "Factura_Encabezado") Then
            vResultado = True
        End If
        Return vResultado
    End Function

    ''' <summary>
    ''' pRow must provide Factura_Id, Emp_Id, TipoDoc_id, Suc_Id and Caja_Id. The header is matched
    ''' on all five of these values.
    ''' </summary>
    Private Function Crea_Query_Actualiza_Factura_Contingencia(pRow As DataRow, pTabla As String) As Boolean
        Dim vResultado As Boolean = False
        Dim qUpdate As New TUpdate(_Transaccion.Conexion)
        qUpdate.Table = pTabla
        ' The contingency number written is the row's own Factura_Id. For example, a row with
        ' Factura_Id 120 sets Factura_Num_Contingencia to 120 on the header whose Factura_Id is
        ' 120.
        qUpdate.SetValue("Factura_Num_Contingencia", New TValue(pRow.Item("Factura_Id")))
        qUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pRow.Item("Emp_Id")))
        qUpdate.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pRow.Item("TipoDoc_id")))
        qUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pRow.Item("Suc_Id")))
        qUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pRow.Item("Caja_Id")))
        qUpdate.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pRow.Item("Factura_Id")))
        If qUpdate.Execute Then
            ' A successful statement that matched no header still returns False, which lets the
            ' caller fall back to the other table.
            vResultado = qUpdate.RowAfected > 0
        Else
            Throw New Exception("Error al actualizar contingencia. " & qUpdate.MSG_Error)
        End If
        Return vResultado
    End Function

End Class
