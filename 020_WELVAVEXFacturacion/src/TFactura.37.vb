' Builds the detail query for the current invoice and writes per-article pending-delivery rows,
' all on the connection of _Transaccion. The invoice key used by the query and by the id check
' comes from _Cols, so _Cols must hold the current Emp, TipoDoc, Suc, Caja and Factura values
' before those methods run. ExistsTicketFactura tests whether a candidate invoice number is
' already taken. Agregar_Vale_Venta and Agregar_Servicio_Domicilio share one update-then-insert
' pattern against Factura_Detalle_Pendiente_Entrega. Failures are reported through _MsgError and a
' False result rather than as exceptions.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TFactura
    Inherits TManagerTable
    ''' <summary>
    ''' Only fills the caller's TQuery and never opens it, so the caller runs it. The detail and
    ''' article table names come from the caller, so one column list serves whichever pair of tables
    ''' is passed in.
    ''' </summary>
    Private Sub List_Detail_GenerarQuery(ByVal pQuery As TQuery, ByVal pTablaDetalle As String, ByVal pTablaArticulo As String)

        pQuery.Selected(New TField("A", "Emp_Id"))
        pQuery.Selected(New TField("A", "TipoDoc_id"))
        pQuery.Selected(New TField("A", "Suc_Id"))
        pQuery.Selected(New TField("A", "Caja_Id"))
        pQuery.Selected(New TField("A", "Factura_Id"))
        pQuery.Selected(New TField("A", "Detalle_Id"))

        pQuery.Selected(New TField("A", "Articulo_Id"))
        pQuery.Selected(New TField("B", "Articulo_Nombre"))
        pQuery.Selected(New TField("B", "Articulo_Nombre_Corto"))

        pQuery.Selected(New TField("A", "Bodega_Id"))


        pQuery.Selected(New TField("A", "Detalle_Fecha"))
        pQuery.Selected(New TField("A", "Detalle_Cantidad"))

        pQuery.Selected(New TField("A", "Detalle_Saldo"))

        pQuery.Selected(New TField("A", "Detalle_Costo_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Porc"))

        pQuery.Selected(New TField("A", "Detalle_Impuesto_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Impuesto_Porc"))

        pQuery.Selected(New TField("A", "Detalle_Gasto_Monto"))

        pQuery.Selected(New TField("A", "Detalle_Puntaje"))
        pQuery.Selected(New TField("A", "Detalle_Total"))

        pQuery.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar"))
        pQuery.Selected(New TField("A", "Detalle_Tipo_Cambio"))
        pQuery.Selected(New TField("A", "Detalle_Tiene_Serie"))

        ' Branch cost columns are renamed, so consumers must read them as Costo_Promedio and
        ' Costo_Promedio_Dolar.
        pQuery.Selected(New TField("C", "AxS_Costo_Actual", "Costo_Promedio"))
        pQuery.Selected(New TField("C", "AxS_Costo_Actual_Dolar", "Costo_Promedio_Dolar"))
        pQuery.Selected(New TField("A", "Detalle_AcumMonedero"))
        pQuery.Selected(New TField("A", "Detalle_PorcMonedero"))

        pQuery.Selected(New TField("A", "Detalle_Unidad_Simbolo"))
        pQuery.Selected(New TField("A", "Detalle_Peso_Total"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Original"))

        pQuery.Selected(New TField("A", "Detalle_Desc_Financiero_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Desc_Financiero_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Comision_Adm_Seguro"))
        pQuery.Selected(New TField("A", "Detalle_Venta_Extraordinaria"))

        ' The three sources are related only through the Where conditions below, so a detail line
        ' is returned only when it has a matching article row and a matching Articulo_x_Sucursal
        ' row.
        pQuery.From(New TFrom(pTablaArticulo, "B", True))
        pQuery.From(New TFrom(pTablaDetalle, "A", True))
        pQuery.From(New TFrom("Articulo_x_Sucursal", "C", True))

        ' Restricts the result to the one invoice whose key is currently held in _Cols.
        pQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
        pQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
        pQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

        'Relación de las Tablas
        pQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        pQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        ' Articulo_x_Sucursal is matched on company, branch and article, so costs come from the
        ' branch of the invoice line.
        pQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        pQuery.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        pQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        ' Keeps only lines where Detalle_Cantidad minus Detalle_Saldo is above zero. For example,
        ' quantity 5 with saldo 2 gives 3 and the line is kept, while quantity 5 with saldo 5
        ' gives 0 and the line is dropped.
        pQuery.Where(New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo")), OperadoresFiltros.Mayor, New TValue(0))
    End Sub
    ''' <summary>
    ''' Returns True when the candidate id already exists for the same company, document type,
    ''' branch and register, in either Ticket_Encabezado or Factura_Encabezado. False also comes
    ''' back when a query fails, so only _MsgError tells a free id apart from an error.
    ''' </summary>
    Private Function ExistsTicketFactura(ByVal pNuevaFactura_id As Long) As Boolean
        Try
            Dim tQuery = New TQuery(_Transaccion.Conexion)

            tQuery.Selected(New TField("A", "Emp_Id"))
            tQuery.From(New TFrom("Ticket_Encabezado", "A", True))
            tQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            tQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            tQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            tQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pNuevaFactura_id))

            If tQuery.Open = True Then
                ' A ticket hit returns True at once. The invoice table is searched only when no
                ' ticket matched.
                If tQuery.RowCount = 0 Then

                    ' Reuses the same query object, so Clear must drop the ticket filters before
                    ' the invoice filters are added.
                    tQuery.Clear()
                    tQuery.Selected(New TField("A", "Emp_Id"))
                    tQuery.From(New TFrom("Factura_Encabezado", "A", True))
                    tQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    tQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                    tQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    tQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    tQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pNuevaFactura_id))
                    If tQuery.Open() = True Then
                        Return tQuery.RowCount > 0
                    Else
                        ' Records the failure under the tag "Exists" and keeps the message in
                        ' _MsgError for the caller.
                        Save_Msg(Me, tQuery.MSG_Error, "Exists")
                        _MsgError = tQuery.MSG_Error
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Save_Msg(Me, tQuery.MSG_Error, "Exists")
                _MsgError = tQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each row of the first table, adds the row's quantity to the pending-delivery record for
    ''' that invoice and article. When no record exists yet, it inserts a new one with nothing
    ''' delivered and no home-delivery quantity. Processing stops at the first failure, and rows
    ''' already written earlier in the loop are not undone here.
    ''' </summary>
    Public Function Agregar_Vale_Venta(pDatos As DataSet) As Boolean
        Dim Result As Boolean = True
        Try
            Dim tRow As DataRow
            Dim tInsert = New TInsert(_Transaccion.Conexion)
            Dim tUpdate = New TUpdate(_Transaccion.Conexion)

            For Each tRow In pDatos.Tables(0).Rows
                ' The next detail id is fetched for every row, even though it is used only when
                ' the insert path runs.
                Dim tNuevoId As Integer = DetalleMaximoPendiente(CInt(tRow("Emp_Id")), CInt(tRow("Suc_Id")), CInt(tRow("Caja_Id")), CLng(tRow("Factura_Id")))
                tUpdate.Clear()
                tUpdate.Table = "Factura_Detalle_Pendiente_Entrega"
                ' The increment is done by the database expression, not read and written back
                ' here. For example, a stored 3 plus an incoming 2 becomes 5.
                tUpdate.SetValue("Detalle_Cantidad", New TExpOperation(New TField("Detalle_Cantidad"), OperacionExp.Suma, New TValue(tRow("Detalle_Cantidad"))))
                tUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(tRow("Emp_Id")))
                tUpdate.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(tRow("TipoDoc_id")))
                tUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(tRow("Suc_Id")))
                tUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(tRow("Caja_Id")))
                tUpdate.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(tRow("Factura_Id")))
                tUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(tRow("Articulo_Id")))
                If tUpdate.Execute() Then
                    ' Zero affected rows means this article has no pending record on this invoice,
                    ' so one is created. If several records matched, the quantity would be added
                    ' to each of them.
                    If tUpdate.RowAfected = 0 Then
                        tInsert.Clear()
                        tInsert.Table = "Factura_Detalle_Pendiente_Entrega"
                        tInsert.Into("Emp_id", New TValue(tRow("Emp_id")))
                        tInsert.Into("TipoDoc_id", New TValue(tRow("TipoDoc_id")))
                        tInsert.Into("Suc_id", New TValue(tRow("Suc_id")))
                        tInsert.Into("Caja_id", New TValue(tRow("Caja_id")))
                        tInsert.Into("Factura_id", New TValue(tRow("Factura_Id")))
                        tInsert.Into("Detalle_Id", New TValue(tNuevoId))
                        tInsert.Into("Articulo_Id", New TValue(tRow("Articulo_Id")))
                        tInsert.Into("Detalle_Cantidad", New TValue(tRow("Detalle_Cantidad")))
                        tInsert.Into("Detalle_Entregado", New TValue(0))
                        tInsert.Into("Detalle_Domicilio", New TValue(0))
                        ' Turns an insert failure into an exception so it reaches the common
                        ' handler.
                        If Not tInsert.Execute Then Throw New Exception(tInsert.MSG_Error)
                    End If
                Else
                    Throw New Exception(tUpdate.MSG_Error)
                End If
            Next
        Catch ex As Exception
            ' The message is prefixed with the method name so the caller can tell which operation
            ' failed.
            _MsgError = "Agregar_Vale_Venta " & ex.Message
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Follows the same pattern as Agregar_Vale_Venta, but the incoming Detalle_Cantidad is added
    ''' to Detalle_Domicilio instead. For example, a record holding home-delivery 1 with an incoming
    ''' 4 ends at 5.
    ''' </summary>
    Public Function Agregar_Servicio_Domicilio(pDatos As DataSet) As Boolean
        Dim Result As Boolean = True
        Try
            Dim tRow As DataRow
            Dim tInsert = New TInsert(_Transaccion.Conexion)
            Dim tUpdate = New TUpdate(_Transaccion.Conexion)

            For Each tRow In pDatos.Tables(0).Rows
                Dim tNuevoId As Integer = DetalleMaximoPendiente(CInt(tRow("Emp_Id")), CInt(tRow("Suc_Id")), CInt(tRow("Caja_Id")), CLng(tRow("Factura_Id")))
                tUpdate.Clear()
                tUpdate.Table = "Factura_Detalle_Pendiente_Entrega"
                ' The source column is the row's Detalle_Cantidad, while the target column is
                ' Detalle_Domicilio.
                tUpdate.SetValue("Detalle_Domicilio", New TExpOperation(New TField("Detalle_Domicilio"), OperacionExp.Suma, New TValue(tRow("Detalle_Cantidad"))))
                tUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(tRow("Emp_Id")))
                tUpdate.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(tRow("TipoDoc_id")))
                tUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(tRow("Suc_Id")))
                tUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(tRow("Caja_Id")))
                tUpdate.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(tRow("Factura_Id")))
                tUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(tRow("Articulo_Id")))
                If tUpdate.Execute() Then
                    If tUpdate.RowAfected = 0 Then
                        tInsert.Clear()
                        tInsert.Table = "Factura_Detalle_Pendiente_Entrega"
                        tInsert.Into("Emp_id", New TValue(tRow("Emp_id")))
                        tInsert.Into("TipoDoc_id", New TValue(tRow("TipoDoc_id")))
                        tInsert.Into("Suc_id", New TValue(tRow("Suc_id")))
                        tInsert.Into("Caja_id", New TValue(tRow("Caja_id")))
                        tInsert.Into("Factura_id", New TValue(tRow("Factura_Id")))
                        tInsert.Into("Detalle_Id", New TValue(tNuevoId))
                        tInsert.Into("Articulo_Id", New TValue(tRow("Articulo_Id")))
                        ' A record created here starts with Detalle_Cantidad 0. A later
                        ' Agregar_Vale_Venta for the same article then finds it through the update
                        ' and adds to it instead of inserting a second record.
                        tInsert.Into("Detalle_Cantidad", New TValue(0))
                        tInsert.Into("Detalle_Entregado", New TValue(0))
                        tInsert.Into("Detalle_Domicilio", New TValue(tRow("Detalle_Cantidad")))
                        If Not tInsert.Execute Then Throw New Exception(tInsert.MSG_Error)
                    End If
                Else
                    ' An update that fails to execute ends the whole loop, not just the current
                    ' row.
                    Throw New Exception(tUpdate.MSG_Error)
                End If
            Next
        Catch ex As Exception
            ' The error message is prefixed with the method name, and False is returned to the
            ' caller.
            _MsgError = "Agregar_Servicio_Domicilio " & ex.Message
            Result = False
        End Try
        Return Result
    End Function
End Class
