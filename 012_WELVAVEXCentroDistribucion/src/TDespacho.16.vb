' Sends picking lists to print for queued orders that a given printer has not yet handled, and
' maintains the lot-detail rows of dispatch sub-orders. GenerarPickingListAuto reads the picking
' queue, looks up the order headers for each queued row and runs a stored procedure once per
' header. Insertar_Detalle_Lote and Eliminar_Detalle_Lote act on one lot record held in
' _ColsDetalleLote. Despacho_Modifica_Detalle_Lote rebuilds a whole sub-order's lots from the
' "Detalle_Lote" table in _Data. All of them use _Transaccion.Conexion and report failure by
' returning False after storing the message in _MsgError and passing it to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros

Partial Public Class TDespacho
 Inherits TManagerTable

#Region "Generar el Picking List"

 ''' <summary>
 ''' Returns True when every lookup and procedure call succeeds, including when no queue rows match.
 ''' It stops at the first failure, and procedure calls that already ran are not undone here.
 ''' </summary>
 Public Function GenerarPickingListAuto(ByVal pImpresor_id As Integer, ByVal pCola_Origen As Integer) As Boolean
  Try
   Dim rs As New TQuery(Me._Transaccion.Conexion)
   ' definicion del store procedure de la llamada a la impresion local 
   Dim spPickingList As New TStoreProcedure(Me._Transaccion.Conexion)
   Dim Exist As New TExists(Me._Transaccion.Conexion)
   rs.Selected(New TField("A", "Emp_Id"))
   rs.Selected(New TField("A", "Suc_Id"))
   rs.Selected(New TField("A", "Cedi_Id"))
   rs.Selected(New TField("A", "Caja_id", "Caja_id"))
   rs.Selected(New TField("A", "Cola_TipoDoc", "Cola_TipoDoc"))
   rs.Selected(New TField("A", "Cola_Origen", "Cola_Origen"))
   rs.Selected(New TField("A", "Cliente_id", "Cliente_id"))
   rs.Selected(New TField("A", "Pedido_Id", "Pedido_Id"))
   rs.From(New TFrom("Inv_Cola_Picking", "A", True))
   ' NotExits turns the subquery into a NOT EXISTS, so queue rows already recorded for this
   ' printer, matched on every key column including Pedido_Id, are skipped.
   Exist.NotExits = True
   Exist.From(New TFrom("Inv_Cola_Picking_Impresor", "B", True))
   Exist.Where(New TField("B", "Emp_Id"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
   Exist.Where(New TField("B", "Suc_Id"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
   Exist.Where(New TField("B", "Cedi_Id"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
   Exist.Where(New TField("B", "Caja_id"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
   Exist.Where(New TField("B", "Cola_TipoDoc"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Cola_TipoDoc"))
   Exist.Where(New TField("B", "Cola_Origen"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Cola_Origen"))
   Exist.Where(New TField("B", "Pedido_Id"), Comparacion:=OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
   Exist.Where(New TField("B", "Impresor_id"), Comparacion:=OperadoresFiltros.Igual, New TValue(pImpresor_id))
   rs.Where(New TField("A", "Emp_Id"), Comparacion:=OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
   ' Queue rows whose Suc_Id is 0 are left out.
   rs.Where(New TField("A", "Suc_Id"), Comparacion:=OperadoresFiltros.Diferente, New TValue(0))
   rs.Where(New TField("A", "Cedi_Id"), Comparacion:=OperadoresFiltros.Igual, New TValue(Col.CEDI_Id))
   rs.Where(New TField("A", "Cola_Origen"), Comparacion:=OperadoresFiltros.Igual, New TValue(pCola_Origen))
   rs.AndExits(Exist)
   rs.OrdenBy("A", "Consecutivo", TipoOrden.Ascendente)

   If rs.Open Then
    ' _Eof is overwritten for each header lookup below, so after the loop it reflects the last
    ' lookup rather than the queue.
    _Eof = (rs.RowCount <= 0)
    ' Recorrido principal de la variable con el cursos 
    Clear()
    ' Each queue row supplies branch, order and CEDI for the header lookup. The company comes from
    ' Col, not from the row.
    For Each row As System.Data.DataRow In rs.Data.Rows
     Dim rsSubPedidos As New TQuery(Me._Transaccion.Conexion)
     rsSubPedidos.Selected(New TField("A", "Emp_Id"))
     rsSubPedidos.Selected(New TField("A", "Suc_Id"))
     rsSubPedidos.Selected(New TField("A", "Pedido_Id"))
     rsSubPedidos.Selected(New TField("A", "CEDI_Id"))
     rsSubPedidos.Selected(New TField("A", "Pedido_Transporte"))
     rsSubPedidos.From(New TFrom("Pedido_Encabezado", "A", True))
     rsSubPedidos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
     rsSubPedidos.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(row("Suc_Id")))
     rsSubPedidos.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(row("Pedido_Id")))
     rsSubPedidos.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(row("Cedi_Id")))

     ' An open that returns no headers just means no procedure call for this queue row. Only a
     ' failed open aborts.
     If rsSubPedidos.Open Then
      Me._Eof = (rsSubPedidos.RowCount <= 0)
      Clear()
      For Each row1 As System.Data.DataRow In rsSubPedidos.Data.Rows
       'Realizar la llamada del sp para que mande a imprimir el picking List 
       spPickingList.Clear()
       spPickingList.SpName = "INV_Despacho_PickingList"
       ' Parameters are positional, in the order company, CEDI, branch, order, applying user and
       ' transport, and must match the procedure's signature.
       spPickingList.Param(New TValue(row1("Emp_Id")))
       spPickingList.Param(New TValue(row1("CEDI_Id")))
       spPickingList.Param(New TValue(row1("Suc_Id")))
       spPickingList.Param(New TValue(row1("Pedido_Id")))
       spPickingList.Param(New TValue(Col.Usuario_Aplica))
       spPickingList.Param(New TValue(row1("Pedido_Transporte")))

       If spPickingList.Execute = False Then
        Save_Msg(Me, spPickingList.MSG_Error, "GenerarPickingListAuto")
        Me._MsgError = spPickingList.MSG_Error
        Return False
       End If


      Next

     Else
      Save_Msg(Me, rsSubPedidos.MSG_Error, "GenerarPickingListAuto")
      Me._MsgError = rsSubPedidos.MSG_Error
      Return False
     End If

    Next row
    Return True
   Else
    Save_Msg(Me, rs.MSG_Error, "GenerarPickingListAuto")
    Me._MsgError = rs.MSG_Error
    Return False
   End If

  Catch ex As Exception
   ' Save_Msg receives ex.Source here instead of the method name used in the other error paths.
   Save_Msg(Me, ex.Message, ex.Source)
   Me._MsgError = ex.Message
   Return False
  End Try
 End Function

#End Region

#Region "Manejo de Detalle de Lote"
 ''' <summary>
 ''' The caller must fill _ColsDetalleLote first. Detalle_Id and Detalle_Existente are taken from it
 ''' as given, unlike in Despacho_Modifica_Detalle_Lote.
 ''' </summary>
 Private Function Insertar_Detalle_Lote() As Boolean
  Try
   Dim InsetDetalleLote As New TInsert(Me._Transaccion.Conexion)
   InsetDetalleLote.Table = "INV_Despacho_Detalle_Lote"
   InsetDetalleLote.Into("Emp_Id", New TValue(Me._ColsDetalleLote.Emp_Id))
   InsetDetalleLote.Into("Cedi_Id", New TValue(Me._ColsDetalleLote.Cedi_Id))
   InsetDetalleLote.Into("Suc_Id", New TValue(Me._ColsDetalleLote.Suc_Id))
   InsetDetalleLote.Into("Pedido_Id", New TValue(Me._ColsDetalleLote.Pedido_Id))
   InsetDetalleLote.Into("SubPedido_Id", New TValue(Me._ColsDetalleLote.SubPedido_Id))
   InsetDetalleLote.Into("Detalle_Id", New TValue(Me._ColsDetalleLote.Detalle_Id))
   InsetDetalleLote.Into("Articulo_Id", New TValue(Me._ColsDetalleLote.Articulo_Id))
   InsetDetalleLote.Into("Lote_Numero", New TValue(Me._ColsDetalleLote.Numero))
   InsetDetalleLote.Into("Lote_Cantidad", New TValue(Me._ColsDetalleLote.Cantidad))
   Dim dfecha As Date
   dfecha = Me._ColsDetalleLote.Fecha_Vencimiento
   ' The ToString/Parse/ToShortDateString/CDate round trip drops the time of day, so a value with
   ' a time comes back at midnight of the same day. Both conversions use the current culture.
   dfecha = DateTime.Parse(dfecha.ToString())
   dfecha = CDate(dfecha.ToShortDateString)
   InsetDetalleLote.Into("Lote_Fecha_Vencimiento", New TValue(dfecha))
   InsetDetalleLote.Into("Usuario_Id", New TValue(Me._ColsDetalleLote.Usuario_Id))
   InsetDetalleLote.Into("Detalle_Existente", New TValue(Me._ColsDetalleLote.Existente))
   InsetDetalleLote.Into("Fecha_Actualizacion", New TValue(Now))

   ' Turning the failed insert into an exception lets the single Catch record the message and
   ' return False.
   If Not InsetDetalleLote.Execute Then
    Throw New Exception(InsetDetalleLote.MSG_Error)
   End If
   Return True
  Catch ex As Exception
   Save_Msg(Me, ex.Message, "Insertar_Detalle_Lote")
   Me._MsgError = ex.Message
   Return False
  End Try
 End Function

 ''' <summary>
 ''' The filter stops at Articulo_Id, with no Detalle_Id or Lote_Numero, so every lot row of that
 ''' article in the sub-order is removed.
 ''' </summary>
 Private Function Eliminar_Detalle_Lote() As Boolean
  Try
   Dim DeleteDetalleLote As New TDelete(Me._Transaccion.Conexion)
   DeleteDetalleLote.Table = "INV_Despacho_Detalle_Lote"
   DeleteDetalleLote.Where(New TField("Emp_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.Emp_Id))
   DeleteDetalleLote.Where(New TField("Cedi_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.Cedi_Id))
   DeleteDetalleLote.Where(New TField("Suc_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.Suc_Id))
   DeleteDetalleLote.Where(New TField("Pedido_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.Pedido_Id))
   DeleteDetalleLote.Where(New TField("SubPedido_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.SubPedido_Id))
   DeleteDetalleLote.Where(New TField("Articulo_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(Me._ColsDetalleLote.Articulo_Id))
   If Not DeleteDetalleLote.Execute Then
    Throw New Exception(DeleteDetalleLote.MSG_Error)
   End If
   Return True
  Catch ex As Exception
   Save_Msg(Me, ex.Message, "Eliminar_Detalle_Lote")
   Me._MsgError = ex.Message
   Return False
  End Try
 End Function
#End Region

#Region "Codigo Depuracion de Inventario Fisico"
#Region "Instruccion para ingresar el conteo del articulo en la tabla de Despacho Detalle"
 ''' <summary>
 ''' Replaces the sub-order's lot rows rather than merging them. When _Data has no "Detalle_Lote"
 ''' table, it returns True without touching the database.
 ''' </summary>
 Private Function Despacho_Modifica_Detalle_Lote() As Boolean
  Try
   If _Data.Tables.Contains("Detalle_Lote") Then
    Dim row As System.Data.DataRow = Nothing
    ' Detalle_Id is renumbered from 1 in row order, so three rows get 1, 2 and 3, whatever numbers
    ' the old rows had.
    Dim Detalle_Id As Integer = 1

    Dim qDelete As New TDelete(_Transaccion.Conexion)

    Dim qDespacho As New TInsert(_Transaccion.Conexion)

    qDelete.Table = "Inv_Despacho_Detalle_Lote"
    qDelete.Where(New TField("Emp_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(_Cols.Emp_Id))
    qDelete.Where(New TField("Suc_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(_Cols.Suc_Id))
    qDelete.Where(New TField("Cedi_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(_Cols.CEDI_Id))
    qDelete.Where(New TField("Pedido_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(_Cols.Pedido_Id))
    qDelete.Where(New TField("SubPedido_Id"), Comparacion:=OperadoresFiltros.Igual, Valor2:=New TValue(_Cols.SubPedido_Id))

      ' The delete has to run first. Otherwise the old rows would remain alongside the renumbered
      ' new ones.
      If qDelete.Execute() Then
       ' An empty "Detalle_Lote" table still passes the delete, so the sub-order ends up with no
       ' lot rows at all.
       For Each row In _Data.Tables("Detalle_Lote").Rows
        qDespacho.Clear()
        qDespacho.Table = "Inv_Despacho_Detalle_Lote"
        qDespacho.Into("Emp_Id", New TValue(_Cols.Emp_Id))
        qDespacho.Into("Cedi_Id", New TValue(_Cols.CEDI_Id))
        qDespacho.Into("Suc_Id", New TValue(_Cols.Suc_Id))
        qDespacho.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
        qDespacho.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
        qDespacho.Into("Detalle_Id", New TValue(Detalle_Id))
        qDespacho.Into("Articulo_Id", New TValue(row("Articulo_Id")))
        qDespacho.Into("Lote_Numero", New TValue(row("Lote")))
        qDespacho.Into("Lote_Cantidad", New TValue(row("Cantidad")))
        Dim fecha_Vencimiento As Date
        ' Assigning the short-date string to a Date converts it implicitly, again with the current
        ' culture, which keeps only the day.
        fecha_Vencimiento = DateTime.Parse(row("Fecha_Vencimiento").ToString).ToShortDateString
        qDespacho.Into("Lote_Fecha_Vencimiento", New TValue(fecha_Vencimiento))
        qDespacho.Into("Usuario_Id", New TValue(_Cols.Usuario_Conteo))
        ' Every row written here is marked as existing.
        qDespacho.Into("Detalle_Existente", New TValue(True))
        qDespacho.Into("Fecha_Actualizacion", New TValue(Now))

        If Not qDespacho.Execute Then
         ' The message carries the generated SQL, so the failing statement can be seen in the log.
         Throw New Exception("Despacho_Modifica_Detalle_Lote " & qDespacho.MSG_Error & " " & qDespacho.SQL)
        End If

        Detalle_Id = Detalle_Id + 1
       Next
      Else
       Throw New Exception("Despacho_Modifica_Detalle_Lote " & qDelete.MSG_Error & " " & qDelete.SQL)
      End If

   End If

   Return True
  Catch ex As Exception
   ' Rows inserted before a failure are not removed here. The delete and those inserts stay on the
   ' connection's transaction.
   Save_Msg(Me, ex.Message, ex.Source)
   Me._MsgError = ex.Message
   Return False
  End Try
 End Function

#End Region
#End Region


End Class
